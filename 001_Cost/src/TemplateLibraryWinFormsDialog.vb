' A modeless dialog that lists library templates as rows, each with a check box for export, a name
' button that loads the template into the active workbook, and a delete button. Storage work is
' delegated to TemplateLibraryService. After an import, a delete or a refresh, RefreshTemplateList
' rebuilds every row from the service's current list. The check-box-to-item dictionary is rebuilt
' together with the rows, so export only sees rows that are on screen. Row widths follow the list
' panel's client width through ResizeTemplateRows.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class TemplateLibraryWinFormsDialog

    ''' <summary>
    ''' The Excel application handed to the service when loading or importing templates.
    ''' </summary>
    Private ReadOnly _excelApp As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' One entry per visible row, filled by CreateTemplateRow and cleared by RefreshTemplateList.
    ''' ExportSelected_Click reads it to find the checked items.
    ''' </summary>
    Private ReadOnly _templateItemsByCheckBox As New Dictionary(Of CheckBox, TemplateLibrary.TemplateLibraryItem)()

    Public Sub New(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        ' The controls must exist before RefreshTemplateList runs, because it fills the list panel
        ' and writes to the status label.
        InitializeUI()
        RefreshTemplateList()
    End Sub

    Public Sub BringToFrontAsTopMost()
        ' A minimized window is restored first; otherwise bringing it to the front would show
        ' nothing.
        If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
        ' TopMost is switched on and then off again, so the window jumps above other windows once
        ' without staying pinned there.
        Me.TopMost = True
        Me.BringToFront()
        Me.Activate()
        Me.TopMost = False
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, T(27169, 26495, 24211), New Size(820, 560), New Size(760, 470), New Size(820, 560), False, True)
        Me.MinimizeBox = True
        Me.Padding = New Padding(12)

        ' Three rows: a fixed 34 px hint line, a list area that takes the remaining height, and a
        ' fixed 72 px footer.
        Dim shell As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.White,
            .Padding = New Padding(12, 12, 14, 12)
        }
        shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        shell.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        Me.Controls.Add(shell)

        shell.Controls.Add(New Label() With {.Dock = DockStyle.Fill, .Text = T(28857, 20987, 27169, 26495, 21517, 31216, 25110, 21152, 36733, 25353, 38062, 65292, 23558, 27169, 26495, 24037, 20316, 34920, 21152, 36733, 21040, 24403, 21069, 24037, 20316, 31807, 12290), .ForeColor = Color.FromArgb(96, 96, 96), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}, 0, 0)

        Dim listSection = WinFormsDialogHelper.CreateFeatureSectionPanel(T(27169, 26495, 21015, 34920), New Padding(10, 30, 10, 10), New Padding(0, 0, 0, 2))
        listSection.Dock = DockStyle.Fill
        shell.Controls.Add(listSection, 0, 1)

        _templatesPanel = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .BackColor = Color.White
        }
        ' Whenever the panel's client width changes, for example when the window is resized, every
        ' row is stretched to match it.
        AddHandler _templatesPanel.ClientSizeChanged, Sub(sender, e) ResizeTemplateRows()
        listSection.Controls.Add(_templatesPanel)

        _emptyLabel = New Label() With {.Dock = DockStyle.Fill, .Text = T(26242, 26080, 27169, 26495, 65292, 35831, 28857, 20987, 23548, 20837, 27169, 26495, 28155, 21152, 27169, 26495, 25991, 20214, 12290), .ForeColor = Color.FromArgb(120, 120, 120), .TextAlign = ContentAlignment.MiddleCenter, .Visible = False}
        listSection.Controls.Add(_emptyLabel)
        ' The empty-state label and the list panel both fill the section. Moving the label to the
        ' front keeps it on top, and RefreshTemplateList decides which of the two is visible.
        _emptyLabel.BringToFront()

        _statusLabel = New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(96, 96, 96), .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}

        Dim importButton = WinFormsDialogHelper.CreateFeatureButton(T(23548, 20837, 27169, 26495), True)
        importButton.Size = New Size(86, 30)
        AddHandler importButton.Click, AddressOf ImportTemplates_Click

        Dim exportButton = WinFormsDialogHelper.CreateFeatureButton(T(23548, 20986, 36873, 20013), False)
        exportButton.Size = New Size(86, 30)
        AddHandler exportButton.Click, AddressOf ExportSelected_Click

        Dim refreshButton = WinFormsDialogHelper.CreateFeatureButton(T(21047, 26032), False)
        refreshButton.Size = New Size(70, 30)
        AddHandler refreshButton.Click, AddressOf Refresh_Click

        Dim closeButton = WinFormsDialogHelper.CreateFeatureButton(T(20851, 38381), False)
        closeButton.Size = New Size(70, 30)
        AddHandler closeButton.Click, Sub(sender, e) Me.Close()

        Dim footerPanel = WinFormsDialogHelper.CreateFeatureFooterPanel(_statusLabel, New Control() {closeButton, refreshButton, exportButton, importButton}, 390)
        footerPanel.Margin = New Padding(0, 8, 0, 0)
        shell.Controls.Add(footerPanel, 0, 2)
    End Sub

    Private Sub RefreshTemplateList()
        ' The map is cleared first so that check boxes from discarded rows can no longer add items
        ' to an export.
        _templateItemsByCheckBox.Clear()
        _templatesPanel.SuspendLayout()

        Try
            ' The rows are copied into an array before Clear, because Clear only detaches controls
            ' and does not dispose them.
            Dim oldRows(_templatesPanel.Controls.Count - 1) As Control
            _templatesPanel.Controls.CopyTo(oldRows, 0)
            _templatesPanel.Controls.Clear()
            ' Old rows are disposed after the current event finishes, because a delete button in
            ' one of them may still be raising its Click.
            If oldRows.Length > 0 Then
                ' BeginInvoke needs a window handle. Before the handle exists, no row can be
                ' raising an event, so the rows are disposed at once.
                If Me.IsHandleCreated Then
                    Me.BeginInvoke(New Action(Sub() DisposeControls(oldRows)))
                Else
                    DisposeControls(oldRows)
                End If
            End If

            Dim templates = TemplateLibrary.TemplateLibraryService.GetTemplates()
            For Each item In templates
                _templatesPanel.Controls.Add(CreateTemplateRow(item))
            Next

            ' With zero templates, only the empty-state label shows; otherwise only the list
            ' shows.
            _emptyLabel.Visible = templates.Count = 0
            _templatesPanel.Visible = templates.Count > 0
            _statusLabel.Text = T(20849) & " " & templates.Count.ToString() & " " & T(20010, 27169, 26495, 12290)
            ResizeTemplateRows()
        Finally
            ' Passing True performs the layout that was deferred since SuspendLayout, in one pass.
            _templatesPanel.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row: the check box, the name button and the delete button sit on the 34 px top
    ''' line, and the detail label sits under the name in the 22 px line. The row is 58 px tall,
    ''' with 30 px for the check box column, a stretching name column and 82 px for the delete
    ''' column.
    ''' </summary>
    Private Function CreateTemplateRow(item As TemplateLibrary.TemplateLibraryItem) As Control
        Dim row As New TableLayoutPanel() With {
            .ColumnCount = 3,
            .RowCount = 2,
            .Width = GetTemplateRowWidth(),
            .Height = 58,
            .Margin = New Padding(0, 0, 0, 6),
            .BackColor = Color.White
        }
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82))
        row.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        row.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))

        Dim check As New CheckBox() With {
            .Dock = DockStyle.Fill,
            .Text = "",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Margin = New Padding(0)
        }
        _templateItemsByCheckBox(check) = item
        row.Controls.Add(check, 0, 0)

        Dim nameButton = WinFormsDialogHelper.CreateFeatureButton(item.Name, False)
        nameButton.Dock = DockStyle.Fill
        nameButton.TextAlign = ContentAlignment.MiddleLeft
        nameButton.AutoEllipsis = True
        nameButton.Margin = New Padding(0, 2, 8, 2)
        ' Both buttons carry the item in Tag, so the shared click handlers can tell which template
        ' was clicked.
        nameButton.Tag = item
        AddHandler nameButton.Click, AddressOf TemplateName_Click
        row.Controls.Add(nameButton, 1, 0)

        Dim deleteButton = WinFormsDialogHelper.CreateFeatureButton(T(21024, 38500), False)
        deleteButton.Dock = DockStyle.Fill
        deleteButton.Margin = New Padding(0, 2, 0, 2)
        deleteButton.Tag = item
        AddHandler deleteButton.Click, AddressOf DeleteTemplate_Click
        row.Controls.Add(deleteButton, 2, 0)

        Dim detailText As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = BuildTemplateDetailText(item),
            .ForeColor = Color.FromArgb(120, 120, 120),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Margin = New Padding(0, 0, 8, 0)
        }
        row.Controls.Add(detailText, 1, 1)

        Return row
    End Function

    ''' <summary>
    ''' Before the panel exists, a fixed 480 is returned. Otherwise the width leaves room for a
    ''' vertical scroll bar plus 8 px, so no horizontal scroll bar appears, and never drops below
    ''' 420. Example: a client width of 600 with a 17 px scroll bar gives 575; a client width of 400
    ''' gives 375, which is raised to 420.
    ''' </summary>
    Private Function GetTemplateRowWidth() As Integer
        If _templatesPanel Is Nothing Then Return 480
        Return Math.Max(420, _templatesPanel.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 8)
    End Function

    Private Sub ResizeTemplateRows()
        If _templatesPanel Is Nothing Then Return
        Dim rowWidth = GetTemplateRowWidth()
        For Each control As Control In _templatesPanel.Controls
            control.Width = rowWidth
        Next
    End Sub

    ''' <summary>
    ''' With no sheet count, a note says the sheets will be recognised when the template loads. With
    ''' a count but no names, only the count is shown. Otherwise the count is followed by at most
    ''' three names, plus " ..." if there are more. Example: five names produce the first three
    ''' followed by " ...".
    ''' </summary>
    Private Function BuildTemplateDetailText(item As TemplateLibrary.TemplateLibraryItem) As String
        If item Is Nothing OrElse item.SheetCount <= 0 Then
            Return "工作表信息将在加载时自动识别"
        End If

        Dim sheetNames = If(item.SheetNames, New List(Of String)())
        If sheetNames.Count = 0 Then
            Return "包含 " & item.SheetCount.ToString() & " 张工作表"
        End If

        Dim displayNames As New List(Of String)()
        For i = 0 To Math.Min(sheetNames.Count, 3) - 1
            displayNames.Add(sheetNames(i))
        Next

        Dim suffix = If(sheetNames.Count > displayNames.Count, " ...", "")
        Return "包含 " & item.SheetCount.ToString() & " 张工作表：" & String.Join("、", displayNames.ToArray()) & suffix
    End Function

    ''' <summary>
    ''' Loads the clicked template with a progress window owned by this form. The form is disabled
    ''' during the load so it cannot be clicked again. Any error is kept and shown only after the
    ''' form is re-enabled and the progress window is gone.
    ''' </summary>
    Private Sub TemplateName_Click(sender As Object, e As EventArgs)
        Dim control = TryCast(sender, Control)
        Dim item = TryCast(If(control Is Nothing, Nothing, control.Tag), TemplateLibrary.TemplateLibraryItem)
        If item Is Nothing Then Return

        ' The earlier Enabled state is restored afterwards, not forced to True.
        Dim wasEnabled = Me.Enabled
        Dim progressDialog As FeatureProgressDialog = Nothing
        Dim loadError As Exception = Nothing
        Try
            progressDialog = New FeatureProgressDialog("加载模板")
            progressDialog.Show(Me)
            progressDialog.UpdateStatus("正在准备加载模板...", 3)
            Me.Enabled = False
            progressDialog.BringToFront()
            Dim loadResult = TemplateLibrary.TemplateLibraryService.LoadTemplateIntoActiveWorkbook(_excelApp, item.FilePath,
                Sub(statusText As String, percent As Integer)
                    If progressDialog IsNot Nothing Then progressDialog.UpdateStatus(statusText, percent)
                End Sub)
            ' Math.Max keeps a negative count from the service from appearing in the status text.
            _statusLabel.Text = T(24050, 21152, 36733, 27169, 26495, 65306) & item.Name & "（" & Math.Max(0, loadResult.LoadedWorksheetCount).ToString() & " 张工作表）"
        Catch ex As Exception
            loadError = ex
        Finally
            Me.Enabled = wasEnabled
            If progressDialog IsNot Nothing Then
                ' A failure while closing is ignored, so Dispose still runs.
                Try
                    progressDialog.Close()
                Catch
                End Try
                progressDialog.Dispose()
            End If
            Me.BringToFront()
        End Try

        If loadError IsNot Nothing Then
            MessageBox.Show(Me, T(21152, 36733, 27169, 26495, 22833, 36133, 65306) & loadError.Message, T(27169, 26495, 24211), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub DeleteTemplate_Click(sender As Object, e As EventArgs)
        Dim control = TryCast(sender, Control)
        Dim item = TryCast(If(control Is Nothing, Nothing, control.Tag), TemplateLibrary.TemplateLibraryItem)
        If item Is Nothing Then Return

        Dim confirmText = T(30830, 23450, 21024, 38500, 27169, 26495, 65306) & item.Name & "?"
        ' Anything other than Yes cancels the delete.
        If MessageBox.Show(Me, confirmText, T(27169, 26495, 24211), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Try
            TemplateLibrary.TemplateLibraryService.DeleteTemplate(item)
            ' This rebuild also replaces the row whose delete button is still raising this Click.
            ' That row survives because its disposal is posted for later.
            RefreshTemplateList()
            ' The local item is still valid after the rebuild, so its name can be shown.
            _statusLabel.Text = T(24050, 21024, 38500, 27169, 26495, 65306) & item.Name
        Catch ex As Exception
            MessageBox.Show(Me, T(21024, 38500, 27169, 26495, 22833, 36133, 65306) & ex.Message, T(27169, 26495, 24211), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ImportTemplates_Click(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog()
            dialog.Title = T(23548, 20837, 27169, 26495)
            dialog.Filter = "Excel " & T(25991, 20214) & "|*.xls;*.xlsx;*.xlsm;*.xlsb;*.xlt;*.xltx;*.xltm;*.xlw;*.csv"
            ' Several files can be picked at once; the status shows the count the service returns.
            dialog.Multiselect = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Dim importedCount = TemplateLibrary.TemplateLibraryService.ImportTemplates(_excelApp, dialog.FileNames)
                RefreshTemplateList()
                _statusLabel.Text = T(24050, 23548, 20837) & " " & importedCount.ToString() & " " & T(20010, 27169, 26495, 12290)
            Catch ex As Exception
                MessageBox.Show(Me, T(23548, 20837, 27169, 26495, 22833, 36133, 65306) & ex.Message, T(27169, 26495, 24211), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub ExportSelected_Click(sender As Object, e As EventArgs)
        Dim selectedTemplates As New List(Of TemplateLibrary.TemplateLibraryItem)()
        For Each pair In _templateItemsByCheckBox
            If pair.Key.Checked Then selectedTemplates.Add(pair.Value)
        Next

        ' If nothing is checked, an information message is shown and no folder is asked for.
        If selectedTemplates.Count = 0 Then
            MessageBox.Show(Me, T(35831, 20808, 21246, 36873, 35201, 23548, 20986, 30340, 27169, 26495, 12290), T(27169, 26495, 24211), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using dialog As New FolderBrowserDialog()
            dialog.Description = T(36873, 25321, 27169, 26495, 23548, 20986, 25991, 20214, 22841)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                Dim exportedCount = TemplateLibrary.TemplateLibraryService.ExportTemplates(selectedTemplates, dialog.SelectedPath)
                _statusLabel.Text = T(24050, 23548, 20986) & " " & exportedCount.ToString() & " " & T(20010, 27169, 26495, 12290)
            Catch ex As Exception
                MessageBox.Show(Me, T(23548, 20986, 27169, 26495, 22833, 36133, 65306) & ex.Message, T(27169, 26495, 24211), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub Refresh_Click(sender As Object, e As EventArgs)
        RefreshTemplateList()
    End Sub

    ''' <summary>
    ''' Disposing a row also disposes the controls it contains.
    ''' </summary>
    Private Shared Sub DisposeControls(controls As Control())
        For Each c As Control In controls
            c.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Works the same way as the module's code-to-text helper: one ChrW character per code.
    ''' </summary>
    Private Shared Function T(ParamArray codes As Integer()) As String
        Dim chars(codes.Length - 1) As Char
        For i = 0 To codes.Length - 1
            chars(i) = ChrW(codes(i))
        Next
        Return New String(chars)
    End Function

End Class
