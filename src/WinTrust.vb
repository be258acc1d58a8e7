Imports System.Runtime.InteropServices

''' <summary>
''' Authenticode checks of signed files through WinVerifyTrust.
''' </summary>
Public NotInheritable Class WinTrust

    ' WINTRUST_ACTION_GENERIC_VERIFY_V2: the Authenticode policy.
    Private Shared ReadOnly GenericVerifyV2 As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")

    Private Sub New()
    End Sub

    ''' <summary>True when <paramref name="file"/> carries an Authenticode signature that verifies
    ''' and chains to a trusted root; False for an unsigned, altered or untrusted file.</summary>
    Public Shared Function IsValid(file As String) As Boolean
        Dim fileInfo As New NativeMethods.WINTRUST_FILE_INFO With {
            .cbStruct = CUInt(Marshal.SizeOf(GetType(NativeMethods.WINTRUST_FILE_INFO))), .pcwszFilePath = file}
        Dim pFile = Marshal.AllocHGlobal(Marshal.SizeOf(fileInfo))
        Marshal.StructureToPtr(fileInfo, pFile, False)
        Try
            ' WTD_UI_NONE (2) on a file (WTD_CHOICE_FILE = 1), keeping no state that would need closing.
            Dim data As New NativeMethods.WINTRUST_DATA With {
                .cbStruct = CUInt(Marshal.SizeOf(GetType(NativeMethods.WINTRUST_DATA))),
                .dwUIChoice = 2, .dwUnionChoice = 1, .pFile = pFile}
            Return NativeMethods.WinVerifyTrust(IntPtr.Zero, GenericVerifyV2, data) = 0
        Finally
            Marshal.DestroyStructure(pFile, GetType(NativeMethods.WINTRUST_FILE_INFO))
            Marshal.FreeHGlobal(pFile)
        End Try
    End Function

End Class
