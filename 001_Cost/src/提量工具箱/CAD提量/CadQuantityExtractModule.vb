' Connects an Excel add-in to AutoCAD over COM, lets the user pick drawing entities, turns them
' into lengths, areas, counts, text lists or tables, and writes the results back into Excel.
' Control runs from Execute, which shows the dialog, to ConnectToAutoCAD, then SelectInCAD, which
' returns a named selection set (or a finished ExtractResult in draw mode), then
' CalculateQuantity, then WriteToCell. WriteToCell appends a bracketed tag to the cell and stores
' one row per entity handle on a very hidden sheet, which LoadTraceRecords and ZoomToEntity later
' read to jump back into the drawing. SelectInCAD must run before CalculateQuantity in count mode,
' because it fills the shared LastAnnotation fields that the count filter reads. ScaleFactor,
' DrawMode and ProgressCallback are shared settings that callers set beforehand.
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Cost.零星工具箱.统一格式
Imports Cost.零星工具箱.美化表格

Namespace 提量工具箱.CAD提量
Partial Public Class CadQuantityExtractModule

    ' ====================================================================
    '  提量类型枚举
    ' ====================================================================
    Public Enum ExtractType
        ''' <summary>
        ''' The member names are also written as text: WriteToCell stores extractType.ToString() in
        ''' column 5 of the trace sheet, so renaming a member changes what later lookups read back.
        ''' Length is bracketed only as an escaped identifier and is still referenced as
        ''' ExtractType.Length.
        ''' </summary>
        [Length]           ' 长度
        Area           ' 面积
        Count          ' 数量
        Text           ' 文本
        Table          ' 表格
    End Enum

    ' ====================================================================
    '  反查追踪：每个 Excel 单元格存 DWG 单元格地址 + Handle 列表（支持一行多段累加识别）
    '  Handle 存入隐藏工作表「_CAD提量数据」，按 单元格地址 分组
    ' ====================================================================
    Private Const TRACE_SHEET_NAME As String = "_CAD提量数据"

    ' ====================================================================
    '  全局状态
    ' ====================================================================
    Private Shared _dialog As CadQuantityExtractWinFormsDialog = Nothing  ' 引用当前对话框，方便外部关闭
    ' 块定义文字缓存（Key = 块名, Value = 聚合文本），批量选中时复用
    Private Shared _blockTextCache As New Dictionary(Of String, String)
    ' 已提示过无法创建反查数据表的工作簿（每个工作簿只提示一次）
    Private Shared _traceWarnedWb As Excel.Workbook = Nothing

    ''' <summary>最近一次标注模式下记录的标注图层名（供数量模式放宽筛选用）</summary>
    Public Shared LastAnnotationLayer As String = ""
    ''' <summary>最近一次标注模式下记录的标注文字内容（供数量模式限定只统计特定标注）</summary>
    Public Shared LastAnnotationText As String = ""
    ''' <summary>最近一次标注模式下记录的标注文字高度（供图层放宽时二次筛选）</summary>
    Public Shared LastAnnotationHeight As Double = 500
    ''' <summary>最近一次选择记录的实体信息（提量前反馈目标）</summary>
    Public Shared LastEntityInfo As String = ""
    ''' <summary>图纸比例系数（长度乘以该系数，面积乘以其平方）</summary>
    Public Shared ScaleFactor As Double = 1.0
    ''' <summary>是否使用描绘模式（逐点取点测量长度/面积）</summary>
    Public Shared DrawMode As Boolean = False
    ''' <summary>进度回调（消息, 百分比）</summary>
    Public Shared ProgressCallback As Action(Of String, Integer) = Nothing

    ' ====================================================================
    '  入口：显示 WinForms 提量对话框
    ' ====================================================================
    Public Shared Sub Execute()
        ' Only one dialog instance is kept in the shared _dialog field; a second call re-shows and
        ' raises the existing form instead of opening another.
        Try
            Dim app As Excel.Application = Globals.ThisAddIn.Application
            If app Is Nothing Then
                MessageBox.Show("无法获取 Excel 应用程序。", "CAD提量", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' 单例模式：不存在或已释放则新建
            If _dialog Is Nothing OrElse _dialog.IsDisposed Then
                _dialog = New CadQuantityExtractWinFormsDialog()
                _dialog.SetExcelApp(app)
                ' Clearing the shared reference on close makes the next Execute build a fresh
                ' dialog rather than calling Show on a closed form.
                AddHandler _dialog.FormClosed, Sub(s, ev) _dialog = Nothing
            End If
            ' Show is modeless and returns at once, so Excel stays usable while the dialog is
            ' open; BringToFront raises an instance that was already open behind other windows.
            _dialog.Show()
            _dialog.BringToFront()
        Catch ex As Exception
            MessageBox.Show($"启动 CAD 提量失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' 获取标注实体文字（在标注模式下提取选中标注的文字内容）
    ''' </summary>
    Private Shared Function GetAnnotationText(ent As Object) As String
        ' Returns comparable text for one entity; any COM failure gives an empty string rather
        ' than an exception. CalculateQuantity calls it for non-block entities in count mode, and
        ' NormalizeAnnotText is applied to its result before comparing.
        If ent Is Nothing Then Return ""
        Try
            Dim objName As String = ""
            Try
                ' Read in its own Try so a failing ObjectName leaves an empty name, which matches
                ' no case below and ends at the empty return.
                objName = CStr(ent.ObjectName)
            Catch
            End Try

            Select Case objName
                Case "AcDbText", "AcDbMText"
                    Try
                        Return CStr(ent.TextString)
                    Catch
                        Return ""
                    End Try
                ' Only the exact object name "AcDbDimension" takes this branch; any other name
                ' reaches the final empty return.
                Case "AcDbDimension"
                    Dim textOv As String = ""
                    Try
                        textOv = CStr(ent.TextOverride)
                    Catch
                    End Try
                    If String.IsNullOrEmpty(textOv) Then
                        Try
                            ' With no override the measured value is used, formatted with at most
                            ' two decimals, e.g. 1500.0 gives "1500" and 12.5 gives "12.5".
                            textOv = CDbl(ent.Measurement).ToString("0.##")
                        Catch
                        End Try
                    End If
                    Return textOv
                Case "AcDbBlockReference"
                    Try
                        Return GetBlockAttributeText(ent)
                    Catch
                        Return ""
                    End Try
            End Select
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' 获取块参照的属性文字（用于提取块内文字信息，如管道标注块）
    ''' 无属性时返回块名
    ''' </summary>
    Private Shared Function GetBlockAttributeText(blockRef As Object) As String
        ' 1. 优先尝试获取块参照的属性值
        Try
            ' Attribute values are joined with single spaces and empty ones are skipped, e.g.
            ' attributes "DN100", "" and "L=5" give "DN100 L=5". If the result is not an object
            ' array, the cast throws and the outer Catch falls through to the block name.
            Dim atts = blockRef.GetAttributes()
            If atts IsNot Nothing Then
                Dim attsArr = DirectCast(atts, Object())
                If attsArr.Length > 0 Then
                    Dim attValues As New List(Of String)
                    For Each att In attsArr
                        Try
                            Dim attText As String = CStr(att.TextString)
                            If Not String.IsNullOrEmpty(attText) Then
                                attValues.Add(attText)
                            End If
                        Catch
                        End Try
                    Next
                    If attValues.Count > 0 Then
                        Return String.Join(" ", attValues)
                    End If
                End If
            End If
        Catch
        End Try

        ' 2. 无属性时，尝试获取块名
        Try
            ' With no usable attributes the block's effective name is returned, so a block always
            ' yields some text when that property can be read.
            Return CStr(blockRef.EffectiveName)
        Catch
            Return ""
        End Try
    End Function

    ' ====================================================================
    '  块内文字提取辅助：从块定义提取文字（利用 Blocks 集合，仅按需发起一次）
    '  ★ 不走 SelectionSet 插入临时实体（那会触发块展开，耗时数分钟）
    '  ★ 通过 doc.Blocks 按块名索引直接获取定义，定位是 O(1) 的
    ' ====================================================================

    Public Shared Sub ClearBlockTextCache()
        ' SelectInCAD calls this at the start of every selection, so block texts cached for one
        ' drawing are never reused for the next one.
        _blockTextCache.Clear()
    End Sub

    ''' <summary>
    ''' 通过块名从 Blocks 集合获取块定义内所有文字实体的聚合文本
    ''' 单次定位 ≤ 200 条实体，查询 O(1)，极速
    ''' </summary>
    Private Shared Function GetTextFromBlockDefinition(blockRef As Object, doc As Object) As String
        ' 方法 A：优先获取块参照自带属性值（最快，0ms）
        Try
            ' Three tiers are tried in order: per-reference attribute values, then the text inside
            ' the block definition (cached by block name), then the block name itself. Because
            ' attributes are checked first and are never cached, references of one block that
            ' carry different attribute values still give different text.
            If blockRef.HasAttributes() Then
                Dim atts = blockRef.GetAttributes()
                If atts IsNot Nothing Then
                    Dim attsArr2 = DirectCast(atts, Object())
                    If attsArr2.Length > 0 Then
                        Dim vals As New List(Of String)
                        For Each att In attsArr2
                            Try
                                Dim t As String = CStr(att.TextString)
                                If Not String.IsNullOrEmpty(t) Then vals.Add(t)
                            Catch : End Try
                        Next
                        If vals.Count > 0 Then
                            Return String.Join(" ", vals)
                        End If
                    End If
                End If
            End If
        Catch : End Try

        ' 方法 B：供应 doc 时，通过块名从 Blocks 集合定位文字实体（≤200条，O(1) 查询）
        If doc IsNot Nothing Then
            ' Method B needs the document to index doc.Blocks; when doc is Nothing only attributes
            ' and the block name are tried.
            Try
                Dim blockName As String = ""
                Try
                    blockName = CStr(blockRef.EffectiveName)
                Catch
                End Try
                ' EffectiveName is preferred and Name is the fallback; the chosen string is both
                ' the Blocks index and the cache key.
                If String.IsNullOrEmpty(blockName) Then
                    Try : blockName = CStr(blockRef.Name) : Catch : End Try
                End If
                If Not String.IsNullOrEmpty(blockName) Then
                    ' 缓存命中直接返回
                    If _blockTextCache.ContainsKey(blockName) Then
                        Dim cached As String = _blockTextCache(blockName)
                        If Not String.IsNullOrEmpty(cached) Then
                            Return cached
                        End If
                        ' 缓存为空串时，不再重查，直接返回块名
                    Else
                        ' ★ 从 Blocks 集合直接索引块定义（微秒级）
                        Dim blockDef = doc.Blocks(blockName)

                        ' 块定义内添加上限 200 条实体即可找到所有文字，绝不遍历海量实体
                        Dim texts As New List(Of String)
                        ' Counts every entity in the definition, text or not, so only the first
                        ' 200 entities are examined and any text after them is never seen.
                        Dim count As Integer = 0
                        For Each ent In blockDef
                            count += 1
                            If count > 200 Then Exit For
                            Try
                                Dim oName As String = CStr(ent.ObjectName)
                                If oName = "AcDbText" OrElse oName = "AcDbMText" Then
                                    Dim txt As String = CStr(ent.TextString)
                                    If Not String.IsNullOrEmpty(txt) Then
                                        ' Both single-line and multi-line text are stripped of
                                        ' MText codes here, keeping line breaks.
                                        txt = StripMTextFormatting(txt, True)
                                        texts.Add(txt)
                                    End If
                                End If
                            Catch
                            End Try
                        Next
                        Dim result As String = If(texts.Count > 0, String.Join(" ", texts), "")
                        ' The empty result is cached too, so a definition with no text is scanned
                        ' only once per selection round.
                        _blockTextCache(blockName) = result       ' 写入缓存（含空串）
                        If Not String.IsNullOrEmpty(result) Then
                            Return result
                        End If
                    End If
                End If
            Catch
            End Try
        End If

        ' 方法 C：以上全部失败，返回块名（保证不报错）
        Try
            ' Last resort when nothing above produced text; a failure here gives an empty string
            ' instead of an exception.
            Return CStr(blockRef.EffectiveName)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 标准化标注文字以便比较：去除 MText 格式码、所有空格/制表符/换行、统一大小写
    ''' 确保无论来自 TextString（带格式码）还是 TextOverride/Measurement（纯文本）都能匹配
    ''' </summary>
    Private Shared Function NormalizeAnnotText(text As String) As String
        ' Produces the form used for equality in count mode. For example "{\f宋体|b0;DN 100}" loses
        ' its format block in StripMTextFormatting, leaving "DN 100", then loses the space and
        ' becomes "dn100". Both the reference annotation and every candidate pass through this, so
        ' the two sides compare like for like.
        If String.IsNullOrEmpty(text) Then Return ""
        Dim s As String = StripMTextFormatting(text, True)
        ' Spaces, tabs, carriage returns and line feeds are all removed, so "DN 100" and "DN100"
        ' count as the same label.
        s = s.Replace(" ", "")
        s = s.Replace(ChrW(9), "")
        s = s.Replace(ChrW(13), "")
        s = s.Replace(ChrW(10), "")
        s = s.Trim()
        ' Invariant lower-casing makes "DN100" and "dn100" equal regardless of the machine
        ' culture.
        Return s.ToLowerInvariant()
    End Function

    ' ====================================================================
    '  连接 AutoCAD
    ' ====================================================================
    Public Shared Function ConnectToAutoCAD(Optional progress As Action(Of String, Integer) = Nothing, Optional cancelCheck As Func(Of Boolean) = Nothing) As Object
        ' Tries, in order: the running instance via GetActiveObject, then GetObject, then
        ' CreateObject with several ProgIDs, and finally a manual-start prompt followed by up to
        ' two minutes of polling. Only the start and manual paths go through WaitForAcadReady; an
        ' instance found already running skips it. Cancellation is checked between steps and
        ' always surfaces as OperationCanceledException.
        Dim acadApp As Object = Nothing
        ' No-op defaults let the rest of the method call rpt and chk without null checks.
        Dim rpt As Action(Of String, Integer) = If(progress, New Action(Of String, Integer)(Sub(m, p)
                                                                                             End Sub))
        Dim chk As Func(Of Boolean) = If(cancelCheck, New Func(Of Boolean)(Function() False))

        rpt("正在检测 AutoCAD ...", 5)
        ' Waits through SleepWithEvents rather than a plain sleep so Excel keeps pumping messages
        ' and a cancel is noticed within about 100 ms.
        SleepWithEvents(300, chk)

        ' 1. 尝试连接到正在运行的 AutoCAD
        Try
            ' Throws when no AutoCAD instance is registered as running; the empty Catch leaves
            ' acadApp as Nothing so the GetObject attempt runs next.
            acadApp = Marshal.GetActiveObject("AutoCAD.Application")
        Catch : End Try
        If acadApp Is Nothing Then
            rpt("正在查找 AutoCAD 进程...", 10)
            SleepWithEvents(300, chk)
            Try
                acadApp = GetObject(, "AutoCAD.Application")
            Catch : End Try
        End If

        ' Checked before any attempt to start a new AutoCAD process, so a cancel during detection
        ' never launches one.
        If chk() Then Throw New OperationCanceledException("用户已取消。")

        ' 2. 自动启动 AutoCAD（不再弹出选择框，直接后台启动）
        If acadApp Is Nothing Then
            rpt("未检测到 AutoCAD，正在启动...", 15)

            ' 尝试用各种版本的 ProgID 启动 AutoCAD
            Dim progIds As String() = {
                "AutoCAD.Application",
                "AutoCAD.Application.25", "AutoCAD.Application.24", "AutoCAD.Application.23",
                "AutoCAD.Application.22", "AutoCAD.Application.21", "AutoCAD.Application.20"
            }

            For Each progId In progIds
                If chk() Then Throw New OperationCanceledException("用户已取消。")
                ' The unversioned ProgID is tried first. An unregistered ID throws and the next
                ' one is tried.
                Try
                    rpt($"正在通过 {progId} 启动...", 18)
                    acadApp = CreateObject(progId)
                    If acadApp IsNot Nothing Then Exit For
                Catch ex As Exception
                    ' 该 ProgID 启动失败，尝试下一个
                End Try
            Next

            If acadApp Is Nothing Then
                ' 自动启动失败，提示用户手动打开
                rpt("自动启动失败，请手动打开 AutoCAD...", 15)
                ' Any answer other than OK, including closing the box, cancels the whole
                ' connection.
                If System.Windows.Forms.MessageBox.Show(
                    "无法自动启动 AutoCAD，请手动打开 AutoCAD 后点击【确定】继续连接。" & vbCrLf & vbCrLf &
                    "提示：请确保 AutoCAD 已完全启动并显示主界面后再点击确定。",
                    "CAD提量 - 请手动启动", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then
                    Throw New OperationCanceledException("用户已取消。")
                End If

                ' 轮询等待手动启动的 AutoCAD（最长等待 2 分钟）
                ' 使用 SleepWithEvents 保持界面响应并更新进度
                rpt("正在等待连接手动启动的 AutoCAD...", 20)
                Dim swManual As New Stopwatch()
                swManual.Start()
                ' Each pass tries both lookup calls and then waits about 2 seconds, so there are
                ' roughly 60 tries before the 120000 ms limit ends the loop.
                Do While swManual.ElapsedMilliseconds < 120000
                    If chk() Then Throw New OperationCanceledException("用户已取消。")
                    Try
                        acadApp = Marshal.GetActiveObject("AutoCAD.Application")
                        If acadApp IsNot Nothing Then Exit Do
                    Catch : End Try
                    Try
                        acadApp = GetObject(, "AutoCAD.Application")
                        If acadApp IsNot Nothing Then Exit Do
                    Catch : End Try
                    ' Maps waited time onto 20 to 60 percent, e.g. after 60000 ms the bar shows 20
                    ' + 0.5 × 40 = 40, and it stays at 60 once two minutes have passed.
                    Dim manualProgress = CInt(20 + Math.Min(40, (swManual.ElapsedMilliseconds / 120000.0) * 40))
                    rpt("正在等待 AutoCAD 就绪...", manualProgress)
                    SleepWithEvents(2000, chk)
                Loop
                swManual.Stop()
                If acadApp Is Nothing Then
                    Throw New Exception("未能连接到 AutoCAD。请确认 AutoCAD 已完全启动后重试。")
                End If
            End If

            rpt("AutoCAD 正在启动，请稍候...", 60)
            ' Reached by both the CreateObject path and the manual-start path, because both sit
            ' inside the branch entered when no running instance was found.
            WaitForAcadReady(acadApp, rpt, chk)
        Else
            ' An instance that was already running is assumed ready and the bar jumps straight to
            ' 80.
            rpt("已连接到 AutoCAD", 80)
        End If

        If chk() Then Throw New OperationCanceledException("用户已取消。")
        rpt("正在显示 AutoCAD 窗口...", 90)
        Try
            ' Failure to show the window is ignored; the connected object is returned either way.
            acadApp.Visible = True
        Catch : End Try

        rpt("AutoCAD 已就绪", 100)
        Return acadApp
    End Function

    ''' <summary>
    ''' 带事件泵的睡眠：每 100ms 取消检查一次
    ''' </summary>
    Private Shared Sub SleepWithEvents(totalMs As Integer, cancelled As Func(Of Boolean))
        ' 拆分睡眠：将大段 sleep 拆成小片段，每片检查取消状态
        Dim sliceMs As Integer = 100
        ' Sleeps in 100 ms slices, so the total is rounded up to a multiple of 100: a request of
        ' 250 ms runs three slices, 300 ms. Cancellation is checked before each slice, so a
        ' cancelled wait ends within one slice.
        Dim elapsed As Integer = 0
        Do While elapsed < totalMs
            If cancelled IsNot Nothing AndAlso cancelled() Then Exit Do
            Threading.Thread.Sleep(sliceMs)
            ' 泵 Excel 消息保持 UI 响应
            AddInExecutionGuard.Pulse()
            elapsed += sliceMs
            ' 每 500ms 检查是否有 Excel 模态对话框需要置顶
            ' （AutoCAD 启动期间可能弹出 Excel 相关的 OLE 或安全警告对话框）
            If elapsed Mod 500 = 0 Then
                BringExcelOleDialogToFront()
            End If
        Loop
    End Sub

    ''' <summary>
    ''' 将当前进程中的 Excel OLE 模态对话框置于最前方
    ''' </summary>
    Private Shared Sub BringExcelOleDialogToFront()
        Try
            ' "#32770" is the standard Windows dialog window class; only a top-level dialog titled
            ' exactly "Microsoft Excel" is found, and when none exists the call returns zero and
            ' nothing happens.
            Dim hwnd As IntPtr = CadQuantityExtractNativeMethods.FindWindow("#32770", "Microsoft Excel")
            If hwnd <> IntPtr.Zero Then
                CadQuantityExtractNativeMethods.SetForegroundWindow(hwnd)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 等待 AutoCAD 完全启动就绪（仅在真正新建实例时调用）
    ''' 策略：先等待 acadApp 组件加载完成 → 再等 Documents 集合可用 → 最后验证
    ''' </summary>
    Private Shared Sub WaitForAcadReady(acadApp As Object, rpt As Action(Of String, Integer), cancelled As Func(Of Boolean))
        ' Phase 1 always waits about 15 seconds in 1.5-second steps and quits early if no "acad"
        ' process exists. Phase 2 then probes the Documents collection every 3 seconds for up to
        ' 60 more seconds. Progress moves from 30 to 55 in phase 1 and from 55 to at most 85 in
        ' phase 2. Timing out does not throw, and the caller carries on.
        Dim sw As New Stopwatch()
        sw.Start()

        ' 阶段1：等待 AutoCAD 主进程启动并加载基础组件（最多15秒）
        rpt("AutoCAD 正在加载组件...", 30)
        Do While sw.ElapsedMilliseconds < 15000
            If cancelled() Then Exit Sub
            ' E.g. at 7500 ms the bar shows 30 + 0.5 × 25 = 42, and the message changes after 8000
            ' ms.
            Dim pct1 = CInt(30 + (sw.ElapsedMilliseconds / 15000.0) * 25)
            If sw.ElapsedMilliseconds < 8000 Then
                rpt("AutoCAD 正在加载组件...", pct1)
            Else
                rpt("AutoCAD 正在初始化界面...", pct1)
            End If
            SleepWithEvents(1500, cancelled)

            ' 检查进程是否已运行
            If Not IsAutoCADRunning() Then
                ' The process check is by name only, so any running AutoCAD process keeps this
                ' loop going, not only the one behind acadApp.
                rpt("AutoCAD 进程已退出", pct1)
                Return
            End If
        Loop

        ' 阶段2：尝试访问 acadApp 的 Documents 集合，判断是否完全就绪
        Dim docAvailable As Boolean = False
        ' The 60-second window starts from the actual end of phase 1, which can be later than
        ' 15000 ms because the last sleep overshoots.
        Dim waitEnd2 As Long = sw.ElapsedMilliseconds + 60000
        Do While sw.ElapsedMilliseconds < waitEnd2
            If cancelled() Then Exit Sub

            ' Subtracts a fixed 15000 ms, so e.g. at 45000 ms elapsed2 is 30000 and the bar shows
            ' 55 + 0.5 × 30 = 70.
            Dim elapsed2 = sw.ElapsedMilliseconds - 15000
            Dim pct2 = CInt(55 + Math.Min(30, (elapsed2 / 60000.0) * 30))

            rpt("AutoCAD 即将就绪...", pct2)

            Try
                ' Reading Documents throws while AutoCAD is still starting; the first read that
                ' succeeds counts as ready. Every exception type is swallowed and the loop waits
                ' and tries again.
                Dim docs = acadApp.Documents
                docAvailable = True
                rpt("AutoCAD 加载完成", 85)
                Exit Do
            Catch ex As MissingMemberException
            Catch ex As COMException
            Catch
            End Try
            SleepWithEvents(3000, cancelled)
        Loop

        sw.Stop()

        ' Not becoming ready only changes the message; no exception is raised, so later COM calls
        ' may still fail.
        If Not docAvailable Then
            rpt("AutoCAD 可能尚未完全就绪，尝试继续...", 85)
        End If
    End Sub

    ''' <summary>
    ''' 检查 AutoCAD 进程是否仍在运行
    ''' </summary>
    Public Shared Function IsAutoCADRunning() As Boolean
        Try
            ' True whenever at least one process named "acad" exists in any session; any failure
            ' to list processes counts as not running.
            Dim procs = Diagnostics.Process.GetProcessesByName("acad")
            Return procs.Length > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 验证 AutoCAD 应用对象是否仍然有效（未关闭）
    ''' </summary>
    Public Shared Function ValidateAcadApp(ByRef acadApp As Object) As Boolean
        ' Reads Name purely as a probe. On failure the ByRef argument is set to Nothing, so the
        ' caller's variable is cleared and a later ConnectToAutoCAD can replace it.
        If acadApp Is Nothing Then Return False
        Try
            Dim name = acadApp.Name
            Return True
        Catch
            acadApp = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 选择 CAD 中的实体/区域（根据提取类型选择不同模式）
    ''' </summary>
    ''' <param name="acadApp">AutoCAD 应用对象</param>
    ''' <param name="extractType">提取类型</param>
    ''' <returns>选择结果（一般为 SelectionSet，描绘模式下为 ExtractResult）</returns>
    Public Shared Function SelectInCAD(acadApp As Object, extractType As ExtractType) As Object
        ' Returns a live named selection set for the normal paths, which CalculateQuantity later
        ' iterates and deletes, or a finished ExtractResult in draw mode for Length and Area.
        ' Throws when nothing is picked or no drawing is open.
        Dim doc As Object = acadApp.ActiveDocument
        If doc Is Nothing Then
            Throw New Exception("AutoCAD 中没有打开的图纸。")
        End If

        ' 将 AutoCAD 窗口提到前台
        Try
            acadApp.Visible = True
            ' 使用 Windows API 强制激活 AutoCAD 窗口
            CadQuantityExtractNativeMethods.SetForegroundWindow(New IntPtr(CLng(acadApp.HWND)))
        Catch
        End Try

        ' Named selection sets stay in the document between runs, and adding a name that already
        ' exists raises an error, so leftover sets with the five names used here are deleted
        ' first.
        Dim ssets As Object = doc.SelectionSets
        For Each existing In ssets
            Try
                Dim n As String = existing.Name
                If n = "CostSample" OrElse n = "CostAnnot" OrElse n = "CostExtract" _
                    OrElse n = "CostAnnotScan" OrElse n = "CostDraw" Then
                    existing.Delete()
                End If
            Catch
            End Try
        Next

        ' 重置全局状态（每轮新选择清空上次的标注图层信息）
        ClearBlockTextCache()
        ' Resetting the shared annotation fields here means a Length or Area selection leaves
        ' LastAnnotationText empty, so CalculateQuantity never applies a stale count filter.
        LastAnnotationLayer = ""
        LastAnnotationText = ""
        LastAnnotationHeight = 500
        LastEntityInfo = ""

        ' ── 绘制模式分支 ──
        If DrawMode Then
            ' Draw mode only replaces selection for Length and Area; Count, Text and Table fall
            ' through to the normal selection flow below.
            If extractType = ExtractType.Length OrElse extractType = ExtractType.Area Then
                Return DrawAndMeasureInCAD(acadApp, extractType)
            End If
            ' 数量/标注/文本类型自动降级为正常选择流程
        End If

        If extractType <> ExtractType.Count Then
            ' ---- 长度/面积/文本/表格：正常选择全部图元 ----
            Dim typeName As String
            Select Case extractType
                Case ExtractType.Length : typeName = "长度"
                Case ExtractType.Area : typeName = "面积"
                Case ExtractType.Text : typeName = "文本"
                Case ExtractType.Table : typeName = "表格"
                Case Else : typeName = "提取"
            End Select
            Try
                doc.Utility.Prompt($"{vbCrLf}【{typeName}提取】请选择需要计算的图元，右键确认：")
            Catch
            End Try
            ' SelectOnScreen blocks until the user confirms in AutoCAD; no filter is applied, so
            ' entity types are sorted out later in CalculateQuantity.
            Dim ss = ssets.Add("CostExtract")
            ss.SelectOnScreen()
            If ss.Count = 0 Then
                Try : ss.Delete() : Catch : End Try
                Throw New Exception("未选择图元，操作取消。")
            End If
            ' 记录选中的第一个实体信息
            Try
                Dim firstEnt As Object = ss.Item(0)
                Dim firstObjName As String = CStr(firstEnt.ObjectName)
                Dim firstLayer As String = ""
                Try : firstLayer = CStr(firstEnt.Layer) : Catch : End Try
                ' Describes only the first entity's type and layer plus the total, e.g. "线段
                ' (图层:WALL) 等 12 个" even when the selection mixes types.
                LastEntityInfo = $"{GetFriendlyTypeName(firstObjName)} (图层:{firstLayer}) 等 {CInt(ss.Count)} 个"
            Catch
            End Try
            Try
                doc.Utility.Prompt($"{vbCrLf}  → 已选中 {CInt(ss.Count)} 个图元")
            Catch
            End Try
            Return ss

        Else
            ' ---- 数量提取：两步交互 ----
            ' 第1步：选择标注文字
            Try
                ' Count mode takes two picks: first a sample annotation whose text becomes the
                ' match key, then a filtered window whose matching texts are counted.
                doc.Utility.Prompt($"{vbCrLf}【第1步/共2步】请点选目标标注文字（连续左键，右键确认）：")
            Catch
            End Try
            Dim ssAnnot = ssets.Add("CostAnnot")
            ssAnnot.SelectOnScreen()

            ' 标注模式：记录标注图层 + 标注文字
            Dim annotLayerName As String = ""
            Dim annotText As String = ""
            Dim annotHeight As Double = 500

            ' Only the first picked entity is used. If nothing is picked, the text stays empty and
            ' the count in CalculateQuantity counts every entity of the filtered types.
            If ssAnnot.Count > 0 Then
                Dim annotEnt As Object = ssAnnot.Item(0)
                Try
                    annotLayerName = CStr(annotEnt.Layer)
                Catch
                End Try
                Dim annotObjName As String = ""
                Try : annotObjName = CStr(annotEnt.ObjectName) : Catch : End Try
                If annotObjName = "AcDbText" OrElse annotObjName = "AcDbMText" Then
                    Try
                        annotText = CStr(annotEnt.TextString)
                    Catch
                    End Try
                    Try
                        ' Height falls back to 500 when it cannot be read, matching the default
                        ' reset above.
                        annotHeight = CDbl(annotEnt.Height)
                    Catch
                    End Try
                ElseIf annotObjName = "AcDbDimension" Then
                    Try : annotText = CStr(annotEnt.TextOverride) : Catch : End Try
                    If String.IsNullOrEmpty(annotText) Then
                        Try
                            Dim annotMeas As Double = CDbl(annotEnt.Measurement)
                            ' The same "0.##" formatting as GetAnnotationText, so a dimension
                            ' picked here and a dimension counted later produce identical strings
                            ' for the same measurement.
                            annotText = $"{annotMeas:0.##}"
                        Catch
                        End Try
                    End If
                    Try : annotHeight = CDbl(annotEnt.TextHeight) : Catch : End Try
                ElseIf annotObjName = "AcDbBlockReference" Then
                    ' 传入 doc（ActiveDocument），使 Blocks(name) 索引生效
                    Try : annotText = GetTextFromBlockDefinition(annotEnt, doc) : Catch : End Try
                End If
            End If

            ' 用完立刻删除标注选择集
            Try : ssAnnot.Delete() : Catch : End Try

            ' 标准化标注文字：去除 MText 格式码，统一大小/粗体/斜体等干扰
            If Not String.IsNullOrEmpty(annotText) Then
                ' Stored already stripped; NormalizeAnnotText strips it again before comparing,
                ' which leaves plain text unchanged.
                annotText = StripMTextFormatting(annotText, True)
            End If

            ' 将标注信息存入全局变量供外层使用
            LastAnnotationLayer = annotLayerName
            ' These shared fields hand the pick over to CalculateQuantity, which reads
            ' LastAnnotationText to decide whether to filter by content.
            LastAnnotationText = annotText
            LastAnnotationHeight = annotHeight
            LastEntityInfo = ""

            ' 反馈标注识别结果
            Try
                doc.Utility.Prompt($"{vbCrLf}  → 已识别标注：{annotText}")
            Catch
            End Try

            ' 第2步：框选统计范围（统计范围直接限定为文字/标注类型）
            Try
                doc.Utility.Prompt($"{vbCrLf}【第2步/共2步】请框选统计范围，右键确认（标注：{annotText}）：")
            Catch
            End Try

            ' 选择过滤器：只选文字(TEXT)、多行文字(MTEXT)、标注(DIMENSION)、块参照(INSERT)
            Dim filterType() As Short = {-4, 0, 0, 0, 0, -4}
            ' filterType and filterData pair up by index: group code -4 with "<OR" and "OR>"
            ' brackets a logical OR, and each group code 0 names an entity type, so only TEXT,
            ' MTEXT, DIMENSION and INSERT entities enter the set.
            Dim filterData() As Object = {"<OR", "TEXT", "MTEXT", "DIMENSION", "INSERT", "OR>"}
            Dim ss = ssets.Add("CostExtract")
            ss.SelectOnScreen(filterType, filterData)
            If ss.Count = 0 Then
                Try : ss.Delete() : Catch : End Try
                Throw New Exception("未选中标注文字，操作取消。")
            End If
            ' Returned undeleted; CalculateQuantity deletes it after iterating so the name can be
            ' added again next time.
            Return ss
        End If
    End Function

    ''' <summary>
    ''' 将含 AutoCAD MText 格式码的标注文本转换为纯文本。
    ''' 支持：
    '''   分数：{\SX;Y} 或 {\SX^Y;} 或 {\SX#Y;} → X/Y（TextString 中的字面量 { 在内，需整体替换）
    '''   复合格式：{\f宋体|b0|i0;文本} → 文本
    '''   字体码：\f20; 或 {\f宋体|...;
    '''   宽度/高度/倾斜：\W1.0; \H500; \T1.0; \Q15; \C1;
    '''   对齐：\A1;
    '''   换行：\P → 换行或空格
    '''   多点符号/上下标/划线等
    ''' keepLineBreaks=True 时保留换行（用于显示），False 时转空格（用于提量匹配）
    ''' </summary>
    Private Shared Function StripMTextFormatting(text As String, Optional keepLineBreaks As Boolean = True) As String
        ' Each pass removes one family of MText control codes, and the order matters. Fractions go
        ' first: "{\S1/2;}" becomes "{1/2}" at step 0 and "1/2" once braces are dropped. Later
        ' passes assume the fraction's separator and semicolon are already gone.
        If String.IsNullOrEmpty(text) Then Return ""
        Dim s As String = text
        ' 0. 先处理分数格式（在删除 {...} 块前优先匹配完整分数结构）
        '    {\SX;Y}  {\SX/Y;}  {\SX^Y;}  {\SX#Y;}  → X/Y
        s = Regex.Replace(s, "\\S([^;]*?)([\^/#])([^;]*?);", "$1/$3")
        ' 1. 删除 {\..} 格式块（复合格式码）
        s = Regex.Replace(s, "\{\\[fFHhWwTtQqCcAaPp][^;]*;", "")
        ' 2. 删除剩余单独格式码
        s = Regex.Replace(s, "\\[fF][^;]*;", "")
        ' Width, height, tracking and oblique codes with numeric values, e.g. "\H2.5;" or "\W1;",
        ' are removed together with an optional semicolon.
        s = Regex.Replace(s, "\\[HhWwTtQq][\d.]*;?", "")
        s = Regex.Replace(s, "\\[Cc]\d+;?", "")
        s = Regex.Replace(s, "\\[Aa]\d;?", "")
        ' Lowercase "\p" with its parameters up to the next semicolon is consumed here, so the
        ' later newline replacement of "\p" only sees occurrences without such a tail.
        s = Regex.Replace(s, "\\p[^;]*;", "")  ' 多点符号格式码 \p^I;
        ' Drops the two-character toggles \O, \o, \L, \l, \K, \k and \~ without a replacement.
        s = Regex.Replace(s, "\\[OoLlKk~]", "")
        ' 转义字符 \U+NNNN → Unicode 字符
        s = Regex.Replace(s, "\\U\+[0-9A-Fa-f]{4}", Function(m)
                                                         Try
                                                             Return ChrW(Convert.ToInt32(m.Value.Substring(2), 16)).ToString()
                                                         Catch
                                                             Return ""
                                                         End Try
                                                     End Function)
        ' 换行处理
        If keepLineBreaks Then
            ' \P marks a paragraph break; keepLineBreaks chooses a line feed for display or a
            ' space for single-line table cells.
            s = s.Replace("\P", vbLf).Replace("\p", vbLf)
        Else
            s = s.Replace("\P", " ").Replace("\p", " ")
        End If
        ' 3. 特殊字符
        s = s.Replace("\\", "\")
        ' Every brace is removed, including braces that were part of the visible text.
        s = s.Replace("{", "").Replace("}", "")
        ' 4. 清理残留的格式参数（如 H2.5;）
        s = Regex.Replace(s, "[a-zA-Z]{1,2}\d+\.?\d*;", "")
        ' 5. 清理残余空白（不压缩换行，仅清理多余水平空白）
        s = Regex.Replace(s, "[ \t]+", " ")  ' 压缩同行空格
        If keepLineBreaks Then
            ' Three or more consecutive line breaks collapse to two, so at most one blank line
            ' remains.
            s = Regex.Replace(s, "(\r?\n){3,}", vbLf & vbLf) ' 最多保留一个空行
        End If
        Return s.Trim()
    End Function

    ''' <summary>
    ''' 绘制模式：逐点左键取点，创建 LWPolyline 测量长度或面积
    ''' </summary>
    ''' <param name="acadApp">AutoCAD 应用对象</param>
    ''' <param name="extractType">提取类型（Length 或 Area）</param>
    ''' <returns>包含测量值的 ExtractResult</returns>
    Private Shared Function DrawAndMeasureInCAD(acadApp As Object, extractType As ExtractType) As Object
        ' Collects points with GetPoint until right-click or ESC makes it throw. After each point
        ' it rebuilds a single red preview polyline, keeps that polyline in the drawing as the
        ' measured entity, then reads its Area or Length. The handle is returned so the trace
        ' sheet can point back to the drawn polyline.
        Dim doc As Object = acadApp.ActiveDocument
        Dim modelSpace As Object = doc.ModelSpace
        Dim util As Object = doc.Utility
        Dim isArea As Boolean = (extractType = ExtractType.Area)
        Dim typeName As String = If(isArea, "面积（封闭）", "长度")

        Try
            util.Prompt($"{vbCrLf}【描绘测量 - {typeName}】逐点左键取点，右键/ESC 结束：")
        Catch
        End Try

        Dim pts As New List(Of Double())       ' 收集所有点坐标
        Dim lastPt As Object = Nothing
        Dim previewPolyline As Object = Nothing

        ' 第一步：逐点左键取点
        Do
            Try
                Dim pt As Double()
                If pts.Count = 0 Then
                    ' The first point has no base point; later calls pass the previous point so
                    ' AutoCAD shows a rubber-band line from it.
                    pt = DirectCast(util.GetPoint(, $"{vbCrLf}  取第1个点："), Double())
                Else
                    pt = DirectCast(util.GetPoint(lastPt, $"{vbCrLf}  取第{pts.Count + 1}个点（右键结束）："), Double())
                End If

                ' Failures in the preview block below are swallowed, so a point is kept even if
                ' its preview could not be drawn.
                pts.Add(pt)
                lastPt = pt

                ' 画预览线
                If pts.Count >= 2 Then
                    Try
                        If previewPolyline IsNot Nothing Then
                            ' The previous preview is deleted and rebuilt with all points each
                            ' time, so only one polyline exists when the loop ends.
                            previewPolyline.Delete()
                            previewPolyline = Nothing
                        End If
                        ' AddLightWeightPolyline takes a flat x,y array: for n points there are 2n
                        ' values and the upper bound is 2n − 1, e.g. 3 points fill indices 0 to 5
                        ' as x0, y0, x1, y1, x2, y2.
                        Dim lastIndex As Integer = pts.Count * 2 - 1
                        Dim xyValues(lastIndex) As Double
                        For pointIndex As Integer = 0 To pts.Count - 1
                            xyValues(pointIndex * 2) = pts(pointIndex)(0)
                            xyValues(pointIndex * 2 + 1) = pts(pointIndex)(1)
                        Next
                        previewPolyline = modelSpace.AddLightWeightPolyline(xyValues)
                        previewPolyline.Color = 1
                        If isArea Then previewPolyline.Closed = True
                        previewPolyline.Update()
                    Catch
                    End Try
                End If
            Catch
                ' 右键/ESC 取消 GetPoint 时退出
                Exit Do
            End Try
        Loop

        Threading.Thread.Sleep(200)

        ' With a single point no preview exists yet; the preview is deleted before throwing so a
        ' rejected measurement leaves nothing in the drawing.
        If pts.Count < 2 Then
            ' 删除预览实体
            If previewPolyline IsNot Nothing Then
                Try : previewPolyline.Delete() : Catch : End Try
            End If
            Throw New Exception("至少需要2个点才能创建测量线。")
        End If

        ' A closed area needs three vertices; with exactly two the preview line is removed and
        ' nothing is measured.
        If isArea AndAlso pts.Count < 3 Then
            If previewPolyline IsNot Nothing Then
                Try : previewPolyline.Delete() : Catch : End Try
            End If
            Throw New Exception("面积测量至少需要3个点才能构成封闭图形。")
        End If

        ' 第二步：将预览实体作为正式测量实体
        Dim pline As Object = previewPolyline
        Try
            ' 设置封闭属性
            If isArea Then pline.Closed = True
            ' 设置红色以便区分
            pline.Color = 1
            pline.Update()
        Catch

        End Try

        ' 第三步：读取多段线的面积/长度（失败时稍等重试）
        Dim measuredValue As Double = 0
        ' Up to three reads 200 ms apart; if all fail, measuredValue stays 0 and is still returned
        ' as the result.
        For attempt = 0 To 2
            Try
                If isArea Then
                    measuredValue = CDbl(pline.Area)
                Else
                    measuredValue = CDbl(pline.Length)
                End If
                Exit For
            Catch
                Threading.Thread.Sleep(200)
            End Try
        Next

        ' 如果 ScaleFactor 被用户设置，应用到绘制模式的结果
        If ScaleFactor <> 1.0 Then
            ' Lengths scale linearly and areas by the square, e.g. with ScaleFactor 0.5 a 2000
            ' length becomes 1000 and a 4,000,000 area becomes 1,000,000. No metre conversion is
            ' applied on this path, and Details always labels mm or mm².
            If isArea Then measuredValue *= (ScaleFactor * ScaleFactor) Else measuredValue *= ScaleFactor
        End If

        ' 第四步：构建提取结果
        Dim plHandle As String = ""
        Try : plHandle = CStr(pline.Handle) : Catch : End Try

        Dim dwgPath As String = ""
        Try : dwgPath = CStr(doc.FullName) : Catch : End Try

        ' 记录实体信息供外层显示
        LastEntityInfo = $"描绘{typeName} ({pts.Count}个点)"

        Try
            util.Prompt($"{vbCrLf}  → 描绘完成，{typeName}={measuredValue:0.00}")
        Catch
        End Try

        ' One value with one handle, so WriteToCell writes a single tag and stores one trace row
        ' pointing at the drawn polyline.
        Dim drawResult As New ExtractResult() With {
            .Values = New List(Of Double) From {measuredValue},
            .EntityCount = 1,
            .EntityHandles = New List(Of String) From {plHandle},
            .DwgFilePath = dwgPath,
            .Details = $"描绘测量 ({pts.Count}个点){vbCrLf}  {typeName} = {measuredValue:0.00}" & If(isArea, " mm²", " mm")
        }

        ' 返回 ExtractResult
        Return drawResult
    End Function

    ' ====================================================================
    '  批量计算提取结果
    ' ====================================================================
    Public Shared Function CalculateQuantity(sset As Object, extractType As ExtractType, convertToMeter As Boolean, Optional acadApp As Object = Nothing) As ExtractResult
        ' For Length, Area and Count, walks the selection once, collecting per-entity values and
        ' handles in parallel lists and per-group totals, then deletes the selection set. Text and
        ' Table are handed to their own extractors, which build separate results, so the DWG path
        ' read below is not part of what they return.
        Dim result As New ExtractResult() With {
            .Values = New List(Of Double)(),
            .EntityHandles = New List(Of String)(),
            .EntityCount = 0
        }
        ' 记录 DWG 文件路径
        If acadApp IsNot Nothing Then
            Try : result.DwgFilePath = CStr(acadApp.ActiveDocument.FullName) : Catch : End Try
        End If

        ' ──  文本 / 表格模式：分发到各自的提取函数  ──
        If extractType = ExtractType.Text Then
            Return ExtractText(sset)
        ElseIf extractType = ExtractType.Table Then
            Return ExtractTable(sset)
        End If

        ' Goes through ReportProgress, which does nothing unless ProgressCallback was set.
        ReportProgress("正在分析选中的图元...", 5)

        Dim groupCounts As New Dictionary(Of String, Integer)
        Dim groupValues As New Dictionary(Of String, Double)
        Dim processed As Integer = 0
        Dim skipped As Integer = 0
        Dim totalEnts As Integer = 0
        Dim openAreaSkipped As Integer = 0
        ' If Count cannot be read totalEnts stays 0 and the per-entity progress updates are
        ' skipped.
        Try : totalEnts = CInt(sset.Count) : Catch : End Try

        ' 标注模式：获取精确标注值（数量模式下依然只统计精确匹配的实体）
        Dim annotRefMode As Boolean = (extractType = ExtractType.Count AndAlso
            Not String.IsNullOrEmpty(LastAnnotationText))
        ' The reference text is normalized once here, and each candidate is normalized before
        ' comparison in the loop.
        Dim canonicalText As String = If(annotRefMode,
            NormalizeAnnotText(LastAnnotationText), "")

        ' 标注模式：获取当前文档（用于按块名从 Blocks 集合读取块内文字）
        Dim annotDoc As Object = Nothing
        ' The document is only needed for block definition lookups in count mode; without it
        ' blocks fall back to GetAnnotationText.
        If annotRefMode AndAlso acadApp IsNot Nothing Then
            Try
                annotDoc = acadApp.ActiveDocument
            Catch
            End Try
        End If

        For Each ent In sset
            Try
                processed += 1
                ' Reports every tenth entity, mapping progress to 5 to 65 percent, e.g. entity 50
                ' of 200 gives 5 + 0.25 × 60 = 20.
                If totalEnts > 0 AndAlso processed Mod 10 = 0 Then
                    Dim pct As Integer = CInt(5 + processed / totalEnts * 60)
                    ReportProgress($"正在处理第 {processed}/{totalEnts} 个图元...", Math.Min(pct, 65))
                End If
                ' A failing ObjectName read throws to the outer Catch, so that entity is counted
                ' as skipped.
                Dim objName As String = CStr(ent.ObjectName)
                Dim layerName As String = ""
                Try : layerName = CStr(ent.Layer) : Catch : End Try
                Dim val As Double = 0
                Dim matched As Boolean = False
                Dim typeName As String = GetFriendlyTypeName(objName)
                Dim frontBlockName As String = ""

                Select Case extractType
                    Case ExtractType.Length
                        ' 支持多段线 4 种 + 弧长
                        Select Case objName
                            ' The Length case covers lines, the three polyline kinds, lightweight
                            ' polylines, arcs (through ArcLength) and splines; any other type
                            ' leaves matched False.
                            Case "AcDbLine"
                                val = ent.Length : matched = True
                            Case "AcDbPolyline", "AcDb2dPolyline", "AcDb3dPolyline"
                                val = ent.Length : matched = True
                            Case "AcDbLwPolyline"
                                val = ent.Length : matched = True
                            Case "AcDbArc"
                                val = ent.ArcLength : matched = True
                            Case "AcDbSpline"
                                Try : val = ent.Length : matched = True : Catch : End Try
                        End Select
                        ' Scale is applied before the metre conversion, e.g. 2500 with ScaleFactor
                        ' 2 gives 5000 and then 5 m.
                        If matched AndAlso ScaleFactor <> 1.0 Then val *= ScaleFactor
                        If matched Then
                            If convertToMeter Then val = val / 1000.0
                        End If

                    Case ExtractType.Area
                        ' 只有封闭图形才可计算面积
                        Select Case objName
                            Case "AcDbHatch"
                                val = ent.Area : matched = True
                            Case "AcDbCircle"
                                val = ent.Area : matched = True
                            Case "AcDbPolyline", "AcDbLwPolyline", "AcDb2dPolyline"
                                Try
                                    ' An open polyline is counted in openAreaSkipped and also as
                                    ' skipped; if Closed or Area cannot be read it is only
                                    ' skipped.
                                    If CBool(ent.Closed) Then
                                        val = ent.Area : matched = True
                                    Else
                                        openAreaSkipped += 1
                                    End If
                                Catch
                                End Try
                            Case "AcDbRegion"
                                val = ent.Area : matched = True
                        End Select
                        ' Area uses the squared factor and 1,000,000 mm² per m², e.g. 2,000,000
                        ' with ScaleFactor 2 gives 8,000,000 and then 8 m².
                        If matched AndAlso ScaleFactor <> 1.0 Then val = val * (ScaleFactor * ScaleFactor)
                        If matched Then
                            If convertToMeter Then val = val / 1000000.0
                        End If

                    Case ExtractType.Count
                        ' In count mode every entity is worth 1; only the annotation filter below
                        ' can reject it.
                        val = 1 : matched = True
                        If objName = "AcDbBlockReference" Then
                            ' The block name becomes the third part of the group key, so block
                            ' references are counted per block name in the details.
                            Try : frontBlockName = ent.EffectiveName : Catch : End Try
                            If String.IsNullOrEmpty(frontBlockName) Then
                                Try : frontBlockName = ent.Name : Catch : End Try
                            End If
                        End If
                        ' 标注模式：拒绝内容不匹配的实体
                        ' 统一使用规范化文本比较（兼容 TextString/TextOverride/Measurement 三种来源）
                        If annotRefMode Then
                            ' When a reference text exists, only text, MText, block references and
                            ' the three dimension object names listed are compared; every other
                            ' type is rejected.
                            If objName = "AcDbText" OrElse objName = "AcDbMText" OrElse
                               objName = "AcDbBlockReference" OrElse
                               objName = "AcDbDimension" OrElse objName = "AcDbRotatedDimension" OrElse
                               objName = "AcDbAlignedDimension" Then
                                Dim entText As String = ""
                                If objName = "AcDbBlockReference" AndAlso annotDoc IsNot Nothing Then
                                    ' 传入当前文档，按块名定位后取文字
                                    Try : entText = GetTextFromBlockDefinition(ent, annotDoc) : Catch : End Try
                                Else
                                    entText = GetAnnotationText(ent)
                                End If
                                ' An entity matches only when its normalized text equals the
                                ' normalized reference exactly, so a substring or an extra
                                ' character is not counted.
                                If NormalizeAnnotText(entText) <> canonicalText Then matched = False
                            Else
                                ' 其他类型实体完全不符合标注文字类型 → 跳过
                                matched = False
                            End If
                        End If

                    Case Else
                        matched = False
                End Select

                ' Values and EntityHandles grow together, one entry per matched entity, with an
                ' empty handle when it cannot be read. This keeps index j of both lists pointing
                ' at the same entity, which WriteToCell relies on.
                If matched Then
                    result.EntityCount += 1
                    result.Values.Add(val)
                    Dim h As String = ""
                    Try : h = CStr(ent.Handle) : Catch : End Try
                    result.EntityHandles.Add(h)
                    Try
                        ' Colour 1 marks each counted entity in the drawing; failure to recolour
                        ' does not affect the totals.
                        ent.Color = 1
                        ent.Update()
                    Catch : End Try
                    ' Key format is layer|type|block, e.g. "WALL|线段|" or "EQUIP|图块|P1";
                    ' BuildDetailsText splits it back on the "|" character.
                    Dim gKey As String
                    If Not String.IsNullOrEmpty(frontBlockName) Then
                        gKey = $"{layerName}|{typeName}|{frontBlockName}"
                    Else
                        gKey = $"{layerName}|{typeName}|"
                    End If
                    If Not groupCounts.ContainsKey(gKey) Then
                        groupCounts(gKey) = 0 : groupValues(gKey) = 0
                    End If
                    groupCounts(gKey) += 1 : groupValues(gKey) += val
                Else
                    skipped += 1
                End If
            Catch
                ' processed was already incremented, so an entity that fails still counts toward
                ' both processed and skipped.
                skipped += 1
            End Try
        Next

        ReportProgress($"已处理 {processed} 个图元，匹配 {result.EntityCount} 个", 70)
        ' The selection set is deleted once consumed, so the next SelectInCAD can add
        ' "CostExtract" again.
        Try : sset.Delete() : Catch : End Try

        ReportProgress("正在生成明细...", 80)
        result.Details = BuildDetailsText(extractType, convertToMeter,
            processed, skipped, groupCounts, groupValues, openAreaSkipped)

        ReportProgress("正在写入 Excel...", 90)

        Return result
    End Function

    ' ====================================================================
    '  文本提取（文字、标注值、块属性）
    ' ====================================================================
    Private Shared Function ExtractText(sset As Object) As ExtractResult
        ' Collects one string per entity that yields non-empty text and stores them in TextValues,
        ' which WriteToCell's text branch reads. Values stays empty. Plain text is kept as-is,
        ' MText is stripped keeping line breaks, dimensions give the override or the measurement,
        ' and blocks give their attribute values.
        Dim result As New ExtractResult() With {
            .Values = New List(Of Double)(),
            .TextValues = New List(Of String)(),
            .EntityCount = 0
        }
        Dim sb As New StringBuilder()
        Dim index As Integer = 0

        For Each ent In sset
            Try
                Dim objName As String = CStr(ent.ObjectName)
                Dim txt As String = ""

                ' 文字 / 多行文字
                If objName = "AcDbText" OrElse objName = "AcDbMText" Then
                    Try : txt = CStr(ent.TextString) : Catch : End Try
                    ' 多行文字：去除 AutoCAD 格式控制码，转为纯文本
                    If objName = "AcDbMText" Then
                        txt = StripMTextFormatting(txt, keepLineBreaks:=True)
                    End If

                    ' 尺寸标注 → 取文字覆盖，否则取实际测量值
                ElseIf objName = "AcDbDimension" Then
                    Try : txt = CStr(ent.TextOverride) : Catch : End Try
                    If String.IsNullOrEmpty(txt) Then
                        Try : txt = CDbl(ent.Measurement).ToString("0.##") : Catch : End Try
                    End If

                    ' 块参照 → 取所有属性值拼接（如管道标注块的管径/管长）
                ElseIf objName = "AcDbBlockReference" Then
                    Try
                        If ent.HasAttributes() Then
                            Dim atts = DirectCast(ent.GetAttributes(), Object())
                            For Each att In atts
                                Try
                                    Dim attTxt As String = CStr(att.TextString)
                                    If Not String.IsNullOrEmpty(attTxt) Then
                                        ' Block attributes are joined with " | " here, unlike the
                                        ' single spaces used elsewhere, e.g. "DN100" and "L=5"
                                        ' give "DN100 | L=5".
                                        txt &= (If(String.IsNullOrEmpty(txt), "", " | ")) & attTxt
                                    End If
                                Catch : End Try
                            Next
                        End If
                    Catch : End Try
                End If

                ' Entities with no text are left out entirely, so index numbers only the kept
                ' entries [1], [2], and so on.
                If Not String.IsNullOrEmpty(txt) Then
                    index += 1
                    result.TextValues.Add(txt)
                    result.EntityCount += 1
                    sb.AppendLine($"[{index}] {txt}")
                End If
            Catch
            End Try
        Next

        Try : sset.Delete() : Catch : End Try

        ' Details begins with the count, a blank line, then the numbered list.
        result.Details = $"共提取 {index} 条文本" & vbCrLf & vbCrLf & sb.ToString().TrimEnd()
        Return result
    End Function

    ' ====================================================================
    '  表格提取：有表格线时按线网格分格（含合并区域），否则按文字坐标分组
    ' ====================================================================
    Private Shared Function ExtractTable(sset As Object) As ExtractResult
        ' Collects text centres and nearly axis-aligned line extents from bounding boxes. When
        ' there are at least two distinct vertical and two distinct horizontal line positions,
        ' text is placed into the grid they form and merged cells are detected. Otherwise rows are
        ' grouped by text Y coordinate in ExtractTableByCoords.
        Dim result As New ExtractResult() With {
            .Values = New List(Of Double)(),
            .TableRows = New List(Of List(Of String))(),
            .MergeRegions = New List(Of Tuple(Of Integer, Integer, Integer, Integer))(),
            .EntityHandles = New List(Of String)(),
            .EntityCount = 0
        }
        Dim items As New List(Of Tuple(Of Double, Double, String))()
        ' 竖线 (X, Y下, Y上)；横线 (Y, X左, X右)
        Dim vLines As New List(Of Tuple(Of Double, Double, Double))()
        Dim hLines As New List(Of Tuple(Of Double, Double, Double))()

        For Each ent In sset
            Try
                Dim objName As String = CStr(ent.ObjectName)
                Dim minPt, maxPt As Object
                minPt = Nothing : maxPt = Nothing
                ' Every entity goes through GetBoundingBox; one that cannot report a box is
                ' skipped by the outer Catch.
                ent.GetBoundingBox(minPt, maxPt)
                Dim minA As Double() = DirectCast(minPt, Double())
                Dim maxA As Double() = DirectCast(maxPt, Double())

                If objName = "AcDbText" OrElse objName = "AcDbMText" Then
                    Dim txt As String = ""
                    Try : txt = CStr(ent.TextString) : Catch : End Try
                    ' MText is flattened without line breaks, so a multi-line cell becomes one
                    ' line joined by spaces.
                    If objName = "AcDbMText" Then txt = StripMTextFormatting(txt, keepLineBreaks:=False)
                    If String.IsNullOrWhiteSpace(txt) Then Continue For
                    ' Each text is placed by the centre of its bounding box, and that centre
                    ' decides which grid cell it lands in.
                    items.Add(Tuple.Create((minA(0) + maxA(0)) / 2, (minA(1) + maxA(1)) / 2, txt.Trim()))
                    result.EntityCount += 1
                    Dim h As String = ""
                    Try : h = CStr(ent.Handle) : Catch : End Try
                    result.EntityHandles.Add(h)
                ElseIf objName = "AcDbLine" OrElse objName = "AcDbPolyline" OrElse objName = "AcDbLwPolyline" Then
                    Dim w As Double = maxA(0) - minA(0), hgt As Double = maxA(1) - minA(1)
                    ' A segment counts as vertical when its box is at most 0.5 wide and taller
                    ' than 0.5, and horizontal the other way round. Diagonal lines, and a
                    ' rectangle drawn as one closed polyline, are large in both directions and
                    ' contribute no divider.
                    If w <= 0.5 AndAlso hgt > 0.5 Then
                        vLines.Add(Tuple.Create((minA(0) + maxA(0)) / 2, minA(1), maxA(1)))
                    ElseIf hgt <= 0.5 AndAlso w > 0.5 Then
                        hLines.Add(Tuple.Create((minA(1) + maxA(1)) / 2, minA(0), maxA(0)))
                    End If
                End If
            Catch
            End Try
        Next
        Try : sset.Delete() : Catch : End Try

        If items.Count = 0 Then
            result.Details = "未选中任何文字，无法识别表格。"
            Return result
        End If

        ' Line positions closer than 1.0 merge into one grid coordinate; the raw segments are kept
        ' in vLines and hLines for the coverage checks.
        Dim xs = DeduplicateCoords(vLines.Select(Function(l) l.Item1).ToList())
        Dim ys = DeduplicateCoords(hLines.Select(Function(l) l.Item1).ToList())
        If xs.Count < 2 OrElse ys.Count < 2 Then Return ExtractTableByCoords(items, result)

        ' --- 网格模式：行自上而下，列自左而右 ---
        ys.Reverse()
        ' After sorting, ys runs top to bottom, so n distinct positions give n − 1 rows, e.g. xs
        ' {0, 100, 250} and ys {300, 200, 0} give 2 rows × 2 columns. VB array bounds are upper
        ' indices, hence the minus one.
        Dim rowCount As Integer = ys.Count - 1, colCount As Integer = xs.Count - 1
        Dim grid(rowCount - 1, colCount - 1) As String
        For Each it In items
            Dim c As Integer = -1, r As Integer = -1
            For i As Integer = 0 To colCount - 1
                ' Bounds are inclusive and the first match wins, so a text centre exactly on a
                ' line goes to the lower-index cell.
                If it.Item1 >= xs(i) AndAlso it.Item1 <= xs(i + 1) Then c = i : Exit For
            Next
            For i As Integer = 0 To rowCount - 1
                If it.Item2 <= ys(i) AndAlso it.Item2 >= ys(i + 1) Then r = i : Exit For
            Next
            ' Text outside the outer grid lines is dropped from the table but still counted in
            ' EntityCount.
            If r < 0 OrElse c < 0 Then Continue For
            ' Several texts in one cell are joined with spaces in selection order.
            grid(r, c) = If(String.IsNullOrEmpty(grid(r, c)), it.Item3, grid(r, c) & " " & it.Item3)
        Next

        ' --- 合并区域：相邻格之间没有足够长的分隔线即视为合并 ---
        Dim tol As Double = 1.0
        ' covered marks cells already absorbed into an earlier merge region, so each region is
        ' recorded once from its top-left cell while scanning row by row.
        Dim covered(rowCount - 1, colCount - 1) As Boolean
        For r As Integer = 0 To rowCount - 1
            For c As Integer = 0 To colCount - 1
                If covered(r, c) Then Continue For
                Dim colSpan As Integer = 1
                ' The span grows right while the next column boundary lacks a vertical divider
                ' covering at least 60% of this row's height. Rows then extend down while the
                ' boundary under the whole column span lacks a horizontal divider. For example,
                ' with a row 10 high, a divider segment covering only 5 is treated as absent and
                ' the cells merge.
                While c + colSpan < colCount AndAlso
                      Not HasVerticalDivider(vLines, xs(c + colSpan), ys(r + 1), ys(r), ys(r) - ys(r + 1), tol)
                    colSpan += 1
                End While
                Dim rowSpan As Integer = 1
                While r + rowSpan < rowCount AndAlso
                      Not HasHorizontalDivider(hLines, ys(r + rowSpan), xs(c), xs(c + colSpan), xs(c + colSpan) - xs(c), tol)
                    rowSpan += 1
                End While
                For rr As Integer = r To r + rowSpan - 1
                    For cc As Integer = c To c + colSpan - 1
                        covered(rr, cc) = True
                    Next
                Next
                ' Stored as (row, column, rowSpan, colSpan) relative to the table's top-left;
                ' single cells are not recorded.
                If rowSpan > 1 OrElse colSpan > 1 Then result.MergeRegions.Add(Tuple.Create(r, c, rowSpan, colSpan))
            Next
        Next

        Dim sb As New StringBuilder()
        sb.AppendLine($"共 {items.Count} 个文本，识别为 {rowCount} 行 × {colCount} 列（表格线模式），合并区域 {result.MergeRegions.Count} 个")
        sb.AppendLine()
        For r As Integer = 0 To rowCount - 1
            Dim row As New List(Of String)()
            For c As Integer = 0 To colCount - 1
                ' Missing cells become empty strings so every row has exactly colCount entries.
                row.Add(If(grid(r, c), ""))
            Next
            result.TableRows.Add(row)
            sb.AppendLine(String.Join("  |  ", row))
        Next
        result.TableColCount = colCount
        result.Details = sb.ToString().TrimEnd()
        Return result
    End Function

    ' ====================================================================
    '  进度报告
    ' ====================================================================
    Private Shared Sub ReportProgress(msg As String, Optional percent As Integer = -1)
        ' Exceptions from the callback are swallowed so progress reporting never interrupts
        ' extraction; the message pump runs only when a callback is set.
        If ProgressCallback IsNot Nothing Then
            Try
                ProgressCallback.Invoke(msg, percent)
                ' 泵 Excel 消息保持 UI 响应
                AddInExecutionGuard.Pulse()
            Catch : End Try
        End If
    End Sub

    ' ====================================================================
    '  几何辅助：判断指定位置是否存在足够长的分隔线
    ' ====================================================================
    Private Shared Function HasVerticalDivider(vLines As List(Of Tuple(Of Double, Double, Double)), targetX As Double, yBot As Double, yTop As Double, rowHeight As Double, tol As Double) As Boolean
        ' Gathers every vertical segment within tol of targetX and measures how much of the row
        ' span, widened by tol on each side, they cover. The divider exists when coverage reaches
        ' 60% of rowHeight, e.g. 12 for a row 20 high.
        Dim segOverlap As New List(Of Tuple(Of Double, Double))()
        For Each vl In vLines
            If Math.Abs(vl.Item1 - targetX) < tol Then
                segOverlap.Add(Tuple.Create(vl.Item2, vl.Item3))
            End If
        Next
        If segOverlap.Count = 0 Then Return False
        Dim covered As Double = CalcCoverage(segOverlap, yBot - tol, yTop + tol)
        Return covered >= rowHeight * 0.6
    End Function

    ''' <summary>
    ''' Mirror of HasVerticalDivider for horizontal segments: segments within tol of targetY are
    ''' measured across the column span, and 60% of colWidth is required.
    ''' </summary>
    Private Shared Function HasHorizontalDivider(hLines As List(Of Tuple(Of Double, Double, Double)), targetY As Double, xLeft As Double, xRight As Double, colWidth As Double, tol As Double) As Boolean
        Dim segOverlap As New List(Of Tuple(Of Double, Double))()
        For Each hl In hLines
            If Math.Abs(hl.Item1 - targetY) < tol Then
                segOverlap.Add(Tuple.Create(hl.Item2, hl.Item3))
            End If
        Next
        If segOverlap.Count = 0 Then Return False
        Dim covered As Double = CalcCoverage(segOverlap, xLeft - tol, xRight + tol)
        Return covered >= colWidth * 0.6
    End Function

    ''' <summary>
    ''' 计算线段列表在指定区间内的覆盖长度（合并重叠后求总长）
    ''' </summary>
    Private Shared Function CalcCoverage(segments As List(Of Tuple(Of Double, Double)), rangeMin As Double, rangeMax As Double) As Double
        ' Clips each segment to the range, sorts by start and merges overlaps so shared lengths
        ' count once. For example (0,5), (3,8) and (10,12) in range (0,20) merge to (0,8) and
        ' (10,12), totalling 8 + 2 = 10. Segments are expected to have start ≤ end, which holds
        ' for bounding-box minima and maxima.
        Dim clipped As New List(Of Tuple(Of Double, Double))()
        For Each seg In segments
            Dim s As Double = Math.Max(seg.Item1, rangeMin)
            Dim e As Double = Math.Min(seg.Item2, rangeMax)
            If e > s Then clipped.Add(Tuple.Create(s, e))
        Next
        If clipped.Count = 0 Then Return 0
        clipped.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
        Dim total As Double = 0, mergedS As Double = clipped(0).Item1, mergedE As Double = clipped(0).Item2
        For i As Integer = 1 To clipped.Count - 1
            If clipped(i).Item1 <= mergedE Then
                mergedE = Math.Max(mergedE, clipped(i).Item2)
            Else
                total += (mergedE - mergedS)
                mergedS = clipped(i).Item1
                mergedE = clipped(i).Item2
            End If
        Next
        total += (mergedE - mergedS)
        Return total
    End Function

    ''' <summary>
    ''' Sorts the passed list in place, then keeps a value only when it is more than tolerance away
    ''' from the last kept one. For example 0, 0.8, 1.6 keeps 0 and 1.6, because 0.8 is within 1.0
    ''' of 0 while 1.6 is not.
    ''' </summary>
    Private Shared Function DeduplicateCoords(coords As List(Of Double), Optional tolerance As Double = 1.0) As List(Of Double)
        If coords.Count = 0 Then Return New List(Of Double)()
        coords.Sort()
        Dim deduped As New List(Of Double) From {coords(0)}
        For i As Integer = 1 To coords.Count - 1
            Dim refVal As Double = deduped.Last
            If Math.Abs(coords(i) - refVal) > tolerance Then
                deduped.Add(coords(i))
            End If
        Next
        Return deduped
    End Function

    ''' <summary>
    ''' 对给定的文本实体列表进行表格结构识别（坐标分组模式）
    ''' 按 Y 坐标分组成行，行内按 X 排序
    ''' </summary>
    Private Shared Function ExtractTableByCoords(items As List(Of Tuple(Of Double, Double, String)), result As ExtractResult) As ExtractResult
        ' --- 按 Y 降序排序 ---
        items.Sort(Function(a, b) b.Item2.CompareTo(a.Item2))

        ' --- 1. 行带构建 ---
        Dim rowThreshold As Double = 1.0
        ' The row tolerance is 40% of the smallest Y gap above 0.1, e.g. Y values 100, 99.95, 90,
        ' 80 have gaps 0.05 (ignored), 9.95 and 10, giving 3.98. When all texts share one Y, it
        ' stays 1.0. The caller returns early on an empty list, so items(0) exists below.
        If items.Count > 1 Then
            Dim dYList As New List(Of Double)()
            For i As Integer = 1 To items.Count - 1
                Dim dY As Double = Math.Abs(items(i).Item2 - items(i - 1).Item2)
                If dY > 0.1 Then dYList.Add(dY)
            Next

            If dYList.Count > 0 Then
                dYList.Sort()
                rowThreshold = dYList(0) * 0.4
            End If
        End If

        Dim bands As New List(Of List(Of Tuple(Of Double, Double, String)))
        Dim band As New List(Of Tuple(Of Double, Double, String)) From {items(0)}
        For i As Integer = 1 To items.Count - 1
            ' Each item is compared with the band's first item rather than the previous one, so
            ' small steps cannot chain into one tall row.
            If Math.Abs(items(i).Item2 - band(0).Item2) <= rowThreshold Then
                band.Add(items(i))
            Else
                bands.Add(band)
                band = New List(Of Tuple(Of Double, Double, String)) From {items(i)}
            End If
        Next
        bands.Add(band)

        ' --- 2. 输出行带摘要 ---
        Dim sb As New StringBuilder()
        sb.AppendLine($"共 {items.Count} 个文本，识别为 {bands.Count} 行（坐标分组模式）")
        sb.AppendLine()

        ' --- 3. 行按 X 排序，写入结果 ---
        Dim maxCols As Integer = 0
        For Each b In bands
            ' Each row is simply its texts from left to right; columns are not aligned across
            ' rows, and TableColCount is the longest row.
            b.Sort(Function(a, b2) a.Item1.CompareTo(b2.Item1))
            Dim row As New List(Of String)()
            For Each it In b
                row.Add(it.Item3)
            Next
            result.TableRows.Add(row)
            If row.Count > maxCols Then maxCols = row.Count
            sb.AppendLine(String.Join("  |  ", row))
        Next
        result.TableColCount = maxCols
        result.Details = sb.ToString().TrimEnd()

        Return result
    End Function

    ' ====================================================================
    '  明细文本生成
    ' ====================================================================
    Private Shared Function BuildDetailsText(extractType As ExtractType, convertToMeter As Boolean,
        totalSelected As Integer, totalSkipped As Integer,
        groupCounts As Dictionary(Of String, Integer), groupValues As Dictionary(Of String, Double),
        openAreaSkipped As Integer) As String
        ' Builds the summary shown to the user: totals, an optional note about open shapes, then
        ' one block per layer. Layers appear in the order their first group was added.
        Dim sb As New StringBuilder()

        Dim unitStr As String = ""
        Select Case extractType
            Case ExtractType.Length : unitStr = If(convertToMeter, "m", "mm")
            Case ExtractType.Area : unitStr = If(convertToMeter, "m²", "mm²")
        End Select

        ' The matched count is derived as selected minus skipped, so it equals the number of
        ' entries in the result lists.
        sb.AppendLine($"共选中 {totalSelected} 个实体，匹配 {totalSelected - totalSkipped} 个，跳过 {totalSkipped} 个")
        If extractType = ExtractType.Area AndAlso openAreaSkipped > 0 Then
            sb.AppendLine($"注意：有 {openAreaSkipped} 个未闭合图形被跳过（面积提取只统计封闭图形）")
        End If
        sb.AppendLine()

        ' 按图层分组
        Dim layerItems As New Dictionary(Of String, List(Of String))()
        For Each kv In groupCounts
            ' Splits the key built in CalculateQuantity; parts(2) holds the block name, which is
            ' empty for non-block groups.
            Dim parts() As String = kv.Key.Split("|"c)
            Dim layerName As String = If(String.IsNullOrEmpty(parts(0)), "(未知图层)", parts(0))
            Dim typeName As String = parts(1)
            Dim blockName As String = If(parts.Length > 2, parts(2), "")
            Dim cnt As Integer = kv.Value
            Dim val As Double = groupValues(kv.Key)

            If Not layerItems.ContainsKey(layerName) Then layerItems(layerName) = New List(Of String)()
            ' 图块显示特殊格式
            Dim line As String
            ' Block groups show only a count, count mode shows only a count, and length or area
            ' groups add the summed value with its unit, e.g. "  线段 x3，合计 12.50m".
            If Not String.IsNullOrEmpty(blockName) Then
                line = $"  块「{blockName}」 x{cnt}"
            ElseIf extractType = ExtractType.Count Then
                line = $"  {typeName} x{cnt}"
            Else
                line = $"  {typeName} x{cnt}，合计 {FormatValue(val)}{unitStr}"
            End If
            layerItems(layerName).Add(line)
        Next

        For Each kv In layerItems
            sb.AppendLine($"图层「{kv.Key}」：")
            For Each line In kv.Value
                sb.AppendLine(line)
            Next
        Next

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Unknown object names are returned unchanged, so they still appear in details and group keys.
    ''' </summary>
    Private Shared Function GetFriendlyTypeName(objName As String) As String
        Select Case objName
            Case "AcDbLine" : Return "线段"
            Case "AcDbPolyline", "AcDbLwPolyline", "AcDb2dPolyline", "AcDb3dPolyline" : Return "多段线"
            Case "AcDbArc" : Return "弧"
            Case "AcDbCircle" : Return "圆"
            Case "AcDbSpline" : Return "样条线"
            Case "AcDbHatch" : Return "填充"
            Case "AcDbBlockReference" : Return "图块"
            Case "AcDbRegion" : Return "面域"
            Case "AcDbText", "AcDbMText" : Return "文字"
            Case "AcDbDimension" : Return "标注"
            Case "AcDbEllipse" : Return "椭圆"
            Case Else : Return objName
        End Select
    End Function

    ' ====================================================================
    '  写回结果到 Excel 单元格（含标签附加 + 反查追踪）
    ' ====================================================================
    Public Shared Sub WriteToCell(cell As Excel.Range, result As ExtractResult, extractType As ExtractType)
        ' ── 文本模式：每行一条文本，替换式写入 ──
        If extractType = ExtractType.Text Then
            ' Text mode writes one string per row down from cell, overwriting what is there, and
            ' turns on wrapping only for values containing a line feed.
            If result.TextValues Is Nothing OrElse result.TextValues.Count = 0 Then Return
            For r As Integer = 0 To result.TextValues.Count - 1
                Try
                    Dim rawTxt As String = result.TextValues(r)
                    cell.Offset(r, 0).Value2 = rawTxt
                    If rawTxt IsNot Nothing AndAlso rawTxt.Contains(vbLf) Then
                        cell.Offset(r, 0).WrapText = True
                    End If
                Catch : End Try
            Next
            Return
        End If

        ' ── 表格模式：直接填入单元格 + 添加边框 ──
        If extractType = ExtractType.Table Then
            ' Table mode runs its steps in a fixed order: values, then merges, then borders, then
            ' UnifyFormatModule, then row-height beautifying on the selected range. Empty grid
            ' slots are not written, so existing content under them remains.
            If result.TableRows Is Nothing OrElse result.TableRows.Count = 0 Then Return

            ' 1) 逐行逐列写入单元格
            ReportProgress("正在写入 Excel 表格...", 65)
            For r As Integer = 0 To result.TableRows.Count - 1
                Dim row As List(Of String) = result.TableRows(r)
                For c As Integer = 0 To row.Count - 1
                    Try
                        If Not String.IsNullOrEmpty(row(c)) Then
                            cell.Offset(r, c).Value2 = row(c)
                        End If
                    Catch : End Try
                Next
            Next

            ' 2) 先合并需要合并的单元格（必须在边框/格式之前）
            If result.MergeRegions IsNot Nothing AndAlso result.MergeRegions.Count > 0 Then
                ReportProgress($"正在合并 {result.MergeRegions.Count} 个区域...", 75)
                For Each rgn In result.MergeRegions
                    Try
                        ' Item3 and Item4 are spans, not end indices, e.g. (1, 0, 2, 3) merges the
                        ' cells from offset row 1, column 0 through row 2, column 2.
                        Dim r0 As Integer = rgn.Item1, c0 As Integer = rgn.Item2
                        Dim r1 As Integer = rgn.Item3, c1 As Integer = rgn.Item4
                        Dim mergeRange As Excel.Range = cell.Worksheet.Range(
                        cell.Offset(r0, c0),
                        cell.Offset(r0 + r1 - 1, c0 + c1 - 1))
                        mergeRange.Merge()
                        mergeRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        mergeRange.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    Catch : End Try
                Next
            End If

            ' 3) 估算范围
            Dim totalRows As Integer = result.TableRows.Count
            ' Coordinate-mode and grid-mode results both set TableColCount; the scan of rows
            ' covers any result where it was left at 0.
            Dim actualCols As Integer = result.TableColCount
            If actualCols = 0 Then
                For Each r In result.TableRows
                    If r.Count > actualCols Then actualCols = r.Count
                Next
            End If

            ' 4) 添加边框
            ReportProgress("正在添加边框...", 85)
            Try
                If totalRows > 0 AndAlso actualCols > 0 Then
                    Dim borderRange As Excel.Range = cell.Worksheet.Range(cell, cell.Offset(totalRows - 1, actualCols - 1))
                    borderRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                    borderRange.Borders.Weight = Excel.XlBorderWeight.xlThin
                End If
            Catch : End Try

            ' 5) ★ 调用公用 UnifyFormatModule 统一字体符号（转中文）
            ReportProgress("正在调用统一格式...", 90)
            Try
                If totalRows > 0 AndAlso actualCols > 0 Then
                    Dim fmtRange As Excel.Range = cell.Worksheet.Range(
                    cell,
                    cell.Offset(totalRows - 1, actualCols - 1))
                    Dim fmtOptions As New UnifyFormatOptions With {
                        .SymbolMode = SymbolUnifyMode.ToChinese,
                        .TrimSpaces = False,
                        .RemoveAllSpaces = True,
                        .CleanLineBreaks = True,
                        .UnifyDigitsToEnglish = False
                    }
                    UnifyFormatModule.ApplyUnifyFormatToRange(fmtRange, fmtOptions)
                End If
            Catch : End Try

            ' 6) ★ 调用美化表格（先选中表格区域）
            ReportProgress("正在美化表格...", 95)
            Try
                If totalRows > 0 AndAlso actualCols > 0 Then
                    ' 设置选区范围供 BeautifyRowHeight 使用
                    cell.Worksheet.Range(cell, cell.Offset(totalRows - 1, actualCols - 1)).Select()
                    BeautifyRowHeightModule.ApplyBeautifyRowHeight(cell.Application, 0, 3, True, False)
                End If
            Catch : End Try

            ReportProgress("表格写入完成", 100)
            Return
        End If

        ' Length, Area and Count need at least one value; an empty result leaves the cell
        ' untouched.
        If result.Values.Count = 0 Then Return

        ' ── 长度/面积/数量：数字 + 标签 ──
        Dim sheet As Excel.Worksheet = cell.Worksheet
        Dim wb As Excel.Workbook = CType(sheet.Parent, Excel.Workbook)

        ' 1. 获取提取类型名称
        Dim typeName As String
        Select Case extractType
            Case ExtractType.Length : typeName = "长度"
            Case ExtractType.Area : typeName = "面积"
            Case ExtractType.Count : typeName = "数量"
            Case Else : typeName = "值"
        End Select

        ' 2. 读取现有内容（含 ROUND 公式时取其内部表达式）
        Dim existing As String = ""
        ' Existing content is kept so new results append to it. For a formula such as
        ' "=ROUND(A1*2,2)" only "A1*2" is kept. A formula mentioning ROUND in any other shape
        ' keeps its whole text without "=". Any other formula contributes its computed value
        ' rather than its text.
        Try
            Dim hasFormula As Boolean = False
            Try : hasFormula = CBool(cell.HasFormula) : Catch : End Try

            If hasFormula Then
                Dim f As String = CStr(cell.Formula)
                If f.IndexOf("ROUND", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Dim inner As String = f
                    If inner.StartsWith("=") Then inner = inner.Substring(1)
                    Dim rm As Match = Regex.Match(inner, "^ROUND\((.+),\s*\d+\)$", RegexOptions.IgnoreCase)
                    existing = If(rm.Success, rm.Groups(1).Value, inner)
                ElseIf Not cell.Value2 Is Nothing Then
                    existing = CStr(cell.Value2)
                End If
            ElseIf Not cell.Value2 Is Nothing Then
                existing = CStr(cell.Value2)
            End If
        Catch : End Try

        ' 3. 计算序号 → [类型名N] 标签格式
        Dim groupNum As Integer = GetNextGroupNumber(existing, typeName)

        ' 4. 拼标签
        Dim newTag As String = FormatValue(result.Values.Sum())
        ' Tags are numbered per type within the cell, e.g. existing "[长度1]12.50" plus a new sum of
        ' 3.2 gives "[长度1]12.50+[长度2]3.20".
        Dim fullTagged As String = $"[{typeName}{groupNum}]{newTag}"
        Dim newText As String = If(String.IsNullOrEmpty(existing),
                               fullTagged,
                               existing & "+" & fullTagged)

        ' 5. 写入单元格并着色
        Try : cell.NumberFormat = "@" : Catch : End Try
        ' The text number format set just before keeps the tagged string as text instead of
        ' letting Excel interpret it.
        cell.Value2 = newText
        ApplyTagColor(cell, newText)

        ' 6. 反查追踪：记录每个实体的 CAD 位置
        Dim cellAddr As String = $"{typeName}{groupNum}"
        ' One trace row is stored per non-empty handle, with that entity's own value from the
        ' parallel Values list. Column 1 gets "SheetName!B3" style addresses and column 2 the tag
        ' without brackets, e.g. "长度2", which is how LoadTraceRecords later finds the rows for a
        ' clicked cell.
        If result.EntityHandles IsNot Nothing Then
            For j As Integer = 0 To result.EntityHandles.Count - 1
                If Not String.IsNullOrEmpty(result.EntityHandles(j)) Then
                    Dim v As Double = If(j < result.Values.Count, result.Values(j), 0)
                    Dim excelAddr As String = CStr(sheet.Name & "!" &
                        cell.Address(False, False, Excel.XlReferenceStyle.xlA1))
                    SaveTraceRecord(wb, excelAddr, cellAddr, result.EntityHandles(j),
                                result.DwgFilePath, extractType.ToString(), v)
                End If
            Next
        End If
    End Sub

    ' ---- 序号计算 ----
    Private Shared Function GetNextGroupNumber(cellText As String, typeTag As String) As Integer
        ' Returns one more than the highest number already used for this type in the cell, e.g.
        ' "[数量1]5.00+[数量3]2.00" gives 4. Tags of other types are ignored, and Regex.Escape keeps
        ' the type name literal.
        If String.IsNullOrEmpty(cellText) Then Return 1
        Dim maxGroup As Integer = 0
        Dim pat As String = "\[" & Regex.Escape(typeTag) & "(\d+)\]"
        For Each m As Match In Regex.Matches(cellText, pat)
            Dim n As Integer = 0
            If Integer.TryParse(m.Groups(1).Value, n) AndAlso n > maxGroup Then maxGroup = n
        Next
        Return maxGroup + 1
    End Function

    ' ---- 数值格式化：统一保留 2 位小数 ----
    Public Shared Function FormatValue(v As Double) As String
        ' Always two decimals with no thousands separator, e.g. 3.2 gives "3.20" and 1234.5 gives
        ' "1234.50".
        Return v.ToString("0.00")
    End Function

    ''' <summary>
    ''' Colours every bracketed tag in the text; Characters is 1-based, so a match at string index 0
    ''' starts at character 1, e.g. "[长度1]" in "[长度1]12.50" colours characters 1 to 5.
    ''' </summary>
    Private Shared Sub ApplyTagColor(cell As Excel.Range, cellText As String)
        If cell Is Nothing OrElse String.IsNullOrEmpty(cellText) Then
            Return
        End If
        Try
            Dim greenOle As Integer = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(33, 115, 70))
            Dim matches As MatchCollection = Regex.Matches(cellText, "\[[^\]]+\]")
            For Each m As Match In matches
                Try : cell.Characters(m.Index + 1, m.Length).Font.Color = greenOle : Catch : End Try
            Next
        Catch : End Try
    End Sub

    ' ====================================================================
    '  反查追踪存储
    ' ====================================================================
    Private Shared Function GetOrCreateTraceSheet(wb As Excel.Workbook) As Excel.Worksheet
        ' Returns the trace sheet, creating it when absent, or Nothing when creation fails. A new
        ' sheet is added at the end, renamed, set very hidden so it does not appear in Excel's
        ' Unhide list, and given a header row. DisplayAlerts is turned off during creation and
        ' restored in Finally.
        Dim targetSheet As Excel.Worksheet = Nothing
        Try
            For Each sheet As Excel.Worksheet In wb.Worksheets
                Try
                    If sheet.Name = TRACE_SHEET_NAME Then
                        targetSheet = sheet

                        Exit For
                    End If
                Catch : End Try
            Next
        Catch : End Try

        If targetSheet Is Nothing Then
            Dim excelApp As Excel.Application = Nothing
            Dim prevAlert As Boolean = True
            Try
                excelApp = wb.Application
                Try : prevAlert = excelApp.DisplayAlerts : Catch : End Try
                Try : excelApp.DisplayAlerts = False : Catch : End Try

                targetSheet = CType(wb.Worksheets.Add(
                        After:=wb.Worksheets(wb.Worksheets.Count)), Excel.Worksheet)
                targetSheet.Name = TRACE_SHEET_NAME
                targetSheet.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden

                ' Column layout shared by SaveTraceRecord, both loaders and ExportTraceData: 1
                ' sheet!address, 2 tag, 3 handle, 4 DWG path, 5 extract type name, 6 value, 7
                ' timestamp.
                targetSheet.Cells(1, 1).Value2 = "单元格地址"
                targetSheet.Cells(1, 2).Value2 = "标签"
                targetSheet.Cells(1, 3).Value2 = "Handle"
                targetSheet.Cells(1, 4).Value2 = "DWG路径"
                targetSheet.Cells(1, 5).Value2 = "提取类型"
                targetSheet.Cells(1, 6).Value2 = "值"
                targetSheet.Cells(1, 7).Value2 = "提取时间"
            Catch ex As Exception
                ' A half-created sheet is deleted so a later call does not find a sheet without
                ' the expected name or header.
                If targetSheet IsNot Nothing Then
                    Try : targetSheet.Delete() : Catch : End Try
                    targetSheet = Nothing
                End If
                ' Only the last workbook warned is remembered, so alternating between two failing
                ' workbooks shows the warning again each time.
                If _traceWarnedWb IsNot wb Then
                    _traceWarnedWb = wb
                    MessageBox.Show($"无法创建反查数据表，反查记录未保存：{ex.Message}", "CAD提量", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Finally
                If excelApp IsNot Nothing Then
                    Try : excelApp.DisplayAlerts = prevAlert : Catch : End Try
                End If
            End Try
        End If

        Return targetSheet
    End Function

    ''' <summary>
    ''' Appends one row after the last non-empty cell in column 1, found by End(xlUp) from the
    ''' sheet's bottom row. The header occupies row 1, so the first record lands in row 2. The sheet
    ''' is looked up again on every call, and every failure is swallowed.
    ''' </summary>
    Private Shared Sub SaveTraceRecord(wb As Excel.Workbook, cellAddr As String, label As String,
                       handle As String, dwgPath As String, extType As String, value As Double)
        Try
            Dim targetSheet As Excel.Worksheet = GetOrCreateTraceSheet(wb)
            If targetSheet Is Nothing Then Return

            Dim dataRow As Long = 2
            Try
                Dim lastRow As Excel.Range = CType(targetSheet.Cells(targetSheet.Rows.Count, 1).End(Excel.XlDirection.xlUp), Excel.Range)
                If lastRow IsNot Nothing Then
                    dataRow = lastRow.Row + 1
                End If
                If dataRow < 2 Then dataRow = 2
            Catch : End Try

            targetSheet.Cells(dataRow, 1).Value2 = cellAddr
            targetSheet.Cells(dataRow, 2).Value2 = label
            targetSheet.Cells(dataRow, 3).Value2 = handle
            targetSheet.Cells(dataRow, 4).Value2 = dwgPath
            targetSheet.Cells(dataRow, 5).Value2 = extType
            targetSheet.Cells(dataRow, 6).Value2 = value
            ' The time is stored as formatted text, and LoadTraceRecords reads it back with CStr.
            targetSheet.Cells(dataRow, 7).Value2 = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

        Catch : End Try
    End Sub

    ''' <summary>
    ''' Scans every data row and keeps those whose column 1 equals cellAddr exactly, using
    ''' case-sensitive ordinal string comparison. When the trace sheet is absent an empty list is
    ''' returned, and unreadable fields default to empty strings or 0.
    ''' </summary>
    Public Shared Function LoadTraceRecords(wb As Excel.Workbook, cellAddr As String) As List(Of TraceRecord)
        Dim records As New List(Of TraceRecord)()
        Try
            Dim targetSheet As Excel.Worksheet = Nothing
            For Each sh As Excel.Worksheet In wb.Worksheets
                Try
                    If sh.Name = TRACE_SHEET_NAME Then targetSheet = sh : Exit For
                Catch : End Try
            Next
            If targetSheet Is Nothing Then Return records

            Dim dataRow As Long = 2
            Try
                Dim lastRow As Excel.Range = CType(targetSheet.Cells(targetSheet.Rows.Count, 1).End(Excel.XlDirection.xlUp), Excel.Range)
                If lastRow IsNot Nothing Then dataRow = lastRow.Row
            Catch : End Try

            ' With only the header present, lastRow is 1 and the loop from 2 to 1 does not run.
            For r As Long = 2 To dataRow
                Try
                    Dim addr As String = ""
                    Try : addr = CStr(targetSheet.Cells(r, 1).Value2) : Catch : End Try
                    If String.IsNullOrEmpty(addr) Then Continue For

                    If addr <> cellAddr Then Continue For

                    Dim rec As New TraceRecord() With {.CellAddress = addr}
                    Try : rec.Label = CStr(targetSheet.Cells(r, 2).Value2) : Catch : rec.Label = "" : End Try
                    Try : rec.Handle = CStr(targetSheet.Cells(r, 3).Value2) : Catch : rec.Handle = "" : End Try
                    Try : rec.DwgPath = CStr(targetSheet.Cells(r, 4).Value2) : Catch : rec.DwgPath = "" : End Try
                    Try : rec.ExtractType = CStr(targetSheet.Cells(r, 5).Value2) : Catch : rec.ExtractType = "" : End Try
                    Try : rec.Value = CDbl(targetSheet.Cells(r, 6).Value2) : Catch : rec.Value = 0 : End Try
                    Try : rec.ExtractTime = CStr(targetSheet.Cells(r, 7).Value2) : Catch : rec.ExtractTime = "" : End Try
                    records.Add(rec)
                Catch : End Try
            Next
        Catch : End Try
        Return records
    End Function

    ''' <summary>
    ''' Same reading as LoadTraceRecords without the address filter; rows with an empty address are
    ''' skipped.
    ''' </summary>
    Public Shared Function LoadAllTraceRecords(wb As Excel.Workbook) As List(Of TraceRecord)
        Dim records As New List(Of TraceRecord)()
        Try
            Dim targetSheet As Excel.Worksheet = Nothing
            For Each sh As Excel.Worksheet In wb.Worksheets
                Try
                    If sh.Name = TRACE_SHEET_NAME Then targetSheet = sh : Exit For
                Catch : End Try
            Next
            If targetSheet Is Nothing Then Return records

            Dim dataRow As Long = 2
            Try
                Dim lastRow As Excel.Range = CType(targetSheet.Cells(targetSheet.Rows.Count, 1).End(Excel.XlDirection.xlUp), Excel.Range)
                If lastRow IsNot Nothing Then dataRow = lastRow.Row
            Catch : End Try

            For r As Long = 2 To dataRow
                Try
                    Dim rec As New TraceRecord()
                    Try : rec.CellAddress = CStr(targetSheet.Cells(r, 1).Value2) : Catch : rec.CellAddress = "" : End Try
                    If String.IsNullOrEmpty(rec.CellAddress) Then Continue For
                    Try : rec.Label = CStr(targetSheet.Cells(r, 2).Value2) : Catch : rec.Label = "" : End Try
                    Try : rec.Handle = CStr(targetSheet.Cells(r, 3).Value2) : Catch : rec.Handle = "" : End Try
                    Try : rec.DwgPath = CStr(targetSheet.Cells(r, 4).Value2) : Catch : rec.DwgPath = "" : End Try
                    Try : rec.ExtractType = CStr(targetSheet.Cells(r, 5).Value2) : Catch : rec.ExtractType = "" : End Try
                    Try : rec.Value = CDbl(targetSheet.Cells(r, 6).Value2) : Catch : rec.Value = 0 : End Try
                    Try : rec.ExtractTime = CStr(targetSheet.Cells(r, 7).Value2) : Catch : rec.ExtractTime = "" : End Try
                    records.Add(rec)
                Catch : End Try
            Next
        Catch : End Try
        Return records
    End Function

    ''' <summary>
    ''' Finds the entity by handle in the active drawing, zooms to its bounding box with a margin,
    ''' highlights it and brings AutoCAD forward. Any failure, including a handle that no longer
    ''' exists, is rethrown as one "反查失败" exception.
    ''' </summary>
    Public Shared Sub ZoomToEntity(acadApp As Object, handle As String)
        If acadApp Is Nothing OrElse String.IsNullOrEmpty(handle) Then Return
        Try
            Dim doc As Object = acadApp.ActiveDocument
            If doc Is Nothing Then Return
            Dim ent As Object = doc.HandleToObject(handle)
            If ent Is Nothing Then Return

            Dim minPt, maxPt As Object
            minPt = Nothing : maxPt = Nothing
            ent.GetBoundingBox(minPt, maxPt)
            Dim minA As Double() = DirectCast(minPt, Double())
            Dim maxA As Double() = DirectCast(maxPt, Double())

            ' Each margin is 20% of the extent but at least 100 drawing units, e.g. a box 2000
            ' wide gets 400 on each side and one 50 wide gets 100.
            Dim margin As Double = (maxA(0) - minA(0)) * 0.2
            Dim marginY As Double = (maxA(1) - minA(1)) * 0.2
            If margin < 100 Then margin = 100
            If marginY < 100 Then marginY = 100

            ' ZoomWindow takes three-element point arrays; Z is set to 0 for both corners.
            Dim pMin(2) As Double, pMax(2) As Double
            pMin(0) = minA(0) - margin : pMin(1) = minA(1) - marginY : pMin(2) = 0
            pMax(0) = maxA(0) + margin : pMax(1) = maxA(1) + marginY : pMax(2) = 0
            acadApp.ZoomWindow(pMin, pMax)

            Try
                ent.Highlight(True)
            Catch : End Try
            Try
                CadQuantityExtractNativeMethods.SetForegroundWindow(New IntPtr(CLng(acadApp.HWND)))
            Catch : End Try
        Catch ex As Exception
            Throw New Exception($"反查失败：{ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Copies every trace record to a visible sheet named "CAD提量反查数据", clearing it when it already
    ''' exists, styles the header, activates it and returns the record count. With no records it
    ''' returns 0 without touching the workbook. There is no Catch, so errors reach the caller,
    ''' while Finally still restores DisplayAlerts.
    ''' </summary>
    Public Shared Function ExportTraceData(wb As Excel.Workbook) As Integer
        Dim records As List(Of TraceRecord) = LoadAllTraceRecords(wb)
        If records.Count = 0 Then Return 0
        Dim app As Excel.Application = Nothing
        Dim prevAlert As Boolean = True
        Try
            app = wb.Application
            Try : prevAlert = app.DisplayAlerts : Catch : End Try
            Try : app.DisplayAlerts = False : Catch : End Try

            Dim exportName As String = "CAD提量反查数据"
            Dim targetSheet As Excel.Worksheet = Nothing
            Try
                For Each sh As Excel.Worksheet In wb.Worksheets
                    ' An existing export sheet is fully cleared, so a new export replaces rather
                    ' than extends the previous one.
                    If sh.Name = exportName Then targetSheet = sh : targetSheet.Cells.Clear() : Exit For
                Next
            Catch : End Try
            If targetSheet Is Nothing Then
                targetSheet = CType(wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count)), Excel.Worksheet)
                targetSheet.Name = exportName
            End If

            targetSheet.Cells(1, 1).Value2 = "单元格地址"
            targetSheet.Cells(1, 2).Value2 = "标签"
            targetSheet.Cells(1, 3).Value2 = "Handle"
            targetSheet.Cells(1, 4).Value2 = "DWG路径"
            targetSheet.Cells(1, 5).Value2 = "提取类型"
            targetSheet.Cells(1, 6).Value2 = "值"
            targetSheet.Cells(1, 7).Value2 = "提取时间"

            For i As Integer = 0 To records.Count - 1
                ' Records start below the header, so record i goes to row i + 2.
                Dim r As Integer = i + 2
                targetSheet.Cells(r, 1).Value2 = records(i).CellAddress
                targetSheet.Cells(r, 2).Value2 = records(i).Label
                targetSheet.Cells(r, 3).Value2 = records(i).Handle
                targetSheet.Cells(r, 4).Value2 = records(i).DwgPath
                targetSheet.Cells(r, 5).Value2 = records(i).ExtractType
                targetSheet.Cells(r, 6).Value2 = records(i).Value
                targetSheet.Cells(r, 7).Value2 = records(i).ExtractTime
            Next

            Try
                Dim hdr As Excel.Range = targetSheet.Range(targetSheet.Cells(1, 1), targetSheet.Cells(1, 7))
                hdr.Font.Bold = True
                hdr.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(33, 115, 70))
                hdr.Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
                targetSheet.Columns.AutoFit()
            Catch : End Try

            targetSheet.Activate()
            Return records.Count
        Finally
            If app IsNot Nothing Then
                Try : app.DisplayAlerts = prevAlert : Catch : End Try
            End If
        End Try
    End Function

End Class

End Namespace
