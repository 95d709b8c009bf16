' Chooses whether split output goes into one workbook or into several workbooks.
Namespace 工作表工具.工作表拆分
Public Enum WorksheetSplitOutputMode
    SingleWorkbook
    MultipleWorkbooks
End Enum
End Namespace
