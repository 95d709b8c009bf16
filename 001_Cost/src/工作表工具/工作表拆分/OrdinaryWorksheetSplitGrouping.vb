Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq

Namespace 工作表工具.工作表拆分
''' <summary>
''' Shared helpers that turn raw row candidates into named groups of six-value output rows; the
''' private constructor keeps the class from being instantiated.
''' </summary>
Public NotInheritable Class OrdinaryWorksheetSplitGrouping

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds groups in the order each name first appears: for candidates with group values "A ",
    ''' "B", "A", the result is group A with two rows, then group B with one row.
    ''' </summary>
    Public Shared Function Analyze(candidates As IEnumerable(Of OrdinaryWorksheetSplitRowCandidate)) As OrdinaryWorksheetSplitAnalysis
        Dim analysis As New OrdinaryWorksheetSplitAnalysis()

        If candidates Is Nothing Then
            Return analysis
        End If

        ' Ordinal keys make matching case-sensitive, so "a" and "A" form separate groups.
        Dim groupMap As New Dictionary(Of String, OrdinaryWorksheetSplitGroup)(StringComparer.Ordinal)

        For Each candidate As OrdinaryWorksheetSplitRowCandidate In candidates
            If candidate Is Nothing Then
                Continue For
            End If

            Dim groupName As String = NormalizeGroupName(candidate.GroupValue)

            ' The blank-group check runs first, so a row that is blank in both respects is counted
            ' only in SkippedBlankGroupRowCount.
            If groupName.Length = 0 Then
                analysis.SkippedBlankGroupRowCount += 1
                Continue For
            End If

            If IsOutputRowBlank(candidate.OutputValues) Then
                analysis.SkippedBlankDataRowCount += 1
                Continue For
            End If

            Dim group As OrdinaryWorksheetSplitGroup = Nothing
            If Not groupMap.TryGetValue(groupName, group) Then
                group = New OrdinaryWorksheetSplitGroup(groupName)
                groupMap.Add(groupName, group)
                analysis.Groups.Add(group)
            End If

            group.Rows.Add(CloneOutputValues(candidate.OutputValues))
            analysis.IncludedRowCount += 1
        Next

        Return analysis
    End Function

    Public Shared Function NormalizeGroupName(value As Object) As String
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return ""
        End If

        ' Numbers and dates are formatted with the current culture, so the same cell value can
        ' give different group names under different regional settings.
        Return Convert.ToString(value, CultureInfo.CurrentCulture).Trim()
    End Function

    ''' <summary>
    ''' Whitespace-only strings count as blank, but any non-string value, even 0 or False, makes the
    ''' row non-blank.
    ''' </summary>
    Public Shared Function IsOutputRowBlank(values As Object()) As Boolean
        If values Is Nothing OrElse values.Length = 0 Then
            Return True
        End If

        For Each value As Object In values
            If Not IsBlankValue(value) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function CloneOutputValues(values As Object()) As Object()
        ' An upper bound of 5 gives six slots, one for each output column; longer inputs are
        ' truncated, and shorter ones leave Nothing in the remaining slots.
        Dim cloned(5) As Object

        If values Is Nothing Then
            Return cloned
        End If

        Dim count As Integer = Math.Min(cloned.Length, values.Length)
        Array.Copy(values, cloned, count)

        Return cloned
    End Function

    Private Shared Function IsBlankValue(value As Object) As Boolean
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return True
        End If

        If TypeOf value Is String Then
            Return CType(value, String).Trim().Length = 0
        End If

        Return False
    End Function
End Class
End Namespace
