Option Strict On
Option Explicit On
Option Infer Off

Namespace Cost
Partial Class SpreadsheetRunningDialog
    Inherits System.Windows.Forms.Form

End Class
End Namespace
