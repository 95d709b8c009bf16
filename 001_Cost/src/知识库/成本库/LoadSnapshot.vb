Namespace 知识库.成本库
''' <summary>
''' Reference properties start as Nothing and HeaderRowIndex as 0 until the loader fills them.
''' </summary>
Public Class LoadSnapshot
    Public Property Data As CostLibraryData
    Public Property WritebackModeText As String
    Public Property HeaderRowIndex As Integer
    ''' <summary>
    ''' Two-level lookup keyed by strings, where each leaf pairs a Boolean with a String, the same
    ''' shape as a FieldMappingRow's Enabled and ExcelHeader.
    ''' </summary>
    Public Property PerFileMapping As Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String)))
    Public Property ExcelHeaderNames As List(Of String)
    ''' <summary>
    ''' Header text to an Integer column number.
    ''' </summary>
    Public Property ExcelHeaderColumns As Dictionary(Of String, Integer)
    Public Property QuotaQuantityColumn As String
    Public Property QuotaMaterialLossColumn As String
    Public Property QuotaUnitColumn As String
End Class

''' <summary>
''' Enabled starts False and both strings start as Nothing until they are set.
''' </summary>
Public Class FieldMappingRow
    Public Property Enabled As Boolean
    Public Property LibraryField As String
    Public Property ExcelHeader As String
End Class

End Namespace
