' Builds an empty settings window with the shared feature-dialog base style at a fixed 420x210
' size; both constructors end in InitializeUI.
Imports System.Windows.Forms
Imports System.Drawing

Public Class ParameterExtractSettingsDialog
    Inherits Form

    ''' <summary>
    ''' 参数提取设置对话框
    ''' </summary>
    Public Sub New()
        ' 初始化界面组件
        InitializeUI()
    End Sub
    
    ''' <summary>
    ''' 构造函数重载 - 接受当前品牌列和配方列的值
    ''' </summary>
    Public Sub New(_currentBrandCol As Integer, _currentFormulaCol As Integer)
        Me.New() ' 调用默认构造函数
    End Sub

    ''' <summary>
    ''' 初始化用户界面，并应用统一的对话框基础样式。
    ''' </summary>
    Private Sub InitializeUI()
        ' The base style is applied first, so the four assignments below take precedence over
        ' anything the helper set.
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "参数提取设置", New Size(420, 210), New Size(420, 210))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.TopMost = True
        Me.BackColor = Color.White
    End Sub

End Class
