' Groups data rows by their trimmed name, feature and unit texts, and reports every row of a group
' whose unit-price texts are not all the same. Prices are compared as trimmed strings, ignoring
' case, so a number 12.5 and the text 12.50 count as different prices. Columns and rows are
' shifted from sheet to array positions by the range's left column and top row, and the scan stops
' with no issues if any of the four columns is unmapped or outside the array. Each issue sits on
' the row's price cell and lists every distinct price in its group.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' 全费用综合单价一致性检查规则
''' 检查"名称+特征+单位"相同但单价不一致的问题。
''' </summary>
Public Class UnitPriceConsistencyRule
    Implements IAuditRule

    Private _Enabled As Boolean = True           ' 规则是否启用

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return "全费用综合单价不一致"
        End Get
    End Property

    Public ReadOnly Property DefaultSeverity As String Implements IAuditRule.DefaultSeverity
        Get
            Return "Medium"
        End Get
    End Property

    Public Property Enabled As Boolean Implements IAuditRule.Enabled
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public Sub [Scan](context As AuditScanContext) Implements IAuditRule.Scan
        If context.ColumnMapping Is Nothing Then Return
        Dim mapping As AuditColumnMapping = context.ColumnMapping

        ' 需要名称列、特征列、单位列、单价列都存在
        Dim nameLetter As String = mapping.ColName
        Dim featureLetter As String = mapping.ColFeature
        Dim unitLetter As String = mapping.ColUnit
        Dim priceLetter As String = mapping.ColUnitPrice
        If String.IsNullOrWhiteSpace(nameLetter) OrElse
           String.IsNullOrWhiteSpace(featureLetter) OrElse
           String.IsNullOrWhiteSpace(unitLetter) OrElse
           String.IsNullOrWhiteSpace(priceLetter) Then Return

        Dim nameIdx As Integer = FormulaAuditEngine.ColumnLetterToIndex(nameLetter)
        Dim featureIdx As Integer = FormulaAuditEngine.ColumnLetterToIndex(featureLetter)
        Dim unitIdx As Integer = FormulaAuditEngine.ColumnLetterToIndex(unitLetter)
        Dim priceIdx As Integer = FormulaAuditEngine.ColumnLetterToIndex(priceLetter)
        If nameIdx <= 0 OrElse featureIdx <= 0 OrElse unitIdx <= 0 OrElse priceIdx <= 0 Then Return

        Dim arr As Object(,) = context.Values
        If arr Is Nothing Then Return

        Dim rng As Range = context.Range
        Dim rangeTopRow As Integer = 0
        Dim rangeLeftCol As Integer = 0
        Try
            rangeTopRow = rng.Row
        Catch
            Return
        End Try
        Try
            rangeLeftCol = rng.Column
        Catch
            Return
        End Try

        Dim totalRows As Integer = arr.GetLength(0)
        Dim totalCols As Integer = arr.GetLength(1)
        Dim nameArrCol As Integer = nameIdx - rangeLeftCol + 1
        Dim featureArrCol As Integer = featureIdx - rangeLeftCol + 1
        Dim unitArrCol As Integer = unitIdx - rangeLeftCol + 1
        Dim priceArrCol As Integer = priceIdx - rangeLeftCol + 1
        If nameArrCol < 1 OrElse nameArrCol > totalCols OrElse
           featureArrCol < 1 OrElse featureArrCol > totalCols OrElse
           unitArrCol < 1 OrElse unitArrCol > totalCols OrElse
           priceArrCol < 1 OrElse priceArrCol > totalCols Then Return

        Dim arrStartRow As Integer = mapping.StartRow - rangeTopRow + 1
        If arrStartRow < 1 Then arrStartRow = 1

        ' 按 (名称 + 特征 + 单位) 分组，收集每组的行号和单价值
        Dim groups As New Dictionary(Of String, List(Of Tuple(Of Integer, String)))

        For r As Integer = arrStartRow To totalRows
            Dim nameVal As String = SafeStr(arr(r, nameArrCol))
            Dim featureVal As String = SafeStr(arr(r, featureArrCol))
            Dim unitVal As String = SafeStr(arr(r, unitArrCol))
            ' A row is skipped only when both name and feature are blank; a row with only a unit
            ' or price is ignored, but one with a name and no unit still forms a group.
            If String.IsNullOrWhiteSpace(nameVal) AndAlso String.IsNullOrWhiteSpace(featureVal) Then Continue For

            ' The key joins the three texts with tabs; the dictionary's default comparer makes
            ' grouping case-sensitive, unlike the price comparison below, which ignores case.
            Dim groupKey As String = nameVal & vbTab & featureVal & vbTab & unitVal
            Dim priceVal As String = SafeStr(arr(r, priceArrCol))

            If Not groups.ContainsKey(groupKey) Then
                groups(groupKey) = New List(Of Tuple(Of Integer, String))
            End If
            ' Rows are kept in scan order, so the first row's price is the reference for the
            ' group.
            groups(groupKey).Add(Tuple.Create(r, priceVal))
        Next

        ' 检查每个有≥2行的分组
        For Each kvp In groups
            Dim rows As List(Of Tuple(Of Integer, String)) = kvp.Value
            ' A single row has nothing to compare with, so it is never reported.
            If rows.Count < 2 Then Continue For

            ' Example: prices 10, 10, 12 make the third row differ, so all three rows are reported
            ' with the summary 10、12.
            Dim firstPrice As String = rows(0).Item2
            Dim allSame As Boolean = True
            For i As Integer = 1 To rows.Count - 1
                If Not String.Equals(rows(i).Item2, firstPrice, StringComparison.OrdinalIgnoreCase) Then
                    allSame = False
                    Exit For
                End If
            Next

            If Not allSame Then
                ' 收集不一致的不同价格值
                Dim differentPrices As New List(Of String)
                ' Collects distinct prices in first-seen order with a linear case-insensitive
                ' search, so the summary follows sheet order.
                For Each row As Tuple(Of Integer, String) In rows
                    Dim pv As String = row.Item2
                    Dim alreadyAdded As Boolean = False
                    For Each existing As String In differentPrices
                        If String.Equals(existing, pv, StringComparison.OrdinalIgnoreCase) Then
                            alreadyAdded = True
                            Exit For
                        End If
                    Next
                    If Not alreadyAdded Then differentPrices.Add(pv)
                Next

                Dim priceSummary As String = String.Join("、", differentPrices)
                ' Splitting the key recovers the name, feature and unit for the detail text.
                Dim parts As String() = kvp.Key.Split(vbTab)
                For Each row As Tuple(Of Integer, String) In rows
                    Dim cell As Range = context.GetCellFromArray(row.Item1, priceArrCol)
                    Dim desc As String = "全费用综合单价不一致：当前=" & row.Item2 & "，同组存在：" & priceSummary
                    Dim detail As String = "项目名称=" & parts(0) & "，特征=" & parts(1) & "，单位=" & parts(2) &
                                           "，行" & CStr(rangeTopRow + row.Item1 - 1)
                    context.AddIssue(DefaultSeverity, Name, cell, desc, detail, False, Nothing, Nothing)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empty cells become empty strings and values are trimmed, so " A " and "A" fall into the same
    ''' group.
    ''' </summary>
    Private Shared Function SafeStr(v As Object) As String
        If v Is Nothing Then Return ""
        Return v.ToString().Trim()
    End Function

    ''' <summary>
    ''' No automatic correction; always returns False.
    ''' </summary>
    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Application) As Boolean Implements IAuditRule.TryAutoFix
        Return False
    End Function
End Class
