' Stand-in for Office's shared object model (Microsoft.Office.Core, assembly Office):
' only the Mso enums the add-in uses, with Office's own values.
Namespace Microsoft.Office.Core

    Public Enum MsoCTPDockPosition
        msoCTPDockPositionLeft = 0
        msoCTPDockPositionTop = 1
        msoCTPDockPositionRight = 2
        msoCTPDockPositionBottom = 3
        msoCTPDockPositionFloating = 4
    End Enum

    Public Enum MsoAutomationSecurity
        msoAutomationSecurityLow = 1
        msoAutomationSecurityByUI = 2
        msoAutomationSecurityForceDisable = 3
    End Enum

End Namespace
