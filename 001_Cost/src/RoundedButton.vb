Imports System.Drawing.Drawing2D

''' <summary>
''' 圆角按钮：WinFormsDialogHelper.CreateFeatureButton 返回的统一按钮。主按钮为绿色底白字，
''' 普通按钮为白底灰边。
''' </summary>
Public Class RoundedButton
    Inherits Button

    Private _isPrimary As Boolean
    Private _cornerRadius As Integer = 6

    Public Sub New()
        ' The flat style with a zero border removes the stock frame, so OnPaint alone draws the
        ' outline.
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        Cursor = Cursors.Hand
        ' The constructor applies the non-primary colours. Setting IsPrimary later re-applies
        ' them.
        ApplyColors()
    End Sub

    Public Property IsPrimary As Boolean
        Get
            Return _isPrimary
        End Get
        Set(value As Boolean)
            _isPrimary = value
            ApplyColors()
        End Set
    End Property

    Public Property CornerRadius As Integer
        Get
            Return _cornerRadius
        End Get
        Set(value As Integer)
            ' Negative radii become 0, which makes CreateRoundPath draw a plain rectangle.
            _cornerRadius = Math.Max(0, value)
            Invalidate()
        End Set
    End Property

    Private Sub ApplyColors()
        If _isPrimary Then
            BackColor = Color.FromArgb(33, 115, 70)
            ForeColor = Color.White
        Else
            BackColor = Color.White
            ForeColor = Color.FromArgb(50, 50, 50)
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        Dim g As Graphics = pevent.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Clearing to the parent's colour makes the corners outside the rounded path blend with
        ' the container instead of showing BackColor.
        g.Clear(If(Parent IsNot Nothing, Parent.BackColor, SystemColors.Control))

        ' Width-1 and Height-1 keep the right and bottom edges of the 1-pixel border inside the
        ' control.
        Dim rect As New Rectangle(0, 0, Width - 1, Height - 1)
        Dim fillColor As Color = If(Enabled, BackColor, Color.FromArgb(230, 230, 230))
        ' A primary button's border matches its fill, so only normal buttons show a grey outline.
        Dim borderColor As Color = If(_isPrimary, BackColor, Color.FromArgb(180, 180, 180))
        Using path As GraphicsPath = CreateRoundPath(rect, _cornerRadius)
            Using brush As New SolidBrush(fillColor)
                g.FillPath(brush, path)
            End Using
            Using pen As New Pen(borderColor, 1.0F)
                g.DrawPath(pen, path)
            End Using
        End Using

        Dim textColor As Color = If(Enabled, ForeColor, Color.Gray)
        TextRenderer.DrawText(g, Text, Font, rect, textColor,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
    End Sub

    Private Shared Function CreateRoundPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The diameter is capped by the shorter side. For an 80x29 rect, radius 6 gives d=12, but
        ' radius 20 gives d=min(40,29)=29, so the ends become semicircles.
        Dim d As Integer = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))
        If d <= 0 Then
            path.AddRectangle(rect)
            Return path
        End If

        ' The corners are added clockwise from the top-left, starting at 180°. The path joins
        ' consecutive arcs with straight edges, and CloseFigure adds the last one.
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class
