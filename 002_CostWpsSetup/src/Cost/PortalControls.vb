' Supplies the drawing helpers and custom controls of the portal look. PortalIconRenderer draws
' small line icons into new bitmaps, which the calling control then owns and disposes. UiFactory
' builds preset PortalButtons and gives icon-only buttons one shared tooltip. The other controls
' paint themselves from PortalTheme colors: a navigation button with a selection strip, a bordered
' surface, a dotted backdrop, a round status dot whose BackColor is the dot color, and an
' indeterminate progress bar driven by a Forms timer.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Cost
''' <summary>
''' None means no image; every other value has its own drawing, except that Repair and Refresh share
''' one.
''' </summary>
Friend Enum PortalIconKind
    None
    Install
    Repair
    Launch
    Uninstall
    Refresh
    Save
    Discard
    Spreadsheet
    Cad
    Success
    Download
    External
End Enum

Friend Module PortalIconRenderer
    ''' <summary>
    ''' Returns Nothing for None and otherwise a new transparent 18 by 18 bitmap that the caller
    ''' must dispose; all coordinates below are pixels in that square. A value outside the listed
    ''' cases gives a blank transparent bitmap.
    ''' </summary>
    Friend Function Create(ByVal iconKind As PortalIconKind, ByVal color As Color) As Image
        If iconKind = PortalIconKind.None Then
            Return Nothing
        End If

        Dim iconImage As New Bitmap(18, 18)
        Using canvas As Graphics = Graphics.FromImage(iconImage)
            canvas.SmoothingMode = SmoothingMode.AntiAlias
            canvas.Clear(Color.Transparent)

            ' Round caps and joins on a 1.65-pixel pen soften the short strokes at this size; the
            ' pen and canvas are released before the bitmap is returned.
            Using iconPen As New Pen(color, 1.65F)
                iconPen.StartCap = LineCap.Round
                iconPen.EndCap = LineCap.Round
                iconPen.LineJoin = LineJoin.Round

                Select Case iconKind
                    Case PortalIconKind.Install
                        canvas.DrawLine(iconPen, 9.0F, 2.5F, 9.0F, 11.0F)
                        canvas.DrawLine(iconPen, 5.5F, 8.0F, 9.0F, 11.5F)
                        canvas.DrawLine(iconPen, 12.5F, 8.0F, 9.0F, 11.5F)
                        canvas.DrawLine(iconPen, 4.0F, 14.5F, 14.0F, 14.5F)

                    Case PortalIconKind.Repair, PortalIconKind.Refresh
                        ' The arc starts at 35 degrees and sweeps 285 degrees clockwise, leaving a
                        ' 75-degree gap; the two lines after it form an arrowhead near the arc's
                        ' upper-right end.
                        canvas.DrawArc(iconPen, 3, 3, 12, 12, 35, 285)
                        canvas.DrawLine(iconPen, 13.3F, 2.8F, 14.8F, 6.6F)
                        canvas.DrawLine(iconPen, 14.8F, 6.6F, 10.8F, 6.1F)

                    Case PortalIconKind.Launch
                        ' Launch is the only filled shape, so it needs its own brush in the same
                        ' color.
                        Using brush As New SolidBrush(color)
                            canvas.FillPolygon(brush,
                                New PointF() {
                                    New PointF(6.0F, 3.0F),
                                    New PointF(14.0F, 9.0F),
                                    New PointF(6.0F, 15.0F)
                                })
                        End Using

                    Case PortalIconKind.Uninstall
                        canvas.DrawRectangle(iconPen, 5, 6, 8, 9)
                        canvas.DrawLine(iconPen, 3.8F, 5.0F, 14.2F, 5.0F)
                        canvas.DrawLine(iconPen, 7.0F, 2.8F, 11.0F, 2.8F)
                        canvas.DrawLine(iconPen, 7.5F, 8.0F, 7.5F, 12.5F)
                        canvas.DrawLine(iconPen, 10.5F, 8.0F, 10.5F, 12.5F)

                    Case PortalIconKind.Save
                        canvas.DrawRectangle(iconPen, 3, 3, 12, 12)
                        canvas.DrawRectangle(iconPen, 6, 3, 6, 4)
                        canvas.DrawRectangle(iconPen, 6, 10, 6, 5)

                    Case PortalIconKind.Discard
                        canvas.DrawLine(iconPen, 4, 4, 14, 14)
                        canvas.DrawLine(iconPen, 14, 4, 4, 14)

                    Case PortalIconKind.Spreadsheet
                        canvas.DrawRectangle(iconPen, 3.0F, 2.5F, 12.0F, 13.0F)
                        canvas.DrawLine(iconPen, 3.0F, 6.5F, 15.0F, 6.5F)
                        canvas.DrawLine(iconPen, 7.0F, 6.5F, 7.0F, 15.5F)
                        canvas.DrawLine(iconPen, 11.0F, 6.5F, 11.0F, 15.5F)
                        canvas.DrawLine(iconPen, 3.0F, 10.5F, 15.0F, 10.5F)

                    Case PortalIconKind.Cad
                        canvas.DrawLine(iconPen, 3.0F, 14.5F, 7.0F, 3.0F)
                        canvas.DrawLine(iconPen, 7, 3, 15, 12)
                        canvas.DrawLine(iconPen, 3.0F, 14.5F, 15.0F, 12.0F)
                        canvas.DrawEllipse(iconPen, 5.5F, 1.5F, 3.0F, 3.0F)
                        canvas.DrawEllipse(iconPen, 1.5F, 13.0F, 3.0F, 3.0F)
                        canvas.DrawEllipse(iconPen, 13.5F, 10.5F, 3.0F, 3.0F)

                    Case PortalIconKind.Success
                        canvas.DrawLine(iconPen, 3.5F, 9.5F, 7.5F, 13.5F)
                        canvas.DrawLine(iconPen, 7.5F, 13.5F, 14.5F, 4.5F)

                    Case PortalIconKind.Download
                        canvas.DrawLine(iconPen, 9.0F, 2.5F, 9.0F, 11.5F)
                        canvas.DrawLine(iconPen, 5.5F, 8.0F, 9.0F, 11.5F)
                        canvas.DrawLine(iconPen, 12.5F, 8.0F, 9.0F, 11.5F)
                        canvas.DrawLine(iconPen, 3.5F, 12.0F, 3.5F, 15.0F)
                        canvas.DrawLine(iconPen, 3.5F, 15.0F, 14.5F, 15.0F)
                        canvas.DrawLine(iconPen, 14.5F, 15.0F, 14.5F, 12.0F)

                    Case PortalIconKind.External
                        canvas.DrawRectangle(iconPen, 3.0F, 5.0F, 10.0F, 10.0F)
                        canvas.DrawLine(iconPen, 8.0F, 10.0F, 15.0F, 3.0F)
                        canvas.DrawLine(iconPen, 10.5F, 3.0F, 15.0F, 3.0F)
                        canvas.DrawLine(iconPen, 15.0F, 3.0F, 15.0F, 7.5F)
                End Select
            End Using
        End Using

        Return iconImage
    End Function
End Module

Friend Module UiFactory
    ''' <summary>
    ''' A single module-level tooltip serves every icon button; ShowAlways lets it appear even when
    ''' the form is not active.
    ''' </summary>
    Private ReadOnly SharedToolTip As New ToolTip() With {
        .AutomaticDelay = 350,
        .AutoPopDelay = 5000,
        .ShowAlways = True
    }

    Friend Function CreateButton(ByVal name As String, ByVal text As String,
                                 ByVal buttonStyle As PortalButtonStyle, ByVal width As Integer,
                                 ByVal iconKind As PortalIconKind) As PortalButton
        ' The object initializer runs after the PortalButton constructor, so the name, text and
        ' width are applied on top of its defaults; the text also serves as the accessible name.
        Return New PortalButton(buttonStyle, iconKind) With {
            .Name = name,
            .Text = text,
            .Width = width,
            .AccessibleName = text
        }
    End Function

    Friend Function CreateIconButton(ByVal name As String, ByVal accessibleName As String,
                                     ByVal iconKind As PortalIconKind) As PortalButton
        ' Icon-only buttons have no text, so the accessible name also becomes the tooltip, giving
        ' them a visible label on hover. Zero padding and margin replace the constructor's 9- and
        ' 10-pixel values so the icon sits centered in the 38 by 38 square.
        Dim iconButton As New PortalButton(PortalButtonStyle.Primary, iconKind) With {
            .Name = name,
            .Text = String.Empty,
            .Size = New Size(38, 38),
            .Padding = New Padding(0),
            .Margin = New Padding(0),
            .AccessibleName = accessibleName
        }
        SharedToolTip.SetToolTip(iconButton, accessibleName)
        Return iconButton
    End Function
End Module

''' <summary>
''' A sidebar entry docked to the top of its container; the caller sets selection through
''' IsSelected, while hover is tracked here.
''' </summary>
Friend NotInheritable Class PortalNavigationButton
    Inherits Button

    Private ReadOnly _iconKind As PortalIconKind
    Private _isSelected As Boolean
    Private _isHovering As Boolean

    Public Sub New(ByVal name As String, ByVal text As String, ByVal iconKind As PortalIconKind)
        Me.Name = name
        Me.Text = text
        _iconKind = iconKind
        Me.Height = 52
        Me.Dock = DockStyle.Top
        Me.FlatStyle = FlatStyle.Flat
        Me.FlatAppearance.BorderSize = 0
        Me.UseVisualStyleBackColor = False
        Me.Cursor = Cursors.Hand
        Me.Font = New Font("Microsoft YaHei UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)
        Me.TextAlign = ContentAlignment.MiddleLeft
        Me.ImageAlign = ContentAlignment.MiddleLeft
        Me.TextImageRelation = TextImageRelation.ImageBeforeText
        Me.Padding = New Padding(18, 0, 10, 0)
        Me.Margin = New Padding(0)
        Me.AccessibleName = text
        ApplyVisualState()
    End Sub

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change restyles the button; Invalidate makes OnPaint draw or remove the
            ' left strip.
            If _isSelected <> value Then
                _isSelected = value
                ApplyVisualState()
                Me.Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(ByVal eventArgs As EventArgs)
        _isHovering = True
        ApplyVisualState()
        MyBase.OnMouseEnter(eventArgs)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal eventArgs As EventArgs)
        _isHovering = False
        ApplyVisualState()
        MyBase.OnMouseLeave(eventArgs)
    End Sub

    Protected Overrides ReadOnly Property ShowFocusCues As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal eventArgs As PaintEventArgs)
        ' The base button paints first, so the 3-pixel selection strip is drawn over its left edge
        ' for the full height.
        MyBase.OnPaint(eventArgs)
        If _isSelected Then
            Using indicatorBrush As New SolidBrush(PortalTheme.PrimaryColor)
                eventArgs.Graphics.FillRectangle(indicatorBrush, 0, 0, 3, Me.Height)
            End Using
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso MyBase.Image IsNot Nothing Then
            Dim ownedImage As Image = MyBase.Image
            MyBase.Image = Nothing
            ownedImage.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private Sub ApplyVisualState()
        ' Selection beats hover for the background, while the press color stays SoftColor in every
        ' state.
        Me.BackColor = If(_isSelected,
            PortalTheme.SoftColor,
            If(_isHovering, Color.FromArgb(248, 248, 248), PortalTheme.SurfaceColor))
        Me.ForeColor = PortalTheme.TextColor
        Me.FlatAppearance.MouseOverBackColor = Me.BackColor
        Me.FlatAppearance.MouseDownBackColor = PortalTheme.SoftColor

        Dim style As FontStyle = If(_isSelected, FontStyle.Bold, FontStyle.Regular)
        ' The font is replaced only when the bold state differs, and the old font is disposed
        ' after the swap, so hovering alone never recreates it.
        If Me.Font.Style <> style Then
            Dim previousFont As Font = Me.Font
            Me.Font = New Font("Microsoft YaHei UI", 9.0!, style, GraphicsUnit.Point)
            previousFont.Dispose()
        End If

        ' The icon is redrawn in the text color when selected and in the muted color otherwise,
        ' and the previous bitmap is disposed.
        Dim previousImage As Image = MyBase.Image
        MyBase.Image = PortalIconRenderer.Create(_iconKind,
            If(_isSelected, PortalTheme.TextColor, PortalTheme.MutedTextColor))
        previousImage?.Dispose()
    End Sub
End Class

''' <summary>
''' A panel with a one-pixel border in BorderColor; ResizeRedraw repaints the whole panel on resize
''' so the border follows the new edges.
''' </summary>
Friend NotInheritable Class PortalSurface
    Inherits Panel

    Public Sub New()
        Me.DoubleBuffered = True
        Me.BackColor = PortalTheme.SurfaceColor
        Me.ResizeRedraw = True
    End Sub

    Protected Overrides Sub OnPaint(ByVal eventArgs As PaintEventArgs)
        MyBase.OnPaint(eventArgs)
        ' With a one-pixel pen, DrawRectangle covers the width plus one pixel, hence Width - 1 and
        ' Height - 1; panels 1 pixel or smaller in either direction are skipped.
        If Me.Width > 1 AndAlso Me.Height > 1 Then
            Using borderPen As New Pen(PortalTheme.BorderColor)
                eventArgs.Graphics.DrawRectangle(borderPen, 0, 0, Me.Width - 1, Me.Height - 1)
            End Using
        End If
    End Sub
End Class

Friend NotInheritable Class PortalBackdropPanel
    Inherits Panel

    Public Sub New()
        Me.DoubleBuffered = True
        Me.BackColor = PortalTheme.PageBackground
        Me.ResizeRedraw = True
    End Sub

    ''' <summary>
    ''' Replaces background painting entirely: clears to BackColor, then stamps faint dots in
    ''' TextColor at alpha 24, every 22 pixels starting at 10. For a width of 100 the dot columns
    ''' fall at x = 10, 32, 54, 76 and 98.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal eventArgs As PaintEventArgs)
        eventArgs.Graphics.Clear(Me.BackColor)
        Using dotBrush As New SolidBrush(Color.FromArgb(24, PortalTheme.TextColor))
            For y As Integer = 10 To Me.Height Step 22
                For x As Integer = 10 To Me.Width Step 22
                    eventArgs.Graphics.FillEllipse(dotBrush, CSng(x), CSng(y), 1.35F, 1.35F)
                Next
            Next
        End Using
    End Sub
End Class

''' <summary>
''' BackColor here is the dot color, not a background; callers change it to recolor the indicator.
''' </summary>
Friend NotInheritable Class PortalStatusIndicator
    Inherits Panel

    Public Sub New()
        Me.DoubleBuffered = True
        Me.Size = New Size(14, 14)
        Me.BackColor = PortalTheme.FaintTextColor
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    Protected Overrides Sub OnBackColorChanged(ByVal eventArgs As EventArgs)
        MyBase.OnBackColorChanged(eventArgs)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Corners outside the circle take the parent's BackColor so the square does not show; with no
    ''' parent nothing is cleared.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal eventArgs As PaintEventArgs)
        If Me.Parent IsNot Nothing Then
            eventArgs.Graphics.Clear(Me.Parent.BackColor)
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal eventArgs As PaintEventArgs)
        eventArgs.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' A faint disc at alpha 35 fills the whole square, then a solid dot is drawn 4 pixels
        ' inside it; at the default 14 by 14 the dot is 6 by 6 at (4, 4).
        Using outerBrush As New SolidBrush(Color.FromArgb(35, Me.BackColor))
            eventArgs.Graphics.FillEllipse(outerBrush, 0, 0, Me.Width - 1, Me.Height - 1)
        End Using
        Using fillBrush As New SolidBrush(Me.BackColor)
            eventArgs.Graphics.FillEllipse(fillBrush, 4, 4, Me.Width - 8, Me.Height - 8)
        End Using
    End Sub
End Class

''' <summary>
''' An indeterminate progress strip: while it is active, a segment slides from left to right on each
''' tick of a Forms timer, which runs on the UI thread.
''' </summary>
Friend NotInheritable Class PortalProgressBar
    Inherits Control

    Private ReadOnly _animationTimer As Timer
    Private _animationPosition As Integer
    Private _isActive As Boolean

    Public Sub New()
        DoubleBuffered = True
        MyBase.Height = 4
        BackColor = PortalTheme.BorderColor
        _animationTimer = New Timer() With {.Interval = 24}
        AddHandler _animationTimer.Tick, AddressOf OnAnimationTick
    End Sub

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            ' Every assignment restarts the sweep from position 0, even when the value is
            ' unchanged; switching off stops the timer and repaints an empty track.
            _isActive = value
            _animationPosition = 0
            If value Then
                _animationTimer.Start()
            Else
                _animationTimer.Stop()
            End If
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal eventArgs As PaintEventArgs)
        eventArgs.Graphics.Clear(BackColor)
        If Not _isActive OrElse Width <= 0 Then
            Return
        End If

        ' The segment is a quarter of the width but at least 50 pixels, and its right edge sits at
        ' the current position, so it enters from beyond the left side.
        Dim segmentWidth As Integer = Math.Max(50, Width \ 4)
        Dim segmentLeft As Integer = _animationPosition - segmentWidth
        Using brush As New SolidBrush(PortalTheme.PrimaryColor)
            eventArgs.Graphics.FillRectangle(brush, segmentLeft, 0, segmentWidth, Height)
        End Using
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            _animationTimer.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private Sub OnAnimationTick(ByVal sender As Object, ByVal eventArgs As EventArgs)
        _animationPosition += 8
        ' The sweep wraps once the segment's left edge has passed the right side. With a width of
        ' 400 the segment is 100 wide and the limit is 500, so the 63rd tick reaches 504 and
        ' resets to 0, roughly 1.5 seconds per sweep at the 24 ms interval.
        If _animationPosition > Width + Math.Max(50, Width \ 4) Then
            _animationPosition = 0
        End If
        Invalidate()
    End Sub
End Class
End Namespace
