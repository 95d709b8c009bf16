' Turns an Excel selection into an AlternateColumnInsertSelectionInfo snapshot that is read before
' columns are inserted. ReadSelectionInfo takes the range from the application and passes it to
' CreateSelectionInfo. CreateSelectionInfo fills in the sheet name, address, area count and column
' span, and calls NormalizeWholeRowSelection for single-area selections. Each Excel access is
' wrapped, so a failing call leaves a default or zero value instead of throwing.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.批量处理.批量隔列插列
Public NotInheritable Class AlternateColumnInsertExcelSelectionHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A selection that is not a Range arrives as Nothing. That case, and any exception here,
    ''' yields a default info with HasSelection False.
    ''' </summary>
    Public Shared Function ReadSelectionInfo(app As Application) As AlternateColumnInsertSelectionInfo
        If app Is Nothing Then Return New AlternateColumnInsertSelectionInfo()

        Try
            Return CreateSelectionInfo(TryCast(app.Selection, Range))
        Catch
            Return New AlternateColumnInsertSelectionInfo()
        End Try
    End Function

    Public Shared Function CreateSelectionInfo(rng As Range) As AlternateColumnInsertSelectionInfo
        Dim info As New AlternateColumnInsertSelectionInfo()
        If rng Is Nothing Then Return info

        info.HasSelection = True

        Try
            info.WorksheetName = If(rng.Worksheet Is Nothing, "", rng.Worksheet.Name)
        Catch
            info.WorksheetName = ""
        End Try

        Try
            ' The address is relative, without dollar signs, for example B2:D5. It gets a sheet
            ' prefix such as Sheet1!B2:D5 only when a name was read.
            Dim addressText As String = rng.Address(False, False, XlReferenceStyle.xlA1)
            If Not String.IsNullOrWhiteSpace(info.WorksheetName) Then
                info.SelectionAddress = info.WorksheetName & "!" & addressText
            Else
                info.SelectionAddress = addressText
            End If
        Catch
            info.SelectionAddress = "(无)"
        End Try

        Dim areaCount As Integer = 1
        Try
            areaCount = rng.Areas.Count
        Catch
            areaCount = 1
        End Try

        ' An unreadable area count falls back to 1, so such a selection is treated as continuous.
        info.IsContinuousSelection = areaCount <= 1
        If info.IsContinuousSelection Then
            Try
                info.StartColumnIndex = rng.Column
                info.SelectedColumnCount = rng.Columns.Count
                ' This must run before EndColumnIndex is computed, because it may replace the
                ' start column and count. For example, whole rows selected with UsedRange B1:F20
                ' give start 2, count 5 and end 6.
                NormalizeWholeRowSelection(rng, info)
                info.EndColumnIndex = info.StartColumnIndex + info.SelectedColumnCount - 1
            Catch
                info.StartColumnIndex = 0
                info.SelectedColumnCount = 0
                info.EndColumnIndex = 0
            End Try
        Else
            ' For several areas, each area's column count is added up, and the start and end
            ' columns stay 0.
            Dim totalColumnCount As Long = 0
            Try
                For Each area As Range In rng.Areas
                    totalColumnCount += area.Columns.Count
                Next
            Catch
                totalColumnCount = 0
            End Try
            info.SelectedColumnCount = totalColumnCount
        End If

        Return info
    End Function

    ''' <summary>
    ''' A selection spanning the sheet's full width, such as whole rows, is narrowed to the columns
    ''' of the sheet's UsedRange. The selection count is left unchanged if the sheet or UsedRange
    ''' cannot be read.
    ''' </summary>
    Private Shared Sub NormalizeWholeRowSelection(rng As Range, info As AlternateColumnInsertSelectionInfo)
        If rng Is Nothing OrElse info Is Nothing Then Return

        Dim ws As Worksheet = Nothing
        Try
            ws = rng.Worksheet
        Catch
            ws = Nothing
        End Try
        If ws Is Nothing Then Return

        Dim maxColumnCount As Long = 16384
        Try
            maxColumnCount = ws.Columns.Count
        Catch
        End Try

        ' Returns unless the selection covers at least as many columns as the sheet has. When the
        ' sheet's column count cannot be read, 16384 is used.
        If info.SelectedColumnCount < maxColumnCount Then Return

        Dim usedRange As Range = Nothing
        Try
            usedRange = ws.UsedRange
        Catch
            usedRange = Nothing
        End Try
        If usedRange Is Nothing Then Return

        ' If reading UsedRange fails partway, any value already written stays.
        Try
            info.StartColumnIndex = usedRange.Column
            info.SelectedColumnCount = usedRange.Columns.Count
        Catch
        End Try
    End Sub

End Class
End Namespace
