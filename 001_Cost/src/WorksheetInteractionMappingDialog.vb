' Lets the user edit a list of source-to-target column mappings in a grid with an enabled flag, a
' source column and a target column. The constructor builds the layout, then fills the grid from
' the mappings passed in, leaving one blank row when there are none. OK rebuilds ResultMappings
' from the grid, reducing each column entry to its uppercase A–Z letters and dropping rows where
' both sides end up empty, then closes with OK. Cancel closes without touching ResultMappings.
Imports Cost.工作表工具

Public Class WorksheetInteractionMappingDialog
    Inherits Form

    Private _grid As DataGridView
    Private _btnAdd As Button
    Private _btnRemove As Button

    ''' <summary>
    ''' Assigned only in Ok_Click, so after Cancel it keeps whatever value it had before the dialog
    ''' was shown, Nothing by default.
    ''' </summary>
    Public Property ResultMappings As List(Of 工作表工具.跨工作簿交互.ColumnMappingRow)

    ''' <summary>
    ''' currentMappings may be Nothing, in which case the grid starts with a single enabled blank
    ''' row.
    ''' </summary>
    Public Sub New(Optional currentMappings As List(Of 工作表工具.跨工作簿交互.ColumnMappingRow) = Nothing)
        InitializeUI()
        LoadMappings(currentMappings)
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "列映射设置", New Size(560, 460), New Size(460, 360), Nothing, True, True)
        Me.ShowInTaskbar = False

        Dim mainPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(14),
            .BackColor = Color.White
        }
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        Me.Controls.Add(mainPanel)

        Dim hint As New Label With {
            .Text = "源工作簿列 -> 目标工作簿列",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .Font = New Font("Microsoft YaHei UI", 10.0F, FontStyle.Bold)
        }
        mainPanel.Controls.Add(hint, 0, 0)

        Dim toolbar As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True
        }
        _btnAdd = WinFormsDialogHelper.CreateSystemButton("添加映射", 88, 28)
        _btnRemove = WinFormsDialogHelper.CreateSystemButton("删除选中", 88, 28)
        ' New rows start enabled with blank columns, the same placeholder row that LoadMappings
        ' and RemoveSelectedRows add.
        AddHandler _btnAdd.Click, Sub() AddMappingRow(True, "", "")
        AddHandler _btnRemove.Click, AddressOf RemoveSelectedRows
        toolbar.Controls.Add(_btnAdd)
        toolbar.Controls.Add(_btnRemove)
        mainPanel.Controls.Add(toolbar, 0, 1)

        _grid = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = True,
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = True,
            .RowHeadersVisible = False
        }
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(_grid)
        ' Ok_Click reads cells by these column names. The column order must match the argument
        ' order of the Rows.Add call in AddMappingRow.
        _grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Enabled", .HeaderText = "启用", .Width = 58})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "SourceColumn", .HeaderText = "源列", .FillWeight = 100})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "TargetColumn", .HeaderText = "目标列", .FillWeight = 100})
        _grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        mainPanel.Controls.Add(_grid, 0, 2)

        Dim buttons As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = True,
            .Padding = Padding.Empty
        }
        Dim btnOk = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        Dim btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        btnOk.Margin = New Padding(8, 5, 0, 0)
        btnCancel.Margin = New Padding(8, 5, 0, 0)
        AddHandler btnOk.Click, AddressOf Ok_Click
        ' Setting DialogResult closes a modally shown form without running Ok_Click, so
        ' ResultMappings is left unchanged.
        AddHandler btnCancel.Click, Sub()
                                        Me.DialogResult = DialogResult.Cancel
                                    End Sub
        buttons.Controls.Add(btnOk)
        buttons.Controls.Add(btnCancel)
        mainPanel.Controls.Add(buttons, 0, 3)
    End Sub

    Private Sub LoadMappings(currentMappings As List(Of 工作表工具.跨工作簿交互.ColumnMappingRow))
        _grid.Rows.Clear()
        If currentMappings IsNot Nothing Then
            For Each item In currentMappings
                AddMappingRow(item.Enabled, item.SourceColumn, item.TargetColumn)
            Next
        End If

        If _grid.Rows.Count = 0 Then
            AddMappingRow(True, "", "")
        End If
    End Sub

    Private Sub AddMappingRow(enabled As Boolean, sourceColumn As String, targetColumn As String)
        _grid.Rows.Add(enabled, sourceColumn, targetColumn)
    End Sub

    Private Sub RemoveSelectedRows(sender As Object, e As EventArgs)
        ' Copies the selection into a list first, so that removing rows does not change the
        ' SelectedRows collection while it is being enumerated.
        For Each row As DataGridViewRow In New List(Of DataGridViewRow)(_grid.SelectedRows.Cast(Of DataGridViewRow))
            If Not row.IsNewRow Then _grid.Rows.Remove(row)
        Next

        ' Keeps at least one editable row, even after every row has been deleted.
        If _grid.Rows.Count = 0 Then
            AddMappingRow(True, "", "")
        End If
    End Sub

    Private Sub Ok_Click(sender As Object, e As EventArgs)
        Dim result As New List(Of 工作表工具.跨工作簿交互.ColumnMappingRow)
        For Each row As DataGridViewRow In _grid.Rows
            If row.IsNewRow Then Continue For
            Dim sourceColumn = NormalizeColumn(Convert.ToString(row.Cells("SourceColumn").Value))
            Dim targetColumn = NormalizeColumn(Convert.ToString(row.Cells("TargetColumn").Value))
            ' A row with only one side filled is still kept, for example source "B" with a blank
            ' target.
            If sourceColumn.Length = 0 AndAlso targetColumn.Length = 0 Then Continue For
            ' An unset checkbox value counts as enabled.
            result.Add(New 工作表工具.跨工作簿交互.ColumnMappingRow() With {
                .Enabled = Convert.ToBoolean(If(row.Cells("Enabled").Value, True)),
                .SourceColumn = sourceColumn,
                .TargetColumn = targetColumn
            })
        Next

        ResultMappings = result
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Uppercases the text and keeps only the letters A–Z, so " b-12 " gives "B" and "aa3" gives
    ''' "AA". Input with no letters, such as "12" or Nothing, yields an empty string.
    ''' </summary>
    Private Shared Function NormalizeColumn(value As String) As String
        Dim text = (If(value, "")).Trim().ToUpperInvariant()
        Dim letters As New List(Of Char)()
        For Each ch In text
            If ch >= "A"c AndAlso ch <= "Z"c Then letters.Add(ch)
        Next
        Return New String(letters.ToArray())
    End Function
End Class
