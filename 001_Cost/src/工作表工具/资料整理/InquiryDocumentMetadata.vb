Namespace 工作表工具.资料整理
    ''' <summary>
    ''' 询价单命名信息（专业、品牌名、产品名称、项目缩写、日期）。
    ''' </summary>
    Public NotInheritable Class InquiryDocumentMetadata
        ''' <summary>
        ''' Plain holder of the five naming fields; each defaults to an empty string, so validation
        ''' sees blanks rather than Nothing.
        ''' </summary>
        Public Property Specialty As String = ""
        Public Property Brand As String = ""
        Public Property ProductName As String = ""
        Public Property ProjectAbbreviation As String = ""
        Public Property DocumentDate As String = ""
    End Class
End Namespace
