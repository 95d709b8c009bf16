' Plain data holders for the template library: one describes a stored template file and its
' visible sheet names, one reports which sheets a load added to a workbook, and one carries a
' sheet's text grid and column widths read directly from a workbook package.
Imports Microsoft.Office.Interop.Excel

Namespace TemplateLibrary

    Public NotInheritable Class TemplateLibraryItem
        Public Property Name As String
        Public Property FilePath As String
        Public Property SheetCount As Integer
        Public Property SheetNames As List(Of String)

        Public Sub New()
            Me.Name = ""
            Me.FilePath = ""
            Me.SheetNames = New List(Of String)()
        End Sub
    End Class

    Public NotInheritable Class TemplateLibraryLoadResult
        Public Property LoadedWorksheetCount As Integer
        Public Property LoadedWorksheetNames As List(Of String)

        Public Sub New()
            Me.LoadedWorksheetNames = New List(Of String)()
        End Sub
    End Class

    Friend NotInheritable Class TemplateLibrarySheetData
        Public Property Name As String
        Public Property Rows As List(Of List(Of String))
        ''' <summary>
        ''' Keys are 1-based column numbers. The reader fills them from column ranges and stores
        ''' only widths above zero.
        ''' </summary>
        Public Property ColumnWidths As Dictionary(Of Integer, Double)

        Public Sub New()
            Me.Name = ""
            Me.Rows = New List(Of List(Of String))()
            Me.ColumnWidths = New Dictionary(Of Integer, Double)()
        End Sub
    End Class

End Namespace
