' Dual COM interface with a fixed GUID through which outside callers activate the main ribbon tab,
' read ribbon state as text, and open the activation and update-check dialogs.
Imports System.Runtime.InteropServices

<ComVisible(True)>
<Guid("53D20D21-E265-4C90-98F7-F08259339577")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface ICostAddInAutomationService
    Function ActivateMainRibbonTab() As Boolean
    Function GetRibbonState() As String
    Sub ShowActivationDialog()
    Sub ShowCheckUpdateDialog()
End Interface
