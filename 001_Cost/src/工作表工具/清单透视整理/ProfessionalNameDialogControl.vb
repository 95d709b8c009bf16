Namespace 工作表工具.清单透视整理
    ''' <summary>
    ''' 专业名称输入框的灰色示例文字（“例如：给排水”）：获得焦点时清除，离开且为空时恢复。
    ''' </summary>
    Friend NotInheritable Class ProfessionalNameDialogControl
        ''' <summary>
        ''' Placeholder logic for one text box: AddPlaceholder fills a blank box with gray example
        ''' text, and RemovePlaceholder clears it again. Both handlers do nothing until
        ''' ProfessionalNameTextBox is set.
        ''' </summary>
        Friend Const PlaceholderText As String = "例如：给排水"

        Public Property ProfessionalNameTextBox As TextBox

        Public Sub RemovePlaceholder(sender As Object, e As EventArgs)
            If ProfessionalNameTextBox Is Nothing Then Return
            ' Gray color, not the text, marks the placeholder state, so text the user typed in
            ' normal color is never cleared.
            If ProfessionalNameTextBox.ForeColor = Color.Gray Then
                ProfessionalNameTextBox.Text = ""
                ProfessionalNameTextBox.ForeColor = SystemColors.WindowText
            End If
        End Sub

        Public Sub AddPlaceholder(sender As Object, e As EventArgs)
            If ProfessionalNameTextBox Is Nothing Then Return
            If String.IsNullOrWhiteSpace(ProfessionalNameTextBox.Text) Then
                ProfessionalNameTextBox.Text = PlaceholderText
                ProfessionalNameTextBox.ForeColor = Color.Gray
            End If
        End Sub
    End Class
End Namespace
