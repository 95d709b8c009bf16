Imports System.Windows.Forms
Imports Cost.零星工具箱

Namespace Lingxing
''' <summary>
''' The 零星工具箱 jobs whose dialogs were missing: each starts at its XModule.Execute, sets the
''' dialog's controls and clicks its confirm button; a wrong field is refused with its message.
''' </summary>
<Collection("Lingxing")>
Public Class ToolboxDialogTests

    ''' <summary>
    ''' Two clicks on one dialog. Digits 两位 are not an integer, so the confirm is refused with the
    ''' 0-15 message and the same dialog stays usable. Digits 2 with formula mode then turn the
    ''' constant 1.23456 into 1.23 inside a ROUND formula.
    ''' </summary>
    <Fact>
    Public Sub Round_FormulaMode_WrapsValueInRound()
        Using host As New LingxingHost()
            host.Sheet.Range("A1").Value2 = 1.23456
            host.Sheet.Range("A1").Select()
            一键round.RoundModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of RoundWinFormsDialog)()
            ' The host answers the refusal's message box and keeps its text, so Messages.Last() is
            ' the message this click produced.
            LingxingHost.Field(Of TextBox)(dlg, "txtDigits").Text = "两位"
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Contains("请输入 0-15 的整数位数。", host.Messages.Last())

            LingxingHost.Field(Of TextBox)(dlg, "txtDigits").Text = "2"
            LingxingHost.Field(Of CheckBox)(dlg, "chkFormulaMode").Checked = True
            LingxingHost.ClickField(dlg, "btnOK")
            ' A constant is rounded first, then wrapped (RoundUseCase.ApplyFormulaMode).
            Assert.Equal("=ROUND(1.23,2)", CStr(host.Sheet.Range("A1").Formula))
        End Using
    End Sub

    ''' <summary>
    ''' A1 holds a formula that evaluates to a division error and A2 holds a constant. In value mode
    ''' only A2 changes, from 1.23456 to 1.23, while A1 keeps its formula text.
    ''' </summary>
    <Fact>
    Public Sub Round_ValueMode_LeavesErrorFormulaAlone()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Formula = "=1/0"
            ws.Range("A2").Value2 = 1.23456
            ws.Range("A1:A2").Select()
            一键round.RoundModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of RoundWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtDigits").Text = "2"
            ' Unchecked explicitly so the result does not depend on the checkbox's default state.
            LingxingHost.Field(Of CheckBox)(dlg, "chkFormulaMode").Checked = False
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Equal("=1/0", CStr(ws.Range("A1").Formula))
            Assert.Equal(1.23, CDbl(ws.Range("A2").Value2))
        End Using
    End Sub

    ''' <summary>
    ''' Under de-DE the decimal separator is a comma, so 1.23 formatted with the current culture
    ''' would read 1,23 and clash with the comma that separates ROUND's arguments. The written
    ''' formula must still be =ROUND(1.23,2).
    ''' </summary>
    <Fact>
    Public Sub Round_FormulaMode_WritesAPointDecimalUnderACommaCulture()
        ' Saved before anything runs so the Finally can put the thread back to its culture for the
        ' assertion and for later tests on the same thread.
        Dim oldCulture = Threading.Thread.CurrentThread.CurrentCulture
        Using host As New LingxingHost()
            host.Sheet.Range("A1").Value2 = 1.23456
            host.Sheet.Range("A1").Select()
            一键round.RoundModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of RoundWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtDigits").Text = "2"
            LingxingHost.Field(Of CheckBox)(dlg, "chkFormulaMode").Checked = True
            Try
                ' The culture changes only around the confirm click, the step that builds and
                ' writes the formula; the dialog is set up under the usual culture.
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                LingxingHost.ClickField(dlg, "btnOK")
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = oldCulture
            End Try
            Assert.Equal("=ROUND(1.23,2)", CStr(host.Sheet.Range("A1").Formula))
        End Using
    End Sub

    ''' <summary>
    ''' The three inputs pick the three cases. 123 gains a leading 0 to read 0123, while 0456
    ''' already starts with 0 and B12 with a letter, so both stay as they are.
    ''' </summary>
    <Fact>
    Public Sub CodeAddZero_PadsCodesNotStartingWithZeroOrLetter()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Value2 = "123"
            ws.Range("A2").Value2 = "0456"
            ws.Range("A3").Value2 = "B12"
            ws.Range("A1:A3").Select()
            编码加0.CodeAddZeroModule.Execute()
            ' The dialog is confirmed with its default settings.
            LingxingHost.ClickField(LingxingHost.OpenForm(Of CodeAddZeroWinFormsDialog)(), "btnOK")
            Assert.Equal({"0123", "0456", "B12"}, {CStr(ws.Range("A1").Value2), CStr(ws.Range("A2").Value2), CStr(ws.Range("A3").Value2)})
        End Using
    End Sub

    ''' <summary>
    ''' One dialog is used for four conversions. A text cell is refused, 123.45 is converted and
    ''' inserted into another cell, and then two numbers check the zero-group and carry rules
    ''' through ConvertedText without inserting.
    ''' </summary>
    <Fact>
    Public Sub NumberToChinese_ConvertsAndInsertsIntoSelection()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Value2 = 123.45
            ws.Range("A2").Value2 = "壹"
            ws.Range("A2").Select()
            小写转大写.NumberToChineseModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of NumberToChineseWinFormsDialog)()
            ' A2 is still selected here and holds text, so the convert is refused.
            LingxingHost.ClickField(dlg, "btnConvert")
            Assert.Contains("选中的单元格不是数字。", host.Messages.Last())

            ws.Range("A1").Select()
            LingxingHost.ClickField(dlg, "btnConvert")
            ' Insert writes into whatever is selected at click time, not the cell that was
            ' converted, which is why B1 receives the text converted from A1.
            ws.Range("B1").Select()
            LingxingHost.ClickField(dlg, "btnInsert")
            ' 123.45 reads 壹佰 (100), 贰拾 (20), 叁 (3), 元, then 肆角 for 0.4 and 伍分 for 0.05.
            Assert.Equal("壹佰贰拾叁元肆角伍分", CStr(ws.Range("B1").Value2))

            ' An all-zero 万 group adds no 万.
            ws.Range("A1").Value2 = 100005000
            ws.Range("A1").Select()
            ' 100005000 splits into 1 亿, a 0000 万 group and 5000. The empty group becomes a single
            ' 零 before 伍仟, and the absence of cents gives 整.
            LingxingHost.ClickField(dlg, "btnConvert")
            Assert.Equal("壹亿零伍仟元整", dlg.ConvertedText)

            ' Cents that round up to 100 carry into the yuan.
            ws.Range("A1").Value2 = 9.996
            ws.Range("A1").Select()
            ' 9.996 has 99.6 cents, which round to 100. Carried into the yuan this makes 10 yuan
            ' with no 角 or 分, so the result is 壹拾元整.
            LingxingHost.ClickField(dlg, "btnConvert")
            Assert.Equal("壹拾元整", dlg.ConvertedText)
        End Using
    End Sub

    ''' <summary>
    ''' All three codes are 12 digits and only the last three change. A1 and A2 share the leading
    ''' digits 010101001 and become 001 and 002 in row order, while A3's 010101002 starts its own
    ''' count at 001.
    ''' </summary>
    <Fact>
    Public Sub BillSort_ResequencesSuffixWithinEachPrefix()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ' Text format is set before the values are written, so the codes are stored as text
            ' and keep their leading 0 instead of being turned into numbers.
            ws.Range("A1:A3").NumberFormat = "@"
            ws.Range("A1").Value2 = "010101001005"
            ws.Range("A2").Value2 = "010101001009"
            ws.Range("A3").Value2 = "010101002007"
            ws.Range("A1:A3").Select()
            清单排序.BillSortModule.Execute()
            LingxingHost.ClickField(LingxingHost.OpenForm(Of BillSortWinFormsDialog)(), "btnOK")
            ' Text is read rather than Value2, so the check covers the codes as displayed, leading
            ' zero included.
            Assert.Equal({"010101001001", "010101001002", "010101002001"}, {CStr(ws.Range("A1").Text), CStr(ws.Range("A2").Text), CStr(ws.Range("A3").Text)})
        End Using
    End Sub

    ''' <summary>
    ''' The cell holds the number 10101001001, and the twelve-zero format displays it as
    ''' 010101001001. Its last three digits are already 001, the first in its group, so nothing is
    ''' rewritten and the summary reports 0 codes updated.
    ''' </summary>
    <Fact>
    Public Sub BillSort_CodeShownWithLeadingZeroAndAlreadyInOrder_IsNotCounted()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ' A number shown with its leading 0 by the number format, already numbered 001.
            ws.Range("A1").Value2 = 10101001001.0
            ws.Range("A1").NumberFormat = "000000000000"
            ws.Range("A1").Select()
            清单排序.BillSortModule.Execute()
            LingxingHost.ClickField(LingxingHost.OpenForm(Of BillSortWinFormsDialog)(), "btnOK")
            Assert.Equal("010101001001", CStr(ws.Range("A1").Text))
            Assert.Contains("已更新 0 个编码", host.Messages.Last())
        End Using
    End Sub

    ''' <summary>
    ''' The header is on row 4 and the data on rows 5 to 9. Choosing a project-name column equal to
    ''' the sequence column is refused first. With the name in column 2 and the feature in column 3,
    ''' item rows are numbered and the count restarts at each heading row (土方工程, 砌筑工程).
    ''' </summary>
    <Fact>
    Public Sub AutoSequenceSort_NumbersItemsAndRestartsAtHeadings()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A4:C4").Value2 = New Object(,) {{"序号", "项目名称", "项目特征"}}
            ws.Range("A5:C9").Value2 = New Object(,) {
                {"", "土方工程", ""}, {9, "挖土方", "三类土"}, {9, "回填土", "夯实"}, {"", "砌筑工程", ""}, {7, "砖墙", "M5"}}
            ws.Range("A4:C9").Select()
            序号自动排序.AutoSequenceSortModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of AutoSequenceSortWinFormsDialog)()
            PickColumn(dlg, "cmbSequenceColumn", 1)
            PickColumn(dlg, "cmbProjectNameColumn", 1)
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Contains("序号列不能与打断列相同。", host.Messages.Last())

            PickColumn(dlg, "cmbProjectNameColumn", 2)
            PickColumn(dlg, "cmbProjectFeatureColumn", 3)
            LingxingHost.ClickField(dlg, "btnOK")
            ' Rows 5 and 8 are headings and stay blank. Rows 6 and 7 replace 9 and 9 with 1 and 2,
            ' and row 9 replaces 7 with 1 because the count restarted at row 8. Text is read, so
            ' the blanks compare as empty strings.
            Dim sequence = Enumerable.Range(5, 5).Select(Function(r) CStr(ws.Cells(r, 1).Text)).ToArray()
            Assert.Equal({"", "1", "2", "", "1"}, sequence)
        End Using
    End Sub

    ''' <summary>
    ''' Options are matched by ColumnIndex rather than by their display text. First throws if no
    ''' option has that index, which fails the test at this step.
    ''' </summary>
    Private Shared Sub PickColumn(dlg As Form, comboField As String, columnIndex As Integer)
        Dim combo = LingxingHost.Field(Of ComboBox)(dlg, comboField)
        combo.SelectedItem = combo.Items.Cast(Of 序号自动排序.AutoSequenceSortColumnOption)().First(Function(o) o.ColumnIndex = columnIndex)
    End Sub

    ''' <summary>
    ''' The first confirm, with increment 0, is refused because the value must be above 0. The
    ''' second adds 20 to the rows fitted from row 1, with overflow handling off so that only the
    ''' increment is tested.
    ''' </summary>
    <Fact>
    Public Sub BeautifyRowHeight_ConfirmAddsTheIncrementToFittedRows()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1:B3").Value2 = "清单"
            ' Height of row 1 for its one-line text before the tool runs; this is the base the
            ' increment is added to.
            Dim fitted = CDbl(ws.Range("A1").RowHeight)
            ws.Range("A1:B3").Select()
            美化表格.BeautifyRowHeightModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of BeautifyRowHeightWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtIncrement").Text = "0"
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Contains("请输入大于 0 的有效数字。", host.Messages.Last())

            LingxingHost.Field(Of TextBox)(dlg, "txtIncrement").Text = "20"
            LingxingHost.Field(Of TextBox)(dlg, "txtStartRow").Text = "1"
            LingxingHost.Field(Of CheckBox)(dlg, "chkHandleOverflow").Checked = False
            LingxingHost.ClickField(dlg, "btnOK")
            ' A lower bound rather than equality, so the check holds whatever extra height the
            ' tool's own fitting gives. The actual height is the failure message.
            Assert.True(CDbl(ws.Range("A1").RowHeight) >= fitted + 20, CStr(ws.Range("A1").RowHeight))
        End Using
    End Sub

    ''' <summary>
    ''' Data fills A1:B3, so a selection on rows 10 to 12 lies outside it. The run is refused and
    ''' row 10 keeps the height it had before.
    ''' </summary>
    <Fact>
    Public Sub BeautifyRowHeight_SelectionOutsideTheDataIsRefused()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1:B3").Value2 = "清单"
            Dim before = CDbl(ws.Range("A10").RowHeight)
            ws.Range("A10:B12").Select()
            美化表格.BeautifyRowHeightModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of BeautifyRowHeightWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtIncrement").Text = "20"
            LingxingHost.Field(Of TextBox)(dlg, "txtStartRow").Text = "1"
            LingxingHost.Field(Of CheckBox)(dlg, "chkHandleOverflow").Checked = False
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Contains("当前选区不在有效数据区域内。", host.Messages.Last())
            Assert.Equal(before, CDbl(ws.Range("A10").RowHeight))
        End Using
    End Sub

    ''' <summary>
    ''' Column A is filled down to row 80, and B10:B40 is one merged block of eight lines. With
    ''' overflow handling on, the block is split at the page break. The check counts every line
    ''' across all of column B and requires exactly one copy, so a line copied into both parts, or
    ''' dropped, fails.
    ''' </summary>
    <Fact>
    Public Sub BeautifyRowHeight_MergeSplitAtAPageBreakKeepsEachLineOnce()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            For r = 1 To 80
                ws.Cells(r, 1).Value2 = "项" & r
            Next
            ' B10:B40 crosses the page break placed at row 36: each part keeps its own lines.
            Dim lines = Enumerable.Range(1, 8).Select(Function(i) "第" & i & "行说明").ToArray()
            ws.Range("B10:B40").Merge()
            ws.Range("B10").Value2 = String.Join(vbLf, lines)
            ws.Range("A1:B80").Select()
            美化表格.BeautifyRowHeightModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of BeautifyRowHeightWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtIncrement").Text = "1"
            LingxingHost.Field(Of TextBox)(dlg, "txtStartRow").Text = "1"
            LingxingHost.Field(Of CheckBox)(dlg, "chkHandleOverflow").Checked = True
            LingxingHost.ClickField(dlg, "btnOK")
            ' Displayed text of each row in column B. Lines are split on ChrW(10), the same line
            ' feed that vbLf used to join them.
            Dim texts = Enumerable.Range(1, 80).Select(Function(r) CStr(ws.Cells(r, 2).Text)).ToList()
            For Each line In lines
                Assert.Equal(1, texts.Sum(Function(t) t.Split(ChrW(10)).Count(Function(x) x = line)))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A template without the 单元格原值 placeholder is refused. With it, each formula's body without
    ''' its = is wrapped in brackets and put in place of the placeholder, so =1+2 becomes
    ''' =ROUND((1+2),2). The add-in's undo then restores both formulas.
    ''' </summary>
    <Fact>
    Public Sub FormulaNesting_WrapsFormulasWithTheTemplate()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Formula = "=1+2"
            ws.Range("A2").Formula = "=A1*2"
            ws.Range("A1:A2").Select()
            公式嵌套.FormulaNestingModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of FormulaNestingWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtTemplate").Text = "ROUND(A2,2)"
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Contains("嵌套公式必须包含【单元格原值】。", host.Messages.Last())

            LingxingHost.Field(Of TextBox)(dlg, "txtTemplate").Text = "ROUND(单元格原值,2)"
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Equal("=ROUND((1+2),2)", CStr(ws.Range("A1").Formula))
            Assert.Equal("=ROUND((A1*2),2)", CStr(ws.Range("A2").Formula))

            ' 撤回插件操作 gives the old formulas back.
            Assert.True(AddInUndoSupport.TryUndoLastOperation())
            ' Polls for up to 5000 ms until no undo remains, then reads the cells, so they are not
            ' read before the undo has been applied.
            Assert.True(LingxingHost.WaitFor(Function() Not AddInUndoSupport.CanUndoLastOperation(), 5000))
            Assert.Equal({"=1+2", "=A1*2"}, {CStr(ws.Range("A1").Formula), CStr(ws.Range("A2").Formula)})
        End Using
    End Sub

    ''' <summary>
    ''' Only A1 is selected, so only A1 is wrapped; A2 keeps =A1*2 even though it refers to A1.
    ''' </summary>
    <Fact>
    Public Sub FormulaNesting_OneSelectedCellNestsOnlyThatCell()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Formula = "=1+2"
            ws.Range("A2").Formula = "=A1*2"
            ws.Range("A1").Select()
            公式嵌套.FormulaNestingModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of FormulaNestingWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtTemplate").Text = "ROUND(单元格原值,2)"
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Equal("=ROUND((1+2),2)", CStr(ws.Range("A1").Formula))
            Assert.Equal("=A1*2", CStr(ws.Range("A2").Formula))
        End Using
    End Sub

    ''' <summary>
    ''' Removal mode strips the ROUND wrapper from A1. A2 holds the text 0123, and the run must not
    ''' turn it into the number 123. The template text is filled in as in the nesting tests.
    ''' </summary>
    <Fact>
    Public Sub FormulaNesting_RemoveKeepsTextCodesAsText()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Formula = "=ROUND((1+2),2)"
            ' The leading apostrophe makes Excel store 0123 as text; Value2 returns it without the
            ' apostrophe.
            ws.Range("A2").Value2 = "'0123"
            ws.Range("A1:A2").Select()
            公式嵌套.FormulaNestingModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of FormulaNestingWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtTemplate").Text = "ROUND(单元格原值,2)"
            LingxingHost.Field(Of RadioButton)(dlg, "rdoRemoveNesting").Checked = True
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.DoesNotContain("ROUND", CStr(ws.Range("A1").Formula))
            Assert.Equal("0123", CStr(ws.Range("A2").Value2))
        End Using
    End Sub

    ''' <summary>
    ''' The font size 大 is not a number and is refused first. With 12, the surrounding spaces are
    ''' trimmed, the ASCII comma becomes the full-width ，, and the cell's font size is set to 12.
    ''' </summary>
    <Fact>
    Public Sub UnifyFormat_TrimsAndConvertsSymbolsAndFont()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Value2 = "  甲,乙  "
            ws.Range("A1").Select()
            统一格式.UnifyFormatModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of UnifyFormatWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtFontSize").Text = "大"
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Contains("请输入有效的字号（大于0）。", host.Messages.Last())

            LingxingHost.Field(Of TextBox)(dlg, "txtFontSize").Text = "12"
            LingxingHost.ClickField(dlg, "btnOK")
            Assert.Equal("甲，乙", CStr(ws.Range("A1").Value2))
            Assert.Equal(12.0, CDbl(ws.Range("A1").Font.Size))
        End Using
    End Sub

    ''' <summary>
    ''' The text 0123, with spaces on both sides, is trimmed under the default settings. Value2 must
    ''' come back as the string 0123, not as a number that has lost its leading zero.
    ''' </summary>
    <Fact>
    Public Sub UnifyFormat_TrimmedCodeStaysText()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Value2 = "'  0123  "
            ws.Range("A1").Select()
            统一格式.UnifyFormatModule.Execute()
            LingxingHost.ClickField(LingxingHost.OpenForm(Of UnifyFormatWinFormsDialog)(), "btnOK")
            Assert.Equal("0123", CStr(ws.Range("A1").Value2))
        End Using
    End Sub

    ''' <summary>
    ''' The data-clean dialog opens modally during the run and is answered by the handler registered
    ''' below. Cleaning drops the blank row 5, so 砌筑工程 moves up from row 6 to row 5, and C7, where
    ''' 合计 would now sit, reads empty. After the ambiguous rows are confirmed as headings, items sit
    ''' at outline level 3 and the heading at level 2.
    ''' </summary>
    <Fact>
    Public Sub BillGroupByCode_CleansThenGroupsItemsUnderHeadings()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("B1:B8").NumberFormat = "@"
            ws.Range("A1:D8").Value2 = New Object(,) {
                {"序号", "项目编码", "项目名称", "合价"},
                {"", "", "土石方工程", ""},
                {1, "010101001001", "挖土方", 100},
                {2, "010101002001", "挖沟槽", 200},
                {"", "", "", ""},
                {"", "", "砌筑工程", ""},
                {1, "010401001001", "砖基础", 300},
                {"", "", "合计", 600}}
            ws.Range("A1").Select()
            ' Registered before Execute because the host's modal answerer looks up handlers by the
            ' dialog's type name when the form opens.
            host.OnModal("BillDataCleanWinFormsDialog",
                Sub(f)
                    Dim clean = DirectCast(f, 工作表工具.清单数据清洗.BillDataCleanWinFormsDialog)
                    ' A wrong start row is refused and the dialog stays open.
                    Dim startRow = LingxingHost.Field(Of TextBox)(clean, "txtStartRow")
                    startRow.Text = "第二行"
                    ' TryCommitSelections(False) returns False for a start row that is not a
                    ' number; the same dialog is then filled again and confirmed.
                    Assert.False(clean.TryCommitSelections(False))
                    startRow.Text = "2"
                    LingxingHost.ClickField(clean, "btnOK")
                End Sub)
            按编码创建分级.BillGroupByCodeModule.Execute()
            ' Data cleaning is left on here; the next test turns it off through chkRunDataClean.
            LingxingHost.ClickField(LingxingHost.OpenForm(Of BillGroupByCodeWinFormsDialog)(), "btnOK")

            Assert.Equal("砌筑工程", CStr(ws.Range("C5").Value2))
            Assert.Equal("", CStr(ws.Range("C7").Text))

            ' Row 5 lies between two code rows: it is confirmed as a heading, not a continuation.
            Dim confirm = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "BillGroupByCodeAmbiguousRowConfirmDialog")
            ' Every listed row is unmarked as overflow, which confirms each one as a heading.
            For Each row As DataGridViewRow In LingxingHost.Field(Of DataGridView)(confirm, "_grid").Rows
                row.Cells("IsOverflow").Value = False
            Next
            LingxingHost.Call(confirm, "Ok_Click", Nothing, EventArgs.Empty)
            ' The first captured message marks the end of the run.
            Assert.True(LingxingHost.WaitFor(Function() host.Messages.Count > 0))
            ' Rows 3 to 6 after cleaning: two items at level 3, the heading 砌筑工程 at level 2 and
            ' its item at level 3.
            Assert.Equal({3, 3, 2, 3}, Enumerable.Range(3, 4).Select(Function(r) CInt(ws.Cells(r, 1).OutlineLevel)).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' No cleaning, with sums on column D. Each heading row gets its block's sum: 100 + 200 = 300
    ''' on row 2 and 400 on row 5. The total on row 7 is 300 + 400 = 700, not 1400, which is what
    ''' adding the heading sums to the items again would give.
    ''' </summary>
    <Fact>
    Public Sub BillGroupByCode_EveryHeadingOnABlock_TotalsEachBlockOnce()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("B1:B6").NumberFormat = "@"
            ws.Range("A1:D6").Value2 = New Object(,) {
                {"序号", "项目编码", "项目名称", "合价"},
                {"", "", "土石方工程", ""},
                {1, "010101001001", "挖土方", 100},
                {2, "010101002001", "挖沟槽", 200},
                {"", "", "砌筑工程", ""},
                {1, "010401001001", "砖基础", 400}}
            ws.Range("A1").Select()
            按编码创建分级.BillGroupByCodeModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of BillGroupByCodeWinFormsDialog)()
            LingxingHost.Field(Of CheckBox)(dlg, "chkRunDataClean").Checked = False
            LingxingHost.Field(Of CheckBox)(dlg, "chkEnableSum").Checked = True
            Dim sumCombo = LingxingHost.Field(Of ComboBox)(dlg, "cmbSumColumn")
            ' The sum column is chosen by ColumnIndex 4, column D, where the prices sit.
            sumCombo.SelectedItem = sumCombo.Items.Cast(Of 按编码创建分级.BillGroupByCodeColumnOption)().First(Function(o) o.ColumnIndex = 4)
            LingxingHost.ClickField(dlg, "btnOK")

            Dim confirm = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = "BillGroupByCodeAmbiguousRowConfirmDialog")
            For Each row As DataGridViewRow In LingxingHost.Field(Of DataGridView)(confirm, "_grid").Rows
                row.Cells("IsOverflow").Value = False
            Next
            LingxingHost.Call(confirm, "Ok_Click", Nothing, EventArgs.Empty)
            Assert.True(LingxingHost.WaitFor(Function() host.Messages.Count > 0))
            ' Each heading keeps its own block's sum and the grand total counts both blocks once.
            Assert.Equal({300.0, 400.0, 700.0}, {CDbl(ws.Range("D2").Value2), CDbl(ws.Range("D5").Value2), CDbl(ws.Range("D7").Value2)})
            ' The summary message must report that the check passed.
            Assert.Contains("验证通过", host.Messages.Last())
        End Using
    End Sub

End Class
End Namespace
