' Hosts a compare-result panel inside a task pane and supplies the orderings used to rank
' candidate row pairings. The constructor builds the designer layout. LoadResult then passes the
' Excel application and afterwards the result data to the inner _panel, and turns any exception
' into a top-most error box instead of letting it propagate. Both comparers sort (old, new,
' similarity) tuples by descending similarity, then by smaller distance, then by old position and
' then new position. RowMatchComparer resolves positions to row numbers through its OldRows and
' NewRows lists, while CompareModifiedRowCandidates compares the positions directly.
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表对比
    ''' <summary>
    ''' 对比结果WinForms显示面板（用于自定义TaskPane）
    ''' </summary>
    Partial Public Class CompareTaskPaneControl

        ''' <summary>构造函数：在 VSTO TaskPane 中直接实例化时调用</summary>
        Public Sub New()
            MyBase.New()
            ' InitializeComponent 在 Designer 文件中定义
            Me.InitializeComponent()
            ' Runs after InitializeComponent so the helper receives the control with its
            ' designer-created children already in place.
            Cost.WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        End Sub

        ''' <summary>
        ''' 加载对比结果（TaskPane 用）
        ''' </summary>
        Public Sub LoadResult(excelApp As Microsoft.Office.Interop.Excel.Application, data As CompareResultData)
            Try
                ' When _panel is Nothing the call does nothing and shows no message.
                If _panel IsNot Nothing Then
                    _panel.SetExcelApp(excelApp)
                    _panel.LoadData(data)
                End If
            Catch ex As System.Exception
                WinFormsDialogHelper.ShowTopMostMessage("加载对比结果失败：" & ex.Message, "错误", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End Try
        End Sub
    End Class

    Partial Public Class WorksheetCompareModule

        ''' <summary>
        ''' 候选行配对的排序比较器
        ''' </summary>
        Friend NotInheritable Class RowMatchComparer
            ''' <summary>
            ''' Both lists must be assigned before sorting: Item1 of a candidate indexes OldRows and
            ''' Item2 indexes NewRows.
            ''' </summary>
            Public OldRows As System.Collections.Generic.List(Of AlignedRow)
            Public NewRows As System.Collections.Generic.List(Of AlignedRow)

            Friend Function CompareCandidates(a As System.Tuple(Of Integer, Integer, Double), b As System.Tuple(Of Integer, Integer, Double)) As Integer
                ' 相似度高的优先
                Dim result As Integer = b.Item3.CompareTo(a.Item3)
                If result <> 0 Then Return result

                ' 行号距离近的优先
                Dim distanceA As Integer = Math.Abs(OldRows(a.Item1).OldRowIndex - NewRows(a.Item2).NewRowIndex)
                Dim distanceB As Integer = Math.Abs(OldRows(b.Item1).OldRowIndex - NewRows(b.Item2).NewRowIndex)
                result = distanceA.CompareTo(distanceB)
                If result <> 0 Then Return result

                ' 再按旧表行号、新表行号排序
                result = OldRows(a.Item1).OldRowIndex.CompareTo(OldRows(b.Item1).OldRowIndex)
                If result <> 0 Then Return result

                Return NewRows(a.Item2).NewRowIndex.CompareTo(NewRows(b.Item2).NewRowIndex)
            End Function
        End Class

        ''' <summary>
        ''' 候选对 (旧位置, 新位置, 相似度) 的排序：相似度高的优先，再按位置距离、旧位置、新位置。
        ''' 位置是按行号升序的未匹配行列表下标，与行号同序。
        ''' </summary>
        Private Shared Function CompareModifiedRowCandidates(a As System.Tuple(Of Integer, Integer, Double), b As System.Tuple(Of Integer, Integer, Double)) As Integer
            Dim result As Integer = b.Item3.CompareTo(a.Item3)
            If result <> 0 Then Return result
            ' Example: (3, 5, 0.8) and (4, 4, 0.8) tie on similarity, but their distances are 2
            ' and 0, so (4, 4) comes first.
            result = Math.Abs(a.Item1 - a.Item2).CompareTo(Math.Abs(b.Item1 - b.Item2))
            If result <> 0 Then Return result
            result = a.Item1.CompareTo(b.Item1)
            If result <> 0 Then Return result
            Return a.Item2.CompareTo(b.Item2)
        End Function
    End Class
End Namespace
