' Lets the user pick which worksheets take part in one-click quantity extraction. The constructor
' lists the given sheets, checks the active one, or the first sheet if the active one is not in
' the list. ConfirmSelection copies the checked sheets into SelectedWorksheets in list order and
' closes with OK only when at least one is chosen. Because a non-empty result always closes the
' form, SelectedWorksheets is empty after a cancel.
Imports WinForms = System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Friend Class OneClickQuantityWorksheetSelectDialog
    Inherits Form

    Private ReadOnly _worksheets As List(Of Excel.Worksheet)
    Private ReadOnly _checkedList As CheckedListBox

    Friend Property SelectedWorksheets As List(Of Excel.Worksheet)

    Friend Sub New(ByVal worksheets As List(Of Excel.Worksheet), ByVal activeWorksheet As Excel.Worksheet)
        ' A Nothing list is replaced by an empty one, which gives an empty dialog that cannot be
        ' confirmed.
        _worksheets = If(worksheets, New List(Of Excel.Worksheet)())
        SelectedWorksheets = New List(Of Excel.Worksheet)()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "选择提量工作表", New Size(560, 520), New Size(460, 420), Nothing, True, True)
        MinimizeBox = True

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(16, 14, 16, 14),
            .BackColor = Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        Controls.Add(root)

        root.Controls.Add(New Label() With {
            .Text = "请选择需要参与一键提量的工作表",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }, 0, 0)

        _checkedList = New CheckedListBox() With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(33, 33, 33)
        }
        For Each worksheet As Excel.Worksheet In _worksheets
            Dim index As Integer = _checkedList.Items.Add(New WorksheetItem(worksheet), False)
            ' Matching uses reference identity of the passed objects rather than sheet names.
            If activeWorksheet IsNot Nothing AndAlso Object.ReferenceEquals(worksheet, activeWorksheet) Then
                _checkedList.SetItemChecked(index, True)
            End If
        Next
        ' Falls back to checking the first sheet so the dialog never opens with nothing checked
        ' when sheets exist.
        If _checkedList.CheckedItems.Count = 0 AndAlso _checkedList.Items.Count > 0 Then
            _checkedList.SetItemChecked(0, True)
        End If
        root.Controls.Add(_checkedList, 0, 1)

        Dim footer As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .BackColor = Color.White,
            .Padding = Padding.Empty
        }
        Dim okButton As Button = CreateFooterButton("确定", True)
        Dim cancelButton As Button = CreateFooterButton("取消", False)
        Dim selectAllButton As Button = CreateFooterButton("全选", False)
        Dim clearButton As Button = CreateFooterButton("清空", False)
        AddHandler okButton.Click, AddressOf ConfirmSelection
        ' Only sets DialogResult, which closes the modal form; SelectedWorksheets is left as it
        ' was.
        AddHandler cancelButton.Click, Sub() DialogResult = WinForms.DialogResult.Cancel
        AddHandler selectAllButton.Click, Sub()
                                              For i As Integer = 0 To _checkedList.Items.Count - 1
                                                  _checkedList.SetItemChecked(i, True)
                                              Next
                                          End Sub
        AddHandler clearButton.Click, Sub()
                                          For i As Integer = 0 To _checkedList.Items.Count - 1
                                              _checkedList.SetItemChecked(i, False)
                                          Next
                                      End Sub
        footer.Controls.Add(okButton)
        footer.Controls.Add(cancelButton)
        footer.Controls.Add(selectAllButton)
        footer.Controls.Add(clearButton)
        root.Controls.Add(footer, 0, 2)
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Private Shared Function CreateFooterButton(ByVal text As String, ByVal isPrimary As Boolean) As Button
        Dim button = WinFormsDialogHelper.CreateFeatureButton(text, isPrimary)
        button.Size = New Size(88, 28)
        button.Margin = New Padding(8, 5, 0, 0)
        Return button
    End Function

    Private Sub ConfirmSelection(ByVal sender As Object, ByVal e As EventArgs)
        ' Rebuilt on every click, so an earlier rejected attempt leaves nothing behind.
        SelectedWorksheets = New List(Of Excel.Worksheet)()
        For Each item As WorksheetItem In _checkedList.CheckedItems
            If item.Worksheet IsNot Nothing Then SelectedWorksheets.Add(item.Worksheet)
        Next
        If SelectedWorksheets.Count = 0 Then
            MessageBox.Show(Me, "请至少选择一个工作表。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        DialogResult = WinForms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Holds one worksheet for the checked list, which shows it through ToString.
    ''' </summary>
    Private NotInheritable Class WorksheetItem
        Friend ReadOnly Property Worksheet As Excel.Worksheet

        Friend Sub New(ByVal ws As Excel.Worksheet)
            Worksheet = ws
        End Sub

        Public Overrides Function ToString() As String
            ' Reading Name goes through the Excel object; any failure shows a placeholder instead
            ' of breaking the list display.
            Try
                Return Worksheet.Name
            Catch
                Return "(未知工作表)"
            End Try
        End Function
    End Class
End Class
