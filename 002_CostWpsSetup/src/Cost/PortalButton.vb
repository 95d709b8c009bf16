' Draws a flat button whose colors, border, cursor and icon are all recomputed by one routine from
' its fixed style plus its hover, press and enabled state. Each mouse, enable or icon change
' updates a flag and then calls that routine. The routine also draws a new icon bitmap in the
' current text color and disposes the one it replaces, so the button owns whatever image it holds
' when it is disposed.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Drawing
Imports System.Windows.Forms

Namespace Cost
''' <summary>
''' Chooses the color scheme of a PortalButton; any value other than Primary or Danger is drawn with
''' the Secondary scheme.
''' </summary>
Friend Enum PortalButtonStyle
    Primary
    Secondary
    Danger
End Enum

Friend NotInheritable Class PortalButton
    Inherits Button

    ''' <summary>
    ''' Fixed at construction; after that only the icon can change, through SetIcon.
    ''' </summary>
    Private ReadOnly _style As PortalButtonStyle
    Private _iconKind As PortalIconKind
    Private _isHovering As Boolean
    Private _isPressed As Boolean

    Public Sub New(ByVal buttonStyle As PortalButtonStyle, ByVal iconKind As PortalIconKind)
        _style = buttonStyle
        _iconKind = iconKind
        MyBase.FlatStyle = FlatStyle.Flat
        MyBase.FlatAppearance.BorderSize = 1
        MyBase.UseVisualStyleBackColor = False
        Cursor = Cursors.Hand
        MyBase.Height = 46
        Font = New Font("Microsoft YaHei UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)
        MyBase.TextImageRelation = TextImageRelation.ImageBeforeText
        MyBase.ImageAlign = ContentAlignment.MiddleCenter
        TextAlign = ContentAlignment.MiddleCenter
        MyBase.Padding = New Padding(9, 0, 9, 0)
        MyBase.Margin = New Padding(10, 0, 0, 0)
        ' Runs once here so the first paint already shows the resting colors and icon.
        ApplyVisualState()
    End Sub

    Public Sub SetIcon(ByVal iconKind As PortalIconKind)
        _iconKind = iconKind
        ApplyVisualState()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal eventArgs As EventArgs)
        _isHovering = True
        ApplyVisualState()
        MyBase.OnMouseEnter(eventArgs)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal eventArgs As EventArgs)
        _isHovering = False
        ' Clearing the press flag as well means dragging off the button while holding it drops the
        ' pressed look.
        _isPressed = False
        ApplyVisualState()
        MyBase.OnMouseLeave(eventArgs)
    End Sub

    Protected Overrides ReadOnly Property ShowFocusCues As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnMouseDown(ByVal eventArgs As MouseEventArgs)
        ' Only a left press shows the pressed colors, but the state is reapplied for every mouse
        ' button.
        If eventArgs.Button = MouseButtons.Left Then
            _isPressed = True
        End If

        ApplyVisualState()
        MyBase.OnMouseDown(eventArgs)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal eventArgs As MouseEventArgs)
        _isPressed = False
        ApplyVisualState()
        MyBase.OnMouseUp(eventArgs)
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal eventArgs As EventArgs)
        ApplyVisualState()
        MyBase.OnEnabledChanged(eventArgs)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Detaches the last generated icon before disposing it, so the base control never holds a
        ' disposed image.
        If disposing AndAlso MyBase.Image IsNot Nothing Then
            Dim ownedImage As Image = MyBase.Image
            MyBase.Image = Nothing
            ownedImage.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Pressed wins over hover in every style. For example, a Primary button is (55, 55, 55) when
    ''' pressed even while hovered, black when only hovered, and PortalTheme.PrimaryColor at rest.
    ''' </summary>
    Private Sub ApplyVisualState()
        Dim backgroundColor As Color
        Dim textColor As Color
        Dim borderColor As Color

        Select Case _style
            Case PortalButtonStyle.Primary
                backgroundColor = If(_isPressed,
                    Color.FromArgb(55, 55, 55),
                    If(_isHovering, Color.Black, PortalTheme.PrimaryColor))
                textColor = Color.White
                borderColor = backgroundColor

            Case PortalButtonStyle.Danger
                backgroundColor = If(_isPressed,
                    Color.FromArgb(253, 238, 239),
                    If(_isHovering, Color.FromArgb(255, 247, 247), PortalTheme.SurfaceColor))
                textColor = PortalTheme.ErrorColor
                borderColor = If(_isHovering, PortalTheme.ErrorColor, PortalTheme.BorderColor)

            Case Else
                backgroundColor = If(_isPressed,
                    Color.FromArgb(235, 235, 235),
                    If(_isHovering, PortalTheme.SoftColor, PortalTheme.SurfaceColor))
                textColor = PortalTheme.TextColor
                borderColor = If(_isHovering, PortalTheme.TextColor, PortalTheme.BorderColor)
        End Select

        ' The disabled state overrides the colors of every style and drops the hand cursor.
        If Not Enabled Then
            backgroundColor = PortalTheme.SoftColor
            textColor = PortalTheme.FaintTextColor
            borderColor = PortalTheme.BorderColor
            Cursor = Cursors.Default
        Else
            Cursor = Cursors.Hand
        End If

        BackColor = backgroundColor
        ForeColor = textColor
        MyBase.FlatAppearance.BorderColor = borderColor
        ' Giving the framework's hover and press colors the computed background keeps its own tint
        ' from replacing the state colors chosen above.
        MyBase.FlatAppearance.MouseOverBackColor = backgroundColor
        MyBase.FlatAppearance.MouseDownBackColor = backgroundColor

        ' A new icon is drawn in the text color on every call, so the icon follows hover and
        ' disabled changes; the old bitmap is disposed only after it has been replaced.
        Dim previousImage As Image = MyBase.Image
        MyBase.Image = PortalIconRenderer.Create(_iconKind, textColor)
        previousImage?.Dispose()
    End Sub
End Class
End Namespace
