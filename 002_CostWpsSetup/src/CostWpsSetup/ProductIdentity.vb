' Product names are fixed constants, while the shown version comes from the assembly version, and
' the window title joins the display name with that version.
Namespace CostWpsSetup
Friend Module ProductIdentity
    Friend Const DisplayName As String = "造价工具箱"
    Friend Const SoftwareName As String = "造价工具箱"
    Friend Const SpreadsheetFeatureName As String = "表格造价工具箱"
    Friend Const CadFeatureName As String = "COSTCAD提量插件"

    Friend ReadOnly Property DisplayVersion As String
        Get
            Dim version = GetType(ProductIdentity).Assembly.GetName().Version
            If version Is Nothing Then Return "1.0.0"
            Return $"{version.Major}.{version.Minor}.{Math.Max(0, version.Build)}"
        End Get
    End Property

    Friend ReadOnly Property WindowTitle As String
        Get
            Return $"{DisplayName} V{DisplayVersion}"
        End Get
    End Property
End Module
End Namespace
