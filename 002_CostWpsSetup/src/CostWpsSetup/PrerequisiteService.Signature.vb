Imports System.Runtime.InteropServices

Namespace CostWpsSetup
Partial Friend NotInheritable Class PrerequisiteService
    ' WinVerifyTrust flags: no UI, revocation checked on the whole chain, a file subject, and the
    ' verify / close state actions.
    Private Const WinTrustUiNone As UInteger = 2UI
    Private Const WinTrustRevokeWholeChain As UInteger = 1UI
    Private Const WinTrustChoiceFile As UInteger = 1UI
    Private Const WinTrustStateActionVerify As UInteger = 1UI
    Private Const WinTrustStateActionClose As UInteger = 2UI

    ''' <summary>
    ''' Runs the Authenticode policy check on the downloaded file. Any result other than 0 means
    ''' the file is unsigned, altered or not trusted, and throws InvalidDataException.
    ''' </summary>
    Private Shared Sub VerifyAuthenticodeSignature(filePath As String, displayName As String)
        Dim filePathPointer As IntPtr = Marshal.StringToCoTaskMemUni(filePath)
        Dim fileInfoPointer As IntPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(Of WinTrustFileInfo)())
        Dim trustDataPointer As IntPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(Of WinTrustData)())
        Try
            Marshal.StructureToPtr(New WinTrustFileInfo With {
                .StructureSize = CUInt(Marshal.SizeOf(Of WinTrustFileInfo)()),
                .FilePath = filePathPointer
            }, fileInfoPointer, False)
            Dim trustData As New WinTrustData With {
                .StructureSize = CUInt(Marshal.SizeOf(Of WinTrustData)()),
                .UiChoice = WinTrustUiNone,
                .RevocationChecks = WinTrustRevokeWholeChain,
                .UnionChoice = WinTrustChoiceFile,
                .FileInfo = fileInfoPointer,
                .StateAction = WinTrustStateActionVerify
            }
            Marshal.StructureToPtr(trustData, trustDataPointer, False)
            Dim action As Guid = AuthenticodeAction
            Dim result As Integer = WinVerifyTrust(IntPtr.Zero, action, trustDataPointer)

            ' The verify call leaves state behind; a second call with the close action frees it.
            trustData = Marshal.PtrToStructure(Of WinTrustData)(trustDataPointer)
            trustData.StateAction = WinTrustStateActionClose
            Marshal.StructureToPtr(trustData, trustDataPointer, False)
            WinVerifyTrust(IntPtr.Zero, action, trustDataPointer)

            If result <> 0 Then
                Throw New InvalidDataException($"下载的 {displayName} 数字签名无效（0x{result:X8}）。")
            End If
        Finally
            Marshal.FreeCoTaskMem(trustDataPointer)
            Marshal.FreeCoTaskMem(fileInfoPointer)
            Marshal.FreeCoTaskMem(filePathPointer)
        End Try
    End Sub
End Class
End Namespace
