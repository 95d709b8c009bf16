Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon

''' <summary>
''' Every button registered in RegisterCommands shares one Click handler. That handler looks up the
''' button's command, records usage, checks activation where required and then runs the entry.
''' </summary>
Public Class HK零星工具箱

    ''' <summary>
    ''' 一个按钮对应一条命令：功能名（用于统计和授权提示）、所在分组、是否需要激活、功能入口。
    ''' </summary>
    Friend NotInheritable Class RibbonCommand
        ''' <summary>
        ''' Taken from the button label at registration, so later label changes do not affect it.
        ''' </summary>
        Public Property FeatureName As String
        Public Property GroupName As String
        Public Property RequiresActivation As Boolean
        Public Property Entry As Action
    End Class

    ''' <summary>
    ''' One entry per button. Registering the same button again would replace its entry but attach a
    ''' second Click handler.
    ''' </summary>
    Private ReadOnly _commands As New Dictionary(Of RibbonButton, RibbonCommand)()
    ''' <summary>
    ''' Created on first use and then reused.
    ''' </summary>
    Private _costLibraryTaskPane As CustomTaskPane

    ''' <summary>
    ''' A button responds to clicks only after it is registered here. Registration order does not
    ''' affect dispatch, because lookup is by button.
    ''' </summary>
    Private Sub RegisterCommands()
        ' 撤回、帮助中心和激活命令不做授权检查；其余功能命令先通过一机一码授权。
        AddCommand(grpUndo, btnUndoPluginAction, False, AddressOf UndoLastOperation)

        ' Toolbox group: each button calls its module's Execute directly.
        AddCommand(grpToolbox, btnIncreaseRowHeight, True, AddressOf 零星工具箱.美化表格.BeautifyRowHeightModule.Execute)
        AddCommand(grpToolbox, btnAutoColumnWidth, True, AddressOf 零星工具箱.美化表格.BeautifyColumnWidthModule.Execute)
        AddCommand(grpToolbox, btnNumberToChinese, True, AddressOf 零星工具箱.小写转大写.NumberToChineseModule.Execute)
        AddCommand(grpToolbox, btnRound, True, AddressOf 零星工具箱.一键round.RoundModule.Execute)
        AddCommand(grpToolbox, btnCodeAddZero, True, AddressOf 零星工具箱.编码加0.CodeAddZeroModule.Execute)
        AddCommand(grpToolbox, btnBillSort, True, AddressOf 零星工具箱.清单排序.BillSortModule.Execute)
        AddCommand(grpToolbox, btnAutoSequenceSort, True, AddressOf 零星工具箱.序号自动排序.AutoSequenceSortModule.Execute)
        AddCommand(grpToolbox, btnAlternateRowInsert, True, AddressOf 零星工具箱.批量处理.批量隔行插行.AlternateRowInsertModule.Execute)
        AddCommand(grpToolbox, btnAlternateColumnInsert, True, AddressOf 零星工具箱.批量处理.批量隔列插列.AlternateColumnInsertModule.Execute)
        AddCommand(grpToolbox, btnBatchDeleteEmptyRows, True, AddressOf 零星工具箱.批量处理.批量删除空行.BatchDeleteEmptyRowsModule.Execute)
        AddCommand(grpToolbox, btnBatchDeleteEmptyColumns, True, AddressOf 零星工具箱.批量处理.批量删除空列.BatchDeleteEmptyColumnsModule.Execute)
        AddCommand(grpToolbox, btnUnifyFormat, True, AddressOf 零星工具箱.统一格式.UnifyFormatModule.Execute)
        AddCommand(grpToolbox, btnBillGroupByCode, True, AddressOf 零星工具箱.按编码创建分级.BillGroupByCodeModule.Execute)
        AddCommand(grpToolbox, btnLockList, True, AddressOf 零星工具箱.锁定清单.LockListModule.Execute)
        AddCommand(grpToolbox, btnUnitPriceConsistencyCheck, True, AddressOf 零星工具箱.同材异价.UnitPriceConsistencyCheckModule.Execute)
        AddCommand(grpToolbox, btnRandomQuote, True, AddressOf 零星工具箱.随机数报价.RandomQuoteModule.Execute)
        AddCommand(grpToolbox, btnTranslate, True, AddressOf 零星工具箱.翻译.TranslateModule.Execute)

        ' The group recorded is the one the button sits in, not the namespace of its module, so
        ' the formula nesting button is counted under the worksheet group.
        AddCommand(grpWorksheet, btnBillDataClean, True, AddressOf 工作表工具.清单数据清洗.BillDataCleanModule.Execute)
        AddCommand(grpWorksheet, btnWorksheetMerge, True, AddressOf 工作表工具.工作表合并.WorksheetMergeModule.Execute)
        AddCommand(grpWorksheet, btnBillPivot, True, AddressOf 工作表工具.清单透视整理.BillPivotModule.Execute)
        AddCommand(grpWorksheet, btnOneClickQuantity, True, AddressOf 工作表工具.一键提量.OneClickQuantityModule.Execute)
        AddCommand(grpWorksheet, btnWorksheetCompare, True, AddressOf 工作表工具.工作表对比.WorksheetCompareModule.Execute)
        AddCommand(grpWorksheet, btnFormulaNesting, True, AddressOf 零星工具箱.公式嵌套.FormulaNestingModule.Execute)
        AddCommand(grpWorksheet, btnWorksheetNavigation, True, AddressOf 工作表工具.工作表导航.WorksheetNavigationModule.Execute)
        AddCommand(grpWorksheet, btnWorksheetInteraction, True, AddressOf 工作表工具.跨工作簿交互.WorksheetInteractionModule.Execute)
        AddCommand(grpWorksheet, btnStandardPrintSetup, True, AddressOf 工作表工具.工作表导航.标准打印准备.StandardPrintSetupModule.Execute)
        AddCommand(grpWorksheet, btnInquiryDocumentOrganizer, True, AddressOf 工作表工具.资料整理.InquiryDocumentOrganizerModule.Execute)

        ' The cost library is the only entry here that is handled inside this class.
        AddCommand(grpKnowledge, btnCostLibrary, True, AddressOf ShowCostLibraryTaskPane)
        AddCommand(grpKnowledge, btnTemplateLibrary, True, AddressOf TemplateLibrary.TemplateLibraryModule.Execute)

        ' The split button sits in this group although its module is in the worksheet tools
        ' namespace.
        AddCommand(grpSelreren, btnCostTemplate, True, AddressOf SELREREN.成本模板.CostTemplateModule.Execute)
        AddCommand(grpSelreren, btnProjectAudit, True, AddressOf SELREREN.审核.ProjectAuditModule.Execute)
        AddCommand(grpSelreren, btnParameterExtract, True, AddressOf SELREREN.参数提取.ParameterExtractModule.Execute)
        AddCommand(grpSelreren, btnWorksheetSplit, True, AddressOf 工作表工具.工作表拆分.WorksheetSplitModule.Execute)
        AddCommand(grpSelreren, btnPriceSync, True, AddressOf SELREREN.价格同步.PriceSyncModule.Execute)
        AddCommand(grpSelreren, btnPipeFittingTable, True, AddressOf SELREREN.管件表.PipeFittingTableModule.Execute)
        AddCommand(grpSelreren, btnMaterialLossRate, True, AddressOf SELREREN.主材损耗率表.MaterialLossRateModule.Execute)

        AddCommand(grpQuantity, btnCadQuantityExtract, True, AddressOf 提量工具箱.CAD提量.CadQuantityExtractModule.Execute)

        ' The lambdas adapt the help methods to Action.
        AddCommand(grpHelp, btnTutorial, False, Sub() 帮助中心.教程.TutorialModule.OpenTutorialPage())
        AddCommand(grpHelp, btnFeedback, False, Sub() 帮助中心.反馈.FeedbackModule.OpenFeedbackPage())
        AddCommand(grpHelp, btnUsageGuide, False, Sub() 帮助中心.使用文档.UsageGuideModule.OpenUsageGuidePage())
        AddCommand(grpHelp, btnCheckUpdate, False, Sub() 帮助中心.检查更新.CheckUpdateModule.ShowCheckUpdateDialog())
        ' Activation is not gated, so a user who has not yet activated can still reach the
        ' activation dialog.
        AddCommand(grpHelp, btnActivation, False, AddressOf LicenseActivationService.ShowActivationDialog)

        ' Each AI entry has a group of its own, and all three require activation.
        AddCommand(grpAiCostEstimate, btnAiCostEstimate, True, AddressOf 知识库.AI成本测算.AiCostEstimateModule.Execute)
        AddCommand(grpAiSettings, btnAiSettings, True, AddressOf DordeLix.Settings.AiGlobalSettingsModule.Execute)
        AddCommand(grpAiApps, btnKnowledgeAi, True, AddressOf DordeLix.KnowledgeAiModule.Execute)
    End Sub

    ''' <summary>
    ''' Stores the command keyed by the button and hooks the button to the shared Click handler.
    ''' </summary>
    Private Sub AddCommand(group As RibbonGroup, button As RibbonButton, requiresActivation As Boolean, entry As Action)
        ' 功能名取注册时的按钮标签，锁定清单按钮之后改标签也仍按“锁定清单”统计和授权。
        _commands(button) = New RibbonCommand With {
            .FeatureName = button.Label,
            .GroupName = group.Label,
            .RequiresActivation = requiresActivation,
            .Entry = entry
        }
        AddHandler button.Click, AddressOf CommandButton_Click
    End Sub

    ''' <summary>
    ''' Clicks from unregistered buttons are ignored. Usage is tracked before the activation check,
    ''' so clicks refused for missing activation are still counted.
    ''' </summary>
    Private Sub CommandButton_Click(sender As Object, e As RibbonControlEventArgs)
        Dim command As RibbonCommand = Nothing
        Dim button = TryCast(e.Control, RibbonButton)
        If button Is Nothing OrElse Not _commands.TryGetValue(button, command) Then Return

        FeatureUsageTracker.TrackFeatureClick(command.FeatureName, "", command.GroupName)
        ' When activation is required and EnsureActivatedForFeature returns False, the entry is
        ' not run.
        If command.RequiresActivation AndAlso Not LicenseActivationService.EnsureActivatedForFeature(command.FeatureName) Then
            Return
        End If

        command.Entry.Invoke()
    End Sub

    Private Sub HK零星工具箱_Load(sender As Object, e As RibbonUIEventArgs) Handles MyBase.Load
        ' If the embedded image is missing, the designer image stays.
        Dim image = LoadRibbonImageAsDrawingImage("unlock_list.png")
        If image IsNot Nothing Then btnLockList.Image = image
    End Sub

    Private Sub UndoLastOperation()
        ' A successful undo needs no message. Otherwise an empty reason falls back to the default
        ' text.
        If AddInUndoSupport.TryUndoLastOperation() Then Return
        Dim reason As String = AddInUndoSupport.GetUndoUnavailableReason()
        MessageBox.Show(If(reason = "", "当前没有可撤回的插件操作。", reason), "撤回插件操作", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' 成本库放在右侧任务窗格中；再次点击时重新显示同一个窗格。
    ''' </summary>
    Private Sub ShowCostLibraryTaskPane()
        ' Errors while building or showing the pane are reported in a message box instead of
        ' reaching the ribbon.
        Try
            ' Closing a custom task pane hides it, so the cached pane is shown again rather than
            ' created anew.
            If _costLibraryTaskPane IsNot Nothing Then
                _costLibraryTaskPane.Visible = True
                Return
            End If

            Dim control As New CostLibraryWinFormsControl()
            ' The Excel application is passed in before the pane is added. Data loads only after
            ' the pane is visible, 520 pixels wide on the right.
            control.SetExcelApp(Globals.ThisAddIn.Application)
            _costLibraryTaskPane = Globals.ThisAddIn.CustomTaskPanes.Add(control, "成本库")
            _costLibraryTaskPane.DockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
            _costLibraryTaskPane.Width = 520
            _costLibraryTaskPane.Visible = True
            control.EnsureLoaded()
        Catch ex As Exception
            MessageBox.Show("打开成本库失败：" & ex.Message, "成本库", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' 读取随加载项嵌入的按钮图片（如 lock_list.png），找不到时返回 Nothing。
    ''' </summary>
    Friend Function LoadRibbonImageAsDrawingImage(imageName As String) As System.Drawing.Image
        ' Image.FromStream needs its stream for the whole life of the image, so a Bitmap copy is
        ' returned and both the stream and the source image can be disposed. The name must match
        ' the manifest resource name exactly, and any failure returns Nothing.
        Try
            Using stream = GetType(HK零星工具箱).Assembly.GetManifestResourceStream(imageName)
                If stream Is Nothing Then Return Nothing
                Using source = System.Drawing.Image.FromStream(stream)
                    Return New System.Drawing.Bitmap(source)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function ActivateMainTabForAutomation() As Boolean
        Try
            ' Returns False when the ribbon UI is not loaded yet or the main tab is hidden;
            ' exceptions also give False.
            If Me.RibbonUI Is Nothing OrElse Not tabMain.Visible Then Return False
            Me.RibbonUI.ActivateTab(tabMain.Name)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-line diagnostic. After RegisterCommands it reads like
    ''' "tab=&lt;label&gt;;loaded=True;groups=&lt;n&gt;;commands=46;lockList=&lt;label&gt;", because
    ''' 46 distinct buttons are registered.
    ''' </summary>
    Friend Function GetAutomationState() As String
        Return String.Format("tab={0};loaded={1};groups={2};commands={3};lockList={4}",
                             tabMain.Label, Me.RibbonUI IsNot Nothing, tabMain.Groups.Count, _commands.Count, btnLockList.Label)
    End Function

End Class
