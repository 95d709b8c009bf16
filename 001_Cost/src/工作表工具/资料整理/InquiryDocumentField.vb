' Defines five inquiry document fields, from Specialty through DocumentDate.
Namespace 工作表工具.资料整理
    Public Enum InquiryDocumentField
        Specialty
        Brand
        ProductName
        ProjectAbbreviation
        DocumentDate
    End Enum
End Namespace
