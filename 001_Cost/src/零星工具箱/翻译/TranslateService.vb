' Defines translation message severities with no None member, three output write modes, and a
' progress callback contract.
Namespace 零星工具箱.翻译
    Public Enum TranslateMessageKind
        Information
        Warning
        [Error]
    End Enum

    Public Enum TranslateWriteMode
        Overwrite
        AdjacentRight
        NewWorksheet
    End Enum

    ''' <summary>
    ''' Report carries item progress (current of total) and batch progress (batchIndex of
    ''' batchCount) with status text.
    ''' </summary>
    Public Interface ITranslateProgress
        ReadOnly Property IsCancellationRequested As Boolean
        Sub Report(current As Integer, total As Integer, batchIndex As Integer, batchCount As Integer, statusText As String)
    End Interface
End Namespace
