' Builds a cost-estimate worksheet template in the running Excel instance, either on a newly added
' sheet or over the active sheet, after asking the user for a discipline name and a target.
' Execute collects the input, switches screen updating off, picks and renames the sheet, then
' hands it to GenerateTemplate while a progress dialog shows each stage. GenerateTemplate writes a
' fixed layout: a title in row 1, two header rows, a totals row 4 and 100 formula-driven data rows
' 5–104 across columns A–S. BuildUniqueSheetName and SheetNameExists give the sheet a name that no
' existing worksheet already uses, ignoring case.
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports Cost.SELREREN

Namespace SELREREN.成本模板
    ''' <summary>
    ''' All members are Shared and the class holds no state, so each call works only through the
    ''' Excel objects passed to it or reached from the add-in.
    ''' </summary>
    Public Class CostTemplateUseCase

        ''' <summary>
        ''' Entry point. Any exception not swallowed locally, including those rethrown by
        ''' GenerateTemplate, ends in one error message box.
        ''' </summary>
        Public Shared Sub Execute()
            Try
                Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
                Dim professionalName As String = "" ' 使用空字符串代替 String.Empty
                Using inputForm As New InputDialog("请输入专业名称", "例如：给排水")
                    If inputForm.ShowDialog() <> DialogResult.OK Then Return
                    professionalName = inputForm.InputValue
                End Using
                ' A blank or whitespace-only entry still yields a title and sheet name through
                ' this placeholder.
                If String.IsNullOrWhiteSpace(professionalName) Then professionalName = "***专业"

                Dim choice As DialogResult = MessageBox.Show(
                    "请选择生成位置：" & Environment.NewLine &
                    "是：新建工作表" & Environment.NewLine &
                    "否：覆盖当前工作表" & Environment.NewLine &
                    "取消：不执行",
                    "成本模板",
                    MessageBoxButtons.YesNoCancel,
                    MessageBoxIcon.Question)
                If choice = DialogResult.Cancel Then Return

                ' The prior ScreenUpdating value is captured so the Finally block can restore it.
                ' That block also runs on the early Returns below, so a failed sheet lookup never
                ' leaves updating off.
                Dim previousScreenUpdating As Boolean = True
                Try
                    previousScreenUpdating = app.ScreenUpdating
                Catch
                    previousScreenUpdating = True
                End Try
                Try
                    Try
                        app.ScreenUpdating = False
                    Catch
                    End Try

                    Dim targetSheet As Worksheet = Nothing
                    ' Yes adds a sheet. Cancel has already returned, so the Else branch only
                    ' handles No, which overwrites the active sheet.
                    If choice = DialogResult.Yes Then
                        Try
                            ' The new sheet is first placed after the last worksheet. If that call
                            ' throws, it is added at Excel's default position. TryCast yields
                            ' Nothing when the result is not a Worksheet.
                            targetSheet = TryCast(app.Worksheets.Add(After:=app.Worksheets(app.Worksheets.Count)), Worksheet)
                        Catch
                            targetSheet = TryCast(app.Worksheets.Add(), Worksheet)
                        End Try
                        If targetSheet Is Nothing Then
                            MessageBox.Show("无法创建新工作表。", "成本模板", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return
                        End If
                        Try
                            ' A rename failure is ignored and the sheet keeps Excel's default
                            ' name. Generation still goes ahead.
                            targetSheet.Name = BuildUniqueSheetName(app, professionalName)
                        Catch
                        End Try
                    Else
                        Try
                            targetSheet = TryCast(app.ActiveSheet, Worksheet)
                        Catch
                        End Try
                        If targetSheet Is Nothing Then
                            MessageBox.Show("未能获取当前工作表。", "成本模板", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return
                        End If
                        Try
                            ' Cells.Clear removes values and formatting. This lets the template's
                            ' merges, borders and fonts start from a blank sheet.
                            targetSheet.Cells.Clear()
                        Catch
                        End Try
                        Try
                            targetSheet.Name = BuildUniqueSheetName(app, professionalName)
                        Catch
                        End Try
                    End If

                    ' 使用进度对话框
                    Using progressForm As New CostTemplateProgressDialog()
                    ' The dialog is shown modelessly and updated between stages. Each UpdateStatus
                    ' pairs a message with a rising progress value, from 5 through 100.
                    progressForm.Show()
                    progressForm.UpdateStatus("正在生成模板...", 5)
                    AddInExecutionGuard.Pulse()
                    GenerateTemplate(targetSheet, progressForm, professionalName)
                    progressForm.UpdateStatus("完成！", 100)
                    AddInExecutionGuard.Pulse()
                    System.Threading.Thread.Sleep(300) ' 短暂显示完成状态
                    progressForm.Close()
                    End Using
                    Try
                        ' The cast to _Worksheet resolves Activate to the method rather than the
                        ' event of the same name on Worksheet.
                        DirectCast(targetSheet, _Worksheet).Activate()
                        ' A6 is the second data row, just below the frozen header area.
                        targetSheet.Range("A6").Select()
                    Catch
                    End Try
                Finally
                    Try
                        app.ScreenUpdating = previousScreenUpdating
                    Catch
                    End Try
                End Try
            Catch ex As Exception
                MessageBox.Show("生成成本模板失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Overload that uses the same placeholder title as Execute when no name is given.
        ''' </summary>
        Public Shared Sub GenerateTemplate(ws As Worksheet, progressForm As CostTemplateProgressDialog)
            GenerateTemplate(ws, progressForm, "***专业")
        End Sub

        ''' <summary>
        ''' Writes all content and formatting in a fixed order. The column letters in the headers,
        ''' formulas and widths must stay in step if a column is added or moved. Any failure is
        ''' rewrapped with a prefix and rethrown to the caller.
        ''' </summary>
        Public Shared Sub GenerateTemplate(ws As Worksheet, progressForm As CostTemplateProgressDialog, professionalName As String)
            Try
                progressForm.UpdateStatus("正在写入表头...", 10)
                AddInExecutionGuard.Pulse()
                ' ========== 表头（基于真实模板） ==========
                ws.Range("A1:S1").Merge()
                ws.Range("A1").Value2 = professionalName
                ws.Range("A1").Font.Name = "微软雅黑"
                ws.Range("A1").Font.Size = 20
                ws.Range("A1").HorizontalAlignment = XlHAlign.xlHAlignCenter
                ws.Range("A1").VerticalAlignment = XlVAlign.xlVAlignCenter
                ws.Rows(1).RowHeight = 30

                ' 第2、3行表头
                ws.Range("A2").Value2 = "序号"
                ws.Range("B2").Value2 = "项目名称"
                ws.Range("C2").Value2 = "项目特征描述"
                ws.Range("D2").Value2 = "计量单位"
                ws.Range("E2").Value2 = "一标"
                ws.Range("F2").Value2 = "二标"
                ws.Range("G2").Value2 = "三标"
                ws.Range("H2").Value2 = "四标"
                ' Row 2 spans J–P under one amount heading and Q–R under one material heading. Row
                ' 3 then labels each column beneath them.
                ws.Range("J2:P2").Merge()
                ws.Range("J2").Value2 = "不含税金额（元）"
                ws.Range("Q2:R2").Merge()
                ws.Range("Q2").Value2 = "主材参数"

                ws.Range("J3").Value2 = "全费用综合单价B=C*F+D"
                ws.Range("K3").Value2 = "损耗率F"
                ws.Range("L3").Value2 = "其中：主材单价 C（含税）"
                ws.Range("M3").Value2 = "其中：其他费用单价 D"
                ws.Range("N3").Value2 = "主材合计A*F*C"
                ws.Range("O3").Value2 = "其他费用合计A*D"
                ws.Range("P3").Value2 = "合价E=A*B"
                ws.Range("Q3").Value2 = "品牌"
                ws.Range("R3").Value2 = "规格型号"

                ' 合并单元格（类似真实模板）
                ws.Range("A2:A3").Merge()
                ws.Range("B2:B3").Merge()
                ws.Range("C2:C3").Merge()
                ws.Range("D2:D3").Merge()
                ws.Range("E2:E3").Merge()
                ws.Range("F2:F3").Merge()
                ws.Range("G2:G3").Merge()
                ws.Range("H2:H3").Merge()
                ws.Range("I2:I3").Merge()
                ws.Range("I2").Value2 = "合计工程量A"
                ' S2:S3 合并，备注区
                ws.Range("S2:S3").Merge()
                ws.Range("S2").Value2 = "备注"

                progressForm.UpdateStatus("正在设置格式...", 25)
                AddInExecutionGuard.Pulse()
                ' ========== 第2、3行行高 ==========
                ws.Rows(2).RowHeight = 16.5
                ws.Rows(3).RowHeight = 50

                ' ========== 第4行（合计） ==========
                ws.Range("A4:D4").Merge()
                ws.Range("A4").Value2 = "合计"
                ws.Range("A4").Font.Name = "微软雅黑"
                ws.Range("A4").Font.Size = 9
                ws.Range("A4").HorizontalAlignment = XlHAlign.xlHAlignCenter
                ws.Range("A4").VerticalAlignment = XlVAlign.xlVAlignCenter
                ws.Rows(4).RowHeight = 40

                ' 第2-4行，第1-19列：字体与对齐
                For r As Integer = 2 To 4
                    For c As Integer = 1 To 19
                        With ws.Cells(r, c)
                            .Font.Name = "微软雅黑"
                            .Font.Size = 9
                            .HorizontalAlignment = XlHAlign.xlHAlignCenter
                            .VerticalAlignment = XlVAlign.xlVAlignCenter
                        End With
                    Next
                Next

                ' 字体颜色：L3红色，标题行灰底
                ws.Range("L3").Font.Color = XlRgbColor.rgbRed
                ' Theme color 1 darkened by 15% shades the J–S header block.
                ws.Range("J2:S3").Interior.ThemeColor = 1
                ws.Range("J2:S3").Interior.TintAndShade = -0.15
                ws.Range("J2:S3").Font.Bold = True

                ' ========== 数据区域（5-104行） ==========
                progressForm.UpdateStatus("正在写入数据区域...", 40)
                AddInExecutionGuard.Pulse()
                With ws.Range("A5:S104")
                    .Font.Name = "微软雅黑"
                    .Font.Size = 9
                    .HorizontalAlignment = XlHAlign.xlHAlignCenter
                    .VerticalAlignment = XlVAlign.xlVAlignCenter
                End With

                ' B and C hold item names and descriptions, so they are left-aligned, unlike the
                ' centred data area.
                ws.Range("5:104").RowHeight = 40
                ws.Range("B5:B104").HorizontalAlignment = XlHAlign.xlHAlignLeft
                ws.Range("C5:C104").HorizontalAlignment = XlHAlign.xlHAlignLeft

                ' ========== 公式列 ==========
                progressForm.UpdateStatus("正在写入公式...", 55)
                AddInExecutionGuard.Pulse()
                ' 公式列：I=E+F+G+H；J=L*K+M；N=I*K*L；O=I*M；P=I*J；Q、R为文本
                ws.Range("I5:I104").FormulaR1C1 = "=RC5+RC6+RC7+RC8"       ' 合计工程量
                ' With L=100, K=1.05 and M=20, the unit price J is 100*1.05+20 = 125.
                ws.Range("J5:J104").FormulaR1C1 = "=RC12*RC11+RC13"       ' 全费用综合单价
                ' Continuing that example with I=10, N = 10*1.05*100 = 1050 and O = 10*20 = 200. P
                ' = 10*125 = 1250, which equals N+O because J = L*K+M.
                ws.Range("N5:N104").FormulaR1C1 = "=RC9*RC11*RC12"       ' 主材合计
                ws.Range("O5:O104").FormulaR1C1 = "=RC9*RC13"       ' 其他费用合计
                ws.Range("P5:P104").FormulaR1C1 = "=RC9*RC10"       ' 合价

                ' ========== 第4行合计公式 ==========
                ws.Range("I4").Formula = "=SUM(I5:I104)"
                ws.Range("J4").ClearContents()
                ws.Range("N4").Formula = "=SUM(N5:N104)"
                ws.Range("O4").Formula = "=SUM(O5:O104)"
                ws.Range("P4").Formula = "=SUM(P5:P104)"

                ' ========== L列红字 ==========
                ws.Range("L5:L104").Font.Bold = True
                ws.Range("L5:L104").Font.Color = XlRgbColor.rgbRed

                progressForm.UpdateStatus("正在调整列宽...", 65)
                AddInExecutionGuard.Pulse()
                ' ========== 列宽 ==========
                ws.Columns(1).ColumnWidth = 4.5
                ws.Columns(2).ColumnWidth = 8.5
                ws.Columns(3).ColumnWidth = 25
                ws.Columns(4).ColumnWidth = 8.5
                For c As Integer = 5 To 19
                    ws.Columns(c).ColumnWidth = 8.5
                Next

                ' 自动换行（整个工作表设置该属性）
                ws.Cells.WrapText = True

                progressForm.UpdateStatus("正在设置边框...", 75)
                AddInExecutionGuard.Pulse()
                ' ========== 边框：只在A1:S104范围 ==========
                ws.Range("A1:S104").Borders.LineStyle = XlLineStyle.xlContinuous
                ws.Range("A1:S104").Borders.Weight = XlBorderWeight.xlThin

                progressForm.UpdateStatus("正在设置筛选和分组...", 85)
                AddInExecutionGuard.Pulse()
                ' ========== 按第3行设置AutoFilter ==========
                Try
                    ' The filter takes row 3 as its header row, so the merged row-2/row-3 headers
                    ' carry the drop-downs. A failure here is ignored and does not stop
                    ' generation.
                    ws.Range("A3:S104").AutoFilter(Field:=1)
                Catch
                    ' 静默处理
                End Try

                ' E:H列分组，列方向
                Try
                    ws.Range("E:H").Group()
                    ws.Outline.SummaryColumn = XlSummaryColumn.xlSummaryOnLeft
                Catch
                End Try

                ' ========== 冻结窗格（以I4为左上角） ==========
                progressForm.UpdateStatus("正在冻结窗格...", 92)
                AddInExecutionGuard.Pulse()
                Try
                    ' FreezePanes acts on the application's active window. The split lands at I4,
                    ' fixing rows 1–3 and columns A–H, only when ws is the active sheet. Clearing
                    ' any earlier freeze first lets the new split take effect.
                    ws.Application.ActiveWindow.FreezePanes = False
                    ws.Range("I4").Select()
                    ws.Application.ActiveWindow.FreezePanes = True
                Catch
                End Try
            Catch ex As Exception
                ' The inner exception is kept, and Execute adds its own prefix when showing the
                ' message.
                Throw New Exception("生成模板格式失败：" & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Suffixes start at 2. If "给排水" is taken, the next try is "给排水_2", then "给排水_3", until
        ''' SheetNameExists returns False.
        ''' </summary>
        Public Shared Function BuildUniqueSheetName(app As Microsoft.Office.Interop.Excel.Application, baseName As String) As String
            Dim candidate As String = baseName
            Dim index As Integer = 1
            While SheetNameExists(app, candidate)
                index += 1
                candidate = baseName & "_" & index.ToString()
            End While
            Return candidate
        End Function

        ''' <summary>
        ''' The check is case-insensitive, matching how Excel compares sheet names. Any error while
        ''' enumerating is swallowed and reported as False, so BuildUniqueSheetName then returns the
        ''' current candidate.
        ''' </summary>
        Public Shared Function SheetNameExists(app As Microsoft.Office.Interop.Excel.Application, name As String) As Boolean
            Try
                For Each sheet As Object In app.Worksheets
                    Dim ws As Worksheet = TryCast(sheet, Worksheet)
                    If ws IsNot Nothing AndAlso String.Equals(ws.Name, name, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                Next
            Catch
            End Try
            Return False
        End Function

    End Class
End Namespace
