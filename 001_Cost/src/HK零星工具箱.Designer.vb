Option Strict On
Option Explicit On

Partial Class HK零星工具箱
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        '组件设计器需要此调用。
        InitializeComponent()
        RegisterCommands()
    End Sub

    '注意: 以下过程是组件设计器所必需的
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tabMain = Me.Factory.CreateRibbonTab()
        Me.grpUndo = Me.Factory.CreateRibbonGroup()
        Me.btnUndoPluginAction = Me.Factory.CreateRibbonButton()
        Me.grpToolbox = Me.Factory.CreateRibbonGroup()
        Me.menuBatchTools = Me.Factory.CreateRibbonMenu()
        Me.btnAlternateRowInsert = Me.Factory.CreateRibbonButton()
        Me.btnAlternateColumnInsert = Me.Factory.CreateRibbonButton()
        Me.btnBatchDeleteEmptyRows = Me.Factory.CreateRibbonButton()
        Me.btnBatchDeleteEmptyColumns = Me.Factory.CreateRibbonButton()
        Me.btnIncreaseRowHeight = Me.Factory.CreateRibbonButton()
        Me.btnAutoColumnWidth = Me.Factory.CreateRibbonButton()
        Me.btnNumberToChinese = Me.Factory.CreateRibbonButton()
        Me.btnRound = Me.Factory.CreateRibbonButton()
        Me.btnCodeAddZero = Me.Factory.CreateRibbonButton()
        Me.btnBillSort = Me.Factory.CreateRibbonButton()
        Me.btnAutoSequenceSort = Me.Factory.CreateRibbonButton()
        Me.btnUnifyFormat = Me.Factory.CreateRibbonButton()
        Me.btnBillGroupByCode = Me.Factory.CreateRibbonButton()
        Me.btnLockList = Me.Factory.CreateRibbonButton()
        Me.btnUnitPriceConsistencyCheck = Me.Factory.CreateRibbonButton()
        Me.btnRandomQuote = Me.Factory.CreateRibbonButton()
        Me.btnTranslate = Me.Factory.CreateRibbonButton()
        Me.grpWorksheet = Me.Factory.CreateRibbonGroup()
        Me.btnBillDataClean = Me.Factory.CreateRibbonButton()
        Me.btnWorksheetMerge = Me.Factory.CreateRibbonButton()
        Me.btnBillPivot = Me.Factory.CreateRibbonButton()
        Me.btnOneClickQuantity = Me.Factory.CreateRibbonButton()
        Me.btnWorksheetCompare = Me.Factory.CreateRibbonButton()
        Me.btnFormulaNesting = Me.Factory.CreateRibbonButton()
        Me.btnWorksheetNavigation = Me.Factory.CreateRibbonButton()
        Me.btnWorksheetInteraction = Me.Factory.CreateRibbonButton()
        Me.btnStandardPrintSetup = Me.Factory.CreateRibbonButton()
        Me.btnInquiryDocumentOrganizer = Me.Factory.CreateRibbonButton()
        Me.grpKnowledge = Me.Factory.CreateRibbonGroup()
        Me.btnCostLibrary = Me.Factory.CreateRibbonButton()
        Me.btnTemplateLibrary = Me.Factory.CreateRibbonButton()
        Me.grpSelreren = Me.Factory.CreateRibbonGroup()
        Me.btnCostTemplate = Me.Factory.CreateRibbonButton()
        Me.btnProjectAudit = Me.Factory.CreateRibbonButton()
        Me.btnParameterExtract = Me.Factory.CreateRibbonButton()
        Me.btnWorksheetSplit = Me.Factory.CreateRibbonButton()
        Me.btnPriceSync = Me.Factory.CreateRibbonButton()
        Me.btnPipeFittingTable = Me.Factory.CreateRibbonButton()
        Me.btnMaterialLossRate = Me.Factory.CreateRibbonButton()
        Me.grpQuantity = Me.Factory.CreateRibbonGroup()
        Me.btnCadQuantityExtract = Me.Factory.CreateRibbonButton()
        Me.grpHelp = Me.Factory.CreateRibbonGroup()
        Me.btnTutorial = Me.Factory.CreateRibbonButton()
        Me.btnFeedback = Me.Factory.CreateRibbonButton()
        Me.btnUsageGuide = Me.Factory.CreateRibbonButton()
        Me.btnCheckUpdate = Me.Factory.CreateRibbonButton()
        Me.btnActivation = Me.Factory.CreateRibbonButton()
        Me.grpAiCostEstimate = Me.Factory.CreateRibbonGroup()
        Me.btnAiCostEstimate = Me.Factory.CreateRibbonButton()
        Me.grpAiSettings = Me.Factory.CreateRibbonGroup()
        Me.btnAiSettings = Me.Factory.CreateRibbonButton()
        Me.grpAiApps = Me.Factory.CreateRibbonGroup()
        Me.btnKnowledgeAi = Me.Factory.CreateRibbonButton()
        '
        'tabMain
        '
        Me.tabMain.Groups.Add(Me.grpUndo)
        Me.tabMain.Groups.Add(Me.grpToolbox)
        Me.tabMain.Groups.Add(Me.grpWorksheet)
        Me.tabMain.Groups.Add(Me.grpKnowledge)
        Me.tabMain.Groups.Add(Me.grpSelreren)
        Me.tabMain.Groups.Add(Me.grpQuantity)
        Me.tabMain.Groups.Add(Me.grpHelp)
        Me.tabMain.Groups.Add(Me.grpAiCostEstimate)
        Me.tabMain.Groups.Add(Me.grpAiSettings)
        Me.tabMain.Groups.Add(Me.grpAiApps)
        Me.tabMain.Label = "HK零星工具箱"
        Me.tabMain.Name = "tabMain"
        '
        'grpUndo
        '
        Me.grpUndo.Items.Add(Me.btnUndoPluginAction)
        Me.grpUndo.Label = "撤回"
        Me.grpUndo.Name = "grpUndo"
        Me.btnUndoPluginAction.Label = "撤回插件操作"
        Me.btnUndoPluginAction.Name = "btnUndoPluginAction"
        '
        'grpToolbox
        '
        Me.grpToolbox.Items.Add(Me.btnIncreaseRowHeight)
        Me.grpToolbox.Items.Add(Me.btnAutoColumnWidth)
        Me.grpToolbox.Items.Add(Me.btnNumberToChinese)
        Me.grpToolbox.Items.Add(Me.btnRound)
        Me.grpToolbox.Items.Add(Me.btnCodeAddZero)
        Me.grpToolbox.Items.Add(Me.btnBillSort)
        Me.grpToolbox.Items.Add(Me.btnAutoSequenceSort)
        Me.grpToolbox.Items.Add(Me.menuBatchTools)
        Me.grpToolbox.Items.Add(Me.btnUnifyFormat)
        Me.grpToolbox.Items.Add(Me.btnBillGroupByCode)
        Me.grpToolbox.Items.Add(Me.btnLockList)
        Me.grpToolbox.Items.Add(Me.btnUnitPriceConsistencyCheck)
        Me.grpToolbox.Items.Add(Me.btnRandomQuote)
        Me.grpToolbox.Items.Add(Me.btnTranslate)
        Me.grpToolbox.Label = "零星工具箱"
        Me.grpToolbox.Name = "grpToolbox"
        Me.btnIncreaseRowHeight.Label = "增加行高"
        Me.btnIncreaseRowHeight.Name = "btnIncreaseRowHeight"
        Me.btnAutoColumnWidth.Label = "自动列宽"
        Me.btnAutoColumnWidth.Name = "btnAutoColumnWidth"
        Me.btnNumberToChinese.Label = "小写转大写"
        Me.btnNumberToChinese.Name = "btnNumberToChinese"
        Me.btnRound.Label = "一键 Round"
        Me.btnRound.Name = "btnRound"
        Me.btnCodeAddZero.Label = "编码加 0"
        Me.btnCodeAddZero.Name = "btnCodeAddZero"
        Me.btnBillSort.Label = "清单排序"
        Me.btnBillSort.Name = "btnBillSort"
        Me.btnAutoSequenceSort.Label = "序号自动排序"
        Me.btnAutoSequenceSort.Name = "btnAutoSequenceSort"
        Me.menuBatchTools.Items.Add(Me.btnAlternateRowInsert)
        Me.menuBatchTools.Items.Add(Me.btnAlternateColumnInsert)
        Me.menuBatchTools.Items.Add(Me.btnBatchDeleteEmptyRows)
        Me.menuBatchTools.Items.Add(Me.btnBatchDeleteEmptyColumns)
        Me.menuBatchTools.Label = "批量处理"
        Me.menuBatchTools.Name = "menuBatchTools"
        Me.btnAlternateRowInsert.Label = "批量隔行插行"
        Me.btnAlternateRowInsert.Name = "btnAlternateRowInsert"
        Me.btnAlternateColumnInsert.Label = "批量隔列插列"
        Me.btnAlternateColumnInsert.Name = "btnAlternateColumnInsert"
        Me.btnBatchDeleteEmptyRows.Label = "批量删除空行"
        Me.btnBatchDeleteEmptyRows.Name = "btnBatchDeleteEmptyRows"
        Me.btnBatchDeleteEmptyColumns.Label = "批量删除空列"
        Me.btnBatchDeleteEmptyColumns.Name = "btnBatchDeleteEmptyColumns"
        Me.btnUnifyFormat.Label = "统一格式"
        Me.btnUnifyFormat.Name = "btnUnifyFormat"
        Me.btnBillGroupByCode.Label = "按编码创建分级"
        Me.btnBillGroupByCode.Name = "btnBillGroupByCode"
        Me.btnLockList.Label = "锁定清单"
        Me.btnLockList.Name = "btnLockList"
        Me.btnLockList.ShowImage = True
        Me.btnUnitPriceConsistencyCheck.Label = "同材异价"
        Me.btnUnitPriceConsistencyCheck.Name = "btnUnitPriceConsistencyCheck"
        Me.btnRandomQuote.Label = "随机数报价"
        Me.btnRandomQuote.Name = "btnRandomQuote"
        Me.btnTranslate.Label = "翻译"
        Me.btnTranslate.Name = "btnTranslate"
        '
        'grpWorksheet
        '
        Me.grpWorksheet.Items.Add(Me.btnBillDataClean)
        Me.grpWorksheet.Items.Add(Me.btnWorksheetMerge)
        Me.grpWorksheet.Items.Add(Me.btnBillPivot)
        Me.grpWorksheet.Items.Add(Me.btnOneClickQuantity)
        Me.grpWorksheet.Items.Add(Me.btnWorksheetCompare)
        Me.grpWorksheet.Items.Add(Me.btnFormulaNesting)
        Me.grpWorksheet.Items.Add(Me.btnWorksheetNavigation)
        Me.grpWorksheet.Items.Add(Me.btnWorksheetInteraction)
        Me.grpWorksheet.Items.Add(Me.btnStandardPrintSetup)
        Me.grpWorksheet.Items.Add(Me.btnInquiryDocumentOrganizer)
        Me.grpWorksheet.Label = "工作表工具"
        Me.grpWorksheet.Name = "grpWorksheet"
        Me.btnBillDataClean.Label = "清单数据清洗"
        Me.btnBillDataClean.Name = "btnBillDataClean"
        Me.btnWorksheetMerge.Label = "工作表合并"
        Me.btnWorksheetMerge.Name = "btnWorksheetMerge"
        Me.btnBillPivot.Label = "清单同类项合并"
        Me.btnBillPivot.Name = "btnBillPivot"
        Me.btnOneClickQuantity.Label = "一键提量"
        Me.btnOneClickQuantity.Name = "btnOneClickQuantity"
        Me.btnWorksheetCompare.Label = "工作表对比"
        Me.btnWorksheetCompare.Name = "btnWorksheetCompare"
        Me.btnFormulaNesting.Label = "公式嵌套"
        Me.btnFormulaNesting.Name = "btnFormulaNesting"
        Me.btnWorksheetNavigation.Label = "工作表导航"
        Me.btnWorksheetNavigation.Name = "btnWorksheetNavigation"
        Me.btnWorksheetInteraction.Label = "跨工作簿交互"
        Me.btnWorksheetInteraction.Name = "btnWorksheetInteraction"
        Me.btnStandardPrintSetup.Label = "标准打印/PDF准备"
        Me.btnStandardPrintSetup.Name = "btnStandardPrintSetup"
        Me.btnInquiryDocumentOrganizer.Label = "询价单整理"
        Me.btnInquiryDocumentOrganizer.Name = "btnInquiryDocumentOrganizer"
        '
        'grpKnowledge
        '
        Me.grpKnowledge.Items.Add(Me.btnCostLibrary)
        Me.grpKnowledge.Items.Add(Me.btnTemplateLibrary)
        Me.grpKnowledge.Label = "知识库"
        Me.grpKnowledge.Name = "grpKnowledge"
        Me.btnCostLibrary.Label = "成本库"
        Me.btnCostLibrary.Name = "btnCostLibrary"
        Me.btnTemplateLibrary.Label = "模板库"
        Me.btnTemplateLibrary.Name = "btnTemplateLibrary"
        '
        'grpSelreren
        '
        Me.grpSelreren.Items.Add(Me.btnCostTemplate)
        Me.grpSelreren.Items.Add(Me.btnProjectAudit)
        Me.grpSelreren.Items.Add(Me.btnParameterExtract)
        Me.grpSelreren.Items.Add(Me.btnWorksheetSplit)
        Me.grpSelreren.Items.Add(Me.btnPriceSync)
        Me.grpSelreren.Items.Add(Me.btnPipeFittingTable)
        Me.grpSelreren.Items.Add(Me.btnMaterialLossRate)
        Me.grpSelreren.Label = "SELREREN"
        Me.grpSelreren.Name = "grpSelreren"
        Me.btnCostTemplate.Label = "成本模板"
        Me.btnCostTemplate.Name = "btnCostTemplate"
        Me.btnProjectAudit.Label = "审核"
        Me.btnProjectAudit.Name = "btnProjectAudit"
        Me.btnParameterExtract.Label = "参数提取与价格回填"
        Me.btnParameterExtract.Name = "btnParameterExtract"
        Me.btnWorksheetSplit.Label = "工作表拆分"
        Me.btnWorksheetSplit.Name = "btnWorksheetSplit"
        Me.btnPriceSync.Label = "价格同步"
        Me.btnPriceSync.Name = "btnPriceSync"
        Me.btnPipeFittingTable.Label = "管件表"
        Me.btnPipeFittingTable.Name = "btnPipeFittingTable"
        Me.btnMaterialLossRate.Label = "主材损耗率表"
        Me.btnMaterialLossRate.Name = "btnMaterialLossRate"
        '
        'grpQuantity
        '
        Me.grpQuantity.Items.Add(Me.btnCadQuantityExtract)
        Me.grpQuantity.Label = "提量工具箱"
        Me.grpQuantity.Name = "grpQuantity"
        Me.btnCadQuantityExtract.Label = "CAD 提量"
        Me.btnCadQuantityExtract.Name = "btnCadQuantityExtract"
        '
        'grpHelp
        '
        Me.grpHelp.Items.Add(Me.btnTutorial)
        Me.grpHelp.Items.Add(Me.btnFeedback)
        Me.grpHelp.Items.Add(Me.btnUsageGuide)
        Me.grpHelp.Items.Add(Me.btnCheckUpdate)
        Me.grpHelp.Items.Add(Me.btnActivation)
        Me.grpHelp.Label = "帮助"
        Me.grpHelp.Name = "grpHelp"
        Me.btnTutorial.Label = "教程"
        Me.btnTutorial.Name = "btnTutorial"
        Me.btnFeedback.Label = "反馈"
        Me.btnFeedback.Name = "btnFeedback"
        Me.btnUsageGuide.Label = "使用文档"
        Me.btnUsageGuide.Name = "btnUsageGuide"
        Me.btnCheckUpdate.Label = "检查更新"
        Me.btnCheckUpdate.Name = "btnCheckUpdate"
        Me.btnActivation.Label = "激活授权"
        Me.btnActivation.Name = "btnActivation"
        '
        'grpAiCostEstimate
        '
        Me.grpAiCostEstimate.Items.Add(Me.btnAiCostEstimate)
        Me.grpAiCostEstimate.Label = "AI 价格测算"
        Me.grpAiCostEstimate.Name = "grpAiCostEstimate"
        Me.btnAiCostEstimate.Label = "AI 成本测算"
        Me.btnAiCostEstimate.Name = "btnAiCostEstimate"
        '
        'grpAiSettings
        '
        Me.grpAiSettings.Items.Add(Me.btnAiSettings)
        Me.grpAiSettings.Label = "AI设置"
        Me.grpAiSettings.Name = "grpAiSettings"
        Me.btnAiSettings.Label = "AI 设置"
        Me.btnAiSettings.Name = "btnAiSettings"
        '
        'grpAiApps
        '
        Me.grpAiApps.Items.Add(Me.btnKnowledgeAi)
        Me.grpAiApps.Label = "AI小程序"
        Me.grpAiApps.Name = "grpAiApps"
        Me.btnKnowledgeAi.Label = "知识库 AI"
        Me.btnKnowledgeAi.Name = "btnKnowledgeAi"
        '
        'HK零星工具箱
        '
        Me.Name = "HK零星工具箱"
        Me.RibbonType = "Microsoft.Excel.Workbook"
        Me.Tabs.Add(Me.tabMain)
    End Sub

    Friend WithEvents tabMain As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents grpUndo As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnUndoPluginAction As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpToolbox As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents menuBatchTools As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents btnAlternateRowInsert As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnAlternateColumnInsert As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnBatchDeleteEmptyRows As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnBatchDeleteEmptyColumns As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnIncreaseRowHeight As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnAutoColumnWidth As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnNumberToChinese As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnRound As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnCodeAddZero As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnBillSort As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnAutoSequenceSort As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnUnifyFormat As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnBillGroupByCode As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnLockList As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnUnitPriceConsistencyCheck As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnRandomQuote As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnTranslate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpWorksheet As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnBillDataClean As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnWorksheetMerge As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnBillPivot As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnOneClickQuantity As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnWorksheetCompare As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnFormulaNesting As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnWorksheetNavigation As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnWorksheetInteraction As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnStandardPrintSetup As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnInquiryDocumentOrganizer As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpKnowledge As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnCostLibrary As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnTemplateLibrary As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpSelreren As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnCostTemplate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnProjectAudit As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnParameterExtract As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnWorksheetSplit As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnPriceSync As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnPipeFittingTable As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnMaterialLossRate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpQuantity As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnCadQuantityExtract As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpHelp As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnTutorial As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnFeedback As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnUsageGuide As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnCheckUpdate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnActivation As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpAiCostEstimate As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnAiCostEstimate As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpAiSettings As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnAiSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents grpAiApps As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnKnowledgeAi As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class
