' Exposes a COM-visible automation object whose four methods forward directly to existing add-in
' code. Ribbon activation and state go to the ribbon instance, and the two dialog methods go to
' the licensing and update-check modules. The class keeps no state of its own.
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None together with ComDefaultInterface means COM clients see only the
''' ICostAddInAutomationService members. A new method must therefore also be declared on that
''' interface to be callable from automation.
''' </summary>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<Guid("10BF6C84-07A5-4206-A4EC-4DF69B7B4B4E")>
<ComDefaultInterface(GetType(ICostAddInAutomationService))>
Public NotInheritable Class CostAddInAutomationService
    Implements ICostAddInAutomationService

    Public Function ActivateMainRibbonTab() As Boolean Implements ICostAddInAutomationService.ActivateMainRibbonTab
        Return Globals.Ribbons.Ribbon1.ActivateMainTabForAutomation()
    End Function

    Public Function GetRibbonState() As String Implements ICostAddInAutomationService.GetRibbonState
        Return Globals.Ribbons.Ribbon1.GetAutomationState()
    End Function

    Public Sub ShowActivationDialog() Implements ICostAddInAutomationService.ShowActivationDialog
        LicenseActivationService.ShowActivationDialog()
    End Sub

    Public Sub ShowCheckUpdateDialog() Implements ICostAddInAutomationService.ShowCheckUpdateDialog
        Cost.帮助中心.检查更新.CheckUpdateModule.ShowCheckUpdateDialog()
    End Sub
End Class
