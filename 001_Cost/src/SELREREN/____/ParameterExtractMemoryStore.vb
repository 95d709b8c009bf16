Imports System.Globalization
Imports System.IO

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

    ''' <summary>
    ''' Returns Nothing when nothing was saved or the file cannot be read.
    ''' </summary>
    Public Shared Function Load() As ParameterExtractMemory
        Try
            If Not File.Exists(MemoryFilePath) Then Return Nothing

            Dim root = XDocument.Load(MemoryFilePath).Root
            If root Is Nothing Then Return Nothing

            Dim categoryIndex As Integer = 0
            Integer.TryParse(GetAttribute(root, "FormulaCategoryIndex"), categoryIndex)
            Dim memory As New ParameterExtractMemory With {
                .RuleText = GetAttribute(root, "RuleText"),
                .FormulaCategoryIndex = categoryIndex,
                .MaterialFormulaName = GetAttribute(root, "MaterialFormulaName"),
                .LaborFormulaName = GetAttribute(root, "LaborFormulaName")
            }

            For Each rowElement In root.Elements("Row")
                Dim index As Integer = 0
                Dim sourceRow As Integer = 0
                Dim sourceColumn As Integer = 0
                Integer.TryParse(GetAttribute(rowElement, "Index"), index)
                Integer.TryParse(GetAttribute(rowElement, "SourceRow"), sourceRow)
                Integer.TryParse(GetAttribute(rowElement, "SourceColumn"), sourceColumn)

                Dim resultValue As Double? = Nothing
                Dim parsed As Double
                If Double.TryParse(GetAttribute(rowElement, "ResultValue"), NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then
                    resultValue = parsed
                End If

                memory.Rows.Add(New ParameterExtractMemoryRow With {
                    .Index = index,
                    .Address = GetAttribute(rowElement, "Address"),
                    .WorksheetName = GetAttribute(rowElement, "WorksheetName"),
                    .SourceRow = sourceRow,
                    .SourceColumn = sourceColumn,
                    .SourceText = GetAttribute(rowElement, "SourceText"),
                    .P1 = GetAttribute(rowElement, "P1"),
                    .P2 = GetAttribute(rowElement, "P2"),
                    .P3 = GetAttribute(rowElement, "P3"),
                    .Brand = GetAttribute(rowElement, "Brand"),
                    .CopperPrice = GetAttribute(rowElement, "CopperPrice"),
                    .ProcessFee = GetAttribute(rowElement, "ProcessFee"),
                    .ResultText = GetAttribute(rowElement, "ResultText"),
                    .ResultValue = resultValue,
                    .ExcelFormula = GetAttribute(rowElement, "ExcelFormula"),
                    .ErrorText = GetAttribute(rowElement, "ErrorText")
                })
            Next

            Return memory
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Sub Save(memory As ParameterExtractMemory)
        If memory Is Nothing Then Return

        Try
            Dim directoryPath = Path.GetDirectoryName(MemoryFilePath)
            If Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            Dim root As New XElement("ParameterExtractMemory")
            root.SetAttributeValue("RuleText", If(memory.RuleText, ""))
            root.SetAttributeValue("FormulaCategoryIndex", memory.FormulaCategoryIndex.ToString(CultureInfo.InvariantCulture))
            root.SetAttributeValue("MaterialFormulaName", If(memory.MaterialFormulaName, ""))
            root.SetAttributeValue("LaborFormulaName", If(memory.LaborFormulaName, ""))

            If memory.Rows IsNot Nothing Then
                For Each r In memory.Rows
                    If r Is Nothing Then Continue For
                    Dim rowElement As New XElement("Row")
                    rowElement.SetAttributeValue("Index", r.Index.ToString(CultureInfo.InvariantCulture))
                    rowElement.SetAttributeValue("Address", If(r.Address, ""))
                    rowElement.SetAttributeValue("WorksheetName", If(r.WorksheetName, ""))
                    rowElement.SetAttributeValue("SourceRow", r.SourceRow.ToString(CultureInfo.InvariantCulture))
                    rowElement.SetAttributeValue("SourceColumn", r.SourceColumn.ToString(CultureInfo.InvariantCulture))
                    rowElement.SetAttributeValue("SourceText", If(r.SourceText, ""))
                    rowElement.SetAttributeValue("P1", If(r.P1, ""))
                    rowElement.SetAttributeValue("P2", If(r.P2, ""))
                    rowElement.SetAttributeValue("P3", If(r.P3, ""))
                    rowElement.SetAttributeValue("Brand", If(r.Brand, ""))
                    rowElement.SetAttributeValue("CopperPrice", If(r.CopperPrice, ""))
                    rowElement.SetAttributeValue("ProcessFee", If(r.ProcessFee, ""))
                    rowElement.SetAttributeValue("ResultText", If(r.ResultText, ""))
                    If r.ResultValue.HasValue Then
                        rowElement.SetAttributeValue("ResultValue", r.ResultValue.Value.ToString("R", CultureInfo.InvariantCulture))
                    End If
                    rowElement.SetAttributeValue("ExcelFormula", If(r.ExcelFormula, ""))
                    rowElement.SetAttributeValue("ErrorText", If(r.ErrorText, ""))
                    root.Add(rowElement)
                Next
            End If

            Dim doc As New XDocument(root)
            doc.Save(MemoryFilePath)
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

    Private Shared Function GetAttribute(element As XElement, name As String) As String
        Dim attr = element.Attribute(name)
        If attr Is Nothing Then Return ""
        Return If(attr.Value, "")
    End Function
End Class
End Namespace
