' Defines the types used when cell text overflows during row-height beautification. These are a
' per-cell evaluation result, instructions to split a cell's text into a prefix and remainder or
' to carry it down into following rows, and records that trace split text back to its source cell.
' Two trackers hold state across a run. The lineage tracker stores a root per row/column key. The
' inserted-row tracker keeps a list of added rows, and ShiftRowsDown keeps those row numbers in
' step with later insertions, so CreateDisplayRecords reads the right rows.
' SplitRecordAggregateState gathers the distinct sources and continuation rows behind one display
' record, and OverflowProcessingStats counts the outcomes.
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon

Namespace 零星工具箱.美化表格
    Partial Public Class BeautifyRowHeightModule

#Region "超长文本处理结构"

        ''' <summary>行内单个差异单元格的评估类型</summary>
        Private Enum OverflowCellEvaluation
            None ' 未参与
            EligibleButWithinCapacity ' 候选但容量内，不处理
            SplitReady ' 可拆分 prefix + remainder
            NonTextOrShort ' 非文本或文本过短
            HasFormula ' 含公式，不处理
            UnsupportedMergedCell ' 合并单元格起点但范围不一致，保守跳过
        End Enum

        ''' <summary>拆分溢出单元格的指令</summary>
        Private Structure OverflowSplitInstruction
            Public ColumnIndex As Integer
            Public PrefixText As String
            Public RemainderText As String
            Public WasFormula As Boolean
            Public SourceAddress As String
            Public SourceText As String
        End Structure

        ''' <summary>行尾溢出单元格（非冲突列）合并到下一行同列的指令</summary>
        Private Structure OverflowMergeInstruction
            Public ColumnIndex As Integer
            Public SourceAddress As String
            Public SourceText As String
            Public WasFormula As Boolean
            Public RequiredRowSpan As Integer
            Public RequiredHeightPoints As Double
        End Structure

        ''' <summary>拆分物料根信息：记录起始来源单元格，供后续追溯</summary>
        Private Structure OverflowRootInfo
            Public SourceAddress As String
            Public SourceRowIndex As Integer
            Public ColumnIndex As Integer
            Public SourceText As String
        End Structure

        ''' <summary>拆分物料追加行记录：行号、列号</summary>
        Private Structure OverflowInsertedRowInfo
            Public RowIndex As Integer
            Public ColumnIndex As Integer
        End Structure

        ''' <summary>拆分溢出单元格追溯链维护器</summary>
        Partial Private NotInheritable Class OverflowLineageTracker

            ''' <summary>
            ''' Row or column indexes of zero or below are dropped, so only 1-based worksheet
            ''' positions get a root entry under the key built by CreateCellKey.
            ''' </summary>
            Private Sub RegisterCell(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal root As OverflowRootInfo)
                If rowIndex <= 0 OrElse columnIndex <= 0 Then
                    Exit Sub
                End If

                Dim key As String = CreateCellKey(rowIndex, columnIndex)
                _rootsByCell(key) = root
            End Sub

        End Class

        ''' <summary>拆分物料追加行记录维护器：追踪追加的行</summary>
        Private NotInheritable Class OverflowInsertedRowTracker
            Private ReadOnly _insertedRows As List(Of OverflowInsertedRowInfo)

            Public Sub New()
                _insertedRows = New List(Of OverflowInsertedRowInfo)()
            End Sub

            ''' <summary>
            ''' Every tracked row at or below the insertion point moves down by one. For example,
            ''' inserting at row 5 turns tracked rows 5 and 7 into 6 and 8, while row 4 stays put.
            ''' </summary>
            Public Sub ShiftRowsDown(ByVal insertRowIndex As Integer)
                If insertRowIndex <= 0 OrElse _insertedRows.Count = 0 Then
                    Exit Sub
                End If

                For index As Integer = 0 To _insertedRows.Count - 1
                    ' The item is a copy of the structure, so raising RowIndex changes nothing in
                    ' the list until the copy is written back.
                    Dim item = _insertedRows(index)
                    If item.RowIndex >= insertRowIndex Then
                        item.RowIndex += 1
                        _insertedRows(index) = item
                    End If
                Next
            End Sub

            Public Sub RegisterInsertedRow(ByVal rowIndex As Integer, ByVal columnIndex As Integer)
                If rowIndex <= 0 Then
                    Exit Sub
                End If

                ' A column below 1 is stored as 1, so column 0 is recorded as column 1. Rows below
                ' 1 were already rejected above.
                _insertedRows.Add(New OverflowInsertedRowInfo() With {.RowIndex = rowIndex, .ColumnIndex = Math.Max(1, columnIndex)})
            End Sub

            ''' <summary>
            ''' Builds one display record per registered row, in registration order, from the
            ''' current row numbers. A missing worksheet yields an empty list.
            ''' </summary>
            Public Function CreateDisplayRecords(ByVal ws As Worksheet) As List(Of BeautifyRowHeightSplitRecord)
                Dim records As New List(Of BeautifyRowHeightSplitRecord)()
                If ws Is Nothing Then
                    Return records
                End If

                For Each insertedRow In _insertedRows
                    records.Add(CreateInsertedRowDisplayRecord(ws, insertedRow.RowIndex, insertedRow.ColumnIndex))
                Next

                Return records
            End Function

        End Class

        ''' <summary>
        ''' Pairs one split record with the source addresses and continuation rows collected for it.
        ''' The sets are returned directly, so callers fill them in place, and duplicates are
        ''' absorbed.
        ''' </summary>
        Private NotInheritable Class SplitRecordAggregateState
            Private _Record As BeautifyRowHeightSplitRecord
            Private _SourceAddresses As HashSet(Of String)
            Private _ContinuationRows As HashSet(Of Integer)

            Public Sub New(ByVal record As BeautifyRowHeightSplitRecord)
                _Record = record
                ' Comparison ignores case, so "B3" and "b3" count as the same source address.
                _SourceAddresses = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                _ContinuationRows = New HashSet(Of Integer)()
            End Sub

            Public ReadOnly Property Record As BeautifyRowHeightSplitRecord
                Get
                    Return _Record
                End Get
            End Property

            Public ReadOnly Property SourceAddresses As HashSet(Of String)
                Get
                    Return _SourceAddresses
                End Get
            End Property

            Public ReadOnly Property ContinuationRows As HashSet(Of Integer)
                Get
                    Return _ContinuationRows
                End Get
            End Property

        End Class

        ''' <summary>处理统计</summary>
        Private Structure OverflowProcessingStats
            ''' <summary>
            ''' As a structure these counters are copied on assignment, so increments must be made
            ''' on the variable that is finally reported.
            ''' </summary>
            Public SplitCellCount As Integer
            Public InsertedRowCount As Integer
            Public PrintSafeAdjustedRowCount As Integer
            Public WithinCapacityCount As Integer
            Public NonTextOrShortCount As Integer
            Public FormulaCount As Integer
            Public UnsupportedMergedCellCount As Integer
            Public ConvertedFormulaCellCount As Integer
        End Structure

#End Region

    End Class
End Namespace
