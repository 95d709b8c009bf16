' Reads the current Excel selection and turns it into the column choices and suggested columns for
' the sequence-sort dialog. ReadSelectionInfo takes the application's selection and passes it to
' CreateSelectionInfo. That function records the address, rejects multi-area selections, and then
' reads the first row of the range as header text. Each header and its absolute column number feed
' the three Detect functions, which pick columns by matching Chinese header keywords.
' ColumnNumberToLetter builds each column's display label, and any Excel failure falls back to
' default values instead of throwing.
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.序号自动排序

    Public NotInheritable Class AutoSequenceSortExcelSelectionHelper
        Private Sub New()
        End Sub

        Public Shared Function ReadSelectionInfo(app As Microsoft.Office.Interop.Excel.Application) As AutoSequenceSortSelectionInfo
            If app Is Nothing Then Return New AutoSequenceSortSelectionInfo()
            Try
                ' Selection can be a non-range object such as a shape; TryCast then gives Nothing
                ' and the result keeps HasSelection False.
                Return CreateSelectionInfo(TryCast(CType(app, Microsoft.Office.Interop.Excel._Application).Selection, Microsoft.Office.Interop.Excel.Range))
            Catch
                Return New AutoSequenceSortSelectionInfo()
            End Try
        End Function

        Public Shared Function CreateSelectionInfo(rng As Microsoft.Office.Interop.Excel.Range) As AutoSequenceSortSelectionInfo
            Dim info As New AutoSequenceSortSelectionInfo()
            If rng Is Nothing Then Return info
            ' HasSelection is set before any checks, so a multi-area or unreadable selection still
            ' reports a selection, just with no column options.
            info.HasSelection = True
            Try
                info.SelectionAddress = rng.Address(False, False, XlReferenceStyle.xlA1)
            Catch
                info.SelectionAddress = "(无)"
            End Try

            Try
                ' A multi-area selection returns with an empty ColumnOptions list, which the view
                ' model treats as nothing to choose.
                If rng.Areas.Count > 1 Then
                    info.IsContinuousSelection = False
                    Return info
                End If
            Catch
                info.IsContinuousSelection = False
                Return info
            End Try

            Dim colCount As Integer = 0
            Dim startColIndex As Integer = 1

            Try
                colCount = rng.Columns.Count
            Catch
                colCount = 0
            End Try

            Try
                startColIndex = rng.Column
            Catch
                startColIndex = 1
            End Try

            ' When no columns could be read, IsContinuousSelection keeps its True default but
            ' ColumnOptions stays empty.
            If colCount <= 0 Then Return info

            Dim headerTexts As New List(Of String)()
            For colOffset As Integer = 1 To colCount
                Dim headerText As String = ""
                Try
                    ' Only the first row of the selection is read as headers; a failed read leaves
                    ' an empty header for that column.
                    Dim cellValue As Object = rng.Cells(1, colOffset).Value2
                    If cellValue IsNot Nothing Then
                        headerText = cellValue.ToString().Trim()
                    End If
                Catch
                End Try

                headerTexts.Add(headerText)

                ' Absolute sheet column: a range starting at column C (3) gives 3, 4 and 5 for
                ' offsets 1 to 3.
                Dim actualCol As Integer = startColIndex + colOffset - 1
                Dim colLetter As String = ColumnNumberToLetter(actualCol) & "列"
                info.ColumnOptions.Add(New AutoSequenceSortColumnOption() With {
                    .ColumnIndex = actualCol,
                    .DisplayText = colLetter
                })
            Next

            ' Example: headers 序号, 项目名称 and 项目特征描述 starting at column 3 give sequence 3, name 4
            ' and feature 5.
            info.RecommendedSequenceColumnIndex = DetectSequenceColumn(headerTexts, startColIndex)
            info.RecommendedProjectNameColumnIndex = DetectProjectNameColumn(headerTexts, startColIndex)
            info.RecommendedProjectFeatureColumnIndex = DetectProjectFeatureColumn(headerTexts, startColIndex)
            Return info
        End Function

        ''' <summary>
        ''' Returns the first column whose header contains 序号, or 0 when none does, which the
        ''' options treat as unselected.
        ''' </summary>
        Private Shared Function DetectSequenceColumn(headers As List(Of String), startColumn As Integer) As Integer
            For index As Integer = 0 To headers.Count - 1
                If (If(headers(index), "")).Trim().Contains("序号") Then
                    Return startColumn + index
                End If
            Next

            Return 0
        End Function

        Private Shared Function DetectProjectNameColumn(headers As List(Of String), startColumn As Integer) As Integer
            For index As Integer = 0 To headers.Count - 1
                Dim text As String = (If(headers(index), "")).Trim()
                If text.Contains("项目名称") OrElse text.Contains("清单名称") Then
                    Return startColumn + index
                End If
            Next

            ' Fallback pass takes any header containing 名称 but not 特征, so a header like 特征名称 is
            ' not taken as the name column.
            For index As Integer = 0 To headers.Count - 1
                Dim text As String = (If(headers(index), "")).Trim()
                If text.Contains("名称") AndAlso Not text.Contains("特征") Then
                    Return startColumn + index
                End If
            Next

            Return 0
        End Function

        Private Shared Function DetectProjectFeatureColumn(headers As List(Of String), startColumn As Integer) As Integer
            For index As Integer = 0 To headers.Count - 1
                Dim text As String = (If(headers(index), "")).Trim()
                If text.Contains("项目特征") OrElse text.Contains("特征描述") Then
                    Return startColumn + index
                End If
            Next

            ' Fallback pass takes any header containing 特征 when neither specific phrase matched.
            For index As Integer = 0 To headers.Count - 1
                If (If(headers(index), "")).Trim().Contains("特征") Then
                    Return startColumn + index
                End If
            Next

            Return 0
        End Function

        ''' <summary>
        ''' Converts a 1-based column number to letters in bijective base 26. For 28, subtracting 1
        ''' gives 27, which yields B, and the quotient 1 then yields A, so the result is AB. Zero or
        ''' negative input returns an empty string.
        ''' </summary>
        Private Shared Function ColumnNumberToLetter(columnIndex As Integer) As String
            Dim letter As String = ""
            While columnIndex > 0
                columnIndex -= 1
                letter = ChrW(65 + (columnIndex Mod 26)) & letter
                columnIndex \= 26
            End While
            Return letter
        End Function
    End Class

End Namespace
