Imports System.Xml.Serialization

Namespace SELREREN.参数提取
''' <summary>
''' What the parameter extract dialog remembers between openings: the rule, the chosen formulas
''' and the grid rows.
''' </summary>
Public Class ParameterExtractMemory
    Public Property RuleText As String = ""
    Public Property FormulaCategoryIndex As Integer
    Public Property MaterialFormulaName As String = ""
    Public Property LaborFormulaName As String = ""
    Public Property Rows As List(Of ParameterExtractMemoryRow) = New List(Of ParameterExtractMemoryRow)
End Class

Public Class ParameterExtractMemoryRow
    Public Property Index As Integer
    Public Property Address As String = ""
    Public Property WorksheetName As String = ""
    Public Property SourceRow As Integer
    Public Property SourceColumn As Integer
    Public Property SourceText As String = ""
    Public Property P1 As String = ""
    Public Property P2 As String = ""
    Public Property P3 As String = ""
    Public Property Brand As String = ""
    Public Property CopperPrice As String = ""
    Public Property ProcessFee As String = ""
    Public Property ResultText As String = ""
    Public Property ResultValue As Double?
    Public Property ExcelFormula As String = ""
    Public Property ErrorText As String = ""
End Class

''' <summary>
''' Keeps the dialog memory in an XML file beside the formula library, under the roaming
''' application data folder.
''' </summary>
Public NotInheritable Class ParameterExtractMemoryStore
    Private Sub New()
    End Sub

    Private Shared ReadOnly MemoryFilePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "HKCostTools",
        "ParameterExtractMemory.xml")

    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(ParameterExtractMemory))

    ''' <summary>
    ''' Returns Nothing when nothing was saved or the file cannot be read.
    ''' </summary>
    Public Shared Function Load() As ParameterExtractMemory
        Try
            If Not File.Exists(MemoryFilePath) Then Return Nothing
            Using stream = File.OpenRead(MemoryFilePath)
                Return TryCast(Serializer.Deserialize(stream), ParameterExtractMemory)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Sub Save(memory As ParameterExtractMemory)
        If memory Is Nothing Then Return
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(MemoryFilePath))
            Using stream = File.Create(MemoryFilePath)
                Serializer.Serialize(stream, memory)
            End Using
        Catch
        End Try
    End Sub

    Public Shared Sub Clear()
        Try
            If File.Exists(MemoryFilePath) Then
                File.Delete(MemoryFilePath)
            End If
        Catch
        End Try
    End Sub
End Class
End Namespace
