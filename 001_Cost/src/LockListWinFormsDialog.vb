' Shows the active worksheet's columns as check boxes so a caller can choose columns to lock or
' unlock. The caller passes the already-locked set through SetCurrentLockedColumns and the Excel
' application through SetExcelApp. Each RefreshColumns call rebuilds the boxes from the sheet's
' used column extent and pre-checks those in the set. The Lock and Unlock buttons only raise
' OnLock and OnUnlock, and handlers then read GetSelectedColumns. Call SetCurrentLockedColumns
' before SetExcelApp, because check state is read only while the boxes are built.
Imports Excel = Microsoft.Office.Interop.Excel
Public Class LockListWinFormsDialog
    Inherits System.Windows.Forms.Form
    Private _excelApp As Excel.Application
    Private _sheetLabel As System.Windows.Forms.Label
    Private _columnsPanel As System.Windows.Forms.FlowLayoutPanel
    ''' <summary>
    ''' Holds the boxes from the last rebuild in column order, so GetSelectedColumns can read them
    ''' and the next rebuild can dispose them.
    ''' </summary>
    Private _columnChecks As New List(Of System.Windows.Forms.CheckBox)()
    ''' <summary>
    ''' Holds 1-based column numbers; when it is Nothing, every box starts unchecked.
    ''' </summary>
    Private _currentLockedColumns As HashSet(Of Integer)
    Public Event OnLock As EventHandler
    Public Event OnUnlock As EventHandler
    Public Sub New()
        Me.InitializeUI()
    End Sub
    ''' <summary>
    ''' Only keeps the reference, so boxes already on screen keep their state until the next
    ''' RefreshColumns.
    ''' </summary>
    Public Sub SetCurrentLockedColumns(ByVal cols As HashSet(Of Integer))
        _currentLockedColumns = cols
    End Sub
    ''' <summary>
    ''' Needs InitializeUI to have created the panel first, which the constructor does.
    ''' </summary>
    Public Sub RefreshColumns()
        If _columnsPanel Is Nothing Then Return
        _columnsPanel.Controls.Clear()
        ' Controls.Clear only detaches the old boxes, so this loop releases their handles.
        For Each oldChk As System.Windows.Forms.CheckBox In _columnChecks
            oldChk.Dispose()
        Next
        _columnChecks.Clear()

        ' If _excelApp is Nothing, reading ActiveSheet throws and the catch leaves ws as Nothing,
        ' so the label shows the placeholder and one box is built.
        Dim ws As Excel.Worksheet = Nothing
        Try
            ws = TryCast(_excelApp.ActiveSheet, Excel.Worksheet)
        Catch
            ws = Nothing
        End Try

        If _sheetLabel IsNot Nothing Then
            _sheetLabel.Text = "当前工作表: " & If(ws Is Nothing, "(无)", ws.Name)
        End If

        ' Starts at 1 so at least one box appears even for an empty or unreadable sheet.
        Dim columnCount As Integer = 1
        If ws IsNot Nothing Then
            Try
                ' Searching backwards by columns from A1 wraps around to the right-most non-empty
                ' cell, counting formulas as well as values. Data reaching column H gives 8, and
                ' column 80 is capped to 50.
                Dim lastCell As Excel.Range = ws.Cells.Find("*",
                    After:=ws.Cells(1, 1), LookIn:=Excel.XlFindLookIn.xlFormulas,
                    LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByColumns,
                    SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                If lastCell IsNot Nothing Then
                    columnCount = Math.Max(1, Math.Min(50, lastCell.Column))
                End If
            Catch
                columnCount = 1
            End Try
        End If

        For i As Integer = 1 To columnCount
            ' Column 28 becomes "AB" here.
            Dim header As String = GetColumnLetter(i) & "列"

            Dim chk As New System.Windows.Forms.CheckBox()
            chk.Text = header
            ' Stores the 1-based column number, which GetSelectedColumns reads back with CInt.
            chk.Tag = i
            chk.Width = 170
            chk.Height = 24
            chk.Margin = New System.Windows.Forms.Padding(4)
            chk.Checked = (_currentLockedColumns IsNot Nothing AndAlso _currentLockedColumns.Contains(i))
            chk.ForeColor = System.Drawing.Color.FromArgb(48, 48, 48)

            Dim capturedChk As System.Windows.Forms.CheckBox = chk
            _columnChecks.Add(capturedChk)
            _columnsPanel.Controls.Add(capturedChk)
        Next
    End Sub
    ''' <summary>
    ''' Returns numbers in column order, or an empty list when nothing is checked or no refresh has
    ''' run.
    ''' </summary>
    Public Function GetSelectedColumns() As List(Of Integer)
        Dim result As New List(Of Integer)()
        For Each chk As System.Windows.Forms.CheckBox In _columnChecks
            If chk.Checked Then result.Add(CInt(chk.Tag))
        Next
        Return result
    End Function
    ''' <summary>
    ''' Keeps the Excel reference, follows its SheetActivate until the dialog closes, and refreshes now.
    ''' </summary>
    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        If app IsNot Nothing Then
            AddHandler app.SheetActivate, AddressOf ExcelSheetActivate
            AddHandler Me.FormClosed, Sub() RemoveHandler app.SheetActivate, AddressOf ExcelSheetActivate
        End If
        RefreshColumns()
    End Sub

    ''' <summary>
    ''' Rebuilds on the UI thread. From another thread, BeginInvoke queues the call without waiting,
    ''' and a failure such as a missing window handle is ignored.
    ''' </summary>
    Private Sub ExcelSheetActivate(ByVal sh As Object)
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf RefreshColumns))
            Catch
            End Try
        Else
            RefreshColumns()
        End If
    End Sub
    ''' <summary>
    ''' Lays out three rows: a fixed 40-pixel sheet label, a stretching column area and a fixed
    ''' 40-pixel button row.
    ''' </summary>
    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "锁定清单", New System.Drawing.Size(420, 430), New System.Drawing.Size(380, 320), Nothing, True, True)
        Me.MaximizeBox = True
        Me.MinimizeBox = False

        Dim rootLayout As New System.Windows.Forms.TableLayoutPanel()
        rootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        rootLayout.ColumnCount = 1
        rootLayout.RowCount = 3
        rootLayout.Padding = New System.Windows.Forms.Padding(16)
        rootLayout.BackColor = System.Drawing.Color.White
        rootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40))
        rootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100))
        rootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40))
        Me.Controls.Add(rootLayout)

        Dim sheetPanel As New System.Windows.Forms.Panel()
        sheetPanel.Dock = System.Windows.Forms.DockStyle.Fill
        sheetPanel.BackColor = System.Drawing.Color.FromArgb(248, 250, 248)
        WinFormsDialogHelper.AddFeatureBorder(sheetPanel, System.Drawing.Color.FromArgb(33, 115, 70))

        _sheetLabel = New System.Windows.Forms.Label()
        _sheetLabel.Dock = System.Windows.Forms.DockStyle.Fill
        _sheetLabel.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        _sheetLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        _sheetLabel.AutoEllipsis = True
        _sheetLabel.ForeColor = System.Drawing.Color.FromArgb(33, 115, 70)
        _sheetLabel.Font = New System.Drawing.Font(Me.Font, FontStyle.Bold)
        _sheetLabel.BackColor = System.Drawing.Color.Transparent
        sheetPanel.Controls.Add(_sheetLabel)

        rootLayout.Controls.Add(sheetPanel, 0, 0)

        _columnsPanel = New System.Windows.Forms.FlowLayoutPanel()
        _columnsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        _columnsPanel.AutoScroll = True
        _columnsPanel.FlowDirection = System.Windows.Forms.FlowDirection.LeftToRight
        _columnsPanel.WrapContents = True
        _columnsPanel.BackColor = System.Drawing.Color.White
        _columnsPanel.Padding = New System.Windows.Forms.Padding(0, 8, 0, 4)
        rootLayout.Controls.Add(_columnsPanel, 0, 1)

        Dim buttonRow As New System.Windows.Forms.FlowLayoutPanel()
        buttonRow.Dock = System.Windows.Forms.DockStyle.Fill
        ' Because the row flows right to left, Lock is added first and ends up right-most, with
        ' Unlock to its left.
        buttonRow.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        buttonRow.WrapContents = False
        buttonRow.BackColor = System.Drawing.Color.White
        buttonRow.Padding = New System.Windows.Forms.Padding(0)

        Dim btnLock As System.Windows.Forms.Button = WinFormsDialogHelper.CreateFeatureButton("锁定", True)
        btnLock.Size = New System.Drawing.Size(82, 30)
        btnLock.Margin = New System.Windows.Forms.Padding(8, 4, 0, 0)
        AddHandler btnLock.Click, Sub() RaiseEvent OnLock(Me, EventArgs.Empty)

        Dim btnUnlock As System.Windows.Forms.Button = WinFormsDialogHelper.CreateFeatureButton("解锁", False)
        btnUnlock.Size = New System.Drawing.Size(82, 30)
        btnUnlock.Margin = New System.Windows.Forms.Padding(8, 4, 0, 0)
        AddHandler btnUnlock.Click, Sub() RaiseEvent OnUnlock(Me, EventArgs.Empty)

        buttonRow.Controls.Add(btnLock)
        buttonRow.Controls.Add(btnUnlock)
        rootLayout.Controls.Add(buttonRow, 0, 2)

        ' Makes Enter act like clicking Lock.
        Me.AcceptButton = btnLock
    End Sub


    ''' <summary>
    ''' Returns the trimmed row-1 value of the column, or an empty string when the sheet is Nothing,
    ''' the cell is empty or the read throws.
    ''' </summary>
    Private Shared Function GetHeaderText(ByVal ws As Excel.Worksheet, ByVal columnIndex As Integer) As String
        Try
            If ws Is Nothing Then Return ""
            Dim val = ws.Cells(1, columnIndex).Value2
            If val Is Nothing Then Return ""
            Return val.ToString().Trim()
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Converts with bijective base 26, where 1 is "A" and 26 is "Z". For 28 it subtracts 1 to get
    ''' 27, takes 27 Mod 26 = 1 to give "B", and leaves 27 \ 26 = 1. That 1 then becomes 0, which
    ''' gives "A", so the result is "AB".
    ''' </summary>
    Private Shared Function GetColumnLetter(ByVal columnIndex As Integer) As String
        Dim s As String = ""
        Do While columnIndex > 0
            columnIndex -= 1
            s = ChrW(AscW("A"c) + (columnIndex Mod 26)) & s
            columnIndex \= 26
        Loop
        Return s
    End Function
End Class
