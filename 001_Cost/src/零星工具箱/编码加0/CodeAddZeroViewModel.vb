' Keeps the dialog's form state and formats the current selection address for display,
' substituting (无) when no address is known.
Namespace 零星工具箱.编码加0

    ''' <summary>
    ''' 视图模型
    ''' </summary>
    Public Class CodeAddZeroViewModel
        Public ReadOnly Property State As CodeAddZeroFormState

        Public Sub New()
            State = New CodeAddZeroFormState()
        End Sub

        Public Sub UpdateSelection(info As CodeAddZeroSelectionInfo)
            ' A null info is treated as empty, so a blank or whitespace address also shows (无).
            Dim resolvedInfo = If(info, New CodeAddZeroSelectionInfo())
            State.CurrentSelectionAddress = If(String.IsNullOrWhiteSpace(resolvedInfo.SelectionAddress), "(无)", resolvedInfo.SelectionAddress)
        End Sub

        Public Function GetSelectionDisplayText() As String
            Return "当前选区: " & If(State.CurrentSelectionAddress, "(无)")
        End Function

    End Class
End Namespace
