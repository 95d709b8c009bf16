Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.工作表导航.标准打印准备

Namespace WorksheetTests

''' <summary>标准打印/PDF准备 from its entry on two sheets: page setup, titles, margins, footer and fit.</summary>
Public Class PrintSetupTests
    Implements IDisposable

    ''' <summary>
    ''' Full type name of the print-setup module; Dispose and OpenDialog use it to reach the
    ''' module's _currentDialog member.
    ''' </summary>
    Private Const ModuleType As String = "Cost.工作表工具.工作表导航.标准打印准备.StandardPrintSetupModule"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The refusal test leaves the dialog open, so it is closed here before the workbooks are
        ' closed.
        Dim dlg = WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
        If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then dlg.Close()
        WorksheetHost.CloseAll()
    End Sub

    Private Shared Function BillRows(title As String) As Object()()
        ' Row 1 is the title and row 2 an eight-column header, followed by 40 items. The sheet
        ' therefore spans 42 rows by 8 columns, A1:H42.
        Dim rows As New List(Of Object()) From {
            New Object() {title},
            New Object() {"序号", "项目编码", "项目名称", "项目特征", "单位", "工程量", "综合单价", "合价"}}
        For i = 1 To 40
            ' Item codes are 0301 plus a two-digit number, e.g. i = 7 gives 030107; the amount is
            ' i * 21.
            rows.Add(New Object() {i, "0301" & i.ToString("00"), "项目" & i, "特征描述" & i, "m", i * 2, 10.5, i * 21})
        Next
        Return rows.ToArray()
    End Function

    Private Shared Function OpenDialog() As Form
        ' Two sheets of the same shape are created before Execute, so both appear in the dialog's
        ' list.
        Dim book = WorksheetHost.NewBook("给排水", BillRows("给排水工程量清单"))
        WorksheetHost.AddSheet(book, "电气", BillRows("电气工程量清单"))
        StandardPrintSetupModule.Execute()
        Return WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
    End Function

    <Fact>
    Public Sub StandardPrintSetup_OnTwoSheets_SetsPageSetup()
        WorksheetHost.App()
        Dim dlg = OpenDialog()
        Dim book = WorksheetHost.App().ActiveWorkbook
        ' Rows $1:$2 repeat the title and the header on every printed page.
        WorksheetHost.Field(Of TextBox)(dlg, "_txtRows").Text = "$1:$2"
        ' The assertions below expect index 2 of the orientation list to give landscape.
        WorksheetHost.Field(Of ComboBox)(dlg, "_cmbOrientation").SelectedIndex = 2
        WorksheetHost.Field(Of ComboBox)(dlg, "_cmbBeautifyMargin").SelectedIndex = 2
        WorksheetHost.Field(Of CheckBox)(dlg, "_chkPageNumber").Checked = True
        Using answers As New ModalAnswerer()
            WorksheetHost.Call(dlg, "OnOk", Nothing, EventArgs.Empty)
            ' The summary counts both sheets as set, with nothing skipped or failed.
            Assert.Equal({"完成：已设置 2 个，跳过 0 个，失败 0 个。"}, answers.Messages.ToArray())
        End Using
        Dim normalLeft As Double = 0
        For Each name In {"给排水", "电气"}
            Dim ps = WorksheetHost.Sheet(book, name).PageSetup
            ' The print area is the filled block, $A$1:$H$42, on each sheet.
            Assert.Equal("$A$1:$H$42", ps.PrintArea)
            Assert.Equal("$1:$2", ps.PrintTitleRows)
            Assert.Equal(Excel.XlPageOrientation.xlLandscape, ps.Orientation)
            Assert.False(String.IsNullOrWhiteSpace(ps.CenterFooter))
            ' PageSetup margins are in points. The chosen margin preset must give a left margin
            ' under 50.
            Assert.True(ps.LeftMargin < 50)
        Next
        ' OK closes the dialog after the summary.
        Assert.True(dlg.IsDisposed)
    End Sub

    <Fact>
    Public Sub StandardPrintSetup_RowHeightOnAnAlreadySetSheet_IsApplied()
        WorksheetHost.App()
        Dim dlg = OpenDialog()
        Dim book = WorksheetHost.App().ActiveWorkbook
        ' Pass 1 applies the setup without row heights. Pass 2 repeats it with row heights on
        ' sheets that are already set up.
        For pass = 1 To 2
            WorksheetHost.Field(Of TextBox)(dlg, "_txtRows").Text = "$1:$2"
            WorksheetHost.Field(Of ComboBox)(dlg, "_cmbOrientation").SelectedIndex = 2
            WorksheetHost.Field(Of ComboBox)(dlg, "_cmbBeautifyMargin").SelectedIndex = 2
            WorksheetHost.Field(Of CheckBox)(dlg, "_chkPageNumber").Checked = True
            WorksheetHost.Field(Of CheckBox)(dlg, "_chkInvokeBeautifyRowHeight").Checked = (pass = 2)
            ' Row 10's height is read at the start of each pass, so pass 2 compares against the
            ' height left by pass 1.
            Dim before = CDbl(WorksheetHost.Sheet(book, "电气").Range("A10").RowHeight)
            Using answers As New ModalAnswerer()
                WorksheetHost.Call(dlg, "OnOk", Nothing, EventArgs.Empty)
                Assert.Equal({"完成：已设置 2 个，跳过 0 个，失败 0 个。"}, answers.Messages.ToArray())
            End Using
            If pass = 2 Then Assert.True(CDbl(WorksheetHost.Sheet(book, "电气").Range("A10").RowHeight) > before)
            If pass = 1 Then
                ' The dialog is disposed after OK, so pass 1 reopens it through Execute for pass
                ' 2.
                StandardPrintSetupModule.Execute()
                dlg = WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
            End If
        Next
    End Sub

    <Fact>
    Public Sub PrintSetupDialog_NoSheetChecked_IsRefused()
        WorksheetHost.App()
        Dim dlg = OpenDialog()
        ' Every sheet in the list is unchecked, leaving nothing to set up.
        For Each item As ListViewItem In WorksheetHost.Field(Of ListView)(dlg, "_list").Items
            item.Checked = False
        Next
        Using answers As New ModalAnswerer()
            WorksheetHost.Call(dlg, "OnOk", Nothing, EventArgs.Empty)
            Assert.Equal({"请至少勾选一个工作表。"}, answers.Messages.ToArray())
        End Using
        ' The refused dialog stays open.
        Assert.False(dlg.IsDisposed)
    End Sub
End Class
End Namespace
