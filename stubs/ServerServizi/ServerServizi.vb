' STAND-IN SERVER for the network services MonitorPC talks to and that cannot be had here.
' A console program on HttpListener, bound to the loopback address given on its command line:
'     ServerServizi.exe http://127.0.0.1:8765/ <cartella>
' The program reaches it through SOLLAZO_LICENZE_URL (licence service) and MONITORPC_SERVIZI_URL
' (public services, asked as <address>/<host>/<path>).
' - /api/...                 the licence service: every call is refused with an HTTP error and
'                            {"errore": "..."}; it never signs a state, a licence or a trial.
' - IP services' hosts       the caller's own address, as this server sees it.
' - ipinfo.io/<ip>/json      org, city, region and country from prefissi.txt beside this
'                            program, or {"ip": ..., "bogon": true} where no row matches.
' - any other host/path      the file <cartella>/<host>/<path>, 404 where there is none.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

Public NotInheritable Class ServerServizi
    Implements IDisposable

    Public Const RIFIUTO As String = "Servizio licenze sostitutivo: la richiesta e' rifiutata, qui non si concedono licenze ne' prove."

    ''' <summary>Hosts of the public-IP services that IpPubblico asks.</summary>
    Private Shared ReadOnly ServiziIp As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "api.ipify.org", "checkip.amazonaws.com", "ipv4.icanhazip.com", "api6.ipify.org", "ipv6.icanhazip.com"}

    Private Shared ReadOnly Json As New JavaScriptSerializer()
    Private ReadOnly _ascolto As New HttpListener()
    Private ReadOnly _cartella As String
    Private ReadOnly _prefissi As New List(Of String())

    Public Sub New(indirizzo As String, cartella As String)
        _cartella = Path.GetFullPath(cartella)
        _ascolto.Prefixes.Add(If(indirizzo.EndsWith("/"), indirizzo, indirizzo & "/"))
        Dim tabella = Path.Combine(Path.GetDirectoryName(GetType(ServerServizi).Assembly.Location), "prefissi.txt")
        For Each riga In File.ReadAllLines(tabella)
            If riga.Trim() = "" OrElse riga.StartsWith("#") Then Continue For
            _prefissi.Add(riga.Split(";"c))
        Next
    End Sub

    Public Sub Avvia()
        _ascolto.Start()
        _ascolto.BeginGetContext(AddressOf Richiesta, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _ascolto.Close()
    End Sub

    Private Sub Richiesta(esito As IAsyncResult)
        Dim contesto As HttpListenerContext
        Try
            contesto = _ascolto.EndGetContext(esito)
            _ascolto.BeginGetContext(AddressOf Richiesta, Nothing)
        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            Return
        End Try
        Using risposta = contesto.Response
            Try
                Rispondi(contesto.Request, risposta)
            Catch ex As Exception
                Scrivi(risposta, 500, "text/plain", ex.Message)
            End Try
        End Using
    End Sub

    Private Sub Rispondi(richiesta As HttpListenerRequest, risposta As HttpListenerResponse)
        Dim parti = richiesta.Url.AbsolutePath.TrimStart("/"c).Split({"/"c}, 2)
        Dim host = Uri.UnescapeDataString(parti(0))
        Dim percorso = If(parti.Length > 1, Uri.UnescapeDataString(parti(1)), "")

        If host = "api" Then
            Scrivi(risposta, 403, "application/json", Json.Serialize(New Dictionary(Of String, Object) From {{"errore", RIFIUTO}}))
        ElseIf ServiziIp.Contains(host) Then
            Dim chiamante = richiesta.RemoteEndPoint.Address
            If chiamante.IsIPv4MappedToIPv6 Then chiamante = chiamante.MapToIPv4()
            Scrivi(risposta, 200, "text/plain", chiamante.ToString() & vbLf)
        ElseIf host.Equals("ipinfo.io", StringComparison.OrdinalIgnoreCase) AndAlso percorso.EndsWith("/json") Then
            Scrivi(risposta, 200, "application/json", Json.Serialize(InfoIp(percorso.Substring(0, percorso.Length - 5))))
        Else
            Dim file = Path.Combine(_cartella, host, percorso.TrimEnd("/"c))
            If host = "" OrElse Not IO.File.Exists(file) Then
                Scrivi(risposta, 404, "text/plain", "non trovato")
            Else
                Dim contenuto = IO.File.ReadAllBytes(file)
                risposta.StatusCode = 200
                risposta.ContentLength64 = contenuto.Length
                risposta.OutputStream.Write(contenuto, 0, contenuto.Length)
            End If
        End If
    End Sub

    Private Function InfoIp(testo As String) As Dictionary(Of String, Object)
        Dim ip As IPAddress = Nothing
        If IPAddress.TryParse(testo, ip) Then
            For Each riga In _prefissi
                If Contiene(riga(0), ip) Then
                    Return New Dictionary(Of String, Object) From {
                        {"ip", ip.ToString()}, {"org", riga(1)}, {"city", riga(2)}, {"region", riga(3)}, {"country", riga(4)}}
                End If
            Next
        End If
        Return New Dictionary(Of String, Object) From {{"ip", testo}, {"bogon", True}}
    End Function

    ''' <summary>True if ip lies in the network written as address/length.</summary>
    Private Shared Function Contiene(rete As String, ip As IPAddress) As Boolean
        Dim pezzi = rete.Split("/"c)
        Dim inizio = IPAddress.Parse(pezzi(0)).GetAddressBytes()
        Dim cercato = ip.GetAddressBytes()
        If inizio.Length <> cercato.Length Then Return False
        Dim bit = Integer.Parse(pezzi(1))
        For i = 0 To inizio.Length - 1
            Dim maschera = If(bit >= 8, &HFF, If(bit <= 0, 0, (&HFF << (8 - bit)) And &HFF))
            If (inizio(i) And maschera) <> (cercato(i) And maschera) Then Return False
            bit -= 8
        Next
        Return True
    End Function

    Private Shared Sub Scrivi(risposta As HttpListenerResponse, stato As Integer, tipo As String, testo As String)
        Dim dati = Encoding.UTF8.GetBytes(testo)
        risposta.StatusCode = stato
        risposta.ContentType = tipo & "; charset=utf-8"
        risposta.ContentLength64 = dati.Length
        risposta.OutputStream.Write(dati, 0, dati.Length)
    End Sub
End Class

Public Module Programma
    Public Sub Main(argomenti As String())
        If argomenti.Length < 2 Then
            Console.Error.WriteLine("uso: ServerServizi.exe http://127.0.0.1:<porta>/ <cartella>")
            Environment.Exit(2)
        End If
        Using server As New ServerServizi(argomenti(0), argomenti(1))
            server.Avvia()
            Console.WriteLine("ServerServizi in ascolto su " & argomenti(0))
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
