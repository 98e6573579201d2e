' Looks up keys in a table written by HashDbBuilder, mapped read-only into memory. Open checks the
' "D32H" magic and reads the key size and record count from the 16-byte header. Find
' binary-searches fixed-size records, each made of key bytes followed by a four-byte value.
' Dispose releases the view and then the mapping.
Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports System.Text

Public NotInheritable Class HashTableFile
    Implements IDisposable

    Private Const HeaderSize As Integer = 16

    Private ReadOnly _mmf As MemoryMappedFile
    Private ReadOnly _acc As MemoryMappedViewAccessor
    Public ReadOnly KeySize As Integer
    Public ReadOnly Count As Long
    Private ReadOnly _recSize As Integer

    Private Sub New(ByVal mmf As MemoryMappedFile, ByVal acc As MemoryMappedViewAccessor,
                    ByVal keySizeValue As Integer, ByVal countValue As Long)
        _mmf = mmf
        _acc = acc
        KeySize = keySizeValue
        Count = countValue
        _recSize = keySizeValue + 4
    End Sub

    Public Shared Function Open(ByVal path As String) As HashTableFile
        ' Nothing signals an absent or unusable file; a header-only table of exactly 16 bytes also
        ' counts as unusable.
        If Not File.Exists(path) Then Return Nothing
        If New FileInfo(path).Length <= HeaderSize Then Return Nothing

        ' FileShare.Delete lets the file be deleted or replaced while it is mapped; leaveOpen
        ' False hands the FileStream's lifetime to the mapping.
        Dim mmf = MemoryMappedFile.CreateFromFile(
            New FileStream(path, FileMode.Open, FileAccess.Read,
                           FileShare.Read Or FileShare.Delete),
            Nothing, 0, MemoryMappedFileAccess.Read, Nothing,
            HandleInheritability.None, False)
        Dim acc = mmf.CreateViewAccessor(0, 0, MemoryMappedFileAccess.Read)

        Dim magic = New Byte(3) {}
        acc.ReadArray(0, magic, 0, 4)
        If Encoding.ASCII.GetString(magic) <> "D32H" Then
            acc.Dispose()
            mmf.Dispose()
            Return Nothing
        End If

        ' The record count comes from the header, not from the file length.
        Return New HashTableFile(mmf, acc, acc.ReadInt32(4), acc.ReadInt64(8))
    End Function

    Public Function Find(ByVal key As Byte()) As Integer
        If key Is Nothing OrElse key.Length <> KeySize OrElse Count = 0 Then Return -1

        Dim tmp = New Byte(KeySize - 1) {}
        Dim lo As Long = 0
        Dim hi As Long = Count - 1
        Do While lo <= hi
            ' Computing the midpoint this way keeps lo + hi from overflowing on large tables.
            Dim mid = lo + (hi - lo) \ 2
            Dim pos = HeaderSize + mid * CLng(_recSize)
            _acc.ReadArray(pos, tmp, 0, KeySize)

            Dim cmp As Integer = 0
            ' Keys are stored big-endian, so an unsigned byte-by-byte comparison matches the ULong
            ' order that HashRecComparer sorted by.
            For i = 0 To KeySize - 1
                If tmp(i) <> key(i) Then
                    cmp = If(tmp(i) < key(i), -1, 1)
                    Exit For
                End If
            Next

            If cmp = 0 Then
                ' Returns the four bytes stored right after the key, which is the N value
                ' HashUtil.WriteRec wrote.
                Return _acc.ReadInt32(pos + KeySize)
            ElseIf cmp < 0 Then
                lo = mid + 1
            Else
                hi = mid - 1
            End If
        Loop
        Return -1
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _acc.Dispose()
        _mmf.Dispose()
    End Sub

End Class
