' Extracts hash signatures from a ClamAV signature database: a 512-byte header beginning
' "ClamAV-VDB", then a tar archive that may be gzip-compressed. ReadHashSignatures checks the
' header and sniffs the two bytes after it to choose a raw or GZipStream reader. It passes that
' stream to ReadTar, which walks the 512-byte tar headers and wraps each entry in a SubStream
' limited to the entry's size. Only regular .hdb and .hsb entries are parsed, and each accepted
' line goes to the callback as hash and name. Every entry is then drained and its padding skipped,
' so the next read lands on a header.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Public NotInheritable Class ClamAvReader

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any open or read failure, including a missing file or one shorter than ten bytes, yields
    ''' False rather than an exception.
    ''' </summary>
    Public Shared Function IsValidDatabase(ByVal path As String) As Boolean
        Try
            Using fs = File.OpenRead(path)
                Dim b = New Byte(9) {}
                If fs.Read(b, 0, 10) < 10 Then Return False
                Return Encoding.ASCII.GetString(b) = "ClamAV-VDB"
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Function ReadHashSignatures(ByVal path As String,
                                              ByVal onSig As Action(Of String, String)) As Integer
        Dim count = 0
        Using fs = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, 1 << 16)
            Dim h = New Byte(511) {}
            If fs.Read(h, 0, 512) < 512 OrElse
               Encoding.ASCII.GetString(h, 0, 10) <> "ClamAV-VDB" Then Throw New InvalidDataException(
                    "No es una base de ClamAV válida: " & path)
            ' Peeks at the first two bytes after the header; 1F 8B is the gzip signature, and
            ' anything else is read as an uncompressed tar.
            Dim magic = New Byte(1) {}
            fs.Read(magic, 0, 2)
            ' Rewinds to the end of the header so the tar or gzip reader starts at its own first
            ' byte.
            fs.Position = 512
            Dim inner As Stream = fs
            ' leaveOpen True keeps the decompressor from closing fs, which the outer Using owns;
            ' the Finally disposes only the wrapper, never fs itself.
            If magic(0) = &H1F AndAlso magic(1) = &H8B Then inner = New GZipStream(fs, CompressionMode.Decompress, True)

            Try
                count = ReadTar(inner, onSig)
            Finally
                If Not ReferenceEquals(inner, fs) Then inner.Dispose()
            End Try
        End Using
        Return count
    End Function

    Private Shared Function ReadTar(ByVal s As Stream, ByVal onSig As Action(Of String, String)) As Integer
        Dim count = 0
        Dim hdr = New Byte(511) {}
        ' Stops at the end of the stream or at the first all-zero block, which tar uses to mark
        ' the end of the archive.
        Do While ReadExact(s, hdr, 512)
            If hdr.All(Function(b) b = 0) Then Exit Do
            Dim name = CString(hdr, 0, 100)
            ' The ustar prefix field, when set, holds the leading directory part of a long path.
            Dim prefix = CString(hdr, 345, 155)
            If prefix.Length > 0 Then name = prefix & "/" & name
            Dim sizeField = CString(hdr, 124, 12).Trim()
            ' Tar stores the size as octal ASCII, so "00000001274" gives 700 bytes; an empty field
            ' means zero.
            Dim sz = If(sizeField.Length = 0, 0L, Convert.ToInt64(sizeField, 8))
            Dim typ = ChrW(hdr(156))
            Dim lower = name.ToLowerInvariant()
            ' Bounding the entry stops the StreamReader's read-ahead buffer from consuming bytes
            ' of the following header.
            Dim entryData = New SubStream(s, sz)
            ' Type '0' or NUL marks a regular file; directories, links and other types are skipped
            ' but still drained.
            If typ = "0"c OrElse typ = ChrW(0) Then
                If lower.EndsWith(".hdb") OrElse lower.EndsWith(".hsb") Then
                    ' leaveOpen keeps entryData usable for the Drain below.
                    Using rd = New StreamReader(entryData, Encoding.UTF8, False, 1 << 16, True)
                        Dim line = rd.ReadLine()
                        Do While line IsNot Nothing
                            Dim f = line.Split(":"c)
                            ' A line needs at least three colon-separated fields, with the hash
                            ' first and the name third; shorter lines, and hashes that are not 32
                            ' or 64 hex characters, are dropped silently.
                            If f.Length >= 3 Then
                                Dim hex = f(0).Trim()
                                If hex.Length = 32 OrElse hex.Length = 64 Then
                                    If HashUtil.IsHex(hex) Then
                                        onSig(hex, f(2).Trim())
                                        count += 1
                                    End If
                                End If
                            End If
                            line = rd.ReadLine()
                        Loop
                    End Using
                End If
            End If
            ' Consumes whatever the parser left, or every byte of a skipped entry, so the base
            ' stream sits at the padding.
            entryData.Drain()
            ' Entries are padded to whole 512-byte blocks. For sz = 700, 700 Mod 512 = 188 and 512
            ' - 188 = 324 padding bytes follow; for sz = 1024 the outer Mod turns 512 into 0.
            Dim pad = CInt((512 - sz Mod 512) Mod 512)
            If pad > 0 Then ReadExact(s, New Byte(pad - 1) {}, pad)
        Loop
        Return count
    End Function

    ''' <summary>
    ''' Reads a NUL-terminated field of at most len bytes; a field that fills all len bytes has no
    ''' terminator and is taken whole.
    ''' </summary>
    Private Shared Function CString(ByVal b As Byte(), ByVal offset As Integer, ByVal len As Integer) As String
        Dim i = offset
        Do While i < offset + len AndAlso b(i) <> 0
            i += 1
        Loop
        Return Encoding.ASCII.GetString(b, offset, i - offset).Trim()
    End Function

    ''' <summary>
    ''' Loops because Stream.Read, especially on a GZipStream, may return fewer bytes than asked;
    ''' False means the stream ended before count bytes arrived.
    ''' </summary>
    Private Shared Function ReadExact(ByVal s As Stream, ByVal buf As Byte(), ByVal count As Integer) As Boolean
        Dim off = 0
        Do While off < count
            Dim n = s.Read(buf, off, count - off)
            If n <= 0 Then Return False
            off += n
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Forward-only view of the next length bytes of a shared stream; it reads from the base
    ''' stream's current position and never seeks.
    ''' </summary>
    Private NotInheritable Class SubStream
        Inherits Stream

        Private ReadOnly _base As Stream
        Private _remaining As Long

        Public Sub New(ByVal base As Stream, ByVal length As Long)
            _base = base
            _remaining = length
        End Sub

        Public Sub Drain()
            Dim tmp = New Byte(65535) {}
            Do While _remaining > 0
                If Read(tmp, 0, tmp.Length) <= 0 Then Exit Do
            Loop
        End Sub

        Public Overrides Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
            If _remaining <= 0 Then Return 0
            ' Clamps each request to the bytes left in the entry, so a 64 KiB request near the end
            ' receives only the remainder.
            Dim n = _base.Read(buffer, offset, CInt(Math.Min(CLng(count), _remaining)))
            If n > 0 Then
                _remaining -= n
            Else
                ' A zero read from the base means truncated input; zeroing the remainder lets
                ' Drain stop instead of looping forever.
                _remaining = 0
            End If
            Return n
        End Function

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
            Throw New NotSupportedException()
        End Sub

    End Class

End Class
