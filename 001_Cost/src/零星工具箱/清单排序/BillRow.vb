' Carries one worksheet cell alongside its Prefix9 text, optional old suffix and integer ordering
' key.
Namespace 零星工具箱.清单排序
    Friend Class BillRow
        Public Property Cell As Microsoft.Office.Interop.Excel.Range
        Public Property Prefix9 As String
        Public Property OldSuffix As Integer?
        Public Property OrderKey As Integer

    End Class

End Namespace
