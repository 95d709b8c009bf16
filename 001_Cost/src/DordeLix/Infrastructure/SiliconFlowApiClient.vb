Imports System.Net

Namespace DordeLix.Infrastructure

    ''' <summary>
    ''' 硅基流动（OpenAI 兼容）接口的公共 HTTP 调用：POST JSON，Bearer 密钥。
    ''' 环境变量 COST_AI_API_URL 有值时，用它替换地址中的 https://api.siliconflow.cn 前缀（例如指向本机替身服务）。
    ''' </summary>
    Public NotInheritable Class SiliconFlowApiClient
        ''' <summary>
        ''' Prefix that ResolveUrl looks for; only URLs starting with it, compared
        ''' case-insensitively, are redirected when COST_AI_API_URL is set.
        ''' </summary>
        Private Const DefaultBaseUrl As String = "https://api.siliconflow.cn"
        Private Const BaseUrlEnvironmentVariable As String = "COST_AI_API_URL"

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since every member is
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sends jsonBody as a UTF-8 POST with a Bearer key and returns the response body as text.
        ''' Network failures and non-success HTTP statuses both surface as InvalidOperationException
        ''' prefixed with apiLabel, with the WebException kept as the inner exception.
        ''' </summary>
        Public Shared Function PostJson(apiKey As String, url As String, jsonBody As String, timeoutMs As Integer, apiLabel As String) As String
            Dim targetUrl = ResolveUrl(url)
            Dim request = DirectCast(WebRequest.Create(targetUrl), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            ' A zero or negative timeoutMs falls back to 60000 ms, and the same value also bounds
            ' each read and write on the streams.
            request.Timeout = If(timeoutMs > 0, timeoutMs, 60000)
            request.ReadWriteTimeout = request.Timeout
            ' A Nothing key becomes an empty string, so the header is just "Bearer " rather than
            ' an exception.
            request.Headers(HttpRequestHeader.Authorization) = "Bearer " & If(apiKey, "").Trim()

            Dim payload = Encoding.UTF8.GetBytes(If(jsonBody, ""))
            ' ContentLength must be set before GetRequestStream is called, because HttpWebRequest
            ' rejects changes after that point.
            request.ContentLength = payload.Length
            Try
                Using stream = request.GetRequestStream()
                    stream.Write(payload, 0, payload.Length)
                End Using
                Using response = DirectCast(request.GetResponse(), HttpWebResponse)
                    Return ReadBody(response)
                End Using
            Catch ex As WebException
                Dim errorResponse = TryCast(ex.Response, HttpWebResponse)
                ' No response means the request never got an HTTP answer, for example after a
                ' timeout or a failed name lookup, so only the exception message is available.
                If errorResponse Is Nothing Then
                    Throw New InvalidOperationException(apiLabel & " 请求失败：" & ex.Message, ex)
                End If
                Using errorResponse
                    Dim body = ReadBody(errorResponse)
                    ' Example: a 401 with a 500-character body gives apiLabel, " 返回 HTTP 401：",
                    ' the first 300 characters of the body and "...".
                    Throw New InvalidOperationException(apiLabel & " 返回 HTTP " & CInt(errorResponse.StatusCode).ToString() & "：" & Truncate(body, 300), ex)
                End Using
            End Try
        End Function

        Public Shared Function EscapeJson(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            Dim sb As New StringBuilder(s.Length + 16)
            For Each ch In s
                Select Case ch
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case ControlChars.Cr : sb.Append("\r")
                    Case ControlChars.Lf : sb.Append("\n")
                    Case ControlChars.Tab : sb.Append("\t")
                    Case Else
                        If AscW(ch) < 32 Then
                            sb.Append("\u").Append(AscW(ch).ToString("x4"))
                        Else
                            sb.Append(ch)
                        End If
                End Select
            Next
            Return sb.ToString()
        End Function

        Public Shared Function Truncate(s As String, maxLen As Integer) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' Text no longer than maxLen is returned unchanged. Longer text is cut to maxLen
            ' characters and "..." is added, so the result can be three characters longer than
            ' maxLen.
            If s.Length <= maxLen Then Return s
            Return s.Substring(0, maxLen) & "..."
        End Function

        ''' <summary>
        ''' Reads the environment variable on every call, so a change takes effect on the next
        ''' request. When it is set, the default prefix is replaced by the trimmed value without
        ''' trailing slashes, and the rest of the URL is kept. Other URLs pass through unchanged.
        ''' </summary>
        Private Shared Function ResolveUrl(url As String) As String
            Dim configuredBase = Environment.GetEnvironmentVariable(BaseUrlEnvironmentVariable)
            If String.IsNullOrWhiteSpace(configuredBase) OrElse String.IsNullOrEmpty(url) Then Return url
            If url.StartsWith(DefaultBaseUrl, StringComparison.OrdinalIgnoreCase) Then
                Return configuredBase.Trim().TrimEnd("/"c) & url.Substring(DefaultBaseUrl.Length)
            End If
            Return url
        End Function

        Private Shared Function ReadBody(response As HttpWebResponse) As String
            Using stream = response.GetResponseStream()
                Using reader As New StreamReader(stream, Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Function
    End Class
End Namespace
