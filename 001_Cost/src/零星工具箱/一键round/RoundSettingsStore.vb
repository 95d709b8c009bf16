' Persists the Round dialog's digits and formula-mode choice as key=value lines in a text file
' under the user's roaming application-data folder. Load and Save catch every exception, so a
' problem yields default options or a skipped write instead of an error.
Imports System.IO

Namespace 零星工具箱.一键round
    Public NotInheritable Class RoundSettingsStore
        Private Sub New()
        End Sub

        Public Shared Function Load() As RoundOptions
            Dim options As New RoundOptions()
            Try
                Dim path = GetSettingsPath()
                If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
                    Return options
                End If

                For Each lineItem In File.ReadAllLines(path)
                    ' The split limit of 2 keeps any further = inside the value; lines without =
                    ' are skipped, and a key that appears twice takes its last value.
                    Dim parts = lineItem.Split(New Char() {"="c}, 2)
                    If parts.Length <> 2 Then Continue For

                    Select Case parts(0).Trim()
                        Case "Digits"
                            Dim parsedDigits As Integer
                            ' Uses the same 0–15 range that RoundViewModel.TryConfirm enforces;
                            ' for example, Digits=20 or Digits=x is ignored and the default 2
                            ' remains.
                            If Integer.TryParse(parts(1).Trim(), parsedDigits) AndAlso parsedDigits >= 0 AndAlso parsedDigits <= 15 Then
                                options.Digits = parsedDigits
                            End If
                        Case "FormulaMode"
                            ' Only the exact text 1 enables formula mode; anything else, including
                            ' true, disables it.
                            options.UseFormulaMode = (parts(1).Trim() = "1")
                    End Select
                Next
            Catch
            End Try

            Return options
        End Function

        Public Shared Sub Save(options As RoundOptions)
            Try
                Dim path = GetSettingsPath()
                If String.IsNullOrWhiteSpace(path) Then Return

                ' Nothing is saved as the defaults, written as Digits=2 and FormulaMode=0.
                Dim normalized = If(options, New RoundOptions())
                File.WriteAllLines(path,
                                   New String() {
                                        "Digits=" & normalized.Digits.ToString(),
                                        "FormulaMode=" & If(normalized.UseFormulaMode, "1", "0")
                                    })
            Catch
            End Try
        End Sub

        Private Shared Function GetSettingsPath() As String
            Try
                ' Creates the folder on first use. If this throws, the empty path returned from
                ' the catch makes both Load and Save do nothing.
                Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ValdeFen")
                If Not Directory.Exists(folder) Then
                    Directory.CreateDirectory(folder)
                End If

                Return Path.Combine(folder, "RoundSettings.txt")
            Catch
                Return ""
            End Try
        End Function
    End Class
End Namespace
