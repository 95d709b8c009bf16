Namespace 工作表工具.资料整理
    ''' <summary>
    ''' 以 key=value 文本保存询价单整理设置（资料库位置、分类方式）。
    ''' </summary>
    Public NotInheritable Class InquiryDocumentSettingsStore
        ''' <summary>
        ''' Reads and writes the inquiry settings file under the user's application data folder.
        ''' Load starts from defaults and lets each recognized line overwrite one field, so a
        ''' missing, partial or unreadable file still yields usable settings. Save rewrites the
        ''' whole file. Errors on both sides are swallowed.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' 从不返回 Nothing；文件缺失或读取失败时返回默认设置。
        ''' </summary>
        Public Shared Function Load() As InquiryDocumentSettings
            Dim settings As New InquiryDocumentSettings()
            Try
                Dim path = GetSettingsPath()
                If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then Return settings
                For Each lineItem In File.ReadAllLines(path)
                    ' Splits on the first "=" only, so a root path containing "=" stays whole.
                    ' Unknown keys and lines without "=" are ignored, and a repeated key keeps its
                    ' last value.
                    Dim parts = lineItem.Split(New Char() {"="c}, 2)
                    If parts.Length <> 2 Then Continue For
                    Select Case parts(0).Trim()
                        Case "RootFolderPath"
                            settings.RootFolderPath = parts(1).Trim()
                        Case "Mode"
                            ' Only "1" selects PhysicalCopies; any other text falls back to
                            ' ShortcutIndex.
                            settings.Mode = If(parts(1).Trim() = "1", InquiryClassificationMode.PhysicalCopies, InquiryClassificationMode.ShortcutIndex)
                    End Select
                Next
            Catch
            End Try
            Return settings
        End Function

        Public Shared Sub Save(settings As InquiryDocumentSettings)
            Try
                Dim path = GetSettingsPath()
                If String.IsNullOrWhiteSpace(path) Then Return
                Dim normalized = If(settings, New InquiryDocumentSettings())
                File.WriteAllLines(path, New String() {
                    "RootFolderPath=" & If(normalized.RootFolderPath, ""),
                    "Mode=" & CInt(normalized.Mode).ToString()
                })
            Catch
            End Try
        End Sub

        Private Shared Function GetSettingsPath() As String
            Try
                Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ValdeFen")
                If Not Directory.Exists(folder) Then
                    ' The folder is created here so that Save can write without checking. Any
                    ' failure returns an empty path, which makes Load return defaults and Save do
                    ' nothing.
                    Directory.CreateDirectory(folder)
                End If
                Return Path.Combine(folder, "InquiryDocumentSettings.txt")
            Catch
                Return ""
            End Try
        End Function
    End Class
End Namespace
