' Holds the state behind the standard print setup window: the options to apply, the target
' worksheet names and one preview row per name. StandardPrintSetupOptions carries shared settings
' plus per-sheet title-row overrides keyed without regard to case. StandardPrintSetupViewModel
' rebuilds PreviewItems whenever its sheets or options change. Reading settings from a worksheet,
' validating, building preview rows and applying are all delegated to StandardPrintSetupUseCase,
' with the view model passing its current state along. StandardPrintSetupResult carries the counts
' and messages an apply run returns.
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表导航.标准打印准备
    Public Class StandardPrintSetupOptions
        ''' <summary>
        ''' Title rows used for every sheet that has no non-empty entry in PrintTitleRowsOverrides.
        ''' </summary>
        Public Property PrintTitleRows As String = ""
        Public Property OrientationMode As StandardPrintOrientationMode = StandardPrintOrientationMode.Auto
        Public Property MarginMode As StandardPrintMarginMode = StandardPrintMarginMode.Normal
        ''' <summary>
        ''' PDF/打印时是否将所有列缩放到一页宽（FitToPagesWide=1）。默认开启。
        ''' </summary>
        Public Property FitToOnePageWide As Boolean = True
        Public Property EnablePageNumber As Boolean = False
        Public Property InvokeBeautifyColumnWidth As Boolean = False
        ''' <summary>
        ''' 可选的行高自适应设置
        ''' </summary>
        Public Property InvokeBeautifyRowHeight As Boolean = False
        ''' <summary>
        ''' SetOptions keeps this delta at no less than 1.0 and the start row at no less than 1.
        ''' </summary>
        Public Property BeautifyRowHeightDelta As Double = 20.0
        Public Property BeautifyRowHeightStartRow As Integer = 3
        ''' <summary>
        ''' 工作表名到固定打印标题行覆盖值的映射。
        ''' </summary>
        Public Property PrintTitleRowsOverrides As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Copies the overrides into the clone's own dictionary, so editing the clone's overrides
        ''' leaves this instance untouched. Nothing title rows and Nothing override values come back
        ''' as empty strings.
        ''' </summary>
        Public Function Clone() As StandardPrintSetupOptions
            Dim result As New StandardPrintSetupOptions With {
                .PrintTitleRows = If(PrintTitleRows, ""),
                .OrientationMode = OrientationMode,
                .MarginMode = MarginMode,
                .FitToOnePageWide = FitToOnePageWide,
                .EnablePageNumber = EnablePageNumber,
                .InvokeBeautifyColumnWidth = InvokeBeautifyColumnWidth,
                .InvokeBeautifyRowHeight = InvokeBeautifyRowHeight,
                .BeautifyRowHeightDelta = BeautifyRowHeightDelta,
                .BeautifyRowHeightStartRow = BeautifyRowHeightStartRow
            }
            If PrintTitleRowsOverrides IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In PrintTitleRowsOverrides
                    result.PrintTitleRowsOverrides(kvp.Key) = If(kvp.Value, "")
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns "" for a missing dictionary, a blank name or no entry. The name is trimmed and
        ''' matched ignoring case, so " SHEET1" finds an override stored for "Sheet1".
        ''' </summary>
        Public Function GetOverrideTitleRows(sheetName As String) As String
            If PrintTitleRowsOverrides Is Nothing Then Return ""
            Dim normalizedSheetName As String = If(sheetName, "").Trim()
            If normalizedSheetName.Length = 0 Then Return ""
            Dim value As String = ""
            If PrintTitleRowsOverrides.TryGetValue(normalizedSheetName, value) Then
                Return If(value, "")
            End If

            Return ""
        End Function

        ''' <summary>
        ''' An override wins only when it is non-empty. With shared "$1:$2" and an override "$1:$3"
        ''' for Sheet1, this gives "$1:$3" for Sheet1 and "$1:$2" for every other sheet.
        ''' </summary>
        Public Function GetEffectiveTitleRows(sheetName As String) As String
            Dim overrideRows As String = GetOverrideTitleRows(sheetName)
            If overrideRows.Length > 0 Then
                Return overrideRows
            End If

            Return If(PrintTitleRows, "")
        End Function

        ''' <summary>
        ''' A blank value removes the sheet's entry instead of storing "", so the dictionary holds
        ''' only real overrides. A blank sheet name changes nothing, though a missing dictionary is
        ''' still recreated first.
        ''' </summary>
        Public Sub SetOverrideTitleRows(sheetName As String, titleRows As String)
            If PrintTitleRowsOverrides Is Nothing Then
                PrintTitleRowsOverrides = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            End If

            Dim normalizedSheetName As String = If(sheetName, "").Trim()
            If normalizedSheetName.Length = 0 Then Return

            Dim normalizedValue As String = If(titleRows, "").Trim()
            If normalizedValue.Length = 0 Then
                If PrintTitleRowsOverrides.ContainsKey(normalizedSheetName) Then
                    PrintTitleRowsOverrides.Remove(normalizedSheetName)
                End If
            Else
                PrintTitleRowsOverrides(normalizedSheetName) = normalizedValue
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The full constructor turns every Nothing text into an empty string, while the parameterless
    ''' one leaves the text properties Nothing.
    ''' </summary>
    Public Class StandardPrintPreviewItem
        Public Property SheetName As String
        Public Property CurrentPrintArea As String
        Public Property CurrentTitleRows As String
        Public Property NewPrintArea As String
        Public Property NewTitleRows As String
        Public Property IsTitleRowsOverridden As Boolean
        Public Property PageSummary As String
        Public Property StatusText As String

        Public Sub New()
        End Sub

        Public Sub New(sheetName As String, currentPrintArea As String, currentTitleRows As String, newPrintArea As String, newTitleRows As String, isTitleRowsOverridden As Boolean, pageSummary As String, statusText As String)
            Me.SheetName = If(sheetName, "")
            Me.CurrentPrintArea = If(currentPrintArea, "")
            Me.CurrentTitleRows = If(currentTitleRows, "")
            Me.NewPrintArea = If(newPrintArea, "")
            Me.NewTitleRows = If(newTitleRows, "")
            Me.IsTitleRowsOverridden = isTitleRowsOverridden
            Me.PageSummary = If(pageSummary, "")
            Me.StatusText = If(statusText, "")
        End Sub
    End Class

    ''' <summary>
    ''' Returned by ExecuteApply. Messages cannot be replaced, but its list can be appended to.
    ''' </summary>
    Public Class StandardPrintSetupResult
        Public Property AppliedCount As Integer
        Public Property SkippedCount As Integer
        Public Property FailedCount As Integer
        Public Property CreatedPrintCopiesCount As Integer
        Public ReadOnly Property Messages As New List(Of String)()
    End Class

    Public Class StandardPrintSetupViewModel
        ''' <summary>
        ''' Kept for the life of the view model, and every workbook read below goes through it.
        ''' </summary>
        Private ReadOnly _excelApp As Microsoft.Office.Interop.Excel.Application
        ''' <summary>
        ''' Holds trimmed, non-blank, case-sensitively unique names. Only the constructor and
        ''' UpdateSelectedSheetNames change it.
        ''' </summary>
        Private ReadOnly _sheetNames As List(Of String)

        Public Property Options As StandardPrintSetupOptions
        ''' <summary>
        ''' Rebuilt in place by RefreshPreview, so a caller holding this list sees the new rows.
        ''' </summary>
        Public ReadOnly Property PreviewItems As List(Of StandardPrintPreviewItem)

        Public Sub New(app As Microsoft.Office.Interop.Excel.Application, sheetNames As IEnumerable(Of String))
            _excelApp = app
            _sheetNames = New List(Of String)()
            If sheetNames IsNot Nothing Then
                For Each sheetName As String In sheetNames
                    Dim normalizedName As String = If(sheetName, "").Trim()
                    If normalizedName.Length > 0 AndAlso Not _sheetNames.Contains(normalizedName) Then
                        _sheetNames.Add(normalizedName)
                    End If
                Next
            End If
            ' Placeholder options, which LoadOptionsFromActiveWorksheet replaces right after.
            Options = New StandardPrintSetupOptions()
            ' The read-only auto property is set through its backing field. It must be non-Nothing
            ' before the next call, because that call ends in RefreshPreview, which clears it and
            ' walks _sheetNames.
            _PreviewItems = New List(Of StandardPrintPreviewItem)()
            LoadOptionsFromActiveWorksheet()
        End Sub

        ''' <summary>
        ''' Returns a copy, so callers cannot change the target list behind the view model.
        ''' </summary>
        Public Function GetSelectedSheetNames() As List(Of String)
            Return New List(Of String)(_sheetNames)
        End Function

        ''' <summary>
        ''' Replaces the target list with the same trimming and de-duplication as the constructor,
        ''' then rebuilds the quick preview. Options stay as they are.
        ''' </summary>
        Public Sub UpdateSelectedSheetNames(sheetNames As IEnumerable(Of String))
            _sheetNames.Clear()
            If sheetNames IsNot Nothing Then
                For Each sheetName As String In sheetNames
                    Dim normalizedName As String = If(sheetName, "").Trim()
                    If normalizedName.Length > 0 AndAlso Not _sheetNames.Contains(normalizedName) Then
                        _sheetNames.Add(normalizedName)
                    End If
                Next
            End If
            RefreshPreview()
        End Sub

        ''' <summary>
        ''' Builds a fresh options object, so FitToOnePageWide, which has no parameter here, returns
        ''' to its default of True. The delta and start row are clamped: a delta of 0.5 becomes 1.0
        ''' and a start row of 0 becomes 1.
        ''' </summary>
        Public Sub SetOptions(printTitleRows As String, enablePageNumber As Boolean, invokeBeautifyColumnWidth As Boolean, Optional marginMode As StandardPrintMarginMode = StandardPrintMarginMode.Normal, Optional orientationMode As StandardPrintOrientationMode = StandardPrintOrientationMode.Auto, Optional invokeBeautifyRowHeight As Boolean = False, Optional rowHeightDelta As Double = 20.0, Optional rowHeightStartRow As Integer = 3)
            Dim nextOptions As New StandardPrintSetupOptions() With {
                .PrintTitleRows = If(printTitleRows, ""),
                .EnablePageNumber = enablePageNumber,
                .InvokeBeautifyColumnWidth = invokeBeautifyColumnWidth,
                .MarginMode = marginMode,
                .OrientationMode = orientationMode,
                .InvokeBeautifyRowHeight = invokeBeautifyRowHeight,
                .BeautifyRowHeightDelta = Math.Max(1.0, rowHeightDelta),
                .BeautifyRowHeightStartRow = Math.Max(1, rowHeightStartRow)
            }

            ' Per-sheet overrides survive a change of the shared settings. They are copied entry
            ' by entry rather than sharing the old dictionary.
            If Options IsNot Nothing AndAlso Options.PrintTitleRowsOverrides IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In Options.PrintTitleRowsOverrides
                    nextOptions.PrintTitleRowsOverrides(kvp.Key) = If(kvp.Value, "")
                Next
            End If

            Options = nextOptions
            RefreshPreview()
        End Sub

        ''' <summary>
        ''' An override equal to the shared title rows (trimmed, ignoring case) is stored as no
        ''' override. With shared "$1:$2", passing " $1:$2 " for Sheet1 removes its entry, so later
        ''' changes to the shared rows reach Sheet1 too.
        ''' </summary>
        Public Sub SetSheetTitleRowsOverride(sheetName As String, titleRows As String)
            If Options Is Nothing Then Options = New StandardPrintSetupOptions()
            Dim normalized As String = If(titleRows, "").Trim()
            If String.Equals(normalized, If(Options.PrintTitleRows, "").Trim(), StringComparison.OrdinalIgnoreCase) Then
                normalized = ""
            End If
            Options.SetOverrideTitleRows(sheetName, normalized)
            RefreshPreview()
        End Sub

        Public Function GetSheetTitleRowsOverride(sheetName As String) As String
            If Options Is Nothing Then Return ""
            Return Options.GetOverrideTitleRows(sheetName)
        End Function

        Public Function GetEffectiveSheetTitleRows(sheetName As String) As String
            If Options Is Nothing Then Return ""
            Return Options.GetEffectiveTitleRows(sheetName)
        End Function

        ''' <summary>
        ''' Falls back to default options when there is no application, when the active sheet is not
        ''' a worksheet or when reading it throws. In both branches the previous Options object,
        ''' overrides included, is replaced.
        ''' </summary>
        Public Sub LoadOptionsFromActiveWorksheet()
            Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            Try
                If _excelApp IsNot Nothing Then
                    worksheet = TryCast(_excelApp.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
                End If
            Catch
            End Try

            If worksheet IsNot Nothing Then
                Options = StandardPrintSetupUseCase.CreateOptionsFromWorksheet(worksheet)
            Else
                Options = New StandardPrintSetupOptions()
            End If
            RefreshPreview()
        End Sub

        ''' <summary>
        ''' validationMessage is ByRef so that the use case can hand text back alongside the Boolean
        ''' result.
        ''' </summary>
        Public Function ValidateOptions(ByRef validationMessage As String) As Boolean
            Return StandardPrintSetupUseCase.ValidateOptions(Options, validationMessage)
        End Function

        ''' <summary>
        ''' The default quick path builds rows from the names and options alone, without touching
        ''' the workbook. detailed = True looks up each sheet and passes it to the use case.
        ''' </summary>
        Public Sub RefreshPreview(Optional detailed As Boolean = False)
            PreviewItems.Clear()
            If Not detailed Then
                For Each sheetName As String In _sheetNames
                    PreviewItems.Add(StandardPrintSetupUseCase.BuildDeferredPreviewItem(sheetName, Options))
                Next
                Return
            End If

            Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Try
                If _excelApp IsNot Nothing Then
                    workbook = _excelApp.ActiveWorkbook
                End If
            Catch
            End Try

            ' Without a workbook the list stays empty, since it was already cleared above.
            If workbook Is Nothing Then Return

            For Each sheetName As String In _sheetNames
                Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
                Try
                    ' A lookup that throws for a missing name still adds a row, built with a
                    ' Nothing worksheet, so the preview keeps one row per target name.
                    worksheet = TryCast(workbook.Worksheets(sheetName), Microsoft.Office.Interop.Excel.Worksheet)
                Catch
                End Try

                PreviewItems.Add(StandardPrintSetupUseCase.BuildPreviewItem(worksheet, Options))
            Next
        End Sub

        ''' <summary>
        ''' Applies the current Options to the stored target list. progress is handed through
        ''' unchanged.
        ''' </summary>
        Public Function ExecuteApply(Optional progress As Action(Of String, Integer) = Nothing) As StandardPrintSetupResult
            Return StandardPrintSetupUseCase.ExecuteApply(_excelApp, _sheetNames, Options, progress)
        End Function

        ''' <summary>
        ''' Applies the current Options to a caller-chosen list, which is passed on as given,
        ''' without this class's trimming or de-duplication.
        ''' </summary>
        Public Function ExecuteApplyForSheets(sheetNames As IEnumerable(Of String), Optional progress As Action(Of String, Integer) = Nothing) As StandardPrintSetupResult
            Return StandardPrintSetupUseCase.ExecuteApply(_excelApp, sheetNames, Options, progress)
        End Function
    End Class
End Namespace
