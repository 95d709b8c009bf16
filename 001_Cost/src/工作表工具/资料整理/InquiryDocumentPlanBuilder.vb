Namespace 工作表工具.资料整理
    ''' <summary>
    ''' 目录结构：资料库\询价单总库\文件名（主文件）；资料库\按专业|按品牌|按产品|按项目\取值\（分类入口）。
    ''' </summary>
    Public NotInheritable Class InquiryDocumentPlanBuilder
        ''' <summary>
        ''' Maps a root folder and metadata to every path one save will touch, without writing to
        ''' disk. Build gets the file name from InquiryDocumentNaming, which throws on incomplete
        ''' metadata, and then adds one category entry per field in CategoryFields, in that order.
        ''' Build only continues after validation, so each category value is nonblank and
        ''' GetCategoryFolder never returns an empty folder there.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Const MasterFolderName As String = "询价单总库"

        ''' <summary>
        ''' DocumentDate is absent, so every plan has exactly four category paths.
        ''' </summary>
        Private Shared ReadOnly CategoryFields As InquiryDocumentField() = {
            InquiryDocumentField.Specialty,
            InquiryDocumentField.Brand,
            InquiryDocumentField.ProductName,
            InquiryDocumentField.ProjectAbbreviation}

        Public Shared Function Build(rootFolder As String, metadata As InquiryDocumentMetadata, extension As String, mode As InquiryClassificationMode) As InquiryDocumentSavePlan
            If String.IsNullOrWhiteSpace(rootFolder) Then Throw New ArgumentException("请选择资料库文件夹。")
            Dim fileName = InquiryDocumentNaming.BuildFileName(metadata, extension)
            Dim plan As New InquiryDocumentSavePlan() With {
                .Mode = mode,
                .FileName = fileName,
                .MasterFilePath = Path.Combine(rootFolder.Trim(), MasterFolderName, fileName)
            }
            For Each field In CategoryFields
                Dim folder = GetCategoryFolder(rootFolder, field, GetFieldValue(metadata, field))
                If mode = InquiryClassificationMode.PhysicalCopies Then
                    plan.CategoryOutputPaths.Add(Path.Combine(folder, fileName))
                Else
                    ' Shortcut mode swaps the extension, so X.xlsx becomes X.url in each category
                    ' folder.
                    plan.CategoryOutputPaths.Add(Path.Combine(folder, Path.GetFileNameWithoutExtension(fileName) & ".url"))
                End If
            Next
            Return plan
        End Function

        ''' <summary>
        ''' 资料库或取值为空时返回空字符串；日期字段没有分类文件夹。
        ''' </summary>
        Public Shared Function GetCategoryFolder(rootFolder As String, field As InquiryDocumentField, value As String) As String
            If String.IsNullOrWhiteSpace(rootFolder) OrElse String.IsNullOrWhiteSpace(value) Then Return ""
            Dim categoryName As String
            Select Case field
                Case InquiryDocumentField.Specialty
                    categoryName = "按专业"
                Case InquiryDocumentField.Brand
                    categoryName = "按品牌"
                Case InquiryDocumentField.ProductName
                    categoryName = "按产品"
                Case InquiryDocumentField.ProjectAbbreviation
                    categoryName = "按项目"
                Case Else
                    Return ""
            End Select
            ' The value is sanitized like a file-name part, so a value containing "/" gives one
            ' folder with "_" rather than nested folders.
            Return Path.Combine(rootFolder.Trim(), categoryName, InquiryDocumentNaming.SanitizePart(value))
        End Function

        Private Shared Function GetFieldValue(metadata As InquiryDocumentMetadata, field As InquiryDocumentField) As String
            Select Case field
                Case InquiryDocumentField.Specialty
                    Return metadata.Specialty
                Case InquiryDocumentField.Brand
                    Return metadata.Brand
                Case InquiryDocumentField.ProductName
                    Return metadata.ProductName
                Case InquiryDocumentField.ProjectAbbreviation
                    Return metadata.ProjectAbbreviation
                ' Reached only for DocumentDate, which Build never requests.
                Case Else
                    Return metadata.DocumentDate
            End Select
        End Function
    End Class
End Namespace
