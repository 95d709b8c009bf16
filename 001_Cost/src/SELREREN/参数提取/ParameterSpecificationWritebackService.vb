' Fills three adjacent columns, starting at a chosen cell, with P1, P2 and P3 of each extraction
' row, and can list the same cells beforehand for undo. Both public methods share validation and
' row placement. Each row lands at the start row plus its SourceRow minus the smallest positive
' SourceRow, so gaps between source rows are kept. Rows without a positive SourceRow fall back to
' the start row plus their list index. For the same arguments and a non-empty list,
' CollectUndoTargets therefore returns the cells Write would set.
Imports System.Collections.Generic
Imports System.Linq
Imports Microsoft.Office.Interop.Excel

Namespace SELREREN.参数提取
    Public NotInheritable Class ParameterSpecificationWritebackService
        ''' <summary>
        ''' One column each for P1, P2 and P3; GetParameterText handles exactly offsets 0 to 2.
        ''' </summary>
        Private Const ParameterColumnCount As Integer = 3

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Unlike Write, an empty or Nothing list returns an empty result before startCell is
        ''' checked. A cell that does not come back as a Range is skipped instead of raising an
        ''' error.
        ''' </summary>
        Public Shared Function CollectUndoTargets(startCell As Range, rows As IList(Of ParameterExtractRow)) As List(Of Range)
            Dim targets = New List(Of Range)()
            If rows Is Nothing OrElse rows.Count = 0 Then Return targets

            Dim targetSheet = GetTargetWorksheet(startCell)
            Dim baseRow = startCell.Row
            Dim baseColumn = startCell.Column
            ValidateTargetBounds(targetSheet, baseColumn)

            Dim firstSourceRow = GetFirstSourceRow(rows)
            For index = 0 To rows.Count - 1
                Dim rowItem = rows(index)
                If rowItem Is Nothing Then Continue For

                Dim outputRow = ResolveOutputRow(baseRow, firstSourceRow, rowItem.SourceRow, index)
                ValidateTargetRow(targetSheet, outputRow)

                For offset = 0 To ParameterColumnCount - 1
                    Dim parameterCell = TryCast(targetSheet.Cells(outputRow, baseColumn + offset), Range)
                    If parameterCell IsNot Nothing Then targets.Add(parameterCell)
                Next
            Next

            Return targets
        End Function

        ''' <summary>
        ''' The return value counts cells, three per non-Nothing row, not rows. Progress is reported
        ''' as (done, total) after every index, including Nothing rows, so it always ends at
        ''' rows.Count.
        ''' </summary>
        Public Shared Function Write(startCell As Range, rows As IList(Of ParameterExtractRow), Optional progress As Action(Of Integer, Integer) = Nothing) As Integer
            If rows Is Nothing Then Throw New ArgumentNullException(NameOf(rows))
            If rows.Count = 0 Then Return 0

            Dim targetSheet = GetTargetWorksheet(startCell)
            Dim baseRow = startCell.Row
            Dim baseColumn = startCell.Column
            ValidateTargetBounds(targetSheet, baseColumn)

            Dim firstSourceRow = GetFirstSourceRow(rows)
            Dim writtenCount = 0

            For index = 0 To rows.Count - 1
                Dim rowItem = rows(index)
                If rowItem IsNot Nothing Then
                    Dim outputRow = ResolveOutputRow(baseRow, firstSourceRow, rowItem.SourceRow, index)
                    ValidateTargetRow(targetSheet, outputRow)

                    For offset = 0 To ParameterColumnCount - 1
                        Dim parameterCell = TryCast(targetSheet.Cells(outputRow, baseColumn + offset), Range)
                        If parameterCell Is Nothing Then Throw New InvalidOperationException("未能获取规格回填目标单元格。")
                        parameterCell.Value2 = GetParameterText(rowItem, offset)
                        writtenCount += 1
                    Next
                End If

                progress?.Invoke(index + 1, rows.Count)
            Next

            Return writtenCount
        End Function

        Private Shared Function GetTargetWorksheet(startCell As Range) As Worksheet
            If startCell Is Nothing Then Throw New ArgumentNullException(NameOf(startCell))

            Dim targetSheet As Worksheet = Nothing
            Try
                ' A COM failure while reading Worksheet becomes the same InvalidOperationException
                ' as a Nothing sheet.
                targetSheet = startCell.Worksheet
            Catch
                targetSheet = Nothing
            End Try

            If targetSheet Is Nothing Then Throw New InvalidOperationException("未能获取规格回填目标工作表。")
            Return targetSheet
        End Function

        Private Shared Sub ValidateTargetBounds(targetSheet As Worksheet, baseColumn As Integer)
            If baseColumn <= 0 Then Throw New InvalidOperationException("规格回填起始列无效。")
            Dim maxColumn = targetSheet.Columns.Count
            ' All three columns must fit. On a sheet with 16384 columns, a start at column 16382
            ' uses 16382 to 16384 and passes, while a start at 16383 fails.
            If baseColumn + ParameterColumnCount - 1 > maxColumn Then
                Throw New InvalidOperationException("规格回填需要从所选单元格起连续使用三列，请选择更靠左的起始列。")
            End If
        End Sub

        Private Shared Sub ValidateTargetRow(targetSheet As Worksheet, outputRow As Integer)
            Dim maxRow = targetSheet.Rows.Count
            If outputRow <= 0 OrElse outputRow > maxRow Then
                Throw New InvalidOperationException("规格回填目标行超出工作表范围。")
            End If
        End Sub

        ''' <summary>
        ''' Example: start row 5 with source rows 12, 13 and 15 gives output rows 5, 6 and 8. If any
        ''' input is not positive, the row goes to baseRow plus its list index.
        ''' </summary>
        Private Shared Function ResolveOutputRow(baseRow As Integer, firstSourceRow As Integer, sourceRow As Integer, fallbackRowIndex As Integer) As Integer
            If firstSourceRow > 0 AndAlso sourceRow > 0 AndAlso baseRow > 0 Then
                Return baseRow + (sourceRow - firstSourceRow)
            End If
            Return baseRow + fallbackRowIndex
        End Function

        ''' <summary>
        ''' Returns the smallest positive SourceRow, or 0 when no row has one, in which case every
        ''' row is placed by list index.
        ''' </summary>
        Private Shared Function GetFirstSourceRow(rows As IList(Of ParameterExtractRow)) As Integer
            Dim result = 0
            For Each rowItem In rows
                If rowItem Is Nothing OrElse rowItem.SourceRow <= 0 Then Continue For
                If result = 0 OrElse rowItem.SourceRow < result Then
                    result = rowItem.SourceRow
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Nothing parameters are written as empty strings.
        ''' </summary>
        Private Shared Function GetParameterText(rowItem As ParameterExtractRow, parameterIndex As Integer) As String
            Select Case parameterIndex
                Case 0
                    Return If(rowItem.P1, "")
                Case 1
                    Return If(rowItem.P2, "")
                Case 2
                    Return If(rowItem.P3, "")
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(parameterIndex))
            End Select
        End Function
    End Class
End Namespace
