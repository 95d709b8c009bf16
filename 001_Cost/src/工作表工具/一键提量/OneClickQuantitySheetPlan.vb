' Holds the context gathered for one worksheet during one-click quantity extraction: the sheet and
' its name, the source range, the header row, column and row bounds, the header texts and a column
' index.
Imports Microsoft.Office.Interop.Excel
Imports Cost.数据库
Imports Cost.业务表
Imports System.Windows.Forms

Namespace 工作表工具.一键提量
''' <summary>
''' 一键提量时收集的一张工作表的处理上下文。
''' </summary>
Friend Class OneClickQuantitySheetPlan
    Public Property Worksheet As Microsoft.Office.Interop.Excel.Worksheet
    Public Property WorksheetName As String = ""
    Public Property SourceRange As Microsoft.Office.Interop.Excel.Range
    Public Property HeaderRow As Integer
    Public Property FirstColumn As Integer
    Public Property LastRow As Integer
    Public Property LastColumn As Integer
    ''' <summary>
    ''' Starts as an empty list, so callers can add header texts without creating the list first.
    ''' </summary>
    Public Property Headers As New List(Of String)
    Public Property CalculationProjectColumnIndex As Integer
End Class
End Namespace
