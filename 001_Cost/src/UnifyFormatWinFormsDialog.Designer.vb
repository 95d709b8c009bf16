Partial Class UnifyFormatWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private rdoSymbolNone As System.Windows.Forms.RadioButton
    Private rdoSymbolToEnglish As System.Windows.Forms.RadioButton
    Private rdoSymbolToChinese As System.Windows.Forms.RadioButton
    Private chkTrimSpaces As System.Windows.Forms.CheckBox
    Private chkRemoveAllSpaces As System.Windows.Forms.CheckBox
    Private chkCleanLineBreaks As System.Windows.Forms.CheckBox
    Private chkUnifyDigits As System.Windows.Forms.CheckBox
    Private chkKeepDecimalPlaces As System.Windows.Forms.CheckBox
    Private txtDecimalPlaces As System.Windows.Forms.TextBox
    Private chkUnifyFont As System.Windows.Forms.CheckBox
    Private cmbFontName As System.Windows.Forms.ComboBox
    Private chkUnifyFontSize As System.Windows.Forms.CheckBox
    Private txtFontSize As System.Windows.Forms.TextBox
    Private chkSmartAlignment As System.Windows.Forms.CheckBox
    Private txtHeaderRowCount As System.Windows.Forms.TextBox
    Private btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "统一格式", New Size(460, 380), New Size(420, 370), Nothing, True, True)
        Me.MinimizeBox = True

        Dim symbolPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 428, 66, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(symbolPanel, "标点符号")
        rdoSymbolNone = AddRadio(symbolPanel, "不处理", 16)
        rdoSymbolToEnglish = AddRadio(symbolPanel, "转为英文", 146)
        rdoSymbolToChinese = AddRadio(symbolPanel, "转为中文", 276)
        Me.Controls.Add(symbolPanel)

        Dim textPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 86, 428, 216, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(textPanel, "文本与格式")
        chkTrimSpaces = AddCheck(textPanel, "去除首尾空格", 16, 36)
        chkRemoveAllSpaces = AddCheck(textPanel, "去除全部空格", 216, 36)
        chkCleanLineBreaks = AddCheck(textPanel, "清除换行", 16, 66)
        chkUnifyDigits = AddCheck(textPanel, "全角数字转半角", 216, 66)
        chkKeepDecimalPlaces = AddCheck(textPanel, "保留小数位数", 16, 96)
        txtDecimalPlaces = AddText(textPanel, 216, 96)
        chkUnifyFont = AddCheck(textPanel, "统一字体", 16, 126)
        cmbFontName = New ComboBox With {.Location = New Point(216, 126), .Size = New Size(140, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(cmbFontName)
        textPanel.Controls.Add(cmbFontName)
        chkUnifyFontSize = AddCheck(textPanel, "统一字号", 16, 156)
        txtFontSize = AddText(textPanel, 216, 156)
        chkSmartAlignment = AddCheck(textPanel, "智能对齐（表头行数）", 16, 186)
        txtHeaderRowCount = AddText(textPanel, 216, 186)
        Me.Controls.Add(textPanel)

        lblRangeDisplay = New Label With {.Location = New Point(16, 308), .Size = New Size(428, 24), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        Me.Controls.Add(lblRangeDisplay)

        btnOK = WinFormsDialogHelper.CreateFeatureButton("开始统一", True)
        btnOK.Location = New Point(360, 342)
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
    End Sub

    Private Shared Function AddRadio(parent As Control, text As String, left As Integer) As RadioButton
        Dim radio = WinFormsDialogHelper.CreateRadioButton(text, left, 36, False)
        radio.Size = New Size(120, 22)
        parent.Controls.Add(radio)
        Return radio
    End Function

    Private Shared Function AddCheck(parent As Control, text As String, left As Integer, top As Integer) As CheckBox
        Dim check = WinFormsDialogHelper.CreateCheckBox(text, left, top, False)
        check.Size = New Size(190, 22)
        parent.Controls.Add(check)
        Return check
    End Function

    Private Shared Function AddText(parent As Control, left As Integer, top As Integer) As TextBox
        Dim textBox As New TextBox With {.Location = New Point(left, top), .Size = New Size(80, 24)}
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(textBox)
        parent.Controls.Add(textBox)
        Return textBox
    End Function
End Class
