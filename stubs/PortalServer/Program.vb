' Stand-in for the product portal (licence, update and telemetry API) on 127.0.0.1.
' Usage: PortalServer.exe <port> [releasesFolder]
'   licence activate/request/validate and mac-license check: always refused, with a message;
'   GET /api/plugin/update/?host=excel|wps&arch=x64|x86: the newest installer in the releases
'     folder (subfolder "excel"/"wps" when present), version, size and SHA-256 read from the file;
'   GET /downloads/<host>/<file>: the installer itself;
'   POST /api/plugin/feature-click/: the click is written to the console.
Imports System.Diagnostics
Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

Namespace PortalServer
    Module Program

        Private _releasesFolder As String = ""

        Function Main(args As String()) As Integer
            Dim port As Integer
            If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) OrElse port <= 0 OrElse port > 65535 Then
                Console.Error.WriteLine("usage: PortalServer.exe <port> [releasesFolder]")
                Return 2
            End If
            If args.Length > 1 Then
                _releasesFolder = Path.GetFullPath(args(1))
            End If

            Dim listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/")
            listener.Start()
            Console.WriteLine("portal stand-in listening on http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/ releases=" & If(_releasesFolder = "", "(none)", _releasesFolder))

            Do
                Dim context As HttpListenerContext = listener.GetContext()
                Try
                    Handle(context)
                Catch ex As Exception
                    Console.Error.WriteLine("error: " & ex.Message)
                    Try
                        WriteJson(context.Response, 500, "{""ok"":false,""message"":" & JsonString("门户替身内部错误：" & ex.Message) & "}")
                    Catch
                    End Try
                End Try
            Loop
        End Function

        Private Sub Handle(context As HttpListenerContext)
            Dim request = context.Request
            Dim path As String = request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
            Dim body As String = ""
            If request.HasEntityBody Then
                Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                    body = reader.ReadToEnd()
                End Using
            End If
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture) & " " & request.HttpMethod & " " & request.Url.PathAndQuery)

            Select Case path
                Case "/api/plugin/license/activate"
                    Refuse(context, "activation_refused", "本地门户替身不签发授权，激活被拒绝。")
                Case "/api/plugin/license/request"
                    Refuse(context, "request_refused", "本地门户替身不受理激活申请。")
                Case "/api/plugin/license/validate"
                    Refuse(context, "license_not_found", "本地门户替身没有这台电脑的授权记录。")
                Case "/api/plugin/mac-license/check"
                    Refuse(context, "mac_not_authorized", "本地门户替身不做内部网卡授权。")
                Case "/api/plugin/feature-click"
                    Console.WriteLine("feature click: " & body)
                    WriteJson(context.Response, 200, "{""ok"":true}")
                Case "/api/plugin/update"
                    AnswerUpdate(context)
                Case Else
                    If path.StartsWith("/downloads/", StringComparison.Ordinal) Then
                        ServeDownload(context)
                    Else
                        WriteJson(context.Response, 404, "{""ok"":false,""message"":""未知接口""}")
                    End If
            End Select
        End Sub

        Private Sub Refuse(context As HttpListenerContext, code As String, message As String)
            WriteJson(context.Response, 403, "{""ok"":false,""authorized"":false,""code"":" & JsonString(code) & ",""message"":" & JsonString(message) & "}")
        End Sub

        Private Sub AnswerUpdate(context As HttpListenerContext)
            Dim host As String = If(context.Request.QueryString("host"), "excel").Trim().ToLowerInvariant()
            If host <> "excel" AndAlso host <> "wps" Then
                WriteJson(context.Response, 400, "{""ok"":false,""message"":""host 只能是 excel 或 wps""}")
                Return
            End If
            Dim arch As String = If(context.Request.QueryString("arch"), "x64").Trim().ToLowerInvariant()
            If arch <> "x86" Then arch = "x64"

            Dim release = FindNewestRelease(host)
            If release Is Nothing Then
                WriteJson(context.Response, 404, "{""ok"":false,""host"":" & JsonString(host) & ",""message"":""发布目录中没有可用的安装程序。""}")
                Return
            End If

            Dim file As New FileInfo(release.Item1)
            Dim version As String = release.Item2.ToString()
            Dim sha256 As String = ComputeSha256(file.FullName)
            Dim downloadUrl As String = context.Request.Url.GetLeftPart(UriPartial.Authority) & "/downloads/" & host & "/" & Uri.EscapeDataString(file.Name)
            Dim notes As String = ReadReleaseNotes(file.FullName, version)

            Dim json As New StringBuilder("{")
            json.Append("""ok"":true")
            json.Append(",""host"":").Append(JsonString(host))
            json.Append(",""version"":").Append(JsonString(version))
            json.Append(",""minimumVersion"":""""")
            json.Append(",""downloadUrl"":").Append(JsonString(downloadUrl))
            json.Append(",""fileName"":").Append(JsonString(file.Name))
            json.Append(",""sha256"":").Append(JsonString(sha256))
            json.Append(",""releaseNotes"":").Append(JsonString(notes))
            json.Append(",""message"":").Append(JsonString("最新版本 " & version))
            json.Append(",""mandatory"":false")
            json.Append(",""installerVersion"":").Append(JsonString(version))
            json.Append(",""size"":").Append(file.Length.ToString(CultureInfo.InvariantCulture))
            json.Append(",""runtimeIdentifier"":").Append(JsonString("win-" & arch))
            json.Append("}")
            WriteJson(context.Response, 200, json.ToString())
        End Sub

        ''' <summary>
        ''' The installers for a host are the .exe files in releases\&lt;host&gt; when that folder
        ''' exists, otherwise in the releases folder itself. The newest version wins.
        ''' </summary>
        Private Function FindNewestRelease(host As String) As Tuple(Of String, Version)
            Dim folder As String = GetHostFolder(host)
            If folder = "" Then Return Nothing

            Dim best As Tuple(Of String, Version) = Nothing
            For Each filePath In Directory.GetFiles(folder, "*.exe")
                Dim version = ReadVersion(filePath)
                If version Is Nothing Then Continue For
                If best Is Nothing OrElse version > best.Item2 Then
                    best = Tuple.Create(filePath, version)
                End If
            Next
            Return best
        End Function

        Private Function GetHostFolder(host As String) As String
            If _releasesFolder = "" OrElse Not Directory.Exists(_releasesFolder) Then Return ""
            Dim hostFolder As String = Path.Combine(_releasesFolder, host)
            Return If(Directory.Exists(hostFolder), hostFolder, _releasesFolder)
        End Function

        ''' <summary>
        ''' A version in the file name (e.g. CostSetup-1.2.0.0.exe) comes first, then the file's
        ''' version resource.
        ''' </summary>
        Private Function ReadVersion(filePath As String) As Version
            Dim parsed As Version = Nothing
            Dim match = Regex.Match(Path.GetFileNameWithoutExtension(filePath), "\d+(\.\d+){1,3}")
            If match.Success AndAlso Version.TryParse(match.Value, parsed) Then Return parsed

            Try
                Dim info = FileVersionInfo.GetVersionInfo(filePath)
                If Version.TryParse(If(info.FileVersion, ""), parsed) Then Return parsed
            Catch
            End Try
            Return Nothing
        End Function

        Private Function ReadReleaseNotes(filePath As String, version As String) As String
            Dim notesPath As String = Path.ChangeExtension(filePath, ".txt")
            If File.Exists(notesPath) Then Return File.ReadAllText(notesPath, Encoding.UTF8).Trim()
            Return "版本 " & version
        End Function

        Private Sub ServeDownload(context As HttpListenerContext)
            Dim parts = context.Request.Url.AbsolutePath.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim folder As String = If(parts.Length = 3, GetHostFolder(parts(1).ToLowerInvariant()), "")
            Dim fileName As String = If(parts.Length = 3, Path.GetFileName(Uri.UnescapeDataString(parts(2))), "")
            Dim filePath As String = If(folder = "" OrElse fileName = "", "", Path.Combine(folder, fileName))
            If filePath = "" OrElse Not File.Exists(filePath) Then
                WriteJson(context.Response, 404, "{""ok"":false,""message"":""文件不存在""}")
                Return
            End If

            Dim response = context.Response
            response.StatusCode = 200
            response.ContentType = "application/octet-stream"
            response.ContentLength64 = New FileInfo(filePath).Length
            Using input = File.OpenRead(filePath)
                input.CopyTo(response.OutputStream)
            End Using
            response.Close()
        End Sub

        Private Function ComputeSha256(filePath As String) As String
            Using hasher = SHA256.Create()
                Using stream = File.OpenRead(filePath)
                    Return BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", "")
                End Using
            End Using
        End Function

        Private Sub WriteJson(response As HttpListenerResponse, statusCode As Integer, json As String)
            Dim bytes = Encoding.UTF8.GetBytes(json)
            response.StatusCode = statusCode
            response.ContentType = "application/json; charset=utf-8"
            response.ContentLength64 = bytes.Length
            response.OutputStream.Write(bytes, 0, bytes.Length)
            response.Close()
        End Sub

        Private Function JsonString(value As String) As String
            Dim builder As New StringBuilder("""")
            For Each ch As Char In If(value, "")
                Select Case ch
                    Case """"c : builder.Append("\""")
                    Case "\"c : builder.Append("\\")
                    Case ControlChars.Cr : builder.Append("\r")
                    Case ControlChars.Lf : builder.Append("\n")
                    Case ControlChars.Tab : builder.Append("\t")
                    Case Else
                        If AscW(ch) < 32 Then
                            builder.Append("\u").Append(AscW(ch).ToString("x4", CultureInfo.InvariantCulture))
                        Else
                            builder.Append(ch)
                        End If
                End Select
            Next
            Return builder.Append("""").ToString()
        End Function
    End Module
End Namespace
