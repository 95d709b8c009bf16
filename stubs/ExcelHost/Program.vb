' Stand-in for Excel the program: `ExcelHost.exe [book.xlsx ...]` opens the books through the Excel
' stand-in, loads the add-in (Cost.dll beside the exe) and shows one window (HostForm).
Option Strict On

Imports Excel = Microsoft.Office.Interop.Excel

Public Module Program
    <STAThread>
    Public Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim app As New Excel.Application()
        For Each bookPath In args
            app.Workbooks.Open(Path.GetFullPath(bookPath))
        Next
        If app.Workbooks.Count = 0 Then app.Workbooks.Add()

        Dim addInPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Cost.dll")
        Using form As New HostForm(app, LoadedAddIn.Load(addInPath, app))
            Application.Run(form)
        End Using
    End Sub
End Module
