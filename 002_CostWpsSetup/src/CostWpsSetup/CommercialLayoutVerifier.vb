' Builds the installer's windows off screen at fixed sizes and checks each for layout and wording
' problems, writing a JSON report and returning whether every check passed; a second entry point
' saves PNG previews of the same windows. Each form is created, prepared through its own
' PrepareForLayoutVerification and, for the main window, optionally switched to its CAD view
' before inspection. InspectForm walks the whole control tree depth-first and fills one
' LayoutCheckResult per window state. The report passes only when every result has an empty issue
' list.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.Json
Imports Cost

Namespace CostWpsSetup
Friend Module CommercialLayoutVerifier
    ''' <summary>
    ''' Matched case-insensitively as substrings of each non-blank control text, the form's title
    ''' included; "Cost" is skipped for any text that also contains COSTCAD, so the product name
    ''' itself is not reported.
    ''' </summary>
    Private ReadOnly ForbiddenVisibleTerms() As String = {
        "Cost", "WPS", ".NET", "VSTO", "WebView2", "Office", "Addins", "Inclusion",
        "注册表", "注册", "加载项", "DLL", "Manifest"
    }

    ''' <summary>
    ''' Collects ten results in a fixed order: three main-window sizes, the same three with the CAD
    ''' view, the spreadsheet dialog at its own size, and three environment-dialog sizes. The forms
    ''' are never shown here, and each is disposed by its Using block right after inspection.
    ''' </summary>
    Public Function Verify(service As InstallationService, outputPath As String) As Boolean
        Dim results As New List(Of LayoutCheckResult)()
        Dim sizes() As Size = {
            New Size(800, 560),
            New Size(1100, 680),
            New Size(1440, 900)
        }

        For Each formSize In sizes
            Using testForm As New InstallerForm(service)
                testForm.Size = formSize
                testForm.PrepareForLayoutVerification()
                ' The expected title is compared ordinally, so a difference in case alone is
                ' reported.
                results.Add(InspectForm(testForm, formSize, ProductIdentity.WindowTitle))
            End Using
        Next

        For Each formSize In sizes
            Using testForm As New InstallerForm(service)
                testForm.Size = formSize
                testForm.PrepareForLayoutVerification()
                ' The CAD view is switched on only after preparation, the same order
                ' RenderPreviews uses.
                testForm.ShowCadForLayoutVerification()
                results.Add(InspectForm(testForm, formSize, ProductIdentity.WindowTitle))
            End Using
        Next

        Using testForm As New SpreadsheetRunningDialog()
            testForm.PrepareForLayoutVerification()
            ' This dialog keeps its designed size, so the result records whatever Size it reports.
            results.Add(InspectForm(testForm, testForm.Size, "关闭正在运行的表格"))
        End Using

        For Each formSize In {
            New Size(680, 540),
            New Size(800, 600),
            New Size(960, 700)
        }
            Using testForm As New EnvironmentDownloadDialog(service)
                testForm.Size = formSize
                testForm.PrepareForLayoutVerification()
                results.Add(InspectForm(testForm, formSize, "准备运行环境"))
            End Using
        Next

        Dim report As New LayoutCheckReport() With {
            .GeneratedAtUtc = DateTime.UtcNow,
            .Results = results
        }
        ' Set after the initializer because it depends on the finished result list, which is never
        ' empty here.
        report.Passed = results.All(Function(result) result.Issues.Count = 0)
        Dim options As New JsonSerializerOptions() With {
            .WriteIndented = True
        }
        ' Overwrites any existing file; unlike RenderPreviews, the target directory is not created
        ' first.
        File.WriteAllText(outputPath, JsonSerializer.Serialize(report, options))
        Return report.Passed
    End Function

    Public Sub RenderPreviews(service As InstallationService, outputDirectory As String)
        ' Does nothing if the directory already exists.
        Directory.CreateDirectory(outputDirectory)

        Using testForm As New InstallerForm(service)
            testForm.Size = New Size(1100, 680)
            testForm.PrepareForLayoutVerification()
            SaveControlPreview(testForm, Path.Combine(outputDirectory, "main-window.png"))
        End Using

        Using testForm As New InstallerForm(service)
            testForm.Size = New Size(800, 560)
            testForm.PrepareForLayoutVerification()
            SaveControlPreview(testForm, Path.Combine(outputDirectory, "compact-window.png"))
        End Using

        Using testForm As New InstallerForm(service)
            testForm.Size = New Size(1100, 680)
            testForm.PrepareForLayoutVerification()
            testForm.ShowCadForLayoutVerification()
            SaveControlPreview(testForm, Path.Combine(outputDirectory, "cad-placeholder.png"))
        End Using

        Using testForm As New InstallerForm(service)
            testForm.Size = New Size(800, 560)
            testForm.PrepareForLayoutVerification()
            testForm.ShowCadForLayoutVerification()
            SaveControlPreview(testForm, Path.Combine(outputDirectory, "compact-cad.png"))
        End Using

        Using testForm As New SpreadsheetRunningDialog()
            testForm.PrepareForLayoutVerification()
            SaveControlPreview(testForm, Path.Combine(outputDirectory, "spreadsheet-dialog.png"))
        End Using

        ' Uses the dialog's default size, unlike Verify, which forces three explicit sizes.
        Using testForm As New EnvironmentDownloadDialog(service)
            testForm.PrepareForLayoutVerification()
            SaveControlPreview(testForm, Path.Combine(outputDirectory, "environment-dialog.png"))
        End Using
    End Sub

    ''' <summary>
    ''' Forms are shown at -32000,-32000 without a taskbar entry so they get window handles and a
    ''' real layout while staying out of sight. DoEvents pumps pending messages before the forced
    ''' layout pass. The form is hidden afterwards but not closed; disposal is left to the caller's
    ''' Using block.
    ''' </summary>
    Private Sub SaveControlPreview(ctrl As Control, outputPath As String)
        Dim formToClose = TryCast(ctrl, Form)
        If formToClose IsNot Nothing Then
            formToClose.StartPosition = FormStartPosition.Manual
            formToClose.Location = New Point(-32000, -32000)
            formToClose.ShowInTaskbar = False
            formToClose.Show()
            Application.DoEvents()
            formToClose.PerformLayout()
        End If

        ' Clamped to 1x1 because a Bitmap cannot be created with a zero width or height.
        Dim bitmapSize As New Size(Math.Max(1, ctrl.Width), Math.Max(1, ctrl.Height))
        Using previewBitmap As New Bitmap(bitmapSize.Width, bitmapSize.Height)
            ctrl.DrawToBitmap(previewBitmap, New Rectangle(Point.Empty, bitmapSize))
            ' Children are placed by their screen offset from the form's client origin, so nested
            ' controls land at the same spot as on screen.
            DrawChildControls(ctrl, previewBitmap, ctrl.PointToScreen(Point.Empty))
            previewBitmap.Save(outputPath, ImageFormat.Png)
        End Using

        If formToClose IsNot Nothing Then
            formToClose.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Mono's DrawToBitmap paints only the control itself, so each visible child is painted on
    ''' its own bitmap and drawn at its place, bottom of the z-order first.
    ''' </summary>
    Private Sub DrawChildControls(parent As Control, target As Bitmap, origin As Point)
        ' Index 0 of Controls is the top of the z-order, so reversing paints the topmost sibling
        ' last. Each child's descendants are painted right after it so they cover their parent,
        ' and a hidden or zero-sized child is skipped together with its whole subtree.
        For Each child In parent.Controls.Cast(Of Control)().Reverse()
            If Not child.Visible OrElse child.Width <= 0 OrElse child.Height <= 0 Then Continue For
            Dim location = child.PointToScreen(Point.Empty)
            Using childBitmap As New Bitmap(child.Width, child.Height)
                child.DrawToBitmap(childBitmap, New Rectangle(Point.Empty, child.Size))
                ' A new Graphics is opened and disposed for every child drawn.
                Using canvas = Graphics.FromImage(target)
                    canvas.DrawImage(childBitmap, location.X - origin.X, location.Y - origin.Y)
                End Using
            End Using
            DrawChildControls(child, target, origin)
        Next
    End Sub

    ''' <summary>
    ''' When allowTechnicalTerms is True, texts are still recorded but not checked against the
    ''' forbidden terms. Width and Height hold the requested size, not the size the form ends up
    ''' with.
    ''' </summary>
    Private Function InspectForm(targetForm As Form, formSize As Size, expectedTitle As String, Optional allowTechnicalTerms As Boolean = False) As LayoutCheckResult
        Dim result As New LayoutCheckResult() With {
            .Width = formSize.Width,
            .Height = formSize.Height,
            .WindowTitle = targetForm.Text
        }

        If Not String.Equals(targetForm.Text, expectedTitle, StringComparison.Ordinal) Then
            result.Issues.Add($"原生窗体标题不正确：{targetForm.Text}")
        End If
        InspectVisibleText(targetForm, result, allowTechnicalTerms)
        InspectControlTree(targetForm, result, allowTechnicalTerms)
        Return result
    End Function

    Private Sub InspectControlTree(parent As Control, result As LayoutCheckResult, allowTechnicalTerms As Boolean)
        ' A snapshot of the children; each is checked and then descended into before its siblings
        ' are compared.
        Dim children As List(Of Control) = parent.Controls.Cast(Of Control)().ToList()
        For Each child In children
            InspectVisibleText(child, result, allowTechnicalTerms)
            InspectBounds(child, result)
            InspectTextFit(child, result)
            InspectControlTree(child, result, allowTechnicalTerms)
        Next

        ' Here "visible" means non-blank text only, whatever the Visible property says. Bounds are
        ' in parent coordinates, so comparing siblings is meaningful; each overlapping pair adds
        ' one issue. Rectangles that only share an edge do not intersect: (0,0,100,20) and
        ' (0,20,100,20) pass.
        Dim visible = children.Where(Function(candidate) HasVisibleText(candidate)).ToList()
        For i = 0 To visible.Count - 2
            For j = i + 1 To visible.Count - 1
                Dim first = visible(i)
                Dim second = visible(j)
                If first.Bounds.IntersectsWith(second.Bounds) Then
                    result.Issues.Add($"同级控件重叠：{ControlName(first)} / {ControlName(second)}")
                End If
            Next
        Next
    End Sub

    Private Sub InspectVisibleText(ctrl As Control, result As LayoutCheckResult, allowTechnicalTerms As Boolean)
        If String.IsNullOrWhiteSpace(ctrl.Text) Then
            Return
        End If

        ' Newlines are flattened so each text stays one readable JSON string.
        result.VisibleTexts.Add(ctrl.Text.Replace(Environment.NewLine, " / "))
        If allowTechnicalTerms Then
            Return
        End If

        For Each term In ForbiddenVisibleTerms
            If String.Equals(term, "Cost", StringComparison.OrdinalIgnoreCase) AndAlso
               ctrl.Text.IndexOf("COSTCAD", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Continue For
            End If

            If ctrl.Text.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 Then
                result.Issues.Add($"可见文字包含技术名称：{term}")
            End If
        Next
    End Sub

    Private Sub InspectBounds(ctrl As Control, result As LayoutCheckResult)
        ' Fill-docked controls always match the parent's client area, and a control with no parent
        ' has nothing to compare against.
        If ctrl.Parent Is Nothing OrElse ctrl.Dock = DockStyle.Fill Then
            Return
        End If

        Dim parentArea = ctrl.Parent.ClientRectangle
        ' Left and Top must not be negative, but Right and Bottom get one pixel of slack: with a
        ' client width of 800, Right 801 passes and 802 is reported.
        If ctrl.Left < 0 OrElse ctrl.Top < 0 OrElse
           ctrl.Right > parentArea.Width + 1 OrElse
           ctrl.Bottom > parentArea.Height + 1 Then
            result.Issues.Add(
                $"控件超出父容器：{ControlName(ctrl)} " &
                $"text={ctrl.Text.Replace(Environment.NewLine, " /")} " &
                $"child=({ctrl.Left},{ctrl.Top},{ctrl.Right},{ctrl.Bottom}) " &
                $"parent=({parentArea.Width},{parentArea.Height})")
        End If
    End Sub

    Private Sub InspectTextFit(ctrl As Control, result As LayoutCheckResult)
        If String.IsNullOrWhiteSpace(ctrl.Text) Then
            Return
        End If

        Dim labelControl = TryCast(ctrl, Label)
        ' AutoSize labels grow to fit their text, so they cannot clip.
        If labelControl IsNot Nothing AndAlso labelControl.AutoSize Then
            Return
        End If

        ' Usable area is the client size minus padding and a margin of 8 px across and 4 px down,
        ' never below 1: a 200x40 client with no padding leaves 192x36.
        Dim textWidth = Math.Max(1, ctrl.ClientSize.Width - ctrl.Padding.Horizontal - 8)
        Dim textHeight = Math.Max(1, ctrl.ClientSize.Height - ctrl.Padding.Vertical - 4)
        Dim textBoxControl = TryCast(ctrl, TextBox)
        ' A single-line text box never wraps, so only the unbounded single-line width is compared
        ' with the usable width.
        If textBoxControl IsNot Nothing AndAlso Not textBoxControl.Multiline Then
            Dim singleLineFlags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine
            Dim requiredSingleLineWidth = TextRenderer.MeasureText(
                ctrl.Text,
                ctrl.Font,
                New Size(Integer.MaxValue, Integer.MaxValue),
                singleLineFlags).Width
            If requiredSingleLineWidth > textWidth Then
                result.Issues.Add($"单行文字可能被裁剪：{ControlName(ctrl)} text={ctrl.Text}")
            End If
            Return
        End If

        Dim flags As TextFormatFlags = TextFormatFlags.NoPrefix
        ' Only labels wrap at the usable width; for other controls only explicit line breaks add
        ' height.
        If labelControl IsNot Nothing Then
            flags = flags Or TextFormatFlags.WordBreak
        End If

        Dim required = TextRenderer.MeasureText(
            ctrl.Text,
            ctrl.Font,
            New Size(textWidth, Integer.MaxValue),
            flags)

        ' With the 192x36 area above, text measuring 50 px high is reported.
        If required.Height > textHeight Then
            result.Issues.Add(
                $"文字可能被裁剪：{ControlName(ctrl)} " &
                $"text={ctrl.Text.Replace(Environment.NewLine, " /")}")
        End If
    End Sub

    Private Function HasVisibleText(ctrl As Control) As Boolean
        ' The form's own title is excluded, so it is never paired with its children.
        Return Not String.IsNullOrWhiteSpace(ctrl.Text) AndAlso Not TypeOf ctrl Is Form
    End Function

    Private Function ControlName(ctrl As Control) As String
        ' Falls back to the type name when the control has no Name, so issue messages always name
        ' something.
        Return If(String.IsNullOrWhiteSpace(ctrl.Name), ctrl.GetType().Name, ctrl.Name)
    End Function

    ''' <summary>
    ''' Serialized as the top level of the JSON report written by Verify.
    ''' </summary>
    Private NotInheritable Class LayoutCheckReport
        Public Property GeneratedAtUtc As DateTime
        Public Property Passed As Boolean
        Public Property Results As List(Of LayoutCheckResult) = New List(Of LayoutCheckResult)()
    End Class

    ''' <summary>
    ''' One entry per window state inspected; Issues stays empty when that state passes.
    ''' </summary>
    Private NotInheritable Class LayoutCheckResult
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property WindowTitle As String = String.Empty
        Public Property VisibleTexts As List(Of String) = New List(Of String)()
        Public Property Issues As List(Of String) = New List(Of String)()
    End Class
End Module
End Namespace
