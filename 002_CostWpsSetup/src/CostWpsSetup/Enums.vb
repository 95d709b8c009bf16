' Declares two internal enums whose members take the default values, counting from 0 in
' declaration order.
Namespace CostWpsSetup
Friend Enum CommandMode
    Interactive
    Install
    Uninstall
    Diagnose
    LayoutCheck
    RenderPreview
    CreateShortcut
    ApplyUpdate
End Enum

Friend Enum EnvironmentRequirementKind
    WpsOffice
    DotNetFramework48
    VstoRuntime
    WebView2Runtime
End Enum
End Namespace
