' A static entry point for cost template generation. Each method passes its arguments unchanged to
' the matching CostTemplateUseCase method and returns that result, so this class holds no state of
' its own.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Namespace SELREREN.成本模板
Public Class CostTemplateModule

    ''' <summary>
    ''' 执行成本模板生成功能
    ''' </summary>
    Public Shared Sub Execute()
        CostTemplateUseCase.Execute()
    End Sub

    ''' <summary>
    ''' 生成成本模板
    ''' </summary>
    Public Shared Sub GenerateTemplate(ByVal ws As Worksheet, ByVal progressForm As CostTemplateProgressDialog)
        CostTemplateUseCase.GenerateTemplate(ws, progressForm)
    End Sub

    ''' <summary>
    ''' 生成成本模板（指定专业）
    ''' </summary>
    Public Shared Sub GenerateTemplate(ByVal ws As Worksheet, ByVal progressForm As CostTemplateProgressDialog, ByVal professionalName As String)
        CostTemplateUseCase.GenerateTemplate(ws, progressForm, professionalName)
    End Sub

    ''' <summary>
    ''' 构建唯一的工作表名称
    ''' </summary>
    Public Shared Function BuildUniqueSheetName(ByVal app As Excel.Application, ByVal baseName As String) As String
        Return CostTemplateUseCase.BuildUniqueSheetName(app, baseName)
    End Function

    ''' <summary>
    ''' 检查工作表名称是否存在
    ''' </summary>
    Public Shared Function SheetNameExists(ByVal app As Excel.Application, ByVal name As String) As Boolean
        Return CostTemplateUseCase.SheetNameExists(app, name)
    End Function
End Class
End Namespace
