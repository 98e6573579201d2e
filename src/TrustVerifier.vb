' Checks a file's Authenticode signature through WinVerifyTrust, using the generic verify action
' with no UI and no revocation checks. IsTrusted marshals a WINTRUST_FILE_INFO and a WINTRUST_DATA
' into unmanaged memory and makes a verify call. It then repeats the call with the close action on
' the same data so Windows can release its state. It returns True only when the verify call
' returned zero, any exception gives False, and Finally frees the three native blocks.
Imports System.Runtime.InteropServices

Public NotInheritable Class TrustVerifier
    ''' <summary>
    ''' Values mirror the WinTrust constants they are named after, and only the members IsTrusted
    ''' uses are declared.
    ''' </summary>
    Private Enum WtdUIChoice As UInteger
        WtdUiNone = 2
    End Enum
    Private Enum WtdRevokeChoice As UInteger
        WtdRevokeNone = 0
    End Enum
    Private Enum WtdChoice As UInteger
        WtdChoiceFile = 1
    End Enum
    Private Enum WtdStateAction As UInteger
        WtdStateActionVerify = 1
        WtdStateActionClose = 2
    End Enum
    Private Enum WtdRevocationChecks As UInteger
        WtdRevocationCheckNone = 16
    End Enum
    Private Const WtdSaferFlag As UInteger = 256

    ''' <summary>
    ''' Field order follows the native layout. cbStruct is filled from Marshal.SizeOf so
    ''' WinVerifyTrust can validate the size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WINTRUST_FILE_INFO
        Public cbStruct As UInteger
        Public pcwszFilePath As IntPtr
        Public hFile As IntPtr
        Public pgKnownSubject As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure WINTRUST_DATA
        Public cbStruct As UInteger
        Public pPolicyCallbackData As IntPtr
        Public pSIPClientData As IntPtr
        Public dwUIChoice As UInteger
        Public fdwRevocationChecks As UInteger
        Public dwUnionChoice As UInteger
        Public pFile As IntPtr
        Public dwStateAction As UInteger
        Public hWVTStateData As IntPtr
        Public pwszURLReference As IntPtr
        Public dwProvFlags As UInteger
        Public dwUIContext As UInteger
    End Structure

    <DllImport("wintrust.dll", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function WinVerifyTrust(hwnd As IntPtr, ByRef pgActionID As Guid, pWVTData As IntPtr) As Integer
    End Function

    Private Shared ReadOnly GENERIC_VERIFY_V2 As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")

    Private Sub New()
    End Sub

    ''' <summary>Comprueba, sin revocaciones ni interfaz, la integridad y validez de la firma.</summary>
    Public Shared Function IsTrusted(filePath As String) As Boolean
        Dim pszPath As IntPtr = IntPtr.Zero, pFileInfo As IntPtr = IntPtr.Zero, pData As IntPtr = IntPtr.Zero
        Try
            Dim FileInfo As New WINTRUST_FILE_INFO With {.cbStruct = CType(Marshal.SizeOf(GetType(WINTRUST_FILE_INFO)), UInteger)}
            ' The path is stored only as a pointer, so this buffer must live until both calls end.
            ' Finally frees it.
            pszPath = Marshal.StringToCoTaskMemUni(filePath)
            FileInfo.pcwszFilePath = pszPath
            FileInfo.hFile = IntPtr.Zero
            FileInfo.pgKnownSubject = IntPtr.Zero
            pFileInfo = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WINTRUST_FILE_INFO)))
            Marshal.StructureToPtr(FileInfo, pFileInfo, False)

            Dim WinTrustData As New WINTRUST_DATA With {.cbStruct = CType(Marshal.SizeOf(GetType(WINTRUST_DATA)), UInteger)}
            WinTrustData.dwUIChoice = CType(WtdUIChoice.WtdUiNone, UInteger)
            WinTrustData.fdwRevocationChecks = CType(WtdRevokeChoice.WtdRevokeNone, UInteger)
            WinTrustData.dwUnionChoice = CType(WtdChoice.WtdChoiceFile, UInteger)
            WinTrustData.pFile = pFileInfo
            WinTrustData.dwStateAction = CType(WtdStateAction.WtdStateActionVerify, UInteger)
            ' The provider flags combine 16 and 256, so dwProvFlags receives 272.
            WinTrustData.dwProvFlags = CType(WtdRevocationChecks.WtdRevocationCheckNone Or WtdSaferFlag, UInteger)
            pData = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WINTRUST_DATA)))
            Marshal.StructureToPtr(WinTrustData, pData, False)

            Dim action = GENERIC_VERIFY_V2
            Dim hr = WinVerifyTrust(IntPtr.Zero, action, pData)
            ' The verify call writes a state handle into hWVTStateData, so the block is read back
            ' before switching to the close action. Reusing the earlier managed copy would pass a
            ' zero handle and leave that state unreleased.
            WinTrustData = CType(Marshal.PtrToStructure(pData, GetType(WINTRUST_DATA)), WINTRUST_DATA)
            WinTrustData.dwStateAction = CType(WtdStateAction.WtdStateActionClose, UInteger)
            Marshal.StructureToPtr(WinTrustData, pData, True)
            WinVerifyTrust(IntPtr.Zero, action, pData)
            ' Only the verify result counts: zero means the signature is present and valid, and
            ' any other code gives False. The return value of the close call is ignored.
            Return hr = 0
        Catch
            Return False
        Finally
            If pData <> IntPtr.Zero Then Marshal.FreeHGlobal(pData)
            If pFileInfo <> IntPtr.Zero Then Marshal.FreeHGlobal(pFileInfo)
            If pszPath <> IntPtr.Zero Then Marshal.FreeCoTaskMem(pszPath)
        End Try
    End Function

End Class
