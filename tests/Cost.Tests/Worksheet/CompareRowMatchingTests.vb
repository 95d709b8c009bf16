Imports Cost.工作表工具.工作表对比

Namespace WorksheetTests

''' <summary>
''' The compare's row matching (WorksheetCompareModule.AlignRowsByHash):
''' equal rows pair by content wherever they stand, a changed row pairs with its old self, an
''' unrelated row is added/deleted, and the comparison options decide what counts as equal.
''' </summary>
Public Class CompareRowMatchingTests
    Private Const ModuleType As String = "Cost.工作表工具.工作表对比.WorksheetCompareModule"

    ''' <summary>
    ''' Builds a two-dimensional array with lower bounds of 1, the shape Excel returns for a range's
    ''' values. Cells beyond a shorter row's length stay Nothing, and the width is that of the
    ''' longest row.
    ''' </summary>
    Private Shared Function Data(ParamArray rows As Object()()) As Object(,)
        Dim cols = rows.Max(Function(r) r.Length)
        Dim arr = DirectCast(Array.CreateInstance(GetType(Object), New Integer() {rows.Length, cols}, New Integer() {1, 1}), Object(,))
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                arr(r + 1, c + 1) = rows(r)(c)
            Next
        Next
        Return arr
    End Function

    ''' <summary>
    ''' Pairs every column with itself as Matched, so only row matching is exercised. The old
    ''' sheet's column count is passed for both sides, so both arrays must have the same width. The
    ''' four trailing arguments are passed as Nothing.
    ''' </summary>
    Private Shared Function Align(oldData As Object(,), newData As Object(,), opts As CompareOptions) As List(Of AlignedRow)
        Dim cols = oldData.GetLength(1)
        Dim alignedCols As New List(Of AlignedCol)()
        For c = 1 To cols
            alignedCols.Add(New AlignedCol() With {.OldColIndex = c, .NewColIndex = c, .ColType = ColChangeType.Matched})
        Next
        Return CType(WorksheetHost.CallShared(ModuleType, "AlignRowsByHash", oldData, newData,
            oldData.GetLength(0), cols, newData.GetLength(0), cols, alignedCols, opts, Nothing, Nothing, Nothing, Nothing), List(Of AlignedRow))
    End Function

    ''' <summary>
    ''' Single throws unless exactly one aligned row carries that old index, so each lookup also
    ''' checks that the old row was paired exactly once.
    ''' </summary>
    Private Shared Function Pair(rows As List(Of AlignedRow), oldRow As Integer) As AlignedRow
        Return rows.Single(Function(r) r.OldRowIndex = oldRow)
    End Function

    <Fact>
    Public Sub ChangedRowPairsWithItsOldSelf_UnrelatedRowsAreAddedAndDeleted()
        Dim oldData = Data(
            New Object() {"A01", "给水管DN25", "m", 10},
            New Object() {"A02", "给水管DN32", "m", 20},
            New Object() {"A03", "闸阀DN50", "个", 4})
        Dim newData = Data(
            New Object() {"A01", "给水管DN25", "m", 10},
            New Object() {"A02", "给水管DN32", "m", 25},
            New Object() {"B01", "电缆桥架200x100", "米", 35.5})
        ' New row 2 differs only in quantity (20 → 25) and keeps its code, name and unit, so it
        ' pairs with old row 2 as Matched. Old row 3 (A03) shares nothing with B01, so it is
        ' Deleted and new row 3 is Added.
        Dim rows = Align(oldData, newData, New CompareOptions())

        Assert.Equal(RowChangeType.Matched, Pair(rows, 1).RowType)
        Assert.Equal(2, Pair(rows, 2).NewRowIndex)
        Assert.Equal(RowChangeType.Matched, Pair(rows, 2).RowType)
        Assert.Equal(RowChangeType.Deleted, Pair(rows, 3).RowType)
        Assert.Contains(rows, Function(r) r.RowType = RowChangeType.Added AndAlso r.NewRowIndex = 3)
    End Sub

    <Fact>
    Public Sub EqualRowsPairByContent_WhenTheirOrderChanges()
        Dim oldData = Data(
            New Object() {"A01", "给水管DN25", "m", 10},
            New Object() {"A02", "给水管DN32", "m", 20},
            New Object() {"A03", "闸阀DN50", "个", 4})
        Dim newData = Data(
            New Object() {"A03", "闸阀DN50", "个", 4},
            New Object() {"A01", "给水管DN25", "m", 10},
            New Object() {"A02", "给水管DN32", "m", 20})
        Dim rows = Align(oldData, newData, New CompareOptions())

        ' A pure reordering maps old row 1 to new row 2, 2 to 3, and 3 to 1, with nothing added or
        ' deleted.
        Assert.Equal(2, Pair(rows, 1).NewRowIndex)
        Assert.Equal(3, Pair(rows, 2).NewRowIndex)
        Assert.Equal(1, Pair(rows, 3).NewRowIndex)
        Assert.DoesNotContain(rows, Function(r) r.RowType = RowChangeType.Added OrElse r.RowType = RowChangeType.Deleted)
    End Sub

    <Fact>
    Public Sub Options_DecideWhetherCaseSpacesAndNumberFormsAreEqual()
        Dim oldData = Data(New Object() {"abc ", "1.0", "x"})
        Dim newData = Data(New Object() {"ABC", "1", "x"})

        ' With all three ignore options on, "abc " and "ABC" are equal after trimming and case
        ' folding, and "1.0" and "1" are equal as numbers, so the one row pairs as Matched.
        ' Structure comparison is off in both option sets.
        Dim lenient = Align(oldData, newData, New CompareOptions() With {.IgnoreCase = True, .IgnoreTrimSpaces = True, .IgnoreNumPrecision = True, .SmartStructureCompare = False})
        Assert.Single(lenient)
        Assert.Equal(RowChangeType.Matched, lenient(0).RowType)

        Dim strict = New CompareOptions() With {.IgnoreCase = False, .IgnoreTrimSpaces = False, .IgnoreNumPrecision = False, .SmartStructureCompare = False}
        ' CompareValues is called directly. With strict options, both the trailing space and the
        ' case difference make the values unequal. The second call turns on only the case and
        ' space options.
        Assert.False(CBool(WorksheetHost.CallShared(ModuleType, "CompareValues", "abc ", "ABC", strict)))
        Assert.True(CBool(WorksheetHost.CallShared(ModuleType, "CompareValues", "abc ", "ABC", New CompareOptions() With {.IgnoreCase = True, .IgnoreTrimSpaces = True})))
    End Sub
End Class
End Namespace
