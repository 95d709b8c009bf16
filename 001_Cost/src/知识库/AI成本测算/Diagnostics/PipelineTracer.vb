Imports System
Imports System.Threading

Namespace 知识库.AI成本测算.Diagnostics
    ''' <summary>
    ''' 主线流程追踪事件：
    ''' 记录 AI 审计流水线中每个关键节点的输入/输出，便于按时间线回看单行审计的全过程。
    ''' </summary>
    Public Class PipelineTraceEvent
        ''' <summary>事件发生的 UTC 时间戳。</summary>
        Public Property TimestampUtc As DateTime = DateTime.UtcNow

        ''' <summary>目标表的行索引。尚无目标表行的场景填 0。</summary>
        Public Property RowIndex As Integer

        ''' <summary>流程阶段，如 "Tool"。</summary>
        Public Property Stage As String = ""

        ''' <summary>用户可读的一行摘要。</summary>
        Public Property Summary As String = ""

        ''' <summary>详细内容/明细。多行。</summary>
        Public Property Detail As String = ""
    End Class

    ''' <summary>
    ''' AI 主线流程追踪器（横切总线）。
    ''' 未调用 <see cref="SetSink"/> 时，<see cref="Log"/> 不做任何事。
    ''' <para>
    ''' sink 抛异常时会被吞掉，保证 UI 故障不影响数据处理路径。
    ''' </para>
    ''' </summary>
    Public NotInheritable Class PipelineTracer
        Private Shared _sink As Action(Of PipelineTraceEvent)

        ' 每条主线（每行审计）都在独立线程中串行跑，ThreadStatic 隔离即可实现
        ' "当前行"的上下文传递，避免把 rowIndex 穿透所有方法签名。
        <ThreadStatic> Private Shared _currentRow As Integer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' 注册/移除 sink，置 Nothing 回到静默状态。重复注册会覆盖。
        ''' </summary>
        Public Shared Sub SetSink(sink As Action(Of PipelineTraceEvent))
            ' The swap is atomic. Log copies the field into a local once, so a sink replaced
            ' mid-call is either used whole or not at all.
            Interlocked.Exchange(_sink, sink)
        End Sub

        ''' <summary>当前是否已有 sink 在监听——供热路径做前置短路，避免摘要拼接开销。</summary>
        Public Shared ReadOnly Property IsEnabled As Boolean
            Get
                Return _sink IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' 当前线程正在处理的行索引。用作调用栈不通到行索引的下层代码（如计算工具）的自动上下文。
        ''' </summary>
        Public Shared Property CurrentRowIndex As Integer
            Get
                ' The field is ThreadStatic, so each thread starts at 0 and never sees a value set
                ' on another thread. Work moved to another thread logs row 0 unless it sets this
                ' again.
                Return _currentRow
            End Get
            Set(value As Integer)
                _currentRow = value
            End Set
        End Property

        ''' <summary>
        ''' 记录一个节点事件。主线代码在所有关键节点调用这一个入口。
        ''' </summary>
        Public Shared Sub Log(rowIndex As Integer, stage As String, summary As String, Optional detail As String = "")
            ' Taking one local copy makes the null check and the call use the same delegate even
            ' if SetSink runs at the same time.
            Dim sink = _sink
            If sink Is Nothing Then Return
            Try
                ' Null arguments are turned into empty strings, so the sink never gets Nothing in
                ' Stage, Summary or Detail.
                sink(New PipelineTraceEvent With {
                    .RowIndex = rowIndex,
                    .Stage = If(stage, ""),
                    .Summary = If(summary, ""),
                    .Detail = If(detail, "")
                })
            Catch
                ' UI sink 的异常绝不能影响主线流程
            End Try
        End Sub

        ''' <summary>
        ''' 下层代码的便捷重载：用 <see cref="CurrentRowIndex"/> 作为行索引。
        ''' </summary>
        Public Shared Sub LogCurrent(stage As String, summary As String, Optional detail As String = "")
            ' This uses the calling thread's row, so a thread that never set CurrentRowIndex logs
            ' row 0.
            Log(_currentRow, stage, summary, detail)
        End Sub
    End Class
End Namespace
