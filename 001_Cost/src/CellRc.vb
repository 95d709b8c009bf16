''' <summary>
''' 成本库导入用的单元格行列号（1 起），由 ParseCellAddress 从 "B3" 之类的地址得到。
''' </summary>
Friend Structure CellRc
    Public Row As Integer
    Public Col As Integer
End Structure
