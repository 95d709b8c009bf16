' Holds the fixed color palette shared by the portal controls, together with the application icon.
' The icon is loaded once from an embedded resource when the module initializes, and callers only
' ever receive clones of it.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Drawing
Imports System.IO
Imports System.Reflection

Namespace Cost
Friend Module PortalTheme
    Friend ReadOnly PageBackground As Color = Color.FromArgb(250, 250, 250)
    Friend ReadOnly SurfaceColor As Color = Color.White
    Friend ReadOnly TextColor As Color = Color.FromArgb(26, 26, 26)
    Friend ReadOnly MutedTextColor As Color = Color.FromArgb(101, 101, 106)
    Friend ReadOnly FaintTextColor As Color = Color.FromArgb(166, 166, 170)
    Friend ReadOnly BorderColor As Color = Color.FromArgb(233, 233, 233)
    Friend ReadOnly SoftColor As Color = Color.FromArgb(245, 245, 245)
    Friend ReadOnly PrimaryColor As Color = Color.FromArgb(26, 26, 26)
    Friend ReadOnly AccentColor As Color = Color.FromArgb(0, 102, 255)
    Friend ReadOnly SuccessColor As Color = Color.FromArgb(31, 122, 77)
    Friend ReadOnly WarningColor As Color = Color.FromArgb(198, 108, 8)
    Friend ReadOnly ErrorColor As Color = Color.FromArgb(187, 52, 58)
    ''' <summary>
    ''' This field is initialized with the module, so a missing resource throws on first access to
    ''' any PortalTheme member and surfaces as a type initialization failure.
    ''' </summary>
    Private ReadOnly ApplicationIcon As Icon = LoadApplicationIcon()

    Friend Function CreateApplicationIcon() As Icon
        ' Each caller gets its own clone and may dispose it without affecting the shared icon.
        Return CType(ApplicationIcon.Clone(), Icon)
    End Function

    Private Function LoadApplicationIcon() As Icon
        Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("CostWpsSetup.AppIcon.ico")
            If stream Is Nothing Then
                Throw New InvalidOperationException("缺少程序图标资源。")
            End If

            Return New Icon(stream)
        End Using
    End Function
End Module
End Namespace
