Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost
Imports Cost.零星工具箱.一键round

Namespace ShellTests

Public Class UndoTests

    ''' <summary>
    ''' TryUndoLastOperation only reports whether an undo was queued; the restore happens later, so
    ''' this waits up to 5 seconds, pumping messages, until CanUndoLastOperation turns false. It
    ''' returns False if nothing was queued or the wait timed out.
    ''' </summary>
    Private Shared Function UndoThroughQueue() As Boolean
        If Not AddInUndoSupport.TryUndoLastOperation() Then Return False
        Return ShellHost.WaitFor(Function() Not AddInUndoSupport.CanUndoLastOperation(), 5000)
    End Function

    <Fact>
    Public Sub RoundThenUndoPutsBackValuesAndFormulasAndSecondUndoFindsNothing()
        ' A1 holds a plain value and A2 a formula that depends on it, so the undo has to restore
        ' both kinds of content.
        Dim sheet = ShellHost.NewSheet()
        sheet.Range("A1").Value2 = 1.23456
        sheet.Range("A2").Formula = "=A1*2"
        sheet.Range("A1:A2").Select()

        ' The answerer covers any modal window opened while the round runs. The dialog itself is
        ' reached through RoundModule's shared _currentDialog field.
        Using New ModalAnswerer()
            RoundModule.Execute()
            Dim dialog = ShellHost.GetShared(Of Object)("零星工具箱.一键round.RoundModule", "_currentDialog")
            ShellHost.Field(Of TextBox)(dialog, "txtDigits").Text = "2"
            ' With formula mode off, rounding writes plain values. A2 ends at 2.46, which is 1.23
            ' × 2; rounding A2's original 2.46912 to 2 digits would give 2.47.
            ShellHost.Field(Of CheckBox)(dialog, "chkFormulaMode").Checked = False
            ShellHost.Click(dialog, "BtnOK_Click")
            CType(dialog, Form).Close()
        End Using
        Assert.Equal(1.23, CDbl(sheet.Range("A1").Value2), 6)
        Assert.Equal(2.46, CDbl(sheet.Range("A2").Value2), 6)
        Assert.False(CBool(sheet.Range("A2").HasFormula))
        ' The round left one entry in the history.
        Assert.True(AddInUndoSupport.CanUndoLastOperation())

        Assert.True(UndoThroughQueue())
        ' Undo restores A1's unrounded value and A2's formula text, not just A2's value.
        Assert.Equal(1.23456, CDbl(sheet.Range("A1").Value2), 6)
        Assert.Equal("=A1*2", CStr(sheet.Range("A2").Formula))

        ' The history is empty now: a second undo queues nothing.
        Assert.False(AddInUndoSupport.TryUndoLastOperation())
    End Sub

    <Fact>
    Public Sub ValuesAndFormatsCapturePutsBackNumberFormatAndBlankCells()
        Dim sheet = ShellHost.NewSheet()
        sheet.Range("B1").Value2 = 5
        sheet.Range("B1").NumberFormat = "0.00"
        ' The target includes B2, which is empty before the change, so the capture records a blank
        ' cell as well.
        Dim target = sheet.Range("B1:B2")

        ' Begin takes the snapshot of the target before any edit, and Complete closes the entry
        ' afterwards; edits made before Begin would not be restored. ValuesAndFormats also records
        ' NumberFormat.
        Dim context = AddInUndoSupport.BeginRangeFeatureExecution("测试格式", target, AddInUndoSupport.LightweightUndoCaptureMode.ValuesAndFormats)
        sheet.Range("B1").NumberFormat = "@"
        sheet.Range("B1").Value2 = "05"
        sheet.Range("B2").Value2 = "新值"
        AddInUndoSupport.CompleteFeatureExecution(context)

        Assert.True(UndoThroughQueue())
        ' B1 comes back as the number 5 with format "0.00", not the text "05" under "@". B2 is
        ' empty again (Value2 is Nothing).
        Assert.Equal(5.0, CDbl(sheet.Range("B1").Value2))
        Assert.Equal("0.00", CStr(sheet.Range("B1").NumberFormat))
        Assert.Null(sheet.Range("B2").Value2)
    End Sub

    <Fact>
    Public Sub OversizedRangeSkipsUndoAndClearsEarlierHistory()
        Dim sheet = ShellHost.NewSheet()
        sheet.Range("C1").Value2 = 1
        ' A small capture is made first so there is earlier history that the oversized one must
        ' drop.
        Dim small = AddInUndoSupport.BeginRangeFeatureExecution("小选区", sheet.Range("C1"), AddInUndoSupport.LightweightUndoCaptureMode.ValuesAndFormats)
        sheet.Range("C1").Value2 = 2
        AddInUndoSupport.CompleteFeatureExecution(small)
        Assert.True(AddInUndoSupport.CanUndoLastOperation())

        ' 100 x 50 = 5000 cells, above the 4000-cell values-and-formats limit.
        Dim large = AddInUndoSupport.BeginRangeFeatureExecution("大选区", sheet.Range("A1:AX100"), AddInUndoSupport.LightweightUndoCaptureMode.ValuesAndFormats)
        AddInUndoSupport.CompleteFeatureExecution(large)

        ' The refused capture also dropped the earlier small entry, so no undo of C1 remains.
        Assert.False(AddInUndoSupport.CanUndoLastOperation())
        ' The reason text names the cell count of the refused range.
        Assert.Contains("5000", AddInUndoSupport.GetUndoUnavailableReason())
        Assert.False(AddInUndoSupport.TryUndoLastOperation())
    End Sub

    <Fact>
    Public Sub OpeningAnotherWorkbookClearsTheHistory()
        Dim sheet = ShellHost.NewSheet()
        sheet.Range("D1").Value2 = 1
        Dim context = AddInUndoSupport.BeginRangeFeatureExecution("打开前", sheet.Range("D1"), AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
        sheet.Range("D1").Value2 = 2
        AddInUndoSupport.CompleteFeatureExecution(context)
        Assert.True(AddInUndoSupport.CanUndoLastOperation())

        ' Adding a workbook is enough to clear the history; D1 keeps the value 2.
        ShellHost.App().Workbooks.Add()

        Assert.False(AddInUndoSupport.CanUndoLastOperation())
    End Sub
End Class
End Namespace
