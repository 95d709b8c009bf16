Imports System.Collections.Generic

Namespace 工作表工具.工作表拆分
''' <summary>
''' Settings for splitting by base and quantity columns; by default the unit-name row is 5, data
''' starts at row 6, and output goes to a single workbook.
''' </summary>
Public Class WorksheetSplitOptions
    Public Property BaseColumnIndices As New List(Of Integer)()
    Public Property QuantityColumnIndices As New List(Of Integer)()
    Public Property UnitNameRowIndex As Integer = 5
    Public Property DataStartRowIndex As Integer = 6
    Public Property OutputFolderPath As String = ""
    Public Property OutputMode As WorksheetSplitOutputMode = WorksheetSplitOutputMode.SingleWorkbook
    Public Property OpenOutputAfterDone As Boolean = True
End Class

''' <summary>
''' Summary returned after a split; the two skipped counts mirror the counters collected by the
''' ordinary grouping analysis.
''' </summary>
Public Class WorksheetSplitExecutionResult
    Public Property Success As Boolean
    Public Property WorksheetCount As Integer
    Public Property DataRowCount As Integer
    Public Property SkippedBlankGroupRowCount As Integer
    Public Property SkippedBlankDataRowCount As Integer
    Public Property OutputPath As String = ""
    Public Property Message As String = ""
End Class

''' <summary>
''' Column positions for the ordinary split: by default column 1 holds the group value and columns 2
''' through 7 hold the output values.
''' </summary>
Public Class OrdinaryWorksheetSplitOptions
    Public Property GroupColumnIndex As Integer = 1
    Public Property SequenceColumnIndex As Integer = 2
    Public Property ProjectCodeColumnIndex As Integer = 3
    Public Property ItemNameColumnIndex As Integer = 4
    Public Property FeatureColumnIndex As Integer = 5
    Public Property UnitColumnIndex As Integer = 6
    Public Property QuantityColumnIndex As Integer = 7
    Public Property DataStartRowIndex As Integer = 6
    Public Property OutputFolderPath As String = ""
    Public Property OpenOutputAfterDone As Boolean = True

    ''' <summary>
    ''' The order of this array fixes each slot's position in a candidate's OutputValues; its six
    ''' entries match the six slots kept for each grouped row.
    ''' </summary>
    Public Function GetOutputColumnIndices() As Integer()
        Return {
            SequenceColumnIndex,
            ProjectCodeColumnIndex,
            ItemNameColumnIndex,
            FeatureColumnIndex,
            UnitColumnIndex,
            QuantityColumnIndex
        }
    End Function
End Class

Public Class OrdinaryWorksheetSplitRowCandidate
    Public Property GroupValue As Object
    Public Property OutputValues As Object()
End Class

Public Class OrdinaryWorksheetSplitGroup
    Public Sub New(groupName As String)
        ' A Nothing name is stored as an empty string, so GroupName is never Nothing.
        _GroupName = If(groupName, "")
    End Sub

    Private ReadOnly _GroupName As String
    Public ReadOnly Property GroupName As String
        Get
            Return _GroupName
        End Get
    End Property

    Private ReadOnly _Rows As New List(Of Object())()
    ''' <summary>
    ''' Returns the live list, which Analyze appends copied rows to.
    ''' </summary>
    Public ReadOnly Property Rows As List(Of Object())
        Get
            Return _Rows
        End Get
    End Property
End Class

Public Class OrdinaryWorksheetSplitAnalysis
    Private ReadOnly _Groups As New List(Of OrdinaryWorksheetSplitGroup)()
    Public ReadOnly Property Groups As List(Of OrdinaryWorksheetSplitGroup)
        Get
            Return _Groups
        End Get
    End Property

    ''' <summary>
    ''' For one Analyze call, the three counters together equal the number of non-Nothing
    ''' candidates.
    ''' </summary>
    Public Property IncludedRowCount As Integer
    Public Property SkippedBlankGroupRowCount As Integer
    Public Property SkippedBlankDataRowCount As Integer
End Class
End Namespace
