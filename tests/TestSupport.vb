''' <summary>
''' The program keeps its state in AppPaths.BaseDir and in Settings.Current, so every test class
''' is in this one collection and runs alone; the stand-in server ends with the collection.
''' </summary>
<CollectionDefinition("Ixdario")>
Public Class IxdarioCollection
    Implements ICollectionFixture(Of IxdarioCollection.ServerOwner)

    Public Class ServerOwner
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
            StopStubServer()
        End Sub
    End Class
End Class

''' <summary>Clean state, files made by the tests and the HTTP stand-in server.</summary>
Public Module TestSupport
    Public Const StubKey As String = "clave-de-prueba"
    Public Const StubUrl As String = "http://127.0.0.1:18765/"
    Public ReadOnly StubRoot As String = Path.Combine(Path.GetTempPath(), "ixdario-stub-www")
    Private _server As Process
    ''' <summary>The tests' build folder (the assembly itself runs from a shadow copy).</summary>
    Public ReadOnly TestBin As String = Path.GetDirectoryName(New Uri(GetType(TestSupport).Assembly.CodeBase).LocalPath)

    ''' <summary>Empties the program's data folder and settings; returns a new work folder.</summary>
    Public Function ResetState() As String
        BackgroundScanner.Stop()
        RealTimeProtection.Stop()
        If Directory.Exists(AppPaths.BaseDir) Then Directory.Delete(AppPaths.BaseDir, True)
        SetShared(GetType(Settings), "_current", Nothing)
        ' exclusiones.ini is read again at once instead of after its 3-second pause.
        SetShared(GetType(ExclusionsFile), "_lastCheck", Date.MinValue)
        SignatureDatabase.LoadFromDisk()
        With Settings.Current
            .ClamAvEnabled = False
            .VirusShareEnabled = False
            .AskOnDetection = False
        End With
        Dim work = Path.Combine(Path.GetTempPath(), "ixdario-test", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        Return work
    End Function

    Public Sub SetShared(t As Type, field As String, value As Object)
        t.GetField(field, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    Public Function WriteFile(folder As String, name As String, content As String) As String
        Dim p = Path.Combine(folder, name)
        File.WriteAllText(p, content)
        Return p
    End Function

    Public Function Md5Of(p As String) As String
        Return Scanner.ComputeHash(p, MD5.Create())
    End Function

    Public Function Sha256Of(p As String) As String
        Return Scanner.SafeHash(p)
    End Function

    Public Function HexBytes(hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    ''' <summary>A ClamAV database: the 512-byte "ClamAV-VDB" header and a tar, gzip-compressed or plain.</summary>
    Public Sub WriteCvd(target As String, gzip As Boolean, ParamArray entries As String())
        Dim tar As New MemoryStream()
        For i = 0 To entries.Length - 1 Step 2
            Dim data = Encoding.ASCII.GetBytes(entries(i + 1))
            Dim h(511) As Byte
            Encoding.ASCII.GetBytes(entries(i)).CopyTo(h, 0)
            Encoding.ASCII.GetBytes(Convert.ToString(data.Length, 8).PadLeft(11, "0"c)).CopyTo(h, 124)
            h(156) = AscW("0"c)
            Encoding.ASCII.GetBytes("ustar").CopyTo(h, 257)
            tar.Write(h, 0, 512)
            tar.Write(data, 0, data.Length)
            tar.Write(New Byte(511) {}, 0, (512 - data.Length Mod 512) Mod 512)
        Next
        tar.Write(New Byte(1023) {}, 0, 1024)
        Using fs = File.Create(target)
            fs.Write(Encoding.ASCII.GetBytes("ClamAV-VDB:15 Dec 2026 10-00 +0000:1:2:90:x:x:test:0".PadRight(512)), 0, 512)
            If gzip Then
                Using gz As New GZipStream(fs, CompressionMode.Compress, True)
                    tar.WriteTo(gz)
                End Using
            Else
                tar.WriteTo(fs)
            End If
        End Using
    End Sub

    ''' <summary>Starts the HTTP stand-in once, serving a fresh StubRoot.</summary>
    Public Sub StartStubServer()
        If Directory.Exists(StubRoot) Then Directory.Delete(StubRoot, True)
        Directory.CreateDirectory(StubRoot)
        If _server IsNot Nothing AndAlso Not _server.HasExited Then Return
        Dim exe = Path.Combine(TestBin, "HttpStub.exe")
        _server = Process.Start(New ProcessStartInfo(exe, "18765 """ & StubRoot & """ " & StubKey) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The first line is printed once the listener runs.
        _server.StandardOutput.ReadLine()
        Threading.ThreadPool.QueueUserWorkItem(Sub() _server.StandardOutput.ReadToEnd())
    End Sub

    Public Sub StopStubServer()
        If _server IsNot Nothing AndAlso Not _server.HasExited Then _server.Kill()
    End Sub

    ''' <summary>Waits up to the given seconds for the condition, pumping window messages.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function
End Module
