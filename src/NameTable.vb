' Reads names written by NameWriter: the index file holds one eight-byte start offset per id,
' pointing into a data file of concatenated UTF-8 names. Open returns Nothing when either file is
' missing.
Imports System.IO
Imports System.Text

Public NotInheritable Class NameTable
    Implements IDisposable

    Private ReadOnly _dat As FileStream
    Private ReadOnly _idx As FileStream
    Private ReadOnly _count As Long
    Private ReadOnly _lock As New Object

    Private Sub New(ByVal dat As FileStream, ByVal idx As FileStream)
        _dat = dat
        _idx = idx
        _count = idx.Length \ 8
    End Sub

    Public Shared Function Open(ByVal datPath As String, ByVal idxPath As String) As NameTable
        If Not File.Exists(datPath) OrElse Not File.Exists(idxPath) Then Return Nothing
        Return New NameTable(
            New FileStream(datPath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete),
            New FileStream(idxPath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete))
    End Function

    Public Function GetName(ByVal id As Integer) As String
        ' Ids outside the index fall back to the generic name "Malware".
        If id < 0 OrElse id >= _count Then Return "Malware"
        ' Both streams share their Position, so concurrent lookups are serialized.
        SyncLock _lock
            Dim rec = New Byte(15) {}
            _idx.Position = id * 8L
            _idx.Read(rec, 0, 16)
            Dim off = BitConverter.ToInt64(rec, 0)
            ' A name ends where the next one starts, and the last name ends at the end of the data
            ' file; names longer than 512 bytes are truncated.
            Dim epos = If(id + 1 < _count, BitConverter.ToInt64(rec, 8), _dat.Length)
            Dim len = CInt(Math.Min(epos - off, 512))
            Dim buf = New Byte(len - 1) {}
            _dat.Position = off
            _dat.Read(buf, 0, len)
            Return Encoding.UTF8.GetString(buf)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _dat.Dispose()
        _idx.Dispose()
    End Sub

End Class
