' Builds and styles the WinForms controls and dialogs of an Excel add-in with one shared look, and
' ties those dialogs to the Excel main window. Styling helpers set fonts, colors and sizes
' directly, or attach Paint handlers that draw rounded borders, section titles and grid
' backgrounds on every repaint. Dialog helpers read Excel's Hwnd through Globals.ThisAddIn and
' make it the form's native owner. They raise the form in Z-order on Shown, VisibleChanged and
' Deactivate, and center it over Excel, clamped to that monitor's working area. Sizing helpers
' clamp client sizes to the screen and scale fonts by how far the client size differs from a
' preferred size.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Public Module WinFormsDialogHelper
    ''' <summary>
    ''' Index passed to SetWindowLong/SetWindowLongPtr; on a top-level window it replaces the owner
    ''' window.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Integer = -8

    <DllImport("user32.dll", EntryPoint:="GetWindowRect")>
    Private Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As NativeRect) As Boolean
    End Function

    ''' <summary>
    ''' A 32-bit user32 exports only SetWindowLong, while a 64-bit process needs SetWindowLongPtr;
    ''' AssignExcelOwnerHandle picks one by IntPtr.Size.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Private Function SetWindowLong32(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLongPtr")>
    Private Function SetWindowLongPtr64(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetForegroundWindow")>
    Private Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId")>
    Private Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef processId As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Insertion target for SetWindowPos that moves the window to the top of its Z-order band.
    ''' </summary>
    Private ReadOnly HWND_TOP As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Holds the ToolTip created for each label by AttachLabelTextToolTip; keys are held weakly, so
    ''' an entry does not keep a label alive.
    ''' </summary>
    Private ReadOnly LabelToolTips As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Label, ToolTip)()
    ''' <summary>
    ''' These flags are combined in KeepFormAboveExcel so only the Z-order changes: no move, no
    ''' resize, no activation.
    ''' </summary>
    Private Const SWP_NOSIZE As UInteger = &H1UI
    Private Const SWP_NOMOVE As UInteger = &H2UI
    Private Const SWP_NOACTIVATE As UInteger = &H10UI
    Private Const SWP_SHOWWINDOW As UInteger = &H40UI

    ''' <summary>
    ''' Width is the larger of 70 and the measured text width plus 24, and height is at least 28:
    ''' text measuring 40 px gets 70, text measuring 100 px gets 124. Null text is measured as an
    ''' empty string.
    ''' </summary>
    Public Function CreateFeatureButton(ByVal text As String, ByVal isPrimary As Boolean) As RoundedButton
        Dim btn As New RoundedButton()
        btn.Text = text
        btn.IsPrimary = isPrimary
        Dim textWidth As Integer = TextRenderer.MeasureText(If(text, ""), btn.Font).Width
        btn.MinimumSize = New Size(Math.Max(70, textWidth + 24), 28)
        ' Size is raised to the minimum, but a larger default size is kept.
        btn.Size = New Size(Math.Max(btn.Width, btn.MinimumSize.Width), Math.Max(btn.Height, btn.MinimumSize.Height))
        Return btn
    End Function

    ''' <summary>
    ''' Read-only list look, shared by the editable, preview and summary variants below, which call
    ''' this first and then override selection, borders and headers.
    ''' </summary>
    Public Sub ApplyFeatureDataGridStyle(ByVal dgv As DataGridView)
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.None
        ' Header colors from ColumnHeadersDefaultCellStyle only take effect with header visual
        ' styles turned off.
        dgv.EnableHeadersVisualStyles = False
        ' 表头使用微笑色背景，保留浅灰底线分隔，不使用竖线
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(248, 248, 248)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(50, 50, 50)
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' Selection colors match the normal ones, so a header cell does not change color when it
        ' is selected.
        dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(248, 248, 248)
        dgv.ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.FromArgb(50, 50, 50)
        dgv.ColumnHeadersHeight = 32
        ' 行使用 Microsoft 绿选中样式
        dgv.DefaultCellStyle.Font = New Font("Microsoft YaHei UI", 9)
        dgv.DefaultCellStyle.ForeColor = Color.FromArgb(33, 33, 33)
        dgv.DefaultCellStyle.SelectionBackColor = Color.FromArgb(33, 115, 70)
        dgv.DefaultCellStyle.SelectionForeColor = Color.White
        dgv.DefaultCellStyle.Padding = New Padding(4, 0, 4, 0)
        dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' 底部网格线：只保留水平（浅灰），不显示竖线
        dgv.GridColor = Color.FromArgb(230, 230, 230)
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.RowTemplate.Height = 30
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = False
        dgv.RowHeadersVisible = False
        dgv.AllowUserToAddRows = False
        ' With auto-generation off, callers must define columns before they bind a data source.
        dgv.AutoGenerateColumns = False
        ' DataGridView 空白区域绘制白色背景（避免出现黑色空白）
        AddHandler dgv.Paint, Sub(s, e)
                                  Dim grid = DirectCast(s, DataGridView)
                                  Dim rect = grid.ClientRectangle
                                  Dim headerH = grid.ColumnHeadersHeight
                                  ' Rows that are off screen return an empty rectangle, so only
                                  ' displayed rows can push headerH down. Example: header 32 and
                                  ' three visible 30-px rows give 122, and a client 300 px tall
                                  ' gets a white fill 178 px high starting at y=122.
                                  If grid.RowCount > 0 Then
                                      For i As Integer = 0 To grid.RowCount - 1
                                          Dim rowRect = grid.GetRowDisplayRectangle(i, False)
                                          If rowRect.Bottom > headerH Then headerH = rowRect.Bottom
                                      Next
                                  End If
                                  If headerH < rect.Height Then
                                      e.Graphics.FillRectangle(Brushes.White, 0, headerH, rect.Width, rect.Height - headerH)
                                  End If
                                  ' 上下边框灰色
                                  Using linePen As New Pen(Color.FromArgb(220, 220, 220))
                                      e.Graphics.DrawLine(linePen, 0, rect.Height - 1, rect.Width, rect.Height - 1)
                                      e.Graphics.DrawLine(linePen, 0, 0, rect.Width, 0)
                                  End Using
                              End Sub
    End Sub

    ''' <summary>
    ''' DropDownList limits the combo to the listed items; the user cannot type free text.
    ''' </summary>
    Public Sub ApplyFeatureComboBoxStyle(ByVal cmb As ComboBox)
        cmb.DropDownStyle = ComboBoxStyle.DropDownList
        cmb.FlatStyle = FlatStyle.Standard
        cmb.Font = New Font("Microsoft YaHei UI", 9)
        cmb.ItemHeight = 22
    End Sub

    Public Sub ApplyFeatureTextBoxStyle(ByVal txt As TextBox)
        txt.BorderStyle = BorderStyle.FixedSingle
        txt.Font = New Font("Microsoft YaHei UI", 9)
    End Sub

    ''' <summary>创建功能面板容器（白色背景 + 微笑绿边框，无阴影）</summary>
    Public Function CreateFeatureSectionPanel(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal borderColor As Color) As Panel
        ' Absolute placement at (x, y); the border is painted by AddFeatureBorder rather than
        ' drawn through BorderStyle.
        Dim pnl As New Panel With {
            .Location = New Point(x, y),
            .Size = New Size(w, h),
            .BackColor = Color.White
        }
        AddFeatureBorder(pnl, borderColor)
        Return pnl
    End Function

    ''' <summary>在面板内部添加功能分区标题（贴近顶部）</summary>
    Public Sub AddSectionTitle(ByVal pnl As Panel, ByVal title As String)
        ' A missing panel or blank title adds no handler at all.
        If pnl Is Nothing OrElse String.IsNullOrWhiteSpace(title) Then Return
        ' The title is painted on each Paint instead of being added as a control, so it takes no
        ' layout space; callers must leave top padding (30 in the titled overload below) so
        ' children do not cover it. Width is the client width minus 20, clamped at 0, and long
        ' titles end in an ellipsis.
        AddHandler pnl.Paint, Sub(_sender, e)
                                  Using f As New Font("Microsoft YaHei UI", 9, FontStyle.Bold)
                                      TextRenderer.DrawText(e.Graphics, title, f, New Rectangle(10, 6, Math.Max(0, pnl.ClientSize.Width - 20), 22), Color.FromArgb(50, 50, 50), TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
                                  End Using
                              End Sub
    End Sub

    ''' <summary>
    ''' Transparent background lets the parent's color show through; the size is fixed at 230×20
    ''' whatever the text length.
    ''' </summary>
    Public Function CreateRadioButton(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal checked As Boolean) As RadioButton
        Return New RadioButton With {
            .Text = text,
            .Location = New Point(x, y),
            .Size = New Size(230, 20),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .BackColor = Color.Transparent,
            .Checked = checked
        }
    End Function

    ''' <summary>
    ''' Same pattern as CreateRadioButton, with a fixed 120×20 size.
    ''' </summary>
    Public Function CreateCheckBox(ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal checked As Boolean) As CheckBox
        Return New CheckBox With {
            .Text = text,
            .Location = New Point(x, y),
            .Size = New Size(120, 20),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .BackColor = Color.Transparent,
            .Checked = checked
        }
    End Function

    ''' <summary>为控件添加绿色边框（不使用阴影效果）</summary>
    Public Sub AddFeatureBorder(ByVal ctrl As Control, ByVal borderColor As Color)
        ' Each repaint builds a rounded rectangle of radius 8, inset 1 px: for a 200×100 control
        ' the rect is (1,1,197,97), with right 198 and bottom 98, and each corner arc fits a 16-px
        ' square. The lambda reads ctrl's current size, so the border follows resizes whenever the
        ' control repaints. Calling this twice on one control adds two handlers.
        AddHandler ctrl.Paint, Sub(s, e)
                                   Dim g = e.Graphics
                                   g.SmoothingMode = SmoothingMode.AntiAlias
                                   Dim rect = New Rectangle(1, 1, ctrl.Width - 3, ctrl.Height - 3)
                                   Dim radius As Integer = 8
                                   Using borderPath As New GraphicsPath()
                                       Dim d = radius * 2
                                       ' Arcs run clockwise from the top-left corner (start angles
                                       ' 180, 270, 0, 90); GraphicsPath joins them with straight
                                       ' edges, and CloseFigure adds the final left edge.
                                       borderPath.AddArc(rect.X, rect.Y, d, d, 180, 90)
                                       borderPath.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
                                       borderPath.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
                                       borderPath.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
                                       borderPath.CloseFigure()
                                       Using borderPen As New Pen(borderColor, 1.2F)
                                           g.DrawPath(borderPen, borderPath)
                                       End Using
                                   End Using
                               End Sub
    End Sub

    ''' <summary>创建内嵌式文本框：外层 Panel 模拟边框 + 内部 TextBox 去除系统边框（解决 WinForms 控件为直角边框问题）</summary>
    Public Function CreateFeatureTextBoxPanel(ByVal txt As TextBox, ByVal w As Integer, ByVal h As Integer) As Panel
        ' Padding 1 keeps docked children off the painted 1-px outline.
        Dim wrapper As New Panel With {
            .Size = New Size(w, h),
            .BackColor = Color.White,
            .Padding = New Padding(1)
        }
        ' TextBox 去系统边框，手动控制位置让它在 wrapper 内垂直居中
        txt.BorderStyle = BorderStyle.None
        txt.BackColor = Color.White
        txt.Multiline = False
        ' Integer division centers the box: with h=30 and PreferredHeight 20, top is 10\2+1 = 6.
        Dim tbH As Integer = txt.PreferredHeight
        Dim top As Integer = (h - tbH) \ 2 + 1   ' +1 是为了内部有 1px padding
        ' Left 8 and width w-16 leave 8 px on each side inside the outline.
        txt.Location = New Point(8, top)
        txt.Width = w - 16
        ' The passed TextBox is moved into the wrapper; callers add the returned wrapper, not the
        ' TextBox, to their layout.
        wrapper.Controls.Add(txt)
        ' 圆角边框
        Dim normalColor = Color.FromArgb(180, 180, 180)
        Dim focusColor = Color.FromArgb(33, 115, 70)
        ' Radius 4 with a 1-px pen. The outline color depends on txt.Focused at paint time, so it
        ' only changes when something invalidates the wrapper.
        AddHandler wrapper.Paint, Sub(s, ev)
                                      Dim g = ev.Graphics
                                      g.SmoothingMode = SmoothingMode.AntiAlias
                                      Dim rect = New Rectangle(0, 0, wrapper.Width - 1, wrapper.Height - 1)
                                      Dim radius = 4
                                      Using gp As New GraphicsPath()
                                          Dim dd = radius * 2
                                          gp.AddArc(rect.X, rect.Y, dd, dd, 180, 90)
                                          gp.AddArc(rect.Right - dd, rect.Y, dd, dd, 270, 90)
                                          gp.AddArc(rect.Right - dd, rect.Bottom - dd, dd, dd, 0, 90)
                                          gp.AddArc(rect.X, rect.Bottom - dd, dd, dd, 90, 90)
                                          gp.CloseFigure()
                                          Dim c = If(txt.Focused, focusColor, normalColor)
                                          Using pn As New Pen(c, 1.0F)
                                              g.DrawPath(pn, gp)
                                          End Using
                                      End Using
                                  End Sub
        ' Enter and Leave repaint the wrapper so the outline switches between the focus and normal
        ' colors; a click on the space around the box forwards focus to it.
        AddHandler txt.Enter, Sub() wrapper.Invalidate()
        AddHandler txt.Leave, Sub() wrapper.Invalidate()
        AddHandler wrapper.Click, Sub() txt.Focus()
        Return wrapper
    End Function

    ''' <summary>创建细分隔线 Label</summary>
    Public Function CreateSeparator() As Label
        ' Empty text keeps ApplyTransparentTextBackground from clearing its background, so the
        ' 1-px colored strip stays visible.
        Return New Label With {
            .Height = 1,
            .Dock = DockStyle.Top,
            .BackColor = Color.FromArgb(230, 230, 230),
            .AutoSize = False,
            .Margin = New Padding(0, 10, 0, 10)
        }
    End Function

    ''' <summary>
    ''' Same as CreateFeatureSectionPanel with an explicit border color and no title.
    ''' </summary>
    Public Function CreateSectionPanel(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal borderColor As Color) As Panel
        Return CreateFeatureSectionPanel(x, y, w, h, borderColor)
    End Function

    ''' <summary>
    ''' Wraps Excel's main window handle so it can serve as a dialog owner. A zero handle, or any
    ''' failure while reading it, returns Nothing; ShowTopMostMessage then falls back to its own
    ''' host form.
    ''' </summary>
    Public Function GetExcelOwnerWindow() As IWin32Window
        Try
            ' Hwnd arrives as an integer and is widened into IntPtr.
            Dim excelHandle As IntPtr = New IntPtr(DirectCast(Globals.ThisAddIn.Application, Excel._Application).Hwnd)
            If excelHandle <> IntPtr.Zero Then
                Return New ExcelOwnerWindow(excelHandle)
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Ties a dialog to Excel as its owner and keeps it above Excel. It can be called more than
    ''' once: each handler is removed before it is added, and RemoveHandler of an absent handler
    ''' does nothing, so each event keeps a single subscription.
    ''' </summary>
    Public Sub AttachFormToExcelOwner(ByVal form As Form)
        If form Is Nothing OrElse form.IsDisposed Then Return

        RemoveHandler form.Shown, AddressOf ExcelOwnedForm_Shown
        RemoveHandler form.VisibleChanged, AddressOf ExcelOwnedForm_VisibleChanged
        RemoveHandler form.Deactivate, AddressOf ExcelOwnedForm_Deactivate
        AddHandler form.Shown, AddressOf ExcelOwnedForm_Shown
        AddHandler form.VisibleChanged, AddressOf ExcelOwnedForm_VisibleChanged
        AddHandler form.Deactivate, AddressOf ExcelOwnedForm_Deactivate

        ' Ownership is a property of the native window, so it is set now if the handle exists and
        ' is otherwise deferred to HandleCreated.
        If form.IsHandleCreated Then
            AssignExcelOwnerHandle(form)
        Else
            RemoveHandler form.HandleCreated, AddressOf ExcelOwnedForm_HandleCreated
            AddHandler form.HandleCreated, AddressOf ExcelOwnedForm_HandleCreated
        End If
    End Sub

    ''' <summary>
    ''' The handle now exists, so the owner is set and the form is raised without checking which
    ''' window is in front.
    ''' </summary>
    Private Sub ExcelOwnedForm_HandleCreated(ByVal sender As Object, ByVal e As EventArgs)
        Dim targetForm As Form = TryCast(sender, Form)
        AssignExcelOwnerHandle(targetForm)
        KeepFormAboveExcel(targetForm, False)
    End Sub

    ''' <summary>
    ''' Shown and VisibleChanged pass False, so a dialog that is newly shown or shown again is
    ''' raised even when Excel is not the foreground window.
    ''' </summary>
    Private Sub ExcelOwnedForm_Shown(ByVal sender As Object, ByVal e As EventArgs)
        KeepFormAboveExcel(TryCast(sender, Form), False)
    End Sub

    Private Sub ExcelOwnedForm_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
        KeepFormAboveExcel(TryCast(sender, Form), False)
    End Sub

    ''' <summary>
    ''' When the dialog loses activation it is raised back over Excel, but only if Excel's process
    ''' owns the new foreground window. A dialog with a visible owned child is left alone so the
    ''' child stays on top.
    ''' </summary>
    Private Sub ExcelOwnedForm_Deactivate(ByVal sender As Object, ByVal e As EventArgs)
        Dim targetForm As Form = TryCast(sender, Form)
        If targetForm Is Nothing OrElse targetForm.IsDisposed OrElse HasVisibleOwnedForm(targetForm) Then Return

        Try
            ' BeginInvoke defers the check until the activation change has finished, and the
            ' owned-form test is repeated because a child may have appeared in between. If
            ' BeginInvoke throws, for example because the form has no handle, the same check runs
            ' immediately.
            targetForm.BeginInvoke(New MethodInvoker(Sub()
                                                         If Not HasVisibleOwnedForm(targetForm) Then KeepFormAboveExcel(targetForm, True)
                                                     End Sub))
        Catch
            If Not HasVisibleOwnedForm(targetForm) Then KeepFormAboveExcel(targetForm, True)
        End Try
    End Sub

    ''' <summary>
    ''' Hidden, disposed or minimized owned forms do not count. An exception while enumerating
    ''' OwnedForms yields False.
    ''' </summary>
    Private Function HasVisibleOwnedForm(ByVal form As Form) As Boolean
        If form Is Nothing OrElse form.IsDisposed Then Return False

        Try
            For Each ownedForm As Form In form.OwnedForms
                If ownedForm IsNot Nothing AndAlso Not ownedForm.IsDisposed AndAlso ownedForm.Visible AndAlso ownedForm.WindowState <> FormWindowState.Minimized Then Return True
            Next
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Makes Excel the native owner through GWL_HWNDPARENT, which keeps the dialog above Excel in
    ''' Z-order. It does nothing if the handle is not created yet, if Excel's handle is zero, or if
    ''' that handle equals the form's own; interop and Win32 errors are swallowed.
    ''' </summary>
    Private Sub AssignExcelOwnerHandle(ByVal form As Form)
        If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return

        Try
            Dim excelHandle As IntPtr = New IntPtr(DirectCast(Globals.ThisAddIn.Application, Excel._Application).Hwnd)
            If excelHandle = IntPtr.Zero OrElse excelHandle = form.Handle Then Return

            ' IntPtr.Size 8 means a 64-bit process, where SetWindowLongPtr takes a pointer-sized
            ' value; in a 32-bit process the handle fits in Int32.
            If IntPtr.Size = 8 Then
                SetWindowLongPtr64(form.Handle, GWL_HWNDPARENT, excelHandle)
            Else
                SetWindowLong32(form.Handle, GWL_HWNDPARENT, excelHandle.ToInt32())
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Raises the form to the top of the Z-order without moving, resizing or activating it; hidden,
    ''' minimized, disposed and handle-less forms are ignored. By default it acts only when a window
    ''' of Excel's process is in front, so other applications are not covered. The owner is
    ''' reassigned on every call.
    ''' </summary>
    Public Sub KeepFormAboveExcel(ByVal form As Form, Optional ByVal onlyWhenExcelForeground As Boolean = True)
        If form Is Nothing OrElse form.IsDisposed OrElse Not form.Visible OrElse form.WindowState = FormWindowState.Minimized Then Return

        Try
            If Not form.IsHandleCreated Then Return
            AssignExcelOwnerHandle(form)

            If onlyWhenExcelForeground AndAlso Not IsCurrentExcelForeground() Then Return

            ' SWP_SHOWWINDOW also makes the window visible; the zero position and size are ignored
            ' because of NOMOVE and NOSIZE.
            Dim flags As UInteger = SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE Or SWP_SHOWWINDOW
            SetWindowPos(form.Handle, HWND_TOP, 0, 0, 0, 0, flags)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True when the foreground window is Excel's main window or any other window of the same
    ''' process, such as these dialogs. A zero Excel or foreground handle, or any exception, gives
    ''' False.
    ''' </summary>
    Private Function IsCurrentExcelForeground() As Boolean
        Try
            Dim excelHandle As IntPtr = New IntPtr(DirectCast(Globals.ThisAddIn.Application, Excel._Application).Hwnd)
            If excelHandle = IntPtr.Zero Then Return False

            Dim foregroundHandle As IntPtr = GetForegroundWindow()
            If foregroundHandle = IntPtr.Zero Then Return False
            If foregroundHandle = excelHandle Then Return True

            Dim excelProcessId As Integer = 0
            Dim foregroundProcessId As Integer = 0
            GetWindowThreadProcessId(excelHandle, excelProcessId)
            GetWindowThreadProcessId(foregroundHandle, foregroundProcessId)
            ' Both ids start at 0, so the non-zero check keeps two unresolved lookups from
            ' counting as a match.
            Return excelProcessId <> 0 AndAlso excelProcessId = foregroundProcessId
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Centers the form over Excel's window rectangle, then clamps it into the working area of the
    ''' monitor showing Excel. StartPosition becomes Manual so showing the form keeps this location;
    ''' any failure leaves the position unchanged.
    ''' </summary>
    Public Sub CenterFormOnExcel(ByVal form As Form)
        If form Is Nothing OrElse form.IsDisposed Then Return

        Try
            Dim excelHandle As IntPtr = New IntPtr(DirectCast(Globals.ThisAddIn.Application, Excel._Application).Hwnd)
            If excelHandle = IntPtr.Zero Then Return

            Dim excelRect As New NativeRect()
            If Not GetWindowRect(excelHandle, excelRect) Then Return

            Dim workingArea = Screen.FromHandle(excelHandle).WorkingArea
            ' Example: Excel at (0,0)-(1920,1040) with a 600×400 form gives left 660 and top 320.
            ' Math.Max(0, ...) aligns a form larger than Excel to Excel's left or top edge rather
            ' than past it.
            Dim left As Integer = excelRect.Left + Math.Max(0, (excelRect.Right - excelRect.Left - form.Width) \ 2)
            Dim top As Integer = excelRect.Top + Math.Max(0, (excelRect.Bottom - excelRect.Top - form.Height) \ 2)
            ' When the form is wider or taller than the working area, Math.Max wins and the form
            ' starts at the working area's left or top.
            left = Math.Max(workingArea.Left, Math.Min(left, workingArea.Right - form.Width))
            top = Math.Max(workingArea.Top, Math.Min(top, workingArea.Bottom - form.Height))

            form.StartPosition = FormStartPosition.Manual
            form.Location = New Point(left, top)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Common setup for feature dialogs. ClientSize is set before centering so CenterFormOnExcel
    ''' uses the final size. MinimumSize and MaximumSize are outer window sizes, so a fixed 16 and
    ''' 39 px are added to the client values. An empty maximum, which is the default, leaves
    ''' MaximumSize unset.
    ''' </summary>
    Public Sub ApplyFeatureDialogBaseStyle(ByVal form As Form, ByVal title As String, ByVal preferredClientSize As Size, ByVal minimumClientSize As Size, Optional ByVal maximumClientSize As Size = Nothing, Optional ByVal sizable As Boolean = True, Optional ByVal attachToExcelOwner As Boolean = True)
        If form Is Nothing Then Return

        form.Text = title
        form.BackColor = Color.White
        form.Font = New Font("Microsoft YaHei UI", 9, FontStyle.Regular, GraphicsUnit.Point)
        form.StartPosition = FormStartPosition.Manual
        form.FormBorderStyle = If(sizable, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
        form.AutoScaleMode = AutoScaleMode.Dpi
        form.ClientSize = preferredClientSize
        form.MinimumSize = New Size(minimumClientSize.Width + 16, minimumClientSize.Height + 39)

        If Not maximumClientSize.IsEmpty Then
            form.MaximumSize = New Size(maximumClientSize.Width + 16, maximumClientSize.Height + 39)
        End If

        If attachToExcelOwner Then AttachFormToExcelOwner(form)
        CenterFormOnExcel(form)
        EnableTransparentTextBackgrounds(form)
    End Sub

    ''' <summary>
    ''' Clears the background of text controls so they show their container's color, both on the
    ''' existing tree and on anything added later. ControlAdded is hooked on every container
    ''' visited, and it is removed first so repeated calls do not stack handlers.
    ''' </summary>
    Public Sub EnableTransparentTextBackgrounds(ByVal parent As Control)
        If parent Is Nothing Then Return

        RemoveHandler parent.ControlAdded, AddressOf TransparentTextParent_ControlAdded
        AddHandler parent.ControlAdded, AddressOf TransparentTextParent_ControlAdded

        For Each ctrl As Control In parent.Controls
            ApplyTransparentTextBackground(ctrl)
            If ctrl.HasChildren Then EnableTransparentTextBackgrounds(ctrl)
        Next
    End Sub

    ''' <summary>
    ''' A control added later gets the same treatment, including its own children and its own
    ''' ControlAdded hook.
    ''' </summary>
    Private Sub TransparentTextParent_ControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
        If e Is Nothing OrElse e.Control Is Nothing Then Return
        ApplyTransparentTextBackground(e.Control)
        If e.Control.HasChildren Then EnableTransparentTextBackgrounds(e.Control)
    End Sub

    Private Sub ApplyTransparentTextBackground(ByVal ctrl As Control)
        If ctrl Is Nothing Then Return
        ' LinkLabel derives from Label, so the first test already catches it.
        If TypeOf ctrl Is Label OrElse TypeOf ctrl Is LinkLabel OrElse TypeOf ctrl Is CheckBox OrElse TypeOf ctrl Is RadioButton Then
            If ShouldUseTransparentTextBackground(ctrl) Then ctrl.BackColor = Color.Transparent
        End If
    End Sub

    ''' <summary>
    ''' Labels and link labels with empty text keep their color, so blank colored strips such as
    ''' CreateSeparator's stay visible; check boxes and radio buttons always qualify.
    ''' </summary>
    Private Function ShouldUseTransparentTextBackground(ByVal ctrl As Control) As Boolean
        If ctrl Is Nothing Then Return False
        Dim lbl = TryCast(ctrl, Label)
        If lbl IsNot Nothing Then Return Not String.IsNullOrEmpty(lbl.Text)
        Dim lnk = TryCast(ctrl, LinkLabel)
        If lnk IsNot Nothing Then Return Not String.IsNullOrEmpty(lnk.Text)
        Return True
    End Function

    ''' <summary>
    ''' A single full-width column with one row per style, in the given order; with no styles the
    ''' panel has zero rows.
    ''' </summary>
    Public Function CreateFeatureRootLayout(ByVal padding As Padding, ParamArray ByVal rowStyles() As RowStyle) As TableLayoutPanel
        Dim root As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = rowStyles.Length,
            .BackColor = Color.White,
            .Padding = padding
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For Each style As RowStyle In rowStyles
            root.RowStyles.Add(style)
        Next
        Return root
    End Function

    ''' <summary>
    ''' Buttons go in the stretching left column, in a non-wrapping flow that scrolls when it is too
    ''' wide. The title sits right-aligned in a fixed column at least 80 px wide. Null entries are
    ''' skipped, and a null array adds no buttons.
    ''' </summary>
    Public Function CreateFeatureCommandBar(ByVal commands() As Control, ByVal title As String, Optional ByVal titleWidth As Integer = 120) As TableLayoutPanel
        Dim commandBar As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White,
            .Padding = New Padding(0, 4, 0, 4)
        }
        commandBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        commandBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, Math.Max(80, titleWidth)))

        Dim buttonsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = True,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        If commands IsNot Nothing Then
            For Each item As Control In commands
                If item IsNot Nothing Then buttonsPanel.Controls.Add(item)
            Next
        End If

        Dim titleLabel As New Label With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .Font = New Font("Microsoft YaHei UI", 9.5F, FontStyle.Bold, GraphicsUnit.Point),
            .AutoEllipsis = True
        }

        commandBar.Controls.Add(buttonsPanel, 0, 0)
        commandBar.Controls.Add(titleLabel, 1, 0)
        Return commandBar
    End Function

    ''' <summary>
    ''' The status control fills the left column, and an empty label holds the cell when none is
    ''' given. Buttons use a right-to-left flow, so the first array entry lands at the far right.
    ''' Each button's Margin is overwritten with 8 left and 4 top, and the button column is at least
    ''' 100 px wide.
    ''' </summary>
    Public Function CreateFeatureFooterPanel(ByVal statusControl As Control, ByVal buttons() As Control, Optional ByVal buttonsWidth As Integer = 220) As TableLayoutPanel
        Dim footer As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White,
            .Padding = Padding.Empty
        }
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, Math.Max(100, buttonsWidth)))

        If statusControl IsNot Nothing Then
            statusControl.Dock = DockStyle.Fill
            footer.Controls.Add(statusControl, 0, 0)
        Else
            footer.Controls.Add(New Label() With {.Dock = DockStyle.Fill}, 0, 0)
        End If

        Dim buttonsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        If buttons IsNot Nothing Then
            For Each item As Control In buttons
                If item IsNot Nothing Then
                    item.Margin = New Padding(8, 4, 0, 0)
                    buttonsPanel.Controls.Add(item)
                End If
            Next
        End If

        footer.Controls.Add(buttonsPanel, 1, 0)
        Return footer
    End Function

    ''' <summary>
    ''' Starts from the base grid style and switches it to spreadsheet-like editing: cell selection,
    ''' multi-select, row headers, full cell borders, resizable rows and columns, and wrapped text.
    ''' The base Paint handler stays attached.
    ''' </summary>
    Public Sub ApplyFeatureEditableGridStyle(ByVal grid As DataGridView)
        If grid Is Nothing Then Return
        ApplyFeatureDataGridStyle(grid)
        grid.BorderStyle = BorderStyle.FixedSingle
        grid.CellBorderStyle = DataGridViewCellBorderStyle.Single
        grid.SelectionMode = DataGridViewSelectionMode.CellSelect
        grid.MultiSelect = True
        grid.RowHeadersVisible = True
        grid.RowHeadersWidth = 46
        grid.AllowUserToResizeColumns = True
        grid.AllowUserToResizeRows = True
        grid.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
        grid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
    End Sub

    ''' <summary>
    ''' Base style plus read-only cells and full single-row selection with full borders.
    ''' </summary>
    Public Sub ApplyFeaturePreviewGridStyle(ByVal grid As DataGridView)
        If grid Is Nothing Then Return
        ApplyFeatureDataGridStyle(grid)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.BorderStyle = BorderStyle.FixedSingle
        grid.CellBorderStyle = DataGridViewCellBorderStyle.Single
    End Sub

    ''' <summary>
    ''' Builds on the editable style, so cells stay editable, then hides row headers, stretches
    ''' columns to fill the width and tints alternating rows.
    ''' </summary>
    Public Sub ApplyFeatureSummaryGridStyle(ByVal grid As DataGridView)
        If grid Is Nothing Then Return
        ApplyFeatureEditableGridStyle(grid)
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(250, 252, 250)
    End Sub

    ''' <summary>
    ''' These per-row settings take precedence over the grid's default and alternating styles for
    ''' that row.
    ''' </summary>
    Public Sub ApplyFeatureSummaryRowStyle(ByVal row As DataGridViewRow)
        If row Is Nothing Then Return
        row.DefaultCellStyle.BackColor = Color.FromArgb(232, 245, 237)
        row.DefaultCellStyle.ForeColor = Color.FromArgb(33, 80, 55)
        row.DefaultCellStyle.Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold, GraphicsUnit.Point)
    End Sub

    Public ReadOnly Property FeatureMutedTextColor As Color
        Get
            Return Color.FromArgb(95, 105, 100)
        End Get
    End Property

    ''' <summary>
    ''' The scale is the smaller of the width and height ratios of the current to the preferred
    ''' client size, clamped to [minScale, maxScale]. Example: a client of 810×540 against a
    ''' preferred 900×600 gives 0.9, and 1200×600 gives min(1.33, 1.0) = 1.0. A missing form or a
    ''' non-positive preferred size returns 1.0.
    ''' </summary>
    Public Function GetAdaptiveFontScale(ByVal form As Form, ByVal preferredClientSize As Size, Optional ByVal minScale As Single = 0.9F, Optional ByVal maxScale As Single = 1.08F) As Single
        If form Is Nothing OrElse preferredClientSize.Width <= 0 OrElse preferredClientSize.Height <= 0 Then Return 1.0F

        Dim widthScale = CSng(form.ClientSize.Width) / CSng(preferredClientSize.Width)
        Dim heightScale = CSng(form.ClientSize.Height) / CSng(preferredClientSize.Height)
        Dim scale = Math.Min(widthScale, heightScale)

        If scale < minScale Then scale = minScale
        If scale > maxScale Then scale = maxScale
        Return scale
    End Function

    ''' <summary>
    ''' Applies one scale factor to the whole control tree, clamping each result to [minSize,
    ''' maxSize] points.
    ''' </summary>
    Public Sub ApplyResponsiveFontScaling(ByVal parent As Control, ByVal scale As Single, Optional ByVal minSize As Single = 8.0F, Optional ByVal maxSize As Single = 10.5F)
        If parent Is Nothing Then Return
        ApplyResponsiveFontScalingCore(parent, scale, minSize, maxSize)
    End Sub

    ''' <summary>
    ''' Children are handled before their parent, and each control gets its own Font object, so a
    ''' later parent change does not cascade into children already scaled. The factor multiplies the
    ''' current size: 9 pt at 1.08 becomes 9.72, a 12 pt font is capped at 10.5, and two calls with
    ''' 0.9 take 9 pt to 8.1 and then, after clamping, to 8.0.
    ''' </summary>
    Private Sub ApplyResponsiveFontScalingCore(ByVal ctrl As Control, ByVal scale As Single, ByVal minSize As Single, ByVal maxSize As Single)
        For Each child As Control In ctrl.Controls
            ApplyResponsiveFontScalingCore(child, scale, minSize, maxSize)
        Next

        If ctrl.Font IsNot Nothing Then
            Dim newSize = CSng(Math.Max(minSize, Math.Min(maxSize, ctrl.Font.Size * scale)))
            ctrl.Font = New Font(ctrl.Font.FontFamily, newSize, ctrl.Font.Style, GraphicsUnit.Point)
        End If
    End Sub

    ''' <summary>
    ''' Fixed-frame variant: it sets the client size as given, without clamping it to the screen,
    ''' and adds 16 and 39 px for MinimumSize like ApplyFeatureDialogBaseStyle. A call with exactly
    ''' these three arguments resolves here, because VB prefers the overload that needs no optional
    ''' defaults.
    ''' </summary>
    Public Sub ApplyAdaptiveDialogBounds(ByVal form As Form, ByVal preferredClientSize As Size, ByVal minimumClientSize As Size)
        If form Is Nothing Then Return

        form.ClientSize = preferredClientSize
        form.MinimumSize = New Size(minimumClientSize.Width + 16, minimumClientSize.Height + 39)
        CenterFormOnExcel(form)
    End Sub

    ''' <summary>
    ''' Clamps a preferred client size to the form's screen minus a margin on each side, but never
    ''' below the minimum, which is 320×220 when left empty. Example: a 1366×728 working area with
    ''' margins 48/72 allows at most 1270×584, so a preferred 900×700 becomes 900×584. Negative
    ''' margins count as zero.
    ''' </summary>
    Public Function GetAdaptiveClientSize(ByVal form As Form, ByVal preferredClientSize As Size, Optional ByVal minimumClientSize As Size = Nothing, Optional ByVal horizontalScreenMargin As Integer = 48, Optional ByVal verticalScreenMargin As Integer = 72) As Size
        If minimumClientSize.IsEmpty Then minimumClientSize = New Size(320, 220)

        ' The primary screen is used when there is no form or when the form's screen cannot be
        ' found.
        Dim workingArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        If form IsNot Nothing Then
            Try
                workingArea = Screen.FromControl(form).WorkingArea
            Catch
            End Try
        End If

        ' The minimum wins over the screen bound, so on a very small screen the result can exceed
        ' the working area.
        Dim maxWidth As Integer = Math.Max(minimumClientSize.Width, workingArea.Width - Math.Max(0, horizontalScreenMargin * 2))
        Dim maxHeight As Integer = Math.Max(minimumClientSize.Height, workingArea.Height - Math.Max(0, verticalScreenMargin * 2))

        Dim width As Integer = Math.Max(minimumClientSize.Width, Math.Min(preferredClientSize.Width, maxWidth))
        Dim height As Integer = Math.Max(minimumClientSize.Height, Math.Min(preferredClientSize.Height, maxHeight))
        Return New Size(width, height)
    End Function

    ''' <summary>
    ''' Working area of the form's monitor, with the primary screen as the fallback.
    ''' </summary>
    Public Function GetDialogWorkingArea(ByVal form As Form) As Rectangle
        Try
            If form IsNot Nothing Then Return Screen.FromControl(form).WorkingArea
        Catch
        End Try
        Return Screen.PrimaryScreen.WorkingArea
    End Function

    ''' <summary>
    ''' Screen-aware variant: GetAdaptiveClientSize clamps the client size, MinimumSize is derived
    ''' from the form's real frame, and content larger than the window can optionally scroll.
    ''' </summary>
    Public Sub ApplyAdaptiveDialogBounds(ByVal form As Form, ByVal preferredClientSize As Size, Optional ByVal minimumClientSize As Size = Nothing, Optional ByVal contentSize As Size = Nothing, Optional ByVal enableAutoScrollForContent As Boolean = False, Optional ByVal horizontalScreenMargin As Integer = 48, Optional ByVal verticalScreenMargin As Integer = 72, Optional ByVal centerInWorkingArea As Boolean = True)
        If form Is Nothing Then Return
        If minimumClientSize.IsEmpty Then minimumClientSize = New Size(320, 220)

        Dim adaptiveSize As Size = GetAdaptiveClientSize(form, preferredClientSize, minimumClientSize, horizontalScreenMargin, verticalScreenMargin)
        ' ClientSize must be set before ApplyScreenSafeMinimumSize, which measures the frame as
        ' Width minus ClientSize.Width; the border style should already be final for that
        ' difference to be right.
        form.ClientSize = adaptiveSize
        ApplyScreenSafeMinimumSize(form, minimumClientSize, horizontalScreenMargin, verticalScreenMargin)

        If enableAutoScrollForContent Then
            form.AutoScroll = True
            ' AutoScrollMinSize makes scroll bars appear whenever the client area is smaller than
            ' the content size.
            If Not contentSize.IsEmpty Then form.AutoScrollMinSize = contentSize
        End If

        If centerInWorkingArea Then CenterFormOnExcel(form)
    End Sub

    ''' <summary>
    ''' Turns a client minimum into an outer MinimumSize using the current frame thickness instead
    ''' of fixed numbers. Example: a 918×642 form with a 900×600 client has an 18×42 frame, so a
    ''' 400×300 client minimum becomes 418×342.
    ''' </summary>
    Public Sub ApplyScreenSafeMinimumSize(ByVal form As Form, ByVal preferredMinimumClientSize As Size, Optional ByVal horizontalScreenMargin As Integer = 48, Optional ByVal verticalScreenMargin As Integer = 72)
        If form Is Nothing Then Return

        Dim safeMinimum As Size = GetAdaptiveClientSize(form, preferredMinimumClientSize, preferredMinimumClientSize, horizontalScreenMargin, verticalScreenMargin)
        form.MinimumSize = New Size(safeMinimum.Width + (form.Width - form.ClientSize.Width), safeMinimum.Height + (form.Height - form.ClientSize.Height))
    End Sub

    ''' <summary>
    ''' Rebuilds the form as a two-row progress dialog, with the status label above and the progress
    ''' bar in a 26-px row below. Default sizes of 420×120 and 320×110 apply when none are passed.
    ''' Controls.Clear removes everything already on the form, then the given label and bar are
    ''' moved into the new layout; either may be Nothing.
    ''' </summary>
    Public Sub ApplySimpleProgressDialogLayout(ByVal form As Form, ByVal statusLabel As Label, ByVal progressBar As ProgressBar, Optional ByVal preferredClientSize As Size = Nothing, Optional ByVal minimumClientSize As Size = Nothing)
        If form Is Nothing Then Return

        If preferredClientSize.IsEmpty Then preferredClientSize = New Size(420, 120)
        If minimumClientSize.IsEmpty Then minimumClientSize = New Size(320, 110)

        form.BackColor = Color.White
        form.FormBorderStyle = FormBorderStyle.Sizable
        form.MaximizeBox = False
        form.MinimizeBox = False
        form.ShowInTaskbar = False
        form.AutoScaleMode = AutoScaleMode.Dpi
        AttachFormToExcelOwner(form)
        ' Ownership and sizing run before the layout is built; maximize and minimize are off, but
        ' the border stays sizable.
        ApplyAdaptiveDialogBounds(form, preferredClientSize, minimumClientSize)

        Dim root As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(20, 16, 20, 18),
            .BackColor = Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))

        form.Controls.Clear()
        form.Controls.Add(root)

        If statusLabel IsNot Nothing Then
            statusLabel.Dock = DockStyle.Fill
            statusLabel.TextAlign = ContentAlignment.MiddleLeft
            statusLabel.AutoEllipsis = True
            statusLabel.Margin = New Padding(0, 0, 0, 8)
            root.Controls.Add(statusLabel, 0, 0)
        End If

        If progressBar IsNot Nothing Then
            progressBar.Dock = DockStyle.Fill
            progressBar.Margin = New Padding(0)
            root.Controls.Add(progressBar, 0, 1)
        End If
    End Sub

    ''' <summary>
    ''' Shows a message box owned by Excel's window when its handle can be read; otherwise a TopMost
    ''' host form serves as the owner so the box comes up in front of other windows.
    ''' </summary>
    Public Function ShowTopMostMessage(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon) As DialogResult
        Dim owner As IWin32Window = GetExcelOwnerWindow()
        If owner IsNot Nothing Then
            Return MessageBox.Show(owner, text, caption, buttons, icon)
        End If

        ' The 1×1 borderless host at (-32000,-32000) is shown and activated without a taskbar
        ' entry; Using disposes it once the message box returns.
        Using hostForm As New Form()
            hostForm.StartPosition = FormStartPosition.Manual
            hostForm.ShowInTaskbar = False
            hostForm.FormBorderStyle = FormBorderStyle.None
            hostForm.Size = New Size(1, 1)
            hostForm.Location = New Point(-32000, -32000)
            hostForm.TopMost = True
            hostForm.Show()
            hostForm.Activate()
            Return MessageBox.Show(hostForm, text, caption, buttons, icon)
        End Using
    End Function

    ''' <summary>
    ''' Docked variant for table layouts. The title is painted in the accent color inside the top
    ''' padding at y 7 to 27, so the caller's padding must reserve that band; without a title only
    ''' the border is drawn.
    ''' </summary>
    Public Function CreateFeatureSectionPanel(ByVal title As String, ByVal padding As Padding, ByVal margin As Padding) As Panel
        Dim pnl As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = padding,
            .Margin = margin
        }
        AddFeatureBorder(pnl, Color.FromArgb(190, 222, 204))

        If Not String.IsNullOrWhiteSpace(title) Then
            AddHandler pnl.Paint, Sub(_sender, e)
                                      Using titleFont As New Font("Microsoft YaHei UI", 9, FontStyle.Bold, GraphicsUnit.Point)
                                          TextRenderer.DrawText(e.Graphics, title, titleFont, New Rectangle(10, 7, Math.Max(0, pnl.ClientSize.Width - 20), 20), Color.FromArgb(33, 115, 70), TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
                                      End Using
                                  End Sub
        End If

        Return pnl
    End Function

    ''' <summary>
    ''' Absolute-position variant with the default border color. Top padding is 30 with a title,
    ''' which AddSectionTitle draws at y 6 to 28, and 10 without one.
    ''' </summary>
    Public Function CreateFeatureSectionPanel(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal title As String) As Panel
        Dim pnl As Panel = CreateFeatureSectionPanel(x, y, width, height, Color.FromArgb(190, 222, 204))
        pnl.Padding = New Padding(10, If(String.IsNullOrWhiteSpace(title), 10, 30), 10, 10)
        If Not String.IsNullOrWhiteSpace(title) Then AddSectionTitle(pnl, title)
        Return pnl
    End Function

    ''' <summary>
    ''' A margin left at its default is a Padding of all zeros.
    ''' </summary>
    Public Function CreateFeatureDropDown(Optional ByVal dock As DockStyle = DockStyle.Fill, Optional ByVal margin As Padding = Nothing, Optional ByVal style As ComboBoxStyle = ComboBoxStyle.DropDownList) As ComboBox
        Return New ComboBox With {
            .Dock = dock,
            .DropDownStyle = style,
            .FlatStyle = FlatStyle.Standard,
            .Font = New Font("Microsoft YaHei UI", 9, FontStyle.Regular, GraphicsUnit.Point),
            .Margin = margin
        }
    End Function

    ''' <summary>
    ''' Starts from a non-primary feature button, then sets a fixed size and an 8-px right margin.
    ''' The MinimumSize set by CreateFeatureButton still bounds the size: text measuring 100 px with
    ''' a requested 90×26 ends up 124×28.
    ''' </summary>
    Public Function CreateSystemButton(ByVal text As String, ByVal width As Integer, ByVal height As Integer) As Button
        Dim btn As RoundedButton = CreateFeatureButton(text, False)
        btn.Size = New Size(width, height)
        btn.Margin = New Padding(0, 0, 8, 0)
        Return btn
    End Function

    ''' <summary>
    ''' Preview style plus docking in one call.
    ''' </summary>
    Public Sub ApplyFeaturePreviewGridStyle(ByVal grid As DataGridView, ByVal dock As DockStyle)
        If grid Is Nothing Then Return
        ApplyFeaturePreviewGridStyle(grid)
        grid.Dock = dock
    End Sub

    ''' <summary>
    ''' AutomaticDelay is set first because assigning it recomputes the other delays; the properties
    ''' that follow then override those values.
    ''' </summary>
    Public Function CreateFeatureCellToolTip() As ToolTip
        Return New ToolTip With {
            .AutomaticDelay = 350,
            .AutoPopDelay = 8000,
            .InitialDelay = 350,
            .ReshowDelay = 100,
            .ShowAlways = True
        }
    End Function

    ''' <summary>
    ''' Widens only the drop-down list, not the combo. Each item is measured by its ToString text
    ''' plus the vertical scroll bar width and 24 px; the widest wins, capped at 900 and never below
    ''' the combo's width. Example: a 150-px combo with a 300-px item and a 17-px scroll bar gets
    ''' 341.
    ''' </summary>
    Public Sub ApplyFeatureDropDownWindowStyle(ByVal combo As ComboBox, Optional ByVal keepTopMostNoActivate As Boolean = False)
        If combo Is Nothing Then Return

        Dim maxWidth As Integer = combo.Width
        Using g As Graphics = combo.CreateGraphics()
            For Each item As Object In combo.Items
                Dim text As String = If(item, "").ToString()
                Dim width As Integer = CInt(Math.Ceiling(g.MeasureString(text, combo.Font).Width)) + SystemInformation.VerticalScrollBarWidth + 24
                If width > maxWidth Then maxWidth = width
            Next
        End Using
        combo.DropDownWidth = Math.Max(combo.Width, Math.Min(maxWidth, 900))
    End Sub

    ''' <summary>
    ''' Base list view look; the overload below adds the header style and grid lines on top of it.
    ''' </summary>
    Public Sub ApplyStandardListViewStyle(ByVal listView As ListView)
        If listView Is Nothing Then Return

        listView.BorderStyle = BorderStyle.FixedSingle
        listView.BackColor = Color.White
        listView.ForeColor = Color.FromArgb(33, 33, 33)
        listView.Font = New Font("Microsoft YaHei UI", 9, FontStyle.Regular, GraphicsUnit.Point)
        listView.FullRowSelect = True
        listView.HideSelection = False
    End Sub

    ''' <summary>
    ''' With one argument, VB resolves to the overload above, which needs no optional defaults, so
    ''' this call does not recurse.
    ''' </summary>
    Public Sub ApplyStandardListViewStyle(ByVal listView As ListView, Optional ByVal headerStyle As ColumnHeaderStyle = ColumnHeaderStyle.Nonclickable, Optional ByVal showGridLines As Boolean = True)
        If listView Is Nothing Then Return

        ApplyStandardListViewStyle(listView)
        listView.HeaderStyle = headerStyle
        listView.GridLines = showGridLines
    End Sub

    Public Sub AttachWheelScrollProxy(ByVal control As Control, ByVal target As ScrollableControl)
        If control Is Nothing OrElse target Is Nothing Then Return
        ' These pickers use compact action buttons above a list. If the wheel lands on
        ' those buttons, the list below never receives it. Route only the wheel to the
        ' picker's own scroll bar so option lists can scroll without affecting the
        ' parent configuration page.
        AddHandler control.MouseWheel, Sub(sender, e)
                                            Try
                                                ' Delta is positive when the wheel turns away from
                                                ' the user, so subtracting it scrolls up; one
                                                ' 120-unit notch moves 120 px, clamped to the scroll
                                                ' range. PerformLayout repositions the children for
                                                ' the new value, and any error is swallowed.
                                                Dim nextValue As Integer = target.VerticalScroll.Value - e.Delta
                                                nextValue = Math.Max(target.VerticalScroll.Minimum, Math.Min(target.VerticalScroll.Maximum, nextValue))
                                                target.VerticalScroll.Value = nextValue
                                                target.PerformLayout()
                                            Catch
                                            End Try
                                        End Sub
    End Sub

    ''' <summary>
    ''' A ToolTip that is passed in is used only for this call and is not stored. The text shown is
    ''' the given text if any, else the label's text, else empty.
    ''' </summary>
    Public Sub AttachLabelTextToolTip(ByVal label As Label, Optional ByVal toolTip As ToolTip = Nothing, Optional ByVal text As String = Nothing)
        If label Is Nothing Then Return

        ' When none is passed, a ToolTip is created on the first call for a label and reused later.
        Dim targetToolTip As ToolTip = toolTip
        If toolTip Is Nothing Then
            If Not LabelToolTips.TryGetValue(label, targetToolTip) Then
                targetToolTip = New ToolTip()
                targetToolTip.InitialDelay = 350
                targetToolTip.ReshowDelay = 100
                targetToolTip.ShowAlways = True
                LabelToolTips.Add(label, targetToolTip)
                Dim ownedToolTip As ToolTip = targetToolTip
                ' The created ToolTip is disposed together with the label; the local copy gives
                ' the lambda a fixed reference.
                AddHandler label.Disposed, Sub() ownedToolTip.Dispose()
            End If
        End If

        targetToolTip.SetToolTip(label, If(text, If(label.Text, "")))
    End Sub

    Public Sub ApplyStandardContextMenuStyle(ByVal menu As ContextMenuStrip)
        If menu Is Nothing Then Return

        menu.BackColor = Color.White
        menu.ForeColor = Color.FromArgb(32, 32, 32)
        menu.Font = New Font("Microsoft YaHei UI", 9)
        menu.ShowImageMargin = True
        menu.RenderMode = ToolStripRenderMode.System
    End Sub

    ''' <summary>
    ''' Receives GetWindowRect output. VB structures default to sequential layout, so the field
    ''' order matches Win32 RECT: left, top, right, bottom in screen coordinates.
    ''' </summary>
    Private Structure NativeRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' A minimal IWin32Window over a raw handle, so WinForms calls such as MessageBox.Show can take
    ''' Excel's window as their owner.
    ''' </summary>
    Private NotInheritable Class ExcelOwnerWindow
        Implements IWin32Window
        Private ReadOnly _handle As IntPtr
        Public Sub New(ByVal handle As IntPtr)
            _handle = handle
        End Sub
        Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                Return _handle
            End Get
        End Property
    End Class

End Module
