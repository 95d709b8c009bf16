' Builds a fixed-size modal prompt asking whether a running spreadsheet should be saved or
' discarded before work continues. The constructor lays out a heading, a message, a warning strip
' and two PortalButtons in a four-row table. Each button stores its choice in _selection, sets
' DialogResult.OK and closes the form. Callers read Selection after the dialog closes; closing it
' any other way leaves the default, Cancel.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms

Namespace Cost
''' <summary>
''' Explicit values 0, 1 and 2; Cancel is the value kept when no button is clicked.
''' </summary>
Friend Enum SpreadsheetCloseChoice
    Cancel = 0
    Save = 1
    Discard = 2
End Enum

Partial Friend NotInheritable Class SpreadsheetRunningDialog

    Private _selection As SpreadsheetCloseChoice = SpreadsheetCloseChoice.Cancel

    Public Sub New()
        Me.Text = "关闭正在运行的表格"
        ' Receives its own icon clone from PortalTheme.
        Me.Icon = PortalTheme.CreateApplicationIcon()
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(560, 260)
        Me.BackColor = PortalTheme.PageBackground
        Me.Font = New Font("Microsoft YaHei UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)
        Me.AutoScaleMode = AutoScaleMode.Dpi

        Dim rootLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(32, 26, 32, 24),
            .BackColor = PortalTheme.PageBackground
        }
        ' Before DPI scaling, 260 pixels of client height minus 50 of vertical padding leaves 210;
        ' the fixed rows take 48 + 54 + 58 = 160, so the percent row holding the message gets the
        ' remaining 50.
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0!))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0!))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0!))

        Dim heading As New Label() With {
            .Name = "DialogHeading",
            .Text = "检测到表格正在运行",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 15.0!, FontStyle.Bold, GraphicsUnit.Point)
        }
        Dim message As New Label() With {
            .Name = "DialogMessage",
            .Text = "继续操作前需要关闭正在运行的表格。选择「请保存」后，请在表格窗口完成保存并关闭。",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .AutoEllipsis = True,
            .Font = New Font("Microsoft YaHei UI", 8.8!, FontStyle.Regular, GraphicsUnit.Point)
        }
        Dim warningSurface As New PortalSurface() With {
            .Name = "WarningSurface",
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(255, 250, 244),
            .Padding = New Padding(16, 0, 16, 0),
            .Margin = New Padding(0, 5, 0, 5)
        }
        Dim discardWarning As New Label() With {
            .Name = "DiscardWarning",
            .Text = "选择「不保存」将直接关闭表格，尚未保存的内容会丢失。",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.WarningColor,
            .Font = New Font("Microsoft YaHei UI", 8.5!, FontStyle.Bold, GraphicsUnit.Point)
        }
        warningSurface.Controls.Add(discardWarning)
        ' Right-to-left flow puts the first button added, Save, at the far right, with Discard to
        ' its left.
        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(0, 4, 0, 0),
            .BackColor = PortalTheme.PageBackground
        }
        Dim saveButton As PortalButton = UiFactory.CreateButton("SaveButton", "请保存", PortalButtonStyle.Primary, 120, PortalIconKind.Save)
        Dim discardButton As PortalButton = UiFactory.CreateButton("DiscardButton", "不保存", PortalButtonStyle.Danger, 120, PortalIconKind.Discard)
        AddHandler saveButton.Click, AddressOf OnSaveClick
        AddHandler discardButton.Click, AddressOf OnDiscardClick
        buttonPanel.Controls.Add(saveButton)
        buttonPanel.Controls.Add(discardButton)
        rootLayout.Controls.Add(heading, 0, 0)
        rootLayout.Controls.Add(message, 0, 1)
        rootLayout.Controls.Add(warningSurface, 0, 2)
        rootLayout.Controls.Add(buttonPanel, 0, 3)
        Me.Controls.Add(rootLayout)
        ' Pressing Enter triggers Save.
        Me.AcceptButton = saveButton
    End Sub

    Public ReadOnly Property Selection As SpreadsheetCloseChoice
        Get
            Return _selection
        End Get
    End Property

    ''' <summary>
    ''' Forces control creation and a layout pass on request, outside of ShowDialog.
    ''' </summary>
    Friend Sub PrepareForLayoutVerification()
        Me.CreateControl()
        Me.PerformLayout()
    End Sub

    Private Sub OnSaveClick(ByVal sender As Object, ByVal eventArgs As EventArgs)
        ' Both click handlers record the choice before closing, so Selection is already set when
        ' the dialog returns.
        _selection = SpreadsheetCloseChoice.Save
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub OnDiscardClick(ByVal sender As Object, ByVal eventArgs As EventArgs)
        _selection = SpreadsheetCloseChoice.Discard
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
End Namespace
