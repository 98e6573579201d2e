''' <summary>
''' Stand-in for the WScript.Shell COM object, which is not here: CreateObject("WScript.Shell")
''' finds this class by its ProgId. Only CreateShortcut, with the TargetPath and Arguments that
''' Scanner.GetShortcutTarget reads, is given. It reads a real .lnk file in the Shell Link binary
''' format: header and link flags, target ID list (skipped), LinkInfo's local base path and
''' common path suffix, and the string data (relative path and arguments).
''' </summary>
<Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class WScriptShell
    Public Function CreateShortcut(pathLink As String) As WshShortcut
        Return New WshShortcut(pathLink)
    End Function
End Class

Public Class WshShortcut
    Public ReadOnly Property TargetPath As String = ""
    Public ReadOnly Property Arguments As String = ""

    Public Sub New(pathLink As String)
        Dim b = File.ReadAllBytes(pathLink)
        If b.Length < &H4C OrElse BitConverter.ToInt32(b, 0) <> &H4C Then Throw New InvalidDataException("No es un acceso directo: " & pathLink)
        Dim flags = BitConverter.ToInt32(b, &H14)
        Dim unicode = (flags And &H80) <> 0
        Dim pos = &H4C
        ' HasLinkTargetIDList: the ID list is skipped by its size.
        If (flags And &H1) <> 0 Then pos += 2 + BitConverter.ToUInt16(b, pos)
        ' HasLinkInfo: the local base path plus the common path suffix, both ANSI.
        If (flags And &H2) <> 0 Then
            If (BitConverter.ToInt32(b, pos + 8) And &H1) <> 0 Then
                _TargetPath = AnsiZ(b, pos + BitConverter.ToInt32(b, pos + 16)) & AnsiZ(b, pos + BitConverter.ToInt32(b, pos + 24))
            End If
            pos += BitConverter.ToInt32(b, pos)
        End If
        ' String data in order: name, relative path, working folder, arguments, icon location.
        Dim strings(4) As String
        For i = 0 To 4
            If (flags And (&H4 << i)) = 0 Then Continue For
            Dim count = BitConverter.ToUInt16(b, pos)
            Dim size = If(unicode, count * 2, count)
            strings(i) = If(unicode, Text.Encoding.Unicode, Text.Encoding.Default).GetString(b, pos + 2, size)
            pos += 2 + size
        Next
        If _TargetPath = "" AndAlso strings(1) IsNot Nothing Then _TargetPath = strings(1)
        _Arguments = If(strings(3), "")
    End Sub

    Private Shared Function AnsiZ(b As Byte(), start As Integer) As String
        Dim e = Array.IndexOf(b, CByte(0), start)
        Return Text.Encoding.Default.GetString(b, start, e - start)
    End Function
End Class
