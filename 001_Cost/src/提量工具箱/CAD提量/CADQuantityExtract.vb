' Declares two user32 window functions for native calls, plus two plain data holders. TraceRecord
' holds one extracted value with its cell address, drawing path, handle and time. ExtractResult
' holds the values, texts, table rows, merge regions and handles gathered by one extraction, and
' works out its Total from Values.
Imports System.Runtime.InteropServices

Namespace 提量工具箱.CAD提量

Friend NotInheritable Class CadQuantityExtractNativeMethods
    ''' <summary>
    ''' The private constructor stops anyone creating an instance; only the shared declarations are
    ''' used.
    ''' </summary>
    Private Sub New()
    End Sub

    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Public Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Either argument may be Nothing to match any class or title. It returns IntPtr.Zero when no
    ''' window matches, and SetLastError lets Marshal.GetLastWin32Error report why.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function
End Class

Public Class TraceRecord
    Public Property CellAddress As String
    Public Property Label As String
    Public Property Handle As String
    Public Property DwgPath As String
    Public Property ExtractType As String
    Public Property Value As Double
    Public Property ExtractTime As String
End Class

Public Class ExtractResult
    Public Values As List(Of Double)
    ''' <summary>
    ''' Recomputed on every read by summing Values. It returns 0 when Values is Nothing or empty,
    ''' and {1.5, 2.5} gives 4.
    ''' </summary>
    Public ReadOnly Property Total As Double
        Get
            If Values Is Nothing Then
                Return 0
            End If
            Dim t As Double = 0
            For Each v As Double In Values
                t += v
            Next
            Return t
        End Get
    End Property
    Public EntityCount As Integer
    Public Details As String = ""
    Public TextValues As List(Of String)
    Public TableRows As List(Of List(Of String))
    Public MergeRegions As List(Of Tuple(Of Integer, Integer, Integer, Integer))
    Public TableColCount As Integer = 0
    Public EntityHandles As List(Of String)
    Public DwgFilePath As String = ""
End Class

End Namespace
