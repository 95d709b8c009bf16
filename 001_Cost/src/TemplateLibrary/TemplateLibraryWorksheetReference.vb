Namespace TemplateLibrary
''' <summary>
''' One visible worksheet listed in an OOXML workbook: its sheet name and the zip entry path of its
''' part (for example "xl/worksheets/sheet1.xml").
''' </summary>
Friend Class TemplateLibraryWorksheetReference
    Public Property Name As String = ""
    Public Property Path As String = ""
End Class
End Namespace
