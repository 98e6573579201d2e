' Builds a sorted, de-duplicated hash table file from an unsorted stream of records using an
' external merge sort. Add buffers records in a fixed array of two million entries, and each full
' buffer is sorted and written out as a temporary chunk file. Finish flushes the last partial
' chunk, merges all chunks in key order and writes the result after a 16-byte header. Finish
' deletes the chunk files whether or not the merge succeeds.
Imports System.IO

Public NotInheritable Class HashDbBuilder

    Private Const ChunkSize As Integer = 2 * 1000 * 1000

    Private ReadOnly _keySize As Integer
    Private ReadOnly _tmpDir As String
    ''' <summary>
    ''' Allocated once at full size and reused for every chunk; _n counts the filled slots.
    ''' </summary>
    Private ReadOnly _chunk(ChunkSize - 1) As HashRec
    Private _n As Integer
    Private ReadOnly _chunkFiles As New List(Of String)

    ''' <summary>
    ''' Counts every call to Add, duplicates included, unlike the unique count that Finish returns.
    ''' </summary>
    Public Property Added As Long

    Public Sub New(ByVal keySize As Integer, ByVal tmpDir As String)
        _keySize = keySize
        _tmpDir = tmpDir
        Directory.CreateDirectory(tmpDir)
    End Sub

    Public Sub Add(ByRef r As HashRec)
        _chunk(_n) = r
        _n += 1
        Added += 1
        If _n = ChunkSize Then FlushChunk()
    End Sub

    Private Sub FlushChunk()
        If _n = 0 Then Return
        Array.Sort(_chunk, 0, _n, HashRecComparer.Instance)
        ' Putting the key size in the name lets builders for different key sizes share one
        ' temporary directory.
        Dim chunkPath = Path.Combine(_tmpDir, $"chunk_{_keySize}_{_chunkFiles.Count}.bin")
        Using bw = New BinaryWriter(New BufferedStream(File.Create(chunkPath), 1 << 20))
            For i = 0 To _n - 1
                HashUtil.WriteRec(bw, _keySize, _chunk(i))
            Next
        End Using
        _chunkFiles.Add(chunkPath)
        _n = 0
    End Sub

    Public Function Finish(ByVal outPath As String) As Long
        FlushChunk()
        Dim unique As Long = 0
        Dim readers As New List(Of BinaryReader)
        Try
            For Each f In _chunkFiles
                readers.Add(New BinaryReader(New BufferedStream(File.OpenRead(f), 1 << 20)))
            Next

            ' cur holds each chunk's current head record, and alive says whether that chunk still
            ' has one.
            Dim cur = New HashRec(readers.Count - 1) {}
            Dim alive = New Boolean(readers.Count - 1) {}
            For i = 0 To readers.Count - 1
                alive(i) = HashUtil.ReadRec(readers(i), _keySize, cur(i))
            Next

            Using bw = New BinaryWriter(New BufferedStream(File.Create(outPath), 1 << 20))
                bw.Write(System.Text.Encoding.ASCII.GetBytes("D32H"))
                bw.Write(_keySize)
                ' Placeholder for the record count, patched at offset 8 once the merge knows it.
                bw.Write(0L)

                Dim pending As HashRec
                Dim havePending As Boolean = False

                Do
                    ' Linear scan for the smallest head across chunks; because each chunk is
                    ' sorted, records come out in global key order.
                    Dim min = -1
                    For i = 0 To readers.Count - 1
                        If alive(i) AndAlso (min < 0 OrElse
                           HashRecComparer.Instance.Compare(cur(i), cur(min)) < 0) Then
                            min = i
                        End If
                    Next
                    If min < 0 Then Exit Do

                    Dim r = cur(min)
                    alive(min) = HashUtil.ReadRec(readers(min), _keySize, cur(min))

                    ' Equal keys arrive next to each other, so duplicates collapse into pending,
                    ' which keeps the largest N: key A with N = 3 and key A with N = 5 give one
                    ' record A with N = 5.
                    If havePending AndAlso HashRecComparer.SameKey(pending, r) Then
                        If r.N > pending.N Then pending.N = r.N
                    Else
                        If havePending Then
                            HashUtil.WriteRec(bw, _keySize, pending)
                            unique += 1
                        End If
                        pending = r
                        havePending = True
                    End If
                Loop

                If havePending Then
                    HashUtil.WriteRec(bw, _keySize, pending)
                    unique += 1
                End If

                ' Pushes buffered records to the file before seeking back; offset 8 follows the
                ' four magic bytes and the Int32 key size.
                bw.Flush()
                bw.BaseStream.Position = 8
                bw.Write(unique)
            End Using
        Finally
            For Each r In readers
                r.Dispose()
            Next
            For Each f In _chunkFiles
                Try
                    File.Delete(f)
                Catch
                End Try
            Next
        End Try
        Return unique
    End Function

End Class
