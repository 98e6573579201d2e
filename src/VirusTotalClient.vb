' Queries the VirusTotal v3 REST API and turns its JSON into VtReport objects. Each public call
' builds its own HttpClient with the key header through NewClient and blocks on .Result. The
' response then goes through ReadJson, which turns quota and authorization errors into readable
' exceptions before deserializing into nested dictionaries. GetObj walks those dictionaries and
' returns Nothing for missing keys, so lookups can chain without checks, and StatsToReport totals
' the engine counts. UploadFile returns an analysis id that GetAnalysis can poll until Completed
' becomes True.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web.Script.Serialization

''' <summary>Resultado del análisis de un archivo en VirusTotal.</summary>
Public Class VtReport
    Public Property Found As Boolean
    ''' <summary>
    ''' Defaults to True, so a hash report, which never sets it, reads as finished. Only GetAnalysis
    ''' sets it to False, while the status is not "completed".
    ''' </summary>
    Public Property Completed As Boolean = True
    Public Property Malicious As Integer
    Public Property Suspicious As Integer
    Public Property Undetected As Integer
    Public Property Harmless As Integer
    Public Property Total As Integer
    Public Property PopularName As String = ""

    Public ReadOnly Property Summary As String
        Get
            If Not Found Then
                Return "VirusTotal no conoce este archivo todavía."
            ElseIf Not Completed Then
                Return "Análisis en curso en VirusTotal..."
            End If
            ' Example: Malicious 3, Total 70, Suspicious 1 and PopularName "x" give "3 de 70
            ' motores lo detectan como malicioso (1 sospechoso)" followed by a line
            ' "Clasificación: x".
            Return String.Format("{0} de {1} motores lo detectan como malicioso",
                                 Malicious, Total) &
                   If(Suspicious > 0, String.Format(" ({0} sospechoso)", Suspicious), "") &
                   If(PopularName <> "", vbCrLf & "Clasificación: " & PopularName, "")
        End Get
    End Property
End Class

''' <summary>
''' Cliente de la API v3 de VirusTotal: consulta por hash, subida de archivo
''' y apertura en el navegador.
''' </summary>
Public NotInheritable Class VirusTotalClient
    Private Shared ReadOnly Property Base As String
        Get
            Return Settings.Current.VirusTotalBaseUrl
        End Get
    End Property
    ' Límites: 32 MB para subida directa; hasta 650 MB con URL de subida grande.
    Private Const DirectLimit As Long = 32L * 1024 * 1024
    ''' <summary>
    ''' Files above DirectLimit are posted to a one-time URL fetched from files/upload_url. Files
    ''' above MaxLimit are refused before any request is made.
    ''' </summary>
    Private Const MaxLimit As Long = 650L * 1024 * 1024

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property HasApiKey As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Settings.Current.VirusTotalApiKey)
        End Get
    End Property

    Private Shared Function NewClient() As HttpClient
        Dim client As New HttpClient With {.Timeout = TimeSpan.FromMinutes(15)}
        client.DefaultRequestHeaders.Add("x-apikey", Settings.Current.VirusTotalApiKey.Trim())
        client.DefaultRequestHeaders.Add("User-Agent", "LannoRen/" & SelfUpdater.CurrentVersion.ToString())
        Return client
    End Function

    Public Shared Sub OpenInBrowser(sha256 As String)
        Process.Start("https://www.virustotal.com/gui/file/" & sha256)
    End Sub

    Public Shared Sub OpenUploadPage()
        Process.Start("https://www.virustotal.com/gui/home/upload")
    End Sub

    ''' <summary>Consulta el informe existente para un hash SHA-256.</summary>
    Public Shared Function GetFileReport(sha256 As String) As VtReport
        Using client = NewClient()
            ' A 404 means the hash is unknown and is reported as Found False instead of an error.
            ' Every other status goes through ReadJson.
            Dim resp = client.GetAsync(Base & "files/" & sha256).Result
            If resp.StatusCode = HttpStatusCode.NotFound Then
                Return New VtReport With {.Found = False}
            End If
            Dim json = ReadJson(resp)
            ' Because GetObj yields Nothing for missing levels, a response without attributes or
            ' stats gives a report with Found True and all counts zero, not an exception.
            Dim attributes = GetObj(GetObj(json, "data"), "attributes")
            Dim report = StatsToReport(GetObj(attributes, "last_analysis_stats"))
            Dim ptc = GetObj(attributes, "popular_threat_classification")
            If ptc IsNot Nothing AndAlso ptc.ContainsKey("suggested_threat_label") Then
                report.PopularName = CStr(ptc("suggested_threat_label"))
            End If
            Return report
        End Using
    End Function

    ''' <summary>Sube un archivo a VirusTotal para su análisis. Devuelve el id del análisis.</summary>
    Public Shared Function UploadFile(filePath As String) As String
        Dim size = New FileInfo(filePath).Length
        If size > MaxLimit Then
            Throw New InvalidOperationException("VirusTotal acepta archivos de hasta 650 MB.")
        End If
        Using client = NewClient()
            Dim uploadUrl = Base & "files"
            If size > DirectLimit Then
                ' For large files the upload URL is read from the "data" field of that response
                ' and replaces the standard files endpoint.
                uploadUrl = CStr(ReadJson(client.GetAsync(Base & "files/upload_url").Result)("data"))
            End If
            Using fs = File.OpenRead(filePath)
                Using content = New MultipartFormDataContent()
                    content.Add(New StreamContent(fs), "file", Path.GetFileName(filePath))
                    Dim resp = client.PostAsync(uploadUrl, content).Result
                    ' The returned id identifies the queued analysis for GetAnalysis, not the file
                    ' hash.
                    Return CStr(GetObj(ReadJson(resp), "data")("id"))
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Consulta el estado de un análisis pendiente.</summary>
    Public Shared Function GetAnalysis(analysisId As String) As VtReport
        Using client = NewClient()
            Dim json = ReadJson(client.GetAsync(Base & "analyses/" & analysisId).Result)
            Dim attributes = GetObj(GetObj(json, "data"), "attributes")
            Dim report = StatsToReport(GetObj(attributes, "stats"))
            ' The counts are filled even while the analysis is queued. Completed is True only when
            ' the status equals "completed" exactly.
            report.Completed = (CStr(attributes("status")) = "completed")
            Return report
        End Using
    End Function

    Private Shared Function ReadJson(resp As HttpResponseMessage) As Dictionary(Of String, Object)
        Dim body = resp.Content.ReadAsStringAsync().Result
        ' The body is read before any status check so the generic error message can include it. A
        ' 429 response signals that the quota was exceeded and is checked first.
        If resp.StatusCode = CType(429, HttpStatusCode) Then
            Throw New InvalidOperationException("Se superó la cuota de la API de VirusTotal. Esperá un minuto e intentá de nuevo.")
        End If
        If resp.StatusCode = HttpStatusCode.Unauthorized OrElse resp.StatusCode = HttpStatusCode.Forbidden Then
            Throw New InvalidOperationException("La API key de VirusTotal no es válida.")
        End If
        If Not resp.IsSuccessStatusCode Then
            Throw New InvalidOperationException(String.Format("VirusTotal respondió {0}: {1}", CInt(resp.StatusCode), body))
        End If
        ' MaxJsonLength is raised to Integer.MaxValue so large bodies are not rejected. JSON
        ' objects come back as Dictionary(Of String, Object), which GetObj relies on.
        Return (New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}).Deserialize(Of Dictionary(Of String, Object))(body)
    End Function

    Private Shared Function GetObj(d As Dictionary(Of String, Object), key As String) As Dictionary(Of String, Object)
        If d Is Nothing OrElse Not d.ContainsKey(key) Then Return Nothing
        Return TryCast(d(key), Dictionary(Of String, Object))
    End Function

    Private Shared Function StatsToReport(stats As Dictionary(Of String, Object)) As VtReport
        Dim report As New VtReport With {.Found = True}
        If stats Is Nothing Then Return report
        For Each kv As KeyValuePair(Of String, Object) In stats
            Dim value As Integer = 0
            ' Values arrive as boxed numbers. Converting through a string with TryParse leaves 0
            ' for anything that is not an integer.
            Integer.TryParse(Convert.ToString(kv.Value), value)
            Select Case kv.Key
                Case "malicious" : report.Malicious = value
                Case "suspicious" : report.Suspicious = value
                Case "undetected" : report.Undetected = value
                Case "harmless" : report.Harmless = value
            End Select
            ' Total adds every stats key except these four outcomes. For example, malicious 5,
            ' suspicious 1, undetected 60, harmless 0 and timeout 3 give Total 66.
            If kv.Key <> "type-unsupported" AndAlso kv.Key <> "failure" AndAlso
               kv.Key <> "timeout" AndAlso kv.Key <> "confirmed-timeout" Then
                report.Total += value
            End If
        Next
        Return report
    End Function

End Class
