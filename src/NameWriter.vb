' Assigns integer ids to signature names. Each new name's UTF-8 bytes are appended to a data file
' and its Int64 start offset to an index file, in the layout NameTable reads.
Imports System.IO
Imports System.Text

Public NotInheritable Class NameWriter
    Implements IDisposable

    Private ReadOnly _dat As BinaryWriter
    Private ReadOnly _idx As BinaryWriter
    Private ReadOnly _cache As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private _next As Integer = 0

    Private _lastName As String
    Private _lastId As Integer = -1

    Public Sub New(ByVal datPath As String, ByVal idxPath As String)
        _dat = New BinaryWriter(New BufferedStream(File.Create(datPath), 1 << 16))
        _idx = New BinaryWriter(New BufferedStream(File.Create(idxPath), 1 << 16))
    End Sub

    Public Function Add(ByVal name As String) As Integer
        ' Fast path for runs of the same name. String.Equals, unlike =, does not take "" for
        ' Nothing, so a first empty name is still written.
        If String.Equals(name, _lastName) Then Return _lastId
        Dim id As Integer
        If _cache.TryGetValue(name, id) Then
            _lastName = name
            _lastId = id
            Return id
        End If
        ' The offset is written before the bytes, so id k's entry points at its own name and id k
        ' + 1's entry marks where that name ends.
        _idx.Write(_dat.BaseStream.Position)
        _dat.Write(Encoding.UTF8.GetBytes(name))
        id = _next
        _next += 1
        ' Caps memory by clearing the cache beyond 300000 names; a name seen again after that gets
        ' a fresh id and is stored a second time.
        If _cache.Count > 300000 Then _cache.Clear()
        _cache(name) = id
        _lastName = name
        _lastId = id
        Return id
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _dat.Dispose()
        _idx.Dispose()
    End Sub

End Class
