' Entry point for the AI cost estimate. It fetches the add-in's Excel application and warns and
' stops if it cannot get one or if the active sheet is not a worksheet. Otherwise it opens a
' non-modal estimate dialog bound to that application.
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 知识库.AI成本测算
    ''' <summary>
    ''' AI 成本测算模块入口：检查 Excel 上下文后打开测算对话框。
    ''' </summary>
    Public NotInheritable Class AiCostEstimateModule

        Private Sub New()
        End Sub

        Public Shared Sub Execute()
            Dim app As Excel.Application = Nothing
            ' Any exception while reading the application is swallowed, so that case falls through
            ' to the Nothing check below.
            Try
                app = Globals.ThisAddIn.Application
            Catch
            End Try

            If app Is Nothing Then
                MessageBox.Show("无法获取 Excel 应用上下文。", "AI 成本测算",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            If TypeOf app.ActiveSheet IsNot Excel.Worksheet Then
                MessageBox.Show("请在 Excel 中打开成本模板工作表后再试。", "AI 成本测算",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            Dim dialog As New AiCostEstimateWinFormsDialog(app)
            dialog.Show()
        End Sub

    End Class

End Namespace
