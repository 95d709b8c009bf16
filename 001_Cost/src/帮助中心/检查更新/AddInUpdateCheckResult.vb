' Carries the outcome of an add-in update check or install step as one object: a state, the
' current and offered versions, a user-facing message, and optional installer, host and error
' details. Shared factory functions build each outcome and set only the fields that state needs.
' The rest stay at Nothing or False, so callers should branch on State or HasUpdate rather than on
' which fields are filled. The properties are writable, so DownloadUrl, InstallerFileName, Sha256
' and ReleaseNotes, which no factory sets, have to be assigned by the caller after construction.
Namespace 帮助中心.检查更新

    Friend Class AddInUpdateCheckResult
        Public Property State As AddInUpdateState
        Public Property CurrentVersion As Version
        Public Property AvailableVersion As Version
        Public Property Message As String
        Public Property ErrorDetail As String
        Public Property RestartRequired As Boolean
        Public Property HostKind As String
        Public Property DownloadUrl As String
        Public Property InstallerFileName As String
        Public Property Sha256 As String
        Public Property ReleaseNotes As String
        Public Property InstallerPath As String

        ''' <summary>
        ''' True for both the optional and the required update states. Updated, InstallerReady and
        ''' InstallerStarted give False even though they carry an AvailableVersion, so code that
        ''' only tests HasUpdate treats them like no update.
        ''' </summary>
        Public ReadOnly Property HasUpdate() As Boolean
            Get
                Return State = AddInUpdateState.UpdateAvailable OrElse State = AddInUpdateState.UpdateRequired
            End Get
        End Property

        Public Shared Function NotNetworkDeployed(currentVersion As Version) As AddInUpdateCheckResult
            Return New AddInUpdateCheckResult() With {
                .State = AddInUpdateState.NotNetworkDeployed,
                .CurrentVersion = currentVersion,
                .Message = "当前插件不是通过 ClickOnce 网络发布地址安装的，无法使用工具栏自动更新。请从门户网站下载安装包后再验证更新流程。"
            }
        End Function

        Public Shared Function NoUpdate(currentVersion As Version) As AddInUpdateCheckResult
            Return New AddInUpdateCheckResult() With {
                .State = AddInUpdateState.NoUpdate,
                .CurrentVersion = currentVersion,
                .Message = "当前已是最新版本。"
            }
        End Function

        ''' <summary>
        ''' isRequired picks the state and the message together. For example, passing True yields
        ''' UpdateRequired with the mandatory-update text, and HasUpdate is True whichever way the
        ''' flag is set.
        ''' </summary>
        Public Shared Function UpdateAvailable(currentVersion As Version, availableVersion As Version, isRequired As Boolean) As AddInUpdateCheckResult
            Return New AddInUpdateCheckResult() With {
                .State = If(isRequired, AddInUpdateState.UpdateRequired, AddInUpdateState.UpdateAvailable),
                .CurrentVersion = currentVersion,
                .AvailableVersion = availableVersion,
                .Message = If(isRequired, "发现必须安装的新版本。", "发现新版本，可立即更新。")
            }
        End Function

        ''' <summary>
        ''' RestartRequired is set because, as the message tells the user, the downloaded update
        ''' only applies after the host is closed and reopened.
        ''' </summary>
        Public Shared Function Updated(currentVersion As Version, availableVersion As Version) As AddInUpdateCheckResult
            Return New AddInUpdateCheckResult() With {
                .State = AddInUpdateState.Updated,
                .CurrentVersion = currentVersion,
                .AvailableVersion = availableVersion,
                .RestartRequired = True,
                .Message = "更新已下载。请保存当前工作簿，关闭并重新打开 Excel 后生效。"
            }
        End Function

        Public Shared Function InstallerStarted(currentVersion As Version,
                                                availableVersion As Version,
                                                hostKind As String,
                                                installerPath As String) As AddInUpdateCheckResult
            Return New AddInUpdateCheckResult() With {
                .State = AddInUpdateState.InstallerStarted,
                .CurrentVersion = currentVersion,
                .AvailableVersion = availableVersion,
                .HostKind = hostKind,
                .InstallerPath = installerPath,
                .RestartRequired = True,
                .Message = "安装程序已启动。请保存当前文档，完全关闭 Excel/WPS，再在安装程序中完成更新。"
            }
        End Function

        ''' <summary>
        ''' Unlike InstallerStarted, this leaves RestartRequired False and uses a message saying the
        ''' installer is about to start, so it marks the step before launch.
        ''' </summary>
        Public Shared Function InstallerReady(currentVersion As Version,
                                              availableVersion As Version,
                                              hostKind As String,
                                              installerPath As String) As AddInUpdateCheckResult
            Return New AddInUpdateCheckResult() With {
                .State = AddInUpdateState.InstallerReady,
                .CurrentVersion = currentVersion,
                .AvailableVersion = availableVersion,
                .HostKind = hostKind,
                .InstallerPath = installerPath,
                .Message = "安装程序已下载，正在启动。"
            }
        End Function

        ''' <summary>
        ''' A Nothing exception gives an empty ErrorDetail instead of Nothing, so callers can
        ''' display it without a null check. The message argument is stored unchanged.
        ''' </summary>
        Public Shared Function Failed(currentVersion As Version, message As String, ex As Exception) As AddInUpdateCheckResult
            Return New AddInUpdateCheckResult() With {
                .State = AddInUpdateState.Failed,
                .CurrentVersion = currentVersion,
                .Message = message,
                .ErrorDetail = If(ex Is Nothing, "", ex.ToString())
            }
        End Function

    End Class

End Namespace
