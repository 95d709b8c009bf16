Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost

Namespace ShellStart
    ''' <summary>
    ''' The add-in started the way stubs/ExcelHost starts it (ThisAddIn, ribbon, Startup), and its
    ''' ribbon commands: each button reaches its entry, feature commands stop at the licence gate.
    ''' </summary>
    Public Class StartTests
        Implements IDisposable

        ''' <summary>
        ''' Buttons with these labels must not require activation, and every other button must.
        ''' </summary>
        Private Shared ReadOnly UngatedCommands As String() = {"撤回插件操作", "教程", "反馈", "使用文档", "检查更新", "激活授权"}

        ' The shared host loads first (the new folder is in its data folder); its add-in is put back on Dispose.
        Private ReadOnly _dataFolder As String = TestHost.NewFolder("shell-start")
        ''' <summary>
        ''' These fields capture the shared host's globals before Load replaces them, so Dispose can
        ''' put them back.
        ''' </summary>
        Private ReadOnly _previousAddIn As ThisAddIn = Globals.ThisAddIn
        Private ReadOnly _previousFactory As Microsoft.Office.Tools.Excel.ApplicationFactory = Globals.Factory
        Private ReadOnly _previousDataFolder As String = AppDataSqliteDatabase.DataFolderPathOverride
        Private ReadOnly _app As Excel.Application
        Private ReadOnly _loaded As Global.ExcelHost.LoadedAddIn

        Public Sub New()
            ' Licence and telemetry files in a private folder; the portal is a closed port on this machine.
            AppDataSqliteDatabase.DataFolderPathOverride = _dataFolder
            ' The portal URL names a port on which nothing listens, so licence calls fail to
            ' connect. Usage tracking is switched off by its own config.
            File.WriteAllLines(Path.Combine(_dataFolder, "LicenseActivation.config"), {"PortalBaseUrl=http://127.0.0.1:" & ClosedPort()})
            File.WriteAllLines(Path.Combine(_dataFolder, "FeatureUsageTracker.config"), {"Enabled=false"})
            _app = New Excel.Application()
            ' One workbook is added, so ActiveSheet exists for the undo test.
            _app.Workbooks.Add()
            _loaded = Global.ExcelHost.LoadedAddIn.Load(GetType(ThisAddIn).Assembly, _app)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The loaded add-in is shut down before the previous factory, add-in and data folder
            ' are restored.
            _loaded.Shutdown()
            Globals.Factory = _previousFactory
            Globals.ThisAddIn = _previousAddIn
            AppDataSqliteDatabase.DataFolderPathOverride = _previousDataFolder
        End Sub

        Private Shared Function ClosedPort() As Integer
            ' Binding to port 0 lets the system pick a free loopback port. The listener stops at
            ' once, so the port has no listener afterwards.
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim port = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
            Return port
        End Function

        ''' <summary>
        ''' Buttons inside a RibbonMenu are collected one level deep, and items of other types are
        ''' skipped.
        ''' </summary>
        Private Shared Function AllButtons(ribbon As HK零星工具箱) As List(Of RibbonButton)
            Dim buttons As New List(Of RibbonButton)()
            For Each group In ribbon.Tabs.SelectMany(Function(t) t.Groups)
                For Each item In group.Items
                    If TypeOf item Is RibbonMenu Then
                        buttons.AddRange(DirectCast(item, RibbonMenu).Items.OfType(Of RibbonButton)())
                    ElseIf TypeOf item Is RibbonButton Then
                        buttons.Add(DirectCast(item, RibbonButton))
                    End If
                Next
            Next
            Return buttons
        End Function

        Private Shared Function CommandsOf(ribbon As HK零星工具箱) As Dictionary(Of RibbonButton, HK零星工具箱.RibbonCommand)
            Return TestHost.Field(Of Dictionary(Of RibbonButton, HK零星工具箱.RibbonCommand))(ribbon, "_commands")
        End Function

        ''' <summary>Clicks the button; every modal form it opens is noted and closed.</summary>
        Private Shared Function ClickAndCloseForms(button As RibbonButton) As List(Of String)
            Dim seen As New List(Of String)()
            ' Returning True marks each form as handled after it is closed, so a click never
            ' blocks on a modal form.
            Using New ModalAnswerer(Function(form)
                                        seen.Add(form.GetType().Name)
                                        form.Close()
                                        Return True
                                    End Function)
                button.PerformClick()
            End Using
            Return seen
        End Function

        <Fact>
        Public Sub HostStartsTheAddIn_AndEveryRibbonButtonHasItsCommand()
            Assert.Same(_loaded.AddIn, Globals.ThisAddIn)
            Assert.Same(_app, Globals.ThisAddIn.Application)
            Assert.IsType(Of CostAddInAutomationService)(_loaded.AutomationObject)
            Dim ribbon = Globals.Ribbons.Ribbon1
            Assert.Contains(ribbon, _loaded.Ribbons)

            Dim commands = CommandsOf(ribbon)
            Dim buttons = AllButtons(ribbon)
            ' Equal counts, with every button found in the map, tie each button to one command.
            Assert.Equal(commands.Count, buttons.Count)
            For Each button In buttons
                Dim command As HK零星工具箱.RibbonCommand = Nothing
                Assert.True(commands.TryGetValue(button, command), button.Label)
                Assert.NotNull(command.Entry)
                ' RequiresActivation must be False for the labels in UngatedCommands and True for
                ' all others.
                Assert.Equal(Not UngatedCommands.Contains(button.Label), command.RequiresActivation)
            Next
            Assert.Contains("锁定清单", buttons.Select(Function(b) b.Label))
            Assert.NotNull(ribbon.LoadRibbonImageAsDrawingImage("lock_list.png"))
        End Sub

        <Fact>
        Public Sub FeatureClick_StopsAtTheLicenceGate()
            Dim ribbon = Globals.Ribbons.Ribbon1
            ' Without a licence the gated button opens only the activation dialog, and no task
            ' pane is created.
            Dim seen = ClickAndCloseForms(ribbon.btnWorksheetNavigation)

            Assert.Contains("LicenseActivationDialog", seen)
            Assert.Equal(0, Globals.ThisAddIn.CustomTaskPanes.Count)
        End Sub

        <Fact>
        Public Sub CostLibraryEntry_ShowsTheLibraryInARightTaskPane()
            ' Behind the gate: the 成本库 command's entry.
            Dim ribbon = Globals.Ribbons.Ribbon1
            ' The command's Entry is called directly, which skips the gate that a click goes
            ' through.
            CommandsOf(ribbon)(ribbon.btnCostLibrary).Entry.Invoke()

            Dim pane = Assert.Single(Globals.ThisAddIn.CustomTaskPanes)
            Assert.Equal("成本库", pane.Title)
            Assert.True(pane.Visible)
            Assert.IsType(Of CostLibraryWinFormsControl)(pane.Control)
            Assert.Equal(Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight, pane.DockPosition)
        End Sub

        <Fact>
        Public Sub HelpAndUndoClicks_ReachTheirEntries_WithoutTheGate()
            Dim ribbon = Globals.Ribbons.Ribbon1
            Dim seen = ClickAndCloseForms(ribbon.btnTutorial)
            Assert.DoesNotContain("LicenseActivationDialog", seen)
            Assert.Contains("教程", Globals.ThisAddIn.CustomTaskPanes.Select(Function(p) p.Title))

            Dim ws = CType(_app.ActiveSheet, Excel.Worksheet)
            Dim cell = ws.Range("A1")
            cell.Value2 = "原值"
            ' Only A1's value is captured, then changed, and the completed execution leaves one
            ' undo step.
            Dim context = AddInUndoSupport.BeginRangeFeatureExecution("测试", cell, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
            cell.Value2 = "新值"
            AddInUndoSupport.CompleteFeatureExecution(context)

            seen = ClickAndCloseForms(ribbon.btnUndoPluginAction)
            ' WaitFor polls for up to 10 seconds until A1 shows 原值 again.
            TestHost.WaitFor(Function() Equals(cell.Value2, "原值"), 10000)
            Assert.DoesNotContain("LicenseActivationDialog", seen)
            Assert.Equal("原值", cell.Value2)

            ' 历史已空：再撤回一次只提示，不改单元格。
            seen = ClickAndCloseForms(ribbon.btnUndoPluginAction)
            ' The prompt for an empty history is a modal form, so it is recorded here.
            Assert.NotEmpty(seen)
            Assert.Equal("原值", cell.Value2)
        End Sub
    End Class
End Namespace
