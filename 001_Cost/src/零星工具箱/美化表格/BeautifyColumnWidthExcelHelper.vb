' Wraps Excel interop calls so that a failure returns an empty string, zero, False, Nothing or the
' input range instead of throwing. TryResolveTargetRange is the main path. It reads the
' application's current selection and merges a multi-area selection into one bounding rectangle.
' It then rebuilds the result as a single block, and when whole rows or columns are selected it
' crops the block to the populated area from A1 that TryGetWorksheetDataRange finds. The other
' shared helpers read or set column width, hidden state, cell text and cell counts by 1-based
' index, and any user-facing notes go back through a ByRef string.
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.美化表格
    Friend NotInheritable Class BeautifyColumnWidthExcelHelper
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the selection's relative A1 address, or an empty string when there is no
        ''' application, when the selection is not a range (for example a shape), or when any
        ''' interop call throws.
        ''' </summary>
        Public Shared Function GetSelectionAddress(app As Application) As String
            If app Is Nothing Then
                Return ""
            End If

            Try
                Dim target = TryCast(DirectCast(app, _Application).Selection, Range)
                If target Is Nothing Then
                    Return ""
                End If
                Return SafeRangeAddress(target, False)
            Catch
                Return ""
            End Try
        End Function

		''' <summary>
		''' Returns True with a usable rectangular range, or False with targetRange set to Nothing.
		''' resolutionNote starts empty and collects user-facing notices whenever the selection was
		''' reshaped; when two adjustments happen, both notices are joined by a space.
		''' </summary>
		Public Shared Function TryResolveTargetRange(app As Application,
                                                     ByRef targetRange As Range,
													 ByRef resolutionNote As String) As Boolean
			targetRange = Nothing
			resolutionNote = ""

            If app Is Nothing Then
                Return False
            End If

            Dim selection As Range = Nothing

            Try
                selection = TryCast(DirectCast(app, _Application).Selection, Range)
            Catch
            End Try

            If selection Is Nothing Then
                Return False
            End If

            Dim targetSheet As Worksheet = Nothing
            Try
                targetSheet = selection.Worksheet
            Catch
            End Try
            If targetSheet Is Nothing Then
                Return False
            End If

            ' Defaults to one area so that, if reading Areas throws, the selection is used
            ' unchanged.
            Dim selectionAreaCount As Integer = 1
            Try
                selectionAreaCount = selection.Areas.Count
            Catch
            End Try

            ' Example: areas B2:C3 and E5 give the bounding rectangle B2:E5, which includes the
            ' unselected cells between them.
            If selectionAreaCount > 1 Then
                targetRange = BuildBoundingRange(targetSheet, selection)
                resolutionNote = "检测到多区域选择，已按选区包围矩形处理。"
            Else
                targetRange = selection
            End If

            If targetRange Is Nothing Then
                Return False
            End If

            ' Normalizing first means the whole-row and whole-column test below counts rows and
            ' columns of a plain rectangle.
            targetRange = NormalizeRange(targetSheet, targetRange)
            targetRange = LimitWholeRowOrColumnSelectionToUsedBounds(app, targetSheet, targetRange, resolutionNote)
            Return targetRange IsNot Nothing
        End Function

		''' <summary>
		''' Finds the last used row and the last used column independently, then returns A1 through
		''' the cell where they meet. Example: with data only in C10 and H2, the result is A1:H10.
		''' Returns False when the sheet has no data or the searches throw.
		''' </summary>
		Public Shared Function TryGetWorksheetDataRange(ws As Worksheet,
														ByRef dataRange As Range) As Boolean
			dataRange = Nothing

			If ws Is Nothing Then
				Return False
			End If

            Dim lastRow As Long = 0
            Dim lastColumn As Long = 0

            Try
                ' A backward search that starts after A1 wraps round to the sheet's last cell, so
                ' the first hit is the bottom-most cell (by rows) or the right-most cell (by
                ' columns) holding any formula or value.
                Dim searchStart = TryCast(DirectCast(ws, _Worksheet).Cells(1, 1), Range)

                Dim lastDataRow = DirectCast(ws, _Worksheet).Cells.Find(What:="*",
                                                                        After:=searchStart,
                                                                        LookIn:=XlFindLookIn.xlFormulas,
                                                                        LookAt:=XlLookAt.xlPart,
                                                                        SearchOrder:=XlSearchOrder.xlByRows,
                                                                        SearchDirection:=XlSearchDirection.xlPrevious)
                If lastDataRow IsNot Nothing Then
                    lastRow = lastDataRow.Row
                End If

                Dim lastDataColumn = DirectCast(ws, _Worksheet).Cells.Find(What:="*",
                                                                           After:=searchStart,
                                                                           LookIn:=XlFindLookIn.xlFormulas,
                                                                           LookAt:=XlLookAt.xlPart,
                                                                           SearchOrder:=XlSearchOrder.xlByColumns,
                                                                           SearchDirection:=XlSearchDirection.xlPrevious)
                If lastDataColumn IsNot Nothing Then
                    lastColumn = lastDataColumn.Column
                End If
            Catch
            End Try

            ' A value stays 0 when nothing was found or Find threw, and both cases are treated as
            ' "no data".
            If lastRow <= 0 OrElse lastColumn <= 0 Then
                Return False
            End If

            Try
                dataRange = DirectCast(ws, _Worksheet).Range(DirectCast(ws, _Worksheet).Cells(1, 1),
                                                             DirectCast(ws, _Worksheet).Cells(lastRow, lastColumn))
				Return dataRange IsNot Nothing
			Catch
				dataRange = Nothing
				Return False
			End Try
		End Function

        ''' <summary>
        ''' absoluteAddress switches the dollar signs on or off for rows and columns together.
        ''' </summary>
        Public Shared Function SafeRangeAddress(rng As Range, absoluteAddress As Boolean) As String
            If rng Is Nothing Then
                Return ""
            End If

            Try
                Return rng.Address(absoluteAddress, absoluteAddress, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
            Catch
                Return ""
            End Try
        End Function

        Public Shared Function GetCellText(ws As Worksheet, rowIndex As Integer, colIndex As Integer) As String
            If ws Is Nothing OrElse rowIndex <= 0 OrElse colIndex <= 0 Then
                Return ""
            End If

            Try
                Return GetCellText(TryCast(DirectCast(ws, _Worksheet).Cells(rowIndex, colIndex), Range))
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Value2 is preferred, so the raw value is returned (dates come back as serial numbers,
        ''' without number formatting). The displayed Text is used only when Value2 is Nothing. The
        ''' result is always trimmed and is never Nothing.
        ''' </summary>
        Public Shared Function GetCellText(cell As Range) As String
            If cell Is Nothing Then
                Return ""
            End If

            Try
                Dim valueResult As Object = Nothing
                Try
                    valueResult = cell.Value2
                Catch
                End Try

                If valueResult IsNot Nothing Then
                    ' Appending an empty string turns a Nothing result from Convert.ToString into
                    ' an empty string before Trim is called.
                    Return (Convert.ToString(valueResult) & "").Trim()
                End If

                Dim textResult = ""
                Try
                    textResult = CStr(cell.Text)
                Catch
                End Try
                Return (textResult & "").Trim()
            Catch
                Return ""
            End Try
        End Function

        Public Shared Function GetColumnWidth(ws As Worksheet, colIndex As Integer) As Double
            If ws Is Nothing OrElse colIndex <= 0 Then
                Return 0
            End If

            Try
                ' ColumnWidth is measured in character-width units, unlike GetRangeWidthPoints,
                ' which returns points. A result of 0 signals bad input or a failed call.
                Return CDbl(DirectCast(DirectCast(ws, _Worksheet).Columns(colIndex), Range).ColumnWidth)
            Catch
                Return 0
            End Try
        End Function

        Public Shared Sub SetColumnWidth(ws As Worksheet, colIndex As Integer, width As Double)
            If ws Is Nothing OrElse colIndex <= 0 Then
                Return
            End If

            Try
                ' Widths below 0.1 are raised to 0.1, so a zero or negative request makes the
                ' column very narrow but does not set it to width 0.
                DirectCast(DirectCast(ws, _Worksheet).Columns(colIndex), Range).ColumnWidth = Math.Max(0.1, width)
            Catch
            End Try
        End Sub

        Public Shared Function GetRangeWidthPoints(rng As Range) As Double
            If rng Is Nothing Then
                Return 0
            End If

            Try
                Return CDbl(rng.Width)
            Catch
                Return 0
            End Try
        End Function

        Public Shared Function IsColumnHidden(ws As Worksheet, colIndex As Integer) As Boolean
            If ws Is Nothing OrElse colIndex <= 0 Then
                Return False
            End If

            Try
                ' A Nothing result is treated as "not hidden".
                Dim value As Object = DirectCast(DirectCast(ws, _Worksheet).Columns(colIndex), Range).Hidden
                If value Is Nothing Then
                    Return False
                End If
                Return Convert.ToBoolean(value)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' CountLarge handles counts beyond the Integer range, such as whole-sheet ranges. If it
        ''' throws, Cells.Count is tried, and 0 is returned if that also fails.
        ''' </summary>
        Public Shared Function GetCellCount(rng As Range) As Double
            If rng Is Nothing Then
                Return 0
            End If

            Try
                Return CDbl(rng.CountLarge)
            Catch
                Try
                    Return rng.Cells.Count
                Catch
                    Return 0
                End Try
            End Try
        End Function

		''' <summary>
		''' Returns the overlap of the two ranges. It returns firstRange unchanged when secondRange
		''' or app is missing, when the ranges do not overlap, or when Intersect throws; only a
		''' missing firstRange gives Nothing.
		''' </summary>
		Private Shared Function IntersectRanges(app As Application, firstRange As Range, secondRange As Range) As Range
			If firstRange Is Nothing Then
				Return Nothing
			End If
			If secondRange Is Nothing Then
				Return firstRange
			End If
			If app Is Nothing Then
				Return firstRange
			End If

			Try
				Dim intersected = DirectCast(app, _Application).Intersect(firstRange, secondRange)
				If intersected IsNot Nothing Then
					Return intersected
				End If
			Catch
			End Try

			Return firstRange
		End Function

		''' <summary>
		''' Trims a selection only when it spans every row or every column of the sheet, keeping the
		''' part that lies inside the populated block. Example: selecting columns B:D on a sheet
		''' with data out to F100 gives B1:D100. If the sheet is empty or the selection misses the
		''' data, the original selection comes back and no notice is added.
		''' </summary>
		Private Shared Function LimitWholeRowOrColumnSelectionToUsedBounds(app As Application,
																		   ws As Worksheet,
																		   selectedRange As Range,
																		   ByRef resolutionNote As String) As Range
			If app Is Nothing OrElse ws Is Nothing OrElse selectedRange Is Nothing Then
				Return selectedRange
			End If

			Dim maxRows As Integer = 0
			Dim maxColumns As Integer = 0

			Try
				maxRows = DirectCast(ws, _Worksheet).Rows.Count
			Catch
				maxRows = 0
			End Try

			Try
				maxColumns = DirectCast(ws, _Worksheet).Columns.Count
			Catch
				maxColumns = 0
			End Try

			Dim isWholeRowSelection As Boolean = False
			Dim isWholeColumnSelection As Boolean = False

			Try
				' True when the selection covers every row of the sheet, as it does when whole
				' columns are selected; a failed count leaves it False.
				isWholeRowSelection = maxRows > 0 AndAlso selectedRange.Rows.Count >= maxRows
			Catch
			End Try

			Try
				isWholeColumnSelection = maxColumns > 0 AndAlso selectedRange.Columns.Count >= maxColumns
			Catch
			End Try

			If Not isWholeRowSelection AndAlso Not isWholeColumnSelection Then
				Return selectedRange
			End If

			Dim worksheetDataRange As Range = Nothing
			If Not TryGetWorksheetDataRange(ws, worksheetDataRange) OrElse worksheetDataRange Is Nothing Then
				Return selectedRange
			End If

			Dim limitedRange As Range = Nothing

			Try
				limitedRange = DirectCast(app, _Application).Intersect(selectedRange,
																	 worksheetDataRange)
			Catch
				limitedRange = Nothing
			End Try

			If limitedRange Is Nothing Then
				Return selectedRange
			End If

			If isWholeRowSelection OrElse isWholeColumnSelection Then
				Dim notice = "检测到整行或整列选区，已在用户选区内按有数据区域裁剪，避免扫描整张工作表。"
				' The notice is added only once, after any earlier note and separated from it by a
				' space.
				If String.IsNullOrWhiteSpace(resolutionNote) Then
					resolutionNote = notice
				ElseIf Not resolutionNote.Contains(notice) Then
					resolutionNote = resolutionNote & " " & notice
				End If
			End If

			Return NormalizeRange(ws, limitedRange)
		End Function

		''' <summary>
		''' Walks every area, keeping the smallest top-left row and column and the largest
		''' bottom-right row and column. Returns the original selection if the walk or building the
		''' range fails, and Nothing only when an argument is missing.
		''' </summary>
		Private Shared Function BuildBoundingRange(ws As Worksheet, selectedRange As Range) As Range
			If ws Is Nothing OrElse selectedRange Is Nothing Then
				Return Nothing
			End If

			Dim minRow As Integer = Integer.MaxValue
			Dim maxRow As Integer = 0
			Dim minColumn As Integer = Integer.MaxValue
			Dim maxColumn As Integer = 0

			Try
				For areaIndex = 1 To selectedRange.Areas.Count
					Dim area = selectedRange.Areas(areaIndex)
					minRow = Math.Min(minRow, area.Row)
					minColumn = Math.Min(minColumn, area.Column)
					maxRow = Math.Max(maxRow, area.Row + area.Rows.Count - 1)
					maxColumn = Math.Max(maxColumn, area.Column + area.Columns.Count - 1)
				Next
			Catch
				Return selectedRange
			End Try

			' The starting values survive only when there were no areas to walk.
			If minRow = Integer.MaxValue OrElse
			   minColumn = Integer.MaxValue OrElse
			   maxRow <= 0 OrElse
			   maxColumn <= 0 Then
				Return selectedRange
			End If

			Try
				Return DirectCast(ws, _Worksheet).Range(DirectCast(ws, _Worksheet).Cells(minRow, minColumn),
												DirectCast(ws, _Worksheet).Cells(maxRow, maxColumn))
			Catch
				Return selectedRange
			End Try
		End Function

		''' <summary>
		''' Rebuilds the range from its top-left cell and its row and column counts as a plain
		''' rectangle on ws. For a multi-area range these properties describe the first area. On
		''' failure the input is returned unchanged.
		''' </summary>
		Private Shared Function NormalizeRange(ws As Worksheet, rng As Range) As Range
			If ws Is Nothing OrElse rng Is Nothing Then
				Return Nothing
			End If

			Try
				Return DirectCast(ws, _Worksheet).Range(DirectCast(ws, _Worksheet).Cells(rng.Row, rng.Column),
												DirectCast(ws, _Worksheet).Cells(rng.Row + rng.Rows.Count - 1, rng.Column + rng.Columns.Count - 1))
			Catch
				Return rng
			End Try
		End Function
    End Class
End Namespace
