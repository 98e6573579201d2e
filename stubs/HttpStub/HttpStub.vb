''' <summary>
''' Stand-in, on 127.0.0.1, for the servers that the program reaches over HTTP:
'''  - a static file server for a folder (VirusShare blocks, ClamAV main.cvd / daily.cvd, extra
'''    lists, version.xml and the installer), with Last-Modified, 304 for an unchanged
'''    If-Modified-Since and 404 for a missing file;
'''  - the VirusTotal v3 calls that VirusTotalClient makes under /api/v3/ (files/{sha256},
'''    files, files/upload_url, analyses/{id}), checked against an API key. Uploaded files are
'''    kept by their SHA-256 and each verdict is computed from their bytes: the EICAR test
'''    string makes a file malicious.
''' Uso: HttpStub.exe PUERTO CARPETA API_KEY
''' </summary>
Module HttpStub
    Private Const Engines As Integer = 70
    Private _root As String, _key As String, _prefix As String
    Private ReadOnly _uploads As New Dictionary(Of String, Byte())

    Sub Main(args As String())
        _prefix = "http://127.0.0.1:" & args(0) & "/"
        _root = Path.GetFullPath(args(1))
        _key = args(2)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(_prefix)
        listener.Start()
        Console.WriteLine("Sirviendo " & _root & " en " & _prefix)
        Do
            Dim ctx = listener.GetContext()
            Try
                Serve(ctx.Request, ctx.Response)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                ctx.Response.StatusCode = 500
            End Try
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub Serve(req As HttpListenerRequest, resp As HttpListenerResponse)
        Dim p = Uri.UnescapeDataString(req.Url.AbsolutePath)
        Console.WriteLine(req.HttpMethod & " " & p)
        If p.StartsWith("/api/v3/") Then
            VirusTotal(req, resp, p.Substring(8))
            Return
        End If
        Dim target = Path.Combine(_root, p.TrimStart("/"c))
        If Not File.Exists(target) Then
            resp.StatusCode = 404
            Return
        End If
        ' HTTP dates carry whole seconds.
        Dim modified = File.GetLastWriteTimeUtc(target)
        modified = modified.AddTicks(-(modified.Ticks Mod TimeSpan.TicksPerSecond))
        resp.AddHeader("Last-Modified", modified.ToString("R"))
        Dim since As Date
        If Date.TryParse(req.Headers("If-Modified-Since"), CultureInfo.InvariantCulture,
                         DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, since) AndAlso modified <= since Then
            resp.StatusCode = 304
            Return
        End If
        Dim data = File.ReadAllBytes(target)
        resp.ContentLength64 = data.Length
        resp.OutputStream.Write(data, 0, data.Length)
    End Sub

    Private Sub VirusTotal(req As HttpListenerRequest, resp As HttpListenerResponse, p As String)
        If req.Headers("x-apikey") <> _key Then
            Reply(resp, 401, "{""error"":{""code"":""WrongCredentialsError"",""message"":""Wrong API key""}}")
        ElseIf req.HttpMethod = "POST" AndAlso p = "files" Then
            Dim data = UploadedFile(req)
            Dim sha = BitConverter.ToString(SHA256.Create().ComputeHash(data)).Replace("-", "").ToLowerInvariant()
            _uploads(sha) = data
            Reply(resp, 200, "{""data"":{""type"":""analysis"",""id"":""an-" & sha & """}}")
        ElseIf p = "files/upload_url" Then
            Reply(resp, 200, "{""data"":""" & _prefix & "api/v3/files""}")
        ElseIf p.StartsWith("files/") AndAlso _uploads.ContainsKey(p.Substring(6).ToLowerInvariant()) Then
            Dim data = _uploads(p.Substring(6).ToLowerInvariant())
            Reply(resp, 200, "{""data"":{""type"":""file"",""attributes"":{""last_analysis_stats"":" & Stats(data) &
                  If(IsEicar(data), ",""popular_threat_classification"":{""suggested_threat_label"":""virus.eicar/test""}", "") & "}}}")
        ElseIf p.StartsWith("analyses/an-") AndAlso _uploads.ContainsKey(p.Substring(12)) Then
            Reply(resp, 200, "{""data"":{""type"":""analysis"",""attributes"":{""status"":""completed"",""stats"":" & Stats(_uploads(p.Substring(12))) & "}}}")
        Else
            Reply(resp, 404, "{""error"":{""code"":""NotFoundError"",""message"":""Not found""}}")
        End If
    End Sub

    Private Function IsEicar(data As Byte()) As Boolean
        Return Encoding.ASCII.GetString(data).Contains("EICAR-STANDARD-ANTIVIRUS-TEST-FILE")
    End Function

    Private Function Stats(data As Byte()) As String
        Dim malicious = If(IsEicar(data), Engines - 8, 0)
        Return String.Format("{{""malicious"":{0},""suspicious"":0,""undetected"":{1},""harmless"":0,""timeout"":0,""type-unsupported"":3}}",
                             malicious, Engines - malicious)
    End Function

    ''' <summary>The bytes of the multipart part named "file".</summary>
    Private Function UploadedFile(req As HttpListenerRequest) As Byte()
        Dim boundary = Regex.Match(req.ContentType, "boundary=""?([^"";]+)").Groups(1).Value
        Dim body As Byte()
        Using ms As New MemoryStream()
            req.InputStream.CopyTo(ms)
            body = ms.ToArray()
        End Using
        ' Latin-1 keeps one character per byte, so text positions are byte positions.
        Dim text = Encoding.GetEncoding(28591).GetString(body)
        Dim part = Regex.Match(text, "name=""?file""?[;\r]").Index
        Dim start = text.IndexOf(vbCrLf & vbCrLf, part) + 4
        Dim [end] = text.IndexOf(vbCrLf & "--" & boundary, start)
        Return body.Skip(start).Take([end] - start).ToArray()
    End Function

    Private Sub Reply(resp As HttpListenerResponse, status As Integer, json As String)
        Dim b = Encoding.UTF8.GetBytes(json)
        resp.StatusCode = status
        resp.ContentType = "application/json"
        resp.ContentLength64 = b.Length
        resp.OutputStream.Write(b, 0, b.Length)
    End Sub
End Module
