Imports Excel = Microsoft.Office.Interop.Excel

Namespace AiTests

''' <summary>The knowledge/AI jobs' helpers on top of the shared test host.</summary>
Friend NotInheritable Class AiHost
    Inherits TestHost

    ''' <summary>Saves a one-sheet workbook with these rows as .xlsx and closes it.</summary>
    Public Shared Function SaveWorkbook(fileName As String, ParamArray rows As Object()()) As String
        Dim path = TempFile(fileName)
        Dim sheet = NewSheet(rows)
        Dim book = CType(sheet.Parent, Excel.Workbook)
        book.SaveAs(path)
        book.Close(False)
        Return path
    End Function
End Class

''' <summary>Builds cost libraries straight into the SQLite store (the store the 成本库 panel saves to).</summary>
Friend NotInheritable Class LibraryData
    Private Sub New()
    End Sub

    Public Shared Sub Save(fileName As String, nodeName As String, headers As String(), ParamArray rows As String()())
        Dim data As New Global.Cost.知识库.成本库.CostLibraryData()
        If fileName IsNot Nothing Then
            Dim fileNode As New Global.Cost.知识库.成本库.FileNode With {.FileName = fileName}
            fileNode.Headers.AddRange(headers)
            Dim node As New Global.Cost.知识库.成本库.CostNode With {.Name = nodeName, .Level = 1, .FileName = fileName}
            For Each row In rows
                Dim item As New Global.Cost.知识库.成本库.CostItem()
                For i = 0 To headers.Length - 1
                    item(headers(i)) = If(i < row.Length, row(i), "")
                Next
                node.Items.Add(item)
            Next
            fileNode.RootNodes.Add(node)
            data.FileNodes.Add(fileNode)
            data.Headers.AddRange(headers)
            data.RootNodes.Add(node)
        End If
        Global.Cost.知识库.成本库.CostLibrarySqliteStore.SaveSnapshotState(New Global.Cost.知识库.成本库.LoadSnapshot With {
            .Data = data, .WritebackModeText = "MultiColumn", .HeaderRowIndex = 1})
    End Sub

    Public Shared Sub SaveEmpty()
        Save(Nothing, Nothing, New String() {})
    End Sub
End Class
End Namespace
