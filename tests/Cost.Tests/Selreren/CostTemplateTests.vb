Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.SELREREN.成本模板

Namespace SelrerenTests
    ''' <summary>成本模板: a new sheet with the template's headers, formulas and sums.</summary>
    <Collection("Selreren")>
    Public Class CostTemplateTests

        ''' <summary>Types the trade name into the input dialog and answers the placement question.</summary>
        Private Shared Function Answers(tradeName As String, placement As DialogResult) As ModalAnswerer
            ' The callback runs for each modal the command shows. The input dialog gets the trade
            ' name typed into its txtInput box (left as it is when tradeName is Nothing) and is
            ' closed with OK. Every other modal is answered with placement, which in these tests
            ' chooses between a new sheet (Yes) and the current one (No).
            Return ModalAnswerer.Returning(Function(f)
                                         If TypeOf f Is Global.Cost.InputDialog Then
                                             If tradeName IsNot Nothing Then TestHost.Field(Of TextBox)(f, "txtInput").Text = tradeName
                                             Return DialogResult.OK
                                         End If
                                         Return placement
                                     End Function)
        End Function

        <Fact>
        Public Sub Execute_OnNewSheet_WritesHeadersFormulasAndSums()
            Dim first = TestHost.NewSheet()
            Dim book = CType(first.Parent, Excel.Workbook)
            ' Counted before Execute so the assertions below can tell whether a sheet was added
            ' (Yes) or the current one was reused (No).
            Dim sheetCount = book.Worksheets.Count
            Try
                ' Yes puts the template on a new sheet named after the trade, which the lines
                ' below fetch by that name.
                Using Answers("给排水", DialogResult.Yes)
                    CostTemplateModule.Execute()
                End Using
                Assert.Equal(sheetCount + 1, book.Worksheets.Count)
                Dim ws = CType(book.Worksheets("给排水"), Excel.Worksheet)
                Assert.Equal("给排水", CStr(ws.Range("A1").Value2))
                Assert.Equal("合计工程量A", CStr(ws.Range("I2").Value2))
                Assert.Equal("全费用综合单价B=C*F+D", CStr(ws.Range("J3").Value2))
                ' Row 104 is the last template row: both the J-column formula and the P4 sum reach
                ' it, so formulas cover rows 5 to 104.
                Assert.Equal("=$L104*$K104+$M104", CStr(ws.Range("J104").Formula))
                Assert.Equal("=SUM(P5:P104)", CStr(ws.Range("P4").Formula))

                ' Worked example: with E5=2 and F5=3 the template gives I5=5. J5 follows L*K+M, so
                ' 100×1.05+20=125. P4 sums P5:P104 and comes to 625, which equals I5×J5 because
                ' row 5 is the only filled row.
                ws.Range("E5").Value2 = 2
                ws.Range("F5").Value2 = 3
                ws.Range("K5").Value2 = 1.05
                ws.Range("L5").Value2 = 100
                ws.Range("M5").Value2 = 20
                Assert.Equal(5.0, CDbl(ws.Range("I5").Value2))
                Assert.Equal(125.0, CDbl(ws.Range("J5").Value2))
                Assert.Equal(625.0, CDbl(ws.Range("P4").Value2))
            Finally
                ' Closed unsaved in Finally, so a failed assertion still leaves no extra workbook
                ' open for the next test in the collection.
                book.Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub Execute_WithBlankNameOverCurrentSheet_ClearsItAndUsesThePlaceholderTitle()
            Dim ws = TestHost.NewSheet()
            Dim book = CType(ws.Parent, Excel.Workbook)
            Dim sheetCount = book.Worksheets.Count
            Try
                ws.Range("X1").Value2 = "旧内容"
                ' Nothing leaves the name box blank, and No answers the placement question so the
                ' command works over the active sheet instead of adding one.
                Using Answers(Nothing, DialogResult.No)
                    CostTemplateModule.Execute()
                End Using
                Assert.Equal(sheetCount, book.Worksheets.Count)
                Assert.Equal("***专业", CStr(ws.Range("A1").Value2))
                ' X1 lies outside the template's columns, so its being empty shows the sheet was
                ' cleared rather than only overwritten.
                Assert.Null(ws.Range("X1").Value2)
                ' I4 sums the same rows 5 to 104 that P4 sums in the first test.
                Assert.Equal("=SUM(I5:I104)", CStr(ws.Range("I4").Formula))
            Finally
                book.Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub Execute_AgainOverTheSameSheet_KeepsTheFilterButtonsOn()
            Dim ws = TestHost.NewSheet()
            Dim book = CType(ws.Parent, Excel.Workbook)
            Try
                ' Running twice on the same sheet checks that a sheet which already has filter
                ' buttons still has them after the template is written again.
                For run = 1 To 2
                    Using Answers("通风", DialogResult.No)
                        CostTemplateModule.Execute()
                    End Using
                    Assert.True(CBool(ws.AutoFilterMode), "run " & run)
                Next
            Finally
                book.Close(SaveChanges:=False)
            End Try
        End Sub
    End Class
End Namespace
