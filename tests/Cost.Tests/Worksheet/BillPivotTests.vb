Imports System.Drawing
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.清单透视整理

Namespace WorksheetTests

''' <summary>
''' 清单同类项合并 from its entry: like items of the selected bill are merged (quantities summed)
''' after the preview, into a new sheet or into a cost-template sheet.
''' </summary>
Public Class BillPivotTests
    Implements IDisposable

    ''' <summary>
    ''' This is the full name, which CostType uses unchanged because it already starts with "Cost.".
    ''' </summary>
    Private Const UseCaseType As String = "Cost.工作表工具.清单透视整理.BillPivotUseCase"

    ''' <summary>
    ''' Dispose closes a dialog left open by a test that failed midway, then closes the workbooks,
    ''' so each test starts without leftover windows or books.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim dlg = WorksheetHost.GetShared(Of Form)(UseCaseType, "_currentDialog")
        If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then dlg.Close()
        WorksheetHost.CloseAll()
    End Sub

    Private Shared Function BillBook() As Excel.Workbook
        ' A01 appears twice (10 and 5.5), so merging gives one row with 15.5; B01 appears once.
        Dim book = WorksheetHost.NewBook("清单",
            New Object() {"编码", "名称", "单位", "工程量"},
            New Object() {"A01", "给水管DN25", "m", 10},
            New Object() {"B01", "闸阀DN50", "个", 2},
            New Object() {"A01", "给水管DN25", "m", 5.5})
        ' The selected block is the bill that the module reads.
        CType(book.Worksheets(1), Excel.Worksheet).Range("A1:D4").Select()
        Return book
    End Function

    Private Shared Function OpenDialog() As Form
        BillPivotModule.Execute()
        Dim dlg = WorksheetHost.GetShared(Of Form)(UseCaseType, "_currentDialog")
        Dim pivots = WorksheetHost.Field(Of CheckedListBox)(dlg, "clbPivotColumns")
        Dim quantities = WorksheetHost.Field(Of CheckedListBox)(dlg, "clbQuantityColumns")
        ' Items 0–2 (编码, 名称, 单位) become the pivot columns and item 3 (工程量) the quantity column;
        ' every other check is cleared.
        For i = 0 To 3
            pivots.SetItemChecked(i, i < 3)
            quantities.SetItemChecked(i, i = 3)
        Next
        ' Data starts at row 2, below the header row.
        WorksheetHost.Field(Of NumericUpDown)(dlg, "nudStartRow").Value = 2
        Return dlg
    End Function

    ''' <summary>Confirms the preview, picks the write target and names the 专业.</summary>
    Private Shared Function Answers(toTemplate As Boolean) As ModalAnswerer
        ' Calling BtnConfirm_Click directly runs the preview's follow-up windows while this
        ' handler is still running. The nested answerer is then the innermost one in use, so those
        ' windows go to RespondInner, and questions mentioning 锁定清单 are answered No.
        Return New ModalAnswerer(Function(f)
                                     If TypeOf f Is Global.Cost.BillPivotPreviewDialog Then
                                         Using inner As New ModalAnswerer() With {.NoFor = "锁定清单"}
                                             inner.Respond = AddressOf RespondInner
                                             WorksheetHost.Call(f, "BtnConfirm_Click", Nothing, EventArgs.Empty)
                                         End Using
                                         Return True
                                     End If
                                     Return RespondInner(f)
                                 End Function) With {.NoFor = "锁定清单"}
    End Function

    ''' <summary>
    ''' This is shared because RespondInner is a shared method passed as a delegate; each test sets
    ''' it before clicking OK.
    ''' </summary>
    Private Shared _toTemplate As Boolean

    ''' <summary>
    ''' The 清单同类项合并 question chooses the target: Yes writes to a cost template, No to a new sheet.
    ''' The 成本模板 dialog is given 给排水 as the 专业 in its first text box.
    ''' </summary>
    Private Shared Function RespondInner(f As Form) As Boolean
        If f.Text = "清单同类项合并" Then
            f.DialogResult = If(_toTemplate, DialogResult.Yes, DialogResult.No)
            Return True
        End If
        If f.Text = "成本模板" Then
            Dim box = WorksheetHost.AllControls(f).OfType(Of TextBox)().First()
            box.Text = "给排水"
            box.ForeColor = Color.Black
            f.DialogResult = DialogResult.OK
            Return True
        End If
        ' Returning False leaves the window to the answerer's default handling (Yes, OK or a file
        ' path).
        Return False
    End Function

    ''' <summary>
    ''' This reads a fixed block of 12 rows × 10 columns, enough for these small results. Empty
    ''' cells give "", since Convert.ToString of Nothing returns an empty string.
    ''' </summary>
    Private Shared Function AllTexts(sheet As Excel.Worksheet) As List(Of String)
        Dim texts As New List(Of String)()
        For r = 1 To 12
            For c = 1 To 10
                texts.Add(WorksheetHost.Text(sheet, r, c))
            Next
        Next
        Return texts
    End Function

    <Fact>
    Public Sub Pivot_MergesLikeItems_IntoANewSheet()
        WorksheetHost.App()
        Dim book = BillBook()
        Dim dlg = OpenDialog()
        _toTemplate = False
        Using a = Answers(False)
            WorksheetHost.Click(dlg, "btnOK_Click")
        End Using

        ' The result is any sheet other than the bill itself.
        Dim results = book.Worksheets.Cast(Of Excel.Worksheet)().Where(Function(s) s.Name <> "清单").ToList()
        Assert.Single(results)
        Dim texts = AllTexts(results(0))
        ' The two A01 rows collapse into one, with quantity 10 + 5.5 = 15.5.
        Assert.Equal(1, texts.Where(Function(t) t = "给水管DN25").Count())
        Assert.Contains("15.5", texts)
        Assert.Contains("闸阀DN50", texts)
        ' The bill's headers after the 序号 column, and the codes kept beside the numbers.
        Assert.Equal({"序号", "编码", "名称", "单位", "工程量"}, Enumerable.Range(1, 5).Select(Function(c) WorksheetHost.Text(results(0), 1, c)))
        Assert.Equal({"1", "A01", "2", "B01"}, {WorksheetHost.Text(results(0), 2, 1), WorksheetHost.Text(results(0), 2, 2), WorksheetHost.Text(results(0), 3, 1), WorksheetHost.Text(results(0), 3, 2)})
    End Sub
    <Fact>
    Public Sub Pivot_MergesLikeItems_IntoACostTemplateSheet()
        WorksheetHost.App()
        Dim book = BillBook()
        Dim dlg = OpenDialog()
        _toTemplate = True
        Using a = Answers(True)
            WorksheetHost.Click(dlg, "btnOK_Click")
        End Using
        ' All open workbooks are searched, because the template sheet need not be in the bill's
        ' workbook. Its name carries the 专业 answered in RespondInner.
        Dim template = WorksheetHost.App().Workbooks.Cast(Of Excel.Workbook)().SelectMany(Function(b) b.Worksheets.Cast(Of Excel.Worksheet)()).FirstOrDefault(Function(s) s.Name.Contains("给排水"))
        Assert.NotNull(template)
        Dim texts = AllTexts(template)
        Assert.Contains("给水管DN25", texts)
        Assert.Contains("闸阀DN50", texts)
    End Sub

    <Fact>
    Public Sub PivotDialog_QuantityColumnAlsoAPivotColumn_IsRefused()
        WorksheetHost.App()
        BillBook()
        Dim dlg = OpenDialog()
        ' Item 3 (工程量) stays the quantity column and is now also checked as a pivot column.
        WorksheetHost.Field(Of CheckedListBox)(dlg, "clbPivotColumns").SetItemChecked(3, True)
        Using a As New ModalAnswerer()
            WorksheetHost.Click(dlg, "btnOK_Click")
            ' The only modal shown is the refusal message; no preview opens.
            Assert.Equal({"工程量求和列不能同时作为透视列。"}, a.Messages.ToArray())
        End Using
        ' Nothing was written: the workbook still has just its bill sheet.
        Assert.Equal(1, WorksheetHost.App().ActiveWorkbook.Worksheets.Count)
    End Sub

    ''' <summary>The preview of a bill whose 区域 column also names the 单位工程 (shared), with a 分部 column.</summary>
    Private Shared Function SharedHierarchyPreview() As Global.Cost.BillPivotPreviewDialog
        ' Index 0 of each dimension is unused. Rows 1–3 hold the area 一标段 and unit 土建 (both in
        ' column 1) and the section 基础 (column 5); row 4 is one item. The header array lines up
        ' with columns 1–5.
        Dim values(4, 5) As Object
        values(1, 1) = "一标段"
        values(2, 1) = "土建"
        values(3, 5) = "基础"
        values(4, 2) = "A01" : values(4, 3) = "挖土" : values(4, 4) = 10
        Return New Global.Cost.BillPivotPreviewDialog(values, 4, 5, New List(Of Integer) From {2, 3}, New List(Of Integer) From {4}, 1, 5,
                                                     {"", "区域", "编码", "项目名称", "工程量", "分部"}, 1)
    End Function

    <Fact>
    Public Sub PivotPreview_Confirm_KeepsTheAreaAndUnitNames()
        ' The preview is built directly from the array, with no workbook involved.
        Using dlg = SharedHierarchyPreview()
            WorksheetHost.Call(dlg, "BtnConfirm_Click", Nothing, EventArgs.Empty)
            Assert.True(dlg.Confirmed)
            ' By default each name stays in the column it came from.
            Assert.Equal({"一标段", "土建", "基础"}, {CStr(dlg.Values(1, 1)), CStr(dlg.Values(2, 1)), CStr(dlg.Values(3, 5))})
        End Using
    End Sub

    <Fact>
    Public Sub PivotPreview_OtherDisplayColumn_MovesTheSectionNameThere()
        Using dlg = SharedHierarchyPreview()
            Dim target = WorksheetHost.Field(Of ComboBox)(dlg, "_cboHierarchyDisplayTarget")
            ' This selects the entry whose text contains （列2）, column 2 (编码). If no entry matches,
            ' FindIndex gives -1, which clears the selection.
            target.SelectedIndex = target.Items.Cast(Of Object)().ToList().FindIndex(Function(o) o.ToString().Contains("（列2）"))
            WorksheetHost.Call(dlg, "BtnConfirm_Click", Nothing, EventArgs.Empty)
            ' The 分部 row shows 基础 in the 编码 column now; its 项目名称 cell keeps its own (empty) text.
            Assert.Equal({"基础", "", "基础"}, {CStr(dlg.Values(3, 2)), CStr(dlg.Values(3, 3)), CStr(dlg.Values(3, 5))})
        End Using
    End Sub
End Class
End Namespace
