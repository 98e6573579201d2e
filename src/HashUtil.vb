' Converts hashes between hex text, four 64-bit key words and the on-disk record form shared by
' HashDbBuilder and HashTableFile. A record is the key as 16 or 32 big-endian bytes, followed by N
' as a four-byte BinaryWriter integer.
Imports System.IO

Public Module HashUtil

    Public Function TryParseHex(ByVal hex As String, ByRef rec As HashRec) As Boolean
        If hex Is Nothing Then Return False
        Dim n = hex.Length
        ' Only 32 or 64 hex characters are accepted, giving two or four 16-character lanes; with
        ' 32 characters, K2 and K3 stay zero.
        If n <> 32 AndAlso n <> 64 Then Return False

        Dim lanes = n \ 16
        Dim k = New ULong() {0, 0, 0, 0}
        For lane = 0 To lanes - 1
            Dim v As ULong = 0
            For i = 0 To 15
                Dim c = hex(lane * 16 + i)
                Dim d As Integer
                ' Digit values come from character codes: "0" is 48, "a" is 97 - 87 = 10 and "A"
                ' is 65 - 55 = 10. The lane "0123456789abcdef" becomes K0 = &H0123456789ABCDEF.
                If c >= "0"c AndAlso c <= "9"c Then
                    d = AscW(c) - 48
                ElseIf c >= "a"c AndAlso c <= "f"c Then
                    d = AscW(c) - 87
                ElseIf c >= "A"c AndAlso c <= "F"c Then
                    d = AscW(c) - 55
                Else
                    ' A non-hex character returns False before rec is touched, so a failed parse
                    ' leaves rec unchanged.
                    Return False
                End If
                v = (v << 4) Or CULng(d)
            Next
            k(lane) = v
        Next

        rec.K0 = k(0)
        rec.K1 = k(1)
        rec.K2 = k(2)
        rec.K3 = k(3)
        Return True
    End Function

    Public Function IsHex(ByVal s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        For Each c In s
            If Not Uri.IsHexDigit(c) Then Return False
        Next
        Return True
    End Function

    Public Function ToHex(ByVal b As Byte()) As String
        Return BitConverter.ToString(b).Replace("-", "").ToLowerInvariant()
    End Function

    Friend Sub WriteRec(ByVal bw As BinaryWriter, ByVal keySize As Integer, ByRef r As HashRec)
        WriteBE(bw, r.K0)
        WriteBE(bw, r.K1)
        ' Any key size other than 32 writes only K0 and K1, giving a 16-byte key.
        If keySize = 32 Then
            WriteBE(bw, r.K2)
            WriteBE(bw, r.K3)
        End If
        bw.Write(r.N)
    End Sub

    Friend Function ReadRec(ByVal br As BinaryReader, ByVal keySize As Integer,
                            ByRef r As HashRec) As Boolean
        ' A short read at the end of the file returns False, which is how the merge in
        ' HashDbBuilder detects an exhausted chunk.
        Dim buf = br.ReadBytes(keySize + 4)
        If buf.Length < keySize + 4 Then Return False
        r.K0 = ReadBE(buf, 0)
        r.K1 = ReadBE(buf, 8)
        If keySize = 32 Then
            r.K2 = ReadBE(buf, 16)
            r.K3 = ReadBE(buf, 24)
        Else
            r.K2 = 0
            r.K3 = 0
        End If
        ' N sits right after the key bytes, at offset 16 or 32.
        r.N = BitConverter.ToInt32(buf, keySize)
        Return True
    End Function

    Private Sub WriteBE(ByVal bw As BinaryWriter, ByVal v As ULong)
        For i = 7 To 0 Step -1
            bw.Write(CByte((v >> (i * 8)) And 255UL))
        Next
    End Sub

    Private Function ReadBE(ByVal b As Byte(), ByVal offset As Integer) As ULong
        Dim r As ULong = 0
        For i = 0 To 7
            r = (r << 8) Or b(offset + i)
        Next
        Return r
    End Function

End Module
