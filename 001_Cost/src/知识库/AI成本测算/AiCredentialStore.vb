' Keeps an API key in a per-user file under the roaming application-data folder, encrypted with
' Windows DPAPI in CurrentUser scope plus fixed entropy bytes. GetStoragePath gives the location,
' Load decrypts the file back to text, and Save encrypts the key or deletes the file for an empty
' key. Clear is Save with an empty string. Failures are swallowed: Load returns an empty string
' and Save does nothing.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace 知识库.AI成本测算
    ''' <summary>
    ''' 基于 Windows DPAPI（CurrentUser 作用域）的 API Key 本地加密存储。
    ''' 只有相同用户账户才能解密。
    ''' </summary>
    Friend NotInheritable Class AiCredentialStore
        Private Const FolderName As String = "ValdeFen"
        Private Const FileName As String = "siliconflow_key.dat"

        ' DPAPI entropy：再加一层应用特定混淆，避免不同应用之间互相解密
        Private Shared ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("Cost.知识库.AI成本测算.v1")

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates the folder on demand and ignores failure, so the returned path may lie in a
        ''' missing folder. Later file calls then fail inside their own Catch blocks.
        ''' </summary>
        Public Shared Function GetStoragePath() As String
            Dim appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Dim dir = Path.Combine(appData, FolderName)
            If Not Directory.Exists(dir) Then
                Try
                    Directory.CreateDirectory(dir)
                Catch
                End Try
            End If
            Return Path.Combine(dir, FileName)
        End Function

        ''' <summary>读取明文 API Key；失败或未配置时返回空串。</summary>
        Public Shared Function Load() As String
            Try
                Dim storagePath = GetStoragePath()
                If Not File.Exists(storagePath) Then Return ""
                Dim encrypted = File.ReadAllBytes(storagePath)
                If encrypted Is Nothing OrElse encrypted.Length = 0 Then Return ""
                ' Decryption needs the same user account and the same Entropy bytes. A file from
                ' another account, or a changed Entropy value, throws and yields an empty string.
                Dim plain = ProtectedData.Unprotect(encrypted, Entropy, DataProtectionScope.CurrentUser)
                Return Encoding.UTF8.GetString(plain)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>将明文 API Key 加密后存盘。传入空串或 null 则删除已存文件。</summary>
        Public Shared Sub Save(apiKey As String)
            Try
                Dim storagePath = GetStoragePath()
                If String.IsNullOrEmpty(apiKey) Then
                    If File.Exists(storagePath) Then File.Delete(storagePath)
                    Return
                End If
                Dim plain = Encoding.UTF8.GetBytes(apiKey)
                Dim encrypted = ProtectedData.Protect(plain, Entropy, DataProtectionScope.CurrentUser)
                ' Overwrites any existing key file.
                File.WriteAllBytes(storagePath, encrypted)
            Catch
            End Try
        End Sub

        Public Shared Sub Clear()
            Save("")
        End Sub
    End Class
End Namespace
