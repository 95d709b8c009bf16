' Keeps the sort form's state and turns selection info into the text the form shows.
' UpdateSelection stores a normalized address in State, and GetSelectionDisplayText reads it back
' with a label.
Namespace 零星工具箱.清单排序

'================================================================================
' BillSortViewModel
' 描述：保存选中区域的纯 ViewModel 类
'================================================================================
Public Class BillSortViewModel

    ''' <summary>表单状态</summary>
    Public ReadOnly Property State As BillSortFormState
        Get
            Return _State
        End Get
    End Property

    Private ReadOnly _State As BillSortFormState

    Public Sub New()
        _State = New BillSortFormState()
    End Sub

    ''' <summary>更新选区信息</summary>
    Public Sub UpdateSelection(info As BillSortSelectionInfo)
        ' A Nothing info is treated like an empty one, so the address becomes "(无)".
        Dim safeInfo = If(info, New BillSortSelectionInfo())
        ' A blank address is stored as "(无)"; e.g. "A1:C5" is kept and later shown as "当前选区:
        ' A1:C5".
        State.CurrentSelectionAddress = If(String.IsNullOrWhiteSpace(safeInfo.SelectionAddress), "(无)", safeInfo.SelectionAddress)
    End Sub

    ''' <summary>返回当前选区文本</summary>
    Public Function GetSelectionDisplayText() As String
        ' The fallback covers a state whose address has not been set yet.
        Return "当前选区: " & If(State.CurrentSelectionAddress, "(无)")
    End Function

End Class

End Namespace
