Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.资料整理
    ''' <summary>
    ''' 按计划保存询价单：工作簿另存为主文件，再在各分类文件夹建立入口（.url 索引或实体副本）。
    ''' </summary>
    Public NotInheritable Class InquiryDocumentOrganizerService
        ''' <summary>
        ''' Carries out a save plan against a live Excel workbook. Callers can first ask
        ''' FindExistingOutputs which targets would be overwritten, then call Save. Save writes the
        ''' master file through Excel before creating any category entry, because every entry is
        ''' either a copy of that file on disk or a link to it. OpenFolder lets the caller show a
        ''' library folder afterward.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function GetWorkbookFullName(workbook As Excel.Workbook) As String
            If workbook Is Nothing Then Return ""
            Try
                ' Any failure reading FullName gives an empty string, which then matches no plan
                ' path.
                Return If(workbook.FullName, "")
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 尚未保存过的工作簿（无扩展名）按 .xlsx 处理。
        ''' </summary>
        Public Shared Function GetWorkbookExtension(workbook As Excel.Workbook) As String
            Dim ext = ""
            Try
                ext = Path.GetExtension(workbook.Name)
            Catch
            End Try
            Return If(String.IsNullOrWhiteSpace(ext), ".xlsx", ext.ToLowerInvariant())
        End Function

        ''' <summary>
        ''' 计划中已存在的目标文件（当前工作簿自身除外）。
        ''' </summary>
        Public Shared Function FindExistingOutputs(plan As InquiryDocumentSavePlan, workbookFullName As String) As List(Of String)
            Dim result As New List(Of String)()
            If plan Is Nothing Then Return result
            For Each target In {plan.MasterFilePath}.Concat(plan.CategoryOutputPaths)
                ' Skipped because saving onto the workbook's own path is a plain Save, not an
                ' overwrite of another file.
                If String.Equals(target, workbookFullName, StringComparison.OrdinalIgnoreCase) Then Continue For
                If File.Exists(target) Then result.Add(target)
            Next
            Return result
        End Function

        Public Shared Function Save(app As Excel.Application, workbook As Excel.Workbook, plan As InquiryDocumentSavePlan) As InquiryDocumentSaveResult
            If workbook Is Nothing Then Throw New ArgumentNullException(NameOf(workbook))
            If plan Is Nothing Then Throw New ArgumentNullException(NameOf(plan))

            Directory.CreateDirectory(Path.GetDirectoryName(plan.MasterFilePath))
            Dim alerts As Boolean = True
            ' Alerts are switched off so SaveAs over an existing master file does not stop to ask;
            ' the previous value is restored in Finally even when saving throws.
            Try : alerts = app.DisplayAlerts : app.DisplayAlerts = False : Catch : End Try
            Try
                ' When the workbook already sits at the master path a plain Save is enough;
                ' otherwise SaveAs writes it to that path.
                If Not String.Equals(GetWorkbookFullName(workbook), plan.MasterFilePath, StringComparison.OrdinalIgnoreCase) Then
                    workbook.SaveAs(plan.MasterFilePath)
                Else
                    workbook.Save()
                End If
            Finally
                Try : app.DisplayAlerts = alerts : Catch : End Try
            End Try

            Dim result As New InquiryDocumentSaveResult() With {.MasterFilePath = plan.MasterFilePath}
            result.OutputPaths.Add(plan.MasterFilePath)
            For Each target In plan.CategoryOutputPaths
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                If plan.Mode = InquiryClassificationMode.PhysicalCopies Then
                    ' The third argument allows overwriting an existing copy in the category
                    ' folder.
                    File.Copy(plan.MasterFilePath, target, True)
                Else
                    ' The entry is an Internet shortcut whose URL is the file URI of the master
                    ' file, so it points to the master instead of holding data of its own.
                    File.WriteAllLines(target, {"[InternetShortcut]", "URL=" & New Uri(plan.MasterFilePath).AbsoluteUri})
                End If
                result.OutputPaths.Add(target)
                result.ClassificationCount += 1
            Next
            Return result
        End Function

        Public Shared Sub OpenFolder(path As String)
            If String.IsNullOrWhiteSpace(path) Then Return
            Directory.CreateDirectory(path)
            ' The path is quoted so that a path with spaces reaches explorer as one argument. The
            ' folder is created first so that a category that does not exist yet still opens.
            Process.Start("explorer.exe", """" & path & """")
        End Sub
    End Class
End Namespace
