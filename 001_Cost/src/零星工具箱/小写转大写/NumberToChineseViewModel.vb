' Holds a NumberToChineseFormState for the converter dialog and fills it from selection info and
' conversion output. Null or blank values are replaced with the selection helper's own
' placeholders: "(无)" for the address and "-" for the value.
Namespace 零星工具箱.小写转大写
Public Class NumberToChineseViewModel

    Public ReadOnly Property State As NumberToChineseFormState

    Public Sub New()
        State = New NumberToChineseFormState()
    End Sub

    Public Sub UpdateSelection(ByVal info As NumberToChineseSelectionInfo)
        ' A null info is treated as an empty selection, so both placeholders apply.
        Dim normalizedInfo = If(info, New NumberToChineseSelectionInfo())
        State.CurrentSelectionAddress = If(String.IsNullOrWhiteSpace(normalizedInfo.SelectionAddress),
                                           "(无)",
                                           normalizedInfo.SelectionAddress)
        State.SourceValueText = If(String.IsNullOrWhiteSpace(normalizedInfo.SourceValueText),
                                   "-",
                                   normalizedInfo.SourceValueText)
        State.HasNumericValue = normalizedInfo.HasNumericValue
    End Sub

    Public Sub UpdateConvertedText(ByVal text As String)
        State.ConvertedText = If(text, "")
    End Sub

    Public Function GetSelectionDisplayText() As String
        Return "当前选区: " & If(State.CurrentSelectionAddress, "(无)")
    End Function

    Public Function GetSourceValueDisplayText() As String
        Return "数值: " & If(State.SourceValueText, "-")
    End Function

    ''' <summary>
    ''' Whitespace-only text counts as none, matching the check InsertTextToSelection makes before
    ''' writing.
    ''' </summary>
    Public Function HasConvertedText() As Boolean
        Return Not String.IsNullOrWhiteSpace(State.ConvertedText)
    End Function

End Class
End Namespace
