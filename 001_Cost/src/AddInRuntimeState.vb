''' <summary>
''' 插件运行期状态：整个加载期内只有一份，由 Current 取得。
''' </summary>
Friend NotInheritable Class AddInRuntimeState
    ''' <summary>
    ''' Built during type initialization, so Current never returns Nothing.
    ''' </summary>
    Private Shared ReadOnly _current As New AddInRuntimeState()

    ''' <summary>
    ''' Private, so no other class can create a second instance.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Current As AddInRuntimeState
        Get
            Return _current
        End Get
    End Property
End Class
