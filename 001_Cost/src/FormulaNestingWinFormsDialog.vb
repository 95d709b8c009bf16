Imports Cost.零星工具箱.公式嵌套
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 公式嵌套对话框：模板与操作保存在 FormulaNestingFormState，模板经 FormulaNestingExpression 校验后
''' 才引发 OnConfirm；目标选区由模块在确认时重新读取。
''' </summary>
Public Class FormulaNestingWinFormsDialog

    ''' <summary>
    ''' Holds the confirmed template and operation, which the TemplateText and Operation properties
    ''' expose to OnConfirm handlers. The constructor fills the controls from its initial values.
    ''' </summary>
    Private ReadOnly _state As New FormulaNestingFormState()
    Private _excelApp As Excel.Application

    Public Event OnConfirm As EventHandler

    Public ReadOnly Property TemplateText As String
        Get
            Return _state.TemplateText
        End Get
    End Property

    Public ReadOnly Property Operation As FormulaNestingOperation
        Get
            Return _state.Operation
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        txtTemplate.Text = _state.TemplateText
        rdoAddNesting.Checked = (_state.Operation = FormulaNestingOperation.AddNesting)
        ' The two radio buttons always take opposite states, so exactly one operation is selected.
        rdoRemoveNesting.Checked = Not rdoAddNesting.Checked
        RefreshSelectionInfo()
    End Sub

    ''' <summary>
    ''' Each call subscribes another selection handler, which is removed when the form closes, so
    ''' call this once per dialog.
    ''' </summary>
    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshSelectionInfo()
    End Sub

    ''' <summary>
    ''' The selection is read on the event's thread, and only the result is passed to the UI thread
    ''' with BeginInvoke when that is needed.
    ''' </summary>
    Private Sub Excel_SheetSelectionChange(sh As Object, target As Excel.Range)
        Dim info = FormulaNestingUseCase.ReadSelection(target)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(Sub() ApplySelection(info)))
        Else
            ApplySelection(info)
        End If
    End Sub

    Private Sub RefreshSelectionInfo()
        ApplySelection(FormulaNestingUseCase.ReadSelection(_excelApp))
    End Sub

    Private Sub ApplySelection(info As FormulaNestingSelectionInfo)
        _state.HasTargetSelection = info.HasSelection
        ' Without a selection the label shows "(未选择)".
        _state.CurrentSelectionAddress = If(info.HasSelection, info.SelectionDisplayText, "(未选择)")
        lblRangeDisplay.Text = "当前选区: " & _state.CurrentSelectionAddress
    End Sub

    ''' <summary>
    ''' TryNormalizeTemplate checks the template, but its normalized text is used only for that
    ''' check. The returned options carry the user's trimmed text and the operation chosen by the
    ''' radio buttons.
    ''' </summary>
    Private Function ValidateForm() As FormulaNestingValidationResult
        Dim normalizedTemplate As String = ""
        Dim errorMessage As String = ""
        If Not FormulaNestingExpression.TryNormalizeTemplate(txtTemplate.Text, normalizedTemplate, errorMessage) Then
            Return FormulaNestingValidationResult.Fail(errorMessage, "公式嵌套")
        End If

        Return FormulaNestingValidationResult.Success(New FormulaNestingOptions With {
            .TemplateText = txtTemplate.Text.Trim(),
            .Operation = If(rdoRemoveNesting.Checked, FormulaNestingOperation.RemoveNesting, FormulaNestingOperation.AddNesting)
        })
    End Function

    ''' <summary>
    ''' On failure a warning is shown, focus returns to the template box, and the state is left
    ''' unchanged. On success the state is updated before OnConfirm is raised, so handlers read the
    ''' new values. The dialog stays open, and the selection label is read again afterwards.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        Dim validationResult = ValidateForm()
        If Not validationResult.IsValid Then
            MessageBox.Show(Me, validationResult.ErrorMessage, validationResult.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtTemplate.Focus()
            Return
        End If

        _state.TemplateText = validationResult.Options.TemplateText
        _state.Operation = validationResult.Options.Operation
        RaiseEvent OnConfirm(Me, EventArgs.Empty)
        RefreshSelectionInfo()
    End Sub
End Class
