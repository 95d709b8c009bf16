' Shows one shared task pane, docked on the right, that hosts KnowledgeAiTaskPaneControl. Execute
' builds the pane on first use or shows the existing one again. Hiding the pane makes
' TaskPane_VisibleChanged remove it from the add-in and clear both shared fields, so the next
' Execute builds a fresh control.
Imports System.Windows.Forms

Namespace DordeLix
    Public NotInheritable Class KnowledgeAiModule

        Private Shared _taskPane As Microsoft.Office.Tools.CustomTaskPane
        Private Shared _control As KnowledgeAiTaskPaneControl

        Private Sub New()
        End Sub

        Public Shared Sub Execute()
            Try
                ' An existing pane is only made visible again, which keeps its control and that
                ' control's state.
                If _taskPane IsNot Nothing Then
                    _taskPane.Visible = True
                    Exit Sub
                End If

                _control = New KnowledgeAiTaskPaneControl()
                _taskPane = Globals.ThisAddIn.CustomTaskPanes.Add(_control, "知识库 AI")
                _taskPane.DockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
                _taskPane.Width = 430
                _taskPane.Visible = True
                AddHandler _taskPane.VisibleChanged, AddressOf TaskPane_VisibleChanged
            Catch ex As Exception
                MessageBox.Show("打开知识库 AI 失败：" & ex.Message, "知识库 AI", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        Private Shared Sub TaskPane_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
            If _taskPane IsNot Nothing AndAlso Not _taskPane.Visible Then
                Try
                    RemoveHandler _taskPane.VisibleChanged, AddressOf TaskPane_VisibleChanged
                    Globals.ThisAddIn.CustomTaskPanes.Remove(_taskPane)
                Catch
                Finally
                    ' These fields are cleared in Finally, so even a failed Remove leaves them
                    ' empty and Execute will build a new pane.
                    _taskPane = Nothing
                    _control = Nothing
                End Try
            End If
        End Sub

    End Class
End Namespace
