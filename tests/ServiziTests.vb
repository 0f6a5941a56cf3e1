Imports System.Net
Imports System.Net.Sockets

''' <summary>Avvia il server sostitutivo dei servizi su una porta libera di loopback e vi punta il programma.</summary>
Public NotInheritable Class ServerDiProva
    Implements IDisposable

    ''' <summary>
    ''' Per-instance root handed to the substitute server; a fresh GUID in N format (32 hex digits,
    ''' no dashes) keeps repeated runs from sharing files.
    ''' </summary>
    Public ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "MonitorPC.Tests", Guid.NewGuid().ToString("N"), "servita")
    Private ReadOnly _server As ServerServizi.ServerServizi

    ''' <summary>
    ''' The order of steps matters: the free port is found first and the server is started on it,
    ''' and only after Avvia are both service variables pointed at it.
    ''' </summary>
    Public Sub New()
        Dim libera As New TcpListener(IPAddress.Loopback, 0)
        libera.Start()
        Dim indirizzo = "http://127.0.0.1:" & CType(libera.LocalEndpoint, IPEndPoint).Port
        libera.Stop()
        Directory.CreateDirectory(Cartella)
        _server = New ServerServizi.ServerServizi(indirizzo & "/", Cartella)
        _server.Avvia()
        Environment.SetEnvironmentVariable("SOLLAZO_LICENZE_URL", indirizzo)
        Environment.SetEnvironmentVariable("MONITORPC_SERVIZI_URL", indirizzo)
    End Sub

    Public Sub Servi(host As String, percorso As String, testo As String)
        Dim percorsoFile = Path.Combine(Cartella, host, percorso)
        Directory.CreateDirectory(Path.GetDirectoryName(percorsoFile))
        File.WriteAllText(percorsoFile, testo)
    End Sub

    ''' <summary>
    ''' Setting the variables to Nothing removes them from the process environment, so later code no
    ''' longer resolves to the stopped server.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SOLLAZO_LICENZE_URL", Nothing)
        Environment.SetEnvironmentVariable("MONITORPC_SERVIZI_URL", Nothing)
        _server.Dispose()
    End Sub
End Class

''' <summary>IP pubblico, elenchi di minacce e servizio licenze, contro il server sostitutivo.</summary>
Public Class ServiziTests
    Implements IClassFixture(Of ServerDiProva)

    ''' <summary>
    ''' Through IClassFixture, xUnit builds one ServerDiProva for every test in this class, so files
    ''' served by one test stay visible to the others.
    ''' </summary>
    Private ReadOnly _server As ServerDiProva

    Public Sub New(server As ServerDiProva)
        _server = server
    End Sub

    <Fact>
    Public Sub IpPubblico_IndirizzoEDettagli_RiusatiSeNonCambia()
        ' .Result blocks until the lookup ends; with no previous record every field comes from the
        ' substitute service, which reports no IPv6.
        Dim info = IpPubblico.LeggiAsync(Nothing).Result
        Assert.Equal("127.0.0.1", info.Ipv4)
        Assert.Null(info.Ipv6)
        Assert.Equal("AS0 Loopback di questa macchina (servizio sostitutivo)", info.Organizzazione)
        Assert.Equal("Localhost, Loopback, ZZ", info.Localita)

        ' A previous record with the same IPv4 keeps its organization and location, which the
        ' second call returns instead of the service's values.
        Dim precedente As New InfoIpPubblico With {.Ipv4 = "127.0.0.1", .Organizzazione = "Gia' nota", .Localita = "Altrove"}
        Dim seconda = IpPubblico.LeggiAsync(precedente).Result
        Assert.Equal("Gia' nota", seconda.Organizzazione)
        Assert.Equal("Altrove", seconda.Localita)
    End Sub

    <Fact>
    Public Sub ListeMinacce_ScaricaEContaPerFormato_TieneIlVecchioSeFallisce()
        ' Each body mixes valid and invalid lines. Feodo counts 1 because its comment and non-ip
        ' lines are skipped, and IPsum counts both its tab- and space-separated lines (2).
        ' Spamhaus counts 1, since the metadata object has no cidr, and the hosts line without a
        ' name is skipped (1). x.y is refused, leaving 2 phishing domains.
        _server.Servi("feodotracker.abuse.ch", "downloads/ipblocklist.txt", "# Feodo" & vbLf & "198.51.100.66" & vbLf & "non-ip" & vbLf)
        _server.Servi("raw.githubusercontent.com", "stamparm/ipsum/master/levels/3.txt", "192.0.2.44" & vbTab & "3" & vbLf & "192.0.2.45 7" & vbLf)
        _server.Servi("www.spamhaus.org", "drop/drop_v4.json",
                      "{""cidr"": ""203.0.113.0/24"", ""sblid"": ""SBL1""}" & vbLf & "{""type"": ""metadata""}" & vbLf)
        _server.Servi("urlhaus.abuse.ch", "downloads/hostfile", "# hosts" & vbLf & "127.0.0.1" & vbTab & "malware.example" & vbLf & "127.0.0.1" & vbLf)
        _server.Servi("raw.githubusercontent.com", "Phishing-Database/Phishing.Database/master/phishing-domains-ACTIVE.txt",
                      "banca-finta.example" & vbLf & "x.y" & vbLf & "posta-finta.example" & vbLf)
        ' A separate data folder where et_compromessi.txt is seeded as an older copy; that source
        ' is not served, so only the seeded file remains.
        Dim cartella = Path.Combine(Path.GetTempPath(), "MonitorPC.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(cartella)
        File.WriteAllText(Path.Combine(cartella, "et_compromessi.txt"), "198.51.100.99" & vbLf)

        Dim liste As New ListeMinacce(cartella, 12, True, True)
        liste.AggiornaAsync(True).Wait()
        ' Keyed by file name; ToDictionary throws on a duplicate key, so each source needs a
        ' distinct file.
        Dim fonti = liste.Fonti.ToDictionary(Function(f) f.NomeFile)

        Assert.Equal(1, fonti("feodo.txt").Voci)
        Assert.Equal(2, fonti("ipsum3.txt").Voci)
        Assert.Equal(1, fonti("spamhaus_drop.json").Voci)
        Assert.Equal(1, fonti("urlhaus.txt").Voci)
        Assert.Equal(2, fonti("phishing_database.txt").Voci)
        Assert.All({"feodo.txt", "ipsum3.txt", "spamhaus_drop.json", "urlhaus.txt", "phishing_database.txt"},
                   Sub(n) Assert.Equal("", fonti(n).Errore))
        ' Not served: the old copy stays and still counts, the error is reported.
        Assert.StartsWith("download non riuscito", fonti("et_compromessi.txt").Errore)
        Assert.Equal(1, fonti("et_compromessi.txt").Voci)
        ' ThreatFox is neither served nor seeded, so besides the error it has no update time.
        Assert.StartsWith("download non riuscito", fonti("threatfox.txt").Errore)
        Assert.False(fonti("threatfox.txt").Aggiornata.HasValue)
        Assert.Same(fonti("spamhaus_drop.json"), liste.Indice.CercaIp(IPAddress.Parse("203.0.113.77")))
    End Sub

    <Fact>
    Public Sub Licenza_RifiutoDelServizio_MessaggioEProvaAllAvvio()
        ' The substitute server answers every license call with its RIFIUTO text. Raggiunto is
        ' true because the service was reached even though Ok is false, and GestioneLicenza.Attiva
        ' returns that text directly.
        Dim client = GestioneLicenza.Client
        Dim attivazione = client.Attiva("ABCD-1234")
        Assert.False(attivazione.Ok)
        Assert.True(attivazione.Raggiunto)
        Assert.Equal(ServerServizi.ServerServizi.RIFIUTO, attivazione.Messaggio)
        Assert.Equal(ServerServizi.ServerServizi.RIFIUTO, GestioneLicenza.Attiva("ABCD-1234"))
        Assert.Equal(ServerServizi.ServerServizi.RIFIUTO, client.Rilascia("ABCD-1234").Messaggio)
        Dim registrazione = client.Registra(New DatiRegistrazione With {.Nome = "Mario", .Cognome = "Rossi",
            .Email = "mario@example.com", .Azienda = "Rossi Srl", .AccettaPrivacy = True, .AccettaGdpr = True})
        Assert.False(registrazione.Ok)
        Assert.Equal(ServerServizi.ServerServizi.RIFIUTO, registrazione.Messaggio)

        ' At startup the refused contact still sets VerificataOnline, and the license falls back
        ' to a trial with all GIORNI_PROVA days left.
        Dim avvio = GestioneLicenza.ContattaServizio()
        Assert.False(avvio.Ok)
        Assert.True(GestioneLicenza.VerificataOnline)
        Dim situazione = GestioneLicenza.Situazione()
        Assert.Equal(StatoLicenza.Prova, situazione.Stato)
        Assert.Equal(GestioneLicenza.GIORNI_PROVA, situazione.GiorniRimasti)
    End Sub

End Class
