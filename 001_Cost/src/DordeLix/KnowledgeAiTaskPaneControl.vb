Imports System.Web.Script.Serialization
Imports Excel = Microsoft.Office.Interop.Excel

Namespace DordeLix
    ''' <summary>
    ''' 知识库 AI 任务窗格：提问（附带 Excel 选区）、显示回答/思考摘要/参考资料，并把回答写回单元格。
    ''' 与 KnowledgeAiService 之间以 JSON 字符串往来（init / answer / error / writebackResult）。
    ''' </summary>
    Partial Public Class KnowledgeAiTaskPaneControl
        ''' <summary>
        ''' Upper bound on cells read from the selection. For a 20-row by 30-column selection, 13
        ''' full rows give 390 cells, and the 14th row stops after 10 more, for 400 in total.
        ''' </summary>
        Private Const MaxSelectionCells As Integer = 400

        Public Sub New()
            InitializeComponent()
            ' The model list is filled from the service's initial JSON before any button handler
            ' is attached.
            ApplyInitialState(KnowledgeAiService.BuildInitialStateJson())
            AddHandler btnAsk.Click, Async Sub(sender, e) Await AskAsync()
            AddHandler btnWriteText.Click, Sub(sender, e) ShowWritebackResult(KnowledgeAiService.WriteBackText(txtAnswer.Text))
            ' The table write-back sends the answer through ToTsv first, while the text write-back
            ' sends the answer as shown.
            AddHandler btnWriteTable.Click, Sub(sender, e) ShowWritebackResult(KnowledgeAiService.WriteBackTable(ToTsv(txtAnswer.Text)))
        End Sub

        ''' <summary>
        ''' Fills the model combo from "models" and selects "model"; a current model missing from
        ''' the list is inserted at the top. If the JSON cannot be parsed, every lookup yields
        ''' Nothing and the combo stays empty.
        ''' </summary>
        Private Sub ApplyInitialState(json As String)
            Dim state = ParseJson(json)
            cmbModel.Items.Clear()
            ' JavaScriptSerializer returns JSON arrays as Object() and JSON objects as
            ' Dictionary(Of String, Object), which is what these casts expect.
            Dim models = TryCast(GetValue(state, "models"), Object())
            If models IsNot Nothing Then
                For Each m In models
                    cmbModel.Items.Add(CStr(m))
                Next
            End If
            Dim current = CStr(If(GetValue(state, "model"), ""))
            If Not cmbModel.Items.Contains(current) AndAlso current.Length > 0 Then cmbModel.Items.Insert(0, current)
            If cmbModel.Items.Count > 0 Then cmbModel.SelectedItem = If(current.Length > 0, current, cmbModel.Items(0))
        End Sub

        ''' <summary>在后台线程提问，完成后在界面线程显示结果。</summary>
        Friend Async Function AskAsync() As Task
            ' All inputs, including the Excel selection text, are captured on the UI thread before
            ' the work moves to a background task.
            Dim question = txtQuestion.Text
            Dim model = CStr(If(cmbModel.SelectedItem, ""))
            Dim selectionText = If(chkUseSelection.Checked, ReadSelectionText(), "")
            btnAsk.Enabled = False
            lblStatus.Text = "正在检索知识库..."
            Try
                ' Progress messages come from the background thread, so they go through RunOnUi
                ' before touching the label.
                Dim progress As Action(Of String) = Sub(message As String) RunOnUi(Sub() lblStatus.Text = message)
                Dim json = Await Task.Run(Function() KnowledgeAiService.Ask(question, model, selectionText, progress))
                ShowAnswer(json)
            Catch ex As Exception
                lblStatus.Text = "提问失败：" & ex.Message
            Finally
                btnAsk.Enabled = True
            End Try
        End Function

        Private Sub ShowAnswer(json As String)
            Dim result = ParseJson(json)
            ' An error reply only updates the status and leaves the previous answer, thinking text
            ' and references on screen.
            If String.Equals(CStr(GetValue(result, "type")), "error", StringComparison.Ordinal) Then
                lblStatus.Text = CStr(GetValue(result, "message"))
                Return
            End If
            txtAnswer.Text = NormalizeNewLines(CStr(If(GetValue(result, "answer"), "")))
            txtThinking.Text = NormalizeNewLines(CStr(If(GetValue(result, "thinking"), "")))
            lstRefs.Items.Clear()
            Dim refs = TryCast(GetValue(result, "refs"), Object())
            If refs IsNot Nothing Then
                For Each r In refs
                    Dim item = TryCast(r, Dictionary(Of String, Object))
                    If item Is Nothing Then Continue For
                    lstRefs.Items.Add(CStr(GetValue(item, "title")) & "  [" & CStr(GetValue(item, "source")) & " / " & CStr(GetValue(item, "path")) & "]")
                Next
            End If
            ' Only a real Boolean True counts; a missing key or the string "true" reports a local
            ' search result. With aiUsed True and 3 references, the status reads "AI 已回答，参考 3 条。".
            Dim aiUsed = TypeOf GetValue(result, "aiUsed") Is Boolean AndAlso CBool(GetValue(result, "aiUsed"))
            lblStatus.Text = If(aiUsed, "AI 已回答，参考 ", "本地检索结果，参考 ") & lstRefs.Items.Count.ToString() & " 条。"
        End Sub

        Private Sub ShowWritebackResult(json As String)
            Dim result = ParseJson(json)
            lblStatus.Text = CStr(If(GetValue(result, "message"), ""))
        End Sub

        ''' <summary>把回答转成制表符分隔的表格：Markdown 表格行按 | 拆列（跳过分隔行），其余行按一列。</summary>
        Friend Shared Function ToTsv(text As String) As String
            ' Example: "| a | b |" becomes "a", tab, "b". "|---|:--:|" is dropped because each of
            ' its cells holds only dashes and colons. Plain text lines stay as one column, blank
            ' lines are dropped, and the rows are joined with LF.
            Dim lines As New List(Of String)()
            For Each raw In If(text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
                Dim line = raw.Trim()
                If line.Length = 0 Then Continue For
                ' Only lines whose first non-blank character is a pipe are treated as table rows.
                If line.StartsWith("|") Then
                    Dim cells = line.Trim("|"c).Split("|"c).Select(Function(c) c.Trim()).ToArray()
                    If cells.All(Function(c) c.Length > 0 AndAlso c.Trim("-"c, ":"c).Length = 0) Then Continue For
                    lines.Add(String.Join(vbTab, cells))
                Else
                    lines.Add(line)
                End If
            Next
            Return String.Join(vbLf, lines)
        End Function

        ''' <summary>
        ''' A selection that is not a Range, such as a shape, returns "". Rows whose cells are all
        ''' blank are left out, and any COM error returns "", so a failed read does not stop the
        ''' question from being sent.
        ''' </summary>
        Private Shared Function ReadSelectionText() As String
            Try
                Dim range = TryCast(Globals.ThisAddIn.Application.Selection, Excel.Range)
                If range Is Nothing Then Return ""
                Dim sb As New StringBuilder()
                Dim count = 0
                For r As Integer = 1 To CInt(range.Rows.Count)
                    Dim cells As New List(Of String)()
                    For c As Integer = 1 To CInt(range.Columns.Count)
                        count += 1
                        ' The count rises before the check, so the cell that would be number 401
                        ' is never read or added.
                        If count > MaxSelectionCells Then Exit For
                        cells.Add(Convert.ToString(DirectCast(range.Cells(r, c), Excel.Range).Value2))
                    Next
                    If cells.Any(Function(v) Not String.IsNullOrWhiteSpace(v)) Then sb.AppendLine(String.Join(vbTab, cells))
                    If count > MaxSelectionCells Then Exit For
                Next
                Return sb.ToString().Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Does nothing once the control is disposed. From another thread it queues the action with
        ''' BeginInvoke and does not wait for it.
        ''' </summary>
        Private Sub RunOnUi(action As Action)
            If IsDisposed Then Return
            If InvokeRequired Then
                BeginInvoke(action)
            Else
                action()
            End If
        End Sub

        ''' <summary>
        ''' Turns every line break into CRLF, which the TextBox needs to show separate lines.
        ''' Reducing CRLF and CR to LF first keeps "a\r\nb" from becoming "a\r\r\nb".
        ''' </summary>
        Private Shared Function NormalizeNewLines(text As String) As String
            Return If(text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        End Function

        Private Shared Function ParseJson(json As String) As Dictionary(Of String, Object)
            Try
                ' Malformed JSON, Nothing input, or a top-level value that is not a JSON object
                ' all return Nothing.
                Return TryCast(New JavaScriptSerializer().DeserializeObject(If(json, "")), Dictionary(Of String, Object))
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing for a Nothing map or a missing key, so callers need no separate check
        ''' after a failed parse.
        ''' </summary>
        Private Shared Function GetValue(map As Dictionary(Of String, Object), key As String) As Object
            Dim value As Object = Nothing
            If map IsNot Nothing AndAlso map.TryGetValue(key, value) Then Return value
            Return Nothing
        End Function
    End Class
End Namespace
