' Stand-in for the CAD plug-in installer (COST_Setup.exe) that the setup program embeds and runs.
' Without arguments it installs the plug-in bundle folder under ProgramData\Autodesk\ApplicationPlugins
' and records it in HKLM ...\Uninstall\COST (DisplayVersion, InstallLocation), the places the setup
' program reads; "/uninstall" removes both. Exit code 0 on success, 1 on failure.
Imports System.IO
Imports Microsoft.Win32

Namespace CadSetup
    Module Program
        Private Const UninstallRegistryPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\COST"

        Function Main(args As String()) As Integer
            Dim bundlePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                          "Autodesk", "ApplicationPlugins", "COST.bundle")
            Try
                If args.Any(Function(argument) String.Equals(argument, "/uninstall", StringComparison.OrdinalIgnoreCase)) Then
                    If Directory.Exists(bundlePath) Then Directory.Delete(bundlePath, True)
                    Registry.LocalMachine.DeleteSubKeyTree(UninstallRegistryPath, False)
                    Return 0
                End If

                Dim version = GetType(Program).Assembly.GetName().Version.ToString(3)
                Directory.CreateDirectory(bundlePath)
                File.WriteAllText(Path.Combine(bundlePath, "PackageContents.xml"),
                                  $"<?xml version=""1.0"" encoding=""utf-8""?>{Environment.NewLine}" &
                                  $"<ApplicationPackage Name=""COST"" AppVersion=""{version}"" />{Environment.NewLine}")
                Using key = Registry.LocalMachine.CreateSubKey(UninstallRegistryPath)
                    key.SetValue("DisplayName", "COSTCAD")
                    key.SetValue("DisplayVersion", version)
                    key.SetValue("InstallLocation", bundlePath)
                End Using
                Return 0
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Return 1
            End Try
        End Function
    End Module
End Namespace
