Namespace 知识库.成本库

''' <summary>成本库的一个层级节点（由 * 的个数决定层级），下挂子节点和条目。</summary>
Public Class CostNode
    ''' <summary>
    ''' Tree model of the cost library. CostLibraryData holds the merged headers and one FileNode
    ''' tree per imported file. Each CostNode nests child nodes and carries CostItem rows, and each
    ''' row maps header names to text.
    ''' </summary>
    Public Property Name As String = ""
    Public Property Level As Integer
    Public Property FileName As String = ""
    Public Property Children As List(Of CostNode) = New List(Of CostNode)()
    Public Property Items As List(Of CostItem) = New List(Of CostItem)()
End Class

''' <summary>成本库的一条数据：表头字段名 → 值（保持插入顺序）。</summary>
Public Class CostItem
    ''' <summary>
    ''' Uses the default string comparer, so keys are case-sensitive.
    ''' </summary>
    Public Property Data As Dictionary(Of String, String) = New Dictionary(Of String, String)()

    ''' <summary>取字段值，字段不存在时返回 ""。</summary>
    Default Public Property Item(key As String) As String
        Get
            Dim value As String = Nothing
            ' A missing key, a null key and a stored Nothing all read as "".
            If key IsNot Nothing AndAlso Data.TryGetValue(key, value) Then Return If(value, "")
            Return ""
        End Get
        Set(value As String)
            ' A null key is ignored instead of throwing; an existing key has its value replaced.
            If key Is Nothing Then Return
            Data(key) = value
        End Set
    End Property
End Class

''' <summary>一个导入文件的表头与根节点。</summary>
Public Class FileNode
    Public Property FileName As String = ""
    Public Property Headers As List(Of String) = New List(Of String)()
    Public Property RootNodes As List(Of CostNode) = New List(Of CostNode)()
End Class

''' <summary>整个成本库：合并表头、根节点（按文件分组）与文件列表。</summary>
Public Class CostLibraryData
    Public Property Headers As List(Of String) = New List(Of String)()
    Public Property RootNodes As List(Of CostNode) = New List(Of CostNode)()
    Public Property FileNodes As List(Of FileNode) = New List(Of FileNode)()
End Class

''' <summary>双击写回方式。</summary>
Public Enum WritebackMode
    None
    MultiColumn
    Quota
End Enum


End Namespace
