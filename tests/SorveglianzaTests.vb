Imports System.Net

''' <summary>
''' Sorveglianza e indice delle minacce: liste scritte dal test nella sua cartella dati, cache DNS
''' da un file in formato hosts (MONITORPC_HOSTS, letto dallo stand-in di System.Management).
''' </summary>
Public Class SorveglianzaTests

    ''' <summary>
    ''' Two sources that differ only in level; the tests compare with Assert.Same, so the instance
    ''' returned shows which source won.
    ''' </summary>
    Private ReadOnly pericolosa As New FonteMinacce With {.Nome = "A", .Livello = LivelloRischio.Pericoloso}
    Private ReadOnly sospetta As New FonteMinacce With {.Nome = "B", .Livello = LivelloRischio.Sospetto}

    Private Shared Function CartellaElenchi(phishing As String) As String
        Dim cartella = Path.Combine(Path.GetTempPath(), "MonitorPC.Tests", Guid.NewGuid().ToString("N"), "elenchi")
        Directory.CreateDirectory(cartella)
        File.WriteAllText(Path.Combine(cartella, "feodo.txt"), "# Feodo" & vbLf & "198.51.100.66" & vbLf)
        File.WriteAllText(Path.Combine(cartella, "spamhaus_drop.json"), "{""cidr"": ""203.0.113.128/25"", ""sblid"": ""SBL1""}" & vbLf)
        File.WriteAllText(Path.Combine(cartella, "et_compromessi.txt"), "")
        File.WriteAllText(Path.Combine(cartella, "ipsum3.txt"), "198.51.100.66" & vbTab & "5" & vbLf & "192.0.2.44" & vbTab & "3" & vbLf)
        File.WriteAllText(Path.Combine(cartella, "phishing_database.txt"), phishing)
        Return cartella
    End Function

    ''' <summary>
    ''' Loads the lists from that folder, points MONITORPC_HOSTS at a temporary hosts-format file
    ''' and runs one analysis; the Finally clears the variable even if Analizza throws.
    ''' </summary>
    Private Shared Function Analizza(hosts As String, connessioni As List(Of Connessione)) As List(Of Avviso)
        ' google.com is listed on purpose: the tests expect no alert for it or its subdomains.
        Dim liste As New ListeMinacce(CartellaElenchi("banca-finta.example" & vbLf & "google.com" & vbLf), 12, True, False)
        liste.AggiornaAsync(False).Wait()
        Dim fileHosts = Path.Combine(Path.GetTempPath(), "MonitorPC.Tests", Guid.NewGuid().ToString("N") & ".hosts")
        File.WriteAllText(fileHosts, hosts)
        Environment.SetEnvironmentVariable("MONITORPC_HOSTS", fileHosts)
        Try
            Return New Sorveglianza(liste).Analizza(connessioni)
        Finally
            Environment.SetEnvironmentVariable("MONITORPC_HOSTS", Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Builds an established TCP connection from a fixed local endpoint, so only the remote address
    ''' and port vary between cases.
    ''' </summary>
    Private Shared Function Verso(ip As String, porta As Integer) As Connessione
        Return New Connessione With {.Protocollo = "TCP", .IndirizzoLocale = IPAddress.Parse("192.0.2.2"), .PortaLocale = 50000,
                                     .IndirizzoRemoto = IPAddress.Parse(ip), .PortaRemota = porta, .Processo = "prova", .Stato = "Stabilita"}
    End Function

    <Fact>
    Public Sub Dns_AvvisaSoloPerIlDominioInElenco()
        ' Of the four entries only banca-finta.example is alerted. mail.google.com falls under the
        ' listed but ignored google.com, sito-qualunque.example is in no list, and both
        ' banca-finta lines collapse into one alert.
        Dim avvisi = Analizza("203.0.113.7 banca-finta.example" & vbLf &
                              "203.0.113.8 mail.google.com" & vbLf &
                              "203.0.113.9 sito-qualunque.example" & vbLf &
                              "2001:db8::7 banca-finta.example", New List(Of Connessione))
        Dim dns = Assert.Single(avvisi)
        Assert.Equal("DNS", dns.Origine)
        Assert.Equal(LivelloRischio.Pericoloso, dns.Livello)
        Assert.Equal("il PC ha cercato banca-finta.example, in elenco Phishing.Database: sito di phishing o truffa (Phishing.Database)", dns.Motivo)
        ' A name with several addresses gives one alert listing them all, and its key leaves them out.
        Assert.Equal("2001:db8::7, 203.0.113.7", dns.Indirizzo)
        Assert.Equal(New Avviso With {.Livello = dns.Livello, .Origine = "DNS", .Host = dns.Host, .Motivo = dns.Motivo, .Indirizzo = "altro"}.Chiave, dns.Chiave)
        ' A subdomain of a listed name is found through its parent.
        Dim sotto = Assert.Single(Analizza("203.0.113.7 login.banca-finta.example", New List(Of Connessione)))
        ' Host keeps the full name looked up, not the listed parent it matched.
        Assert.Equal("login.banca-finta.example", sotto.Host)
    End Sub

    <Fact>
    Public Sub Connessioni_IpInElencoPorteTldEPunycode()
        ' Cases by index: 0 is in Feodo and IPsum, 1 falls in the Spamhaus /25, 2 is IPsum only
        ' and 3 uses port 4444. 4 to 6 are named through the hosts file, 7 is private on port
        ' 4444, and 8 resolves to the phishing domain.
        Dim elenco As New List(Of Connessione) From {
            Verso("198.51.100.66", 443), Verso("203.0.113.200", 443), Verso("192.0.2.44", 80),
            Verso("198.51.100.10", 4444), Verso("198.51.100.11", 443), Verso("198.51.100.12", 443),
            Verso("198.51.100.13", 443), Verso("10.1.2.3", 4444), Verso("198.51.100.14", 443)}
        Dim avvisi = Analizza("198.51.100.11 offerte.top" & vbLf & "198.51.100.12 xn--pple-43d.com" & vbLf &
                              "198.51.100.13 sito.topo" & vbLf & "198.51.100.14 banca-finta.example", elenco)
        ' Only connection alerts are kept, since the banca-finta.example hosts entry also yields a
        ' DNS alert; ToDictionary allows one connection alert per address.
        Dim perIndirizzo = avvisi.Where(Function(a) a.Origine = "Connessione").ToDictionary(Function(a) a.Indirizzo)

        ' The higher level wins: Feodo (dangerous) over IPsum (suspect).
        Assert.Equal(LivelloRischio.Pericoloso, perIndirizzo("198.51.100.66").Livello)
        Assert.Equal("IP in elenco Feodo Tracker: server di comando di una botnet (abuse.ch)", perIndirizzo("198.51.100.66").Motivo)
        Assert.Equal(LivelloRischio.Pericoloso, perIndirizzo("203.0.113.200").Livello)
        Assert.Equal(LivelloRischio.Sospetto, perIndirizzo("192.0.2.44").Livello)
        Assert.Equal("porta 4444, tipica delle shell remote (Metasploit)", perIndirizzo("198.51.100.10").Motivo)
        Assert.Equal("dominio .top, estensione molto usata per truffe e malware", perIndirizzo("198.51.100.11").Motivo)
        Assert.Equal("offerte.top", perIndirizzo("198.51.100.11").Host)
        Assert.StartsWith("dominio con caratteri internazionali (xn--pple-43d.com)", perIndirizzo("198.51.100.12").Motivo)
        ' sito.topo ends in .topo, not .top, so no TLD alert is raised.
        Assert.False(perIndirizzo.ContainsKey("198.51.100.13"))
        ' Even port 4444 raises no alert for the private 10.1.2.3.
        Assert.False(perIndirizzo.ContainsKey("10.1.2.3"))
        Assert.Equal(LivelloRischio.Pericoloso, perIndirizzo("198.51.100.14").Livello)
        ' Analizza writes its findings back onto the Connessione objects passed in: the DNS host
        ' name, and the level, which stays Nessuno for the private address.
        Assert.Equal("banca-finta.example", elenco.Last().Host)
        Assert.Equal(LivelloRischio.Nessuno, elenco(7).Livello)
    End Sub

    <Fact>
    Public Sub IndirizzoPubblico_EscludeLeReti_NonPubbliche()
        For Each privato In {"127.0.0.1", "10.0.0.1", "172.16.0.1", "172.31.255.1", "192.168.1.1", "169.254.1.1",
                             "100.64.0.1", "0.1.2.3", "224.0.0.1", "::1", "fe80::1", "fd00::2", "ff02::1", "::ffff:192.168.1.1"}
            Assert.False(Sorveglianza.IndirizzoPubblico(IPAddress.Parse(privato)), privato)
        Next
        For Each pubblico In {"8.8.8.8", "172.32.0.1", "100.128.0.1", "2001:db8::1", "::ffff:8.8.4.4"}
            Assert.True(Sorveglianza.IndirizzoPubblico(IPAddress.Parse(pubblico)), pubblico)
        Next
    End Sub

    <Fact>
    Public Sub IndiceMinacce_PuntiRetiFusePrefissiEMappati()
        Dim indice As New IndiceMinacce()
        ' The same point added as suspect and then as dangerous resolves to the dangerous source,
        ' and both adds report success.
        Assert.True(indice.AggiungiIndirizzo("192.0.2.1", sospetta))
        Assert.True(indice.AggiungiIndirizzo("192.0.2.1", pericolosa))
        Assert.True(indice.AggiungiIndirizzo("198.51.100.0/24", pericolosa))
        Assert.True(indice.AggiungiIndirizzo("198.51.100.128/25", sospetta))
        Assert.True(indice.AggiungiIndirizzo("198.51.101.0/24", sospetta))
        Assert.True(indice.AggiungiIndirizzo("203.0.113.9/32", sospetta))
        Assert.True(indice.AggiungiIndirizzo("2001:db8::5", sospetta))
        ' Refused entries: a /7, a /33 beyond 32 bits, an IPv6 range (while the single IPv6
        ' address above is taken), and an empty or non-IP address.
        Assert.False(indice.AggiungiIndirizzo("10.0.0.0/7", sospetta))
        Assert.False(indice.AggiungiIndirizzo("10.0.0.0/33", sospetta))
        Assert.False(indice.AggiungiIndirizzo("2001:db8::/32", sospetta))
        Assert.False(indice.AggiungiIndirizzo("/24", sospetta))
        Assert.False(indice.AggiungiIndirizzo("non-un-ip", sospetta))
        indice.Completa()

        Assert.Same(pericolosa, indice.CercaIp(IPAddress.Parse("192.0.2.1")))
        Assert.Same(pericolosa, indice.CercaIp(IPAddress.Parse("198.51.100.200")))
        Assert.Same(sospetta, indice.CercaIp(IPAddress.Parse("198.51.101.1")))
        Assert.Null(indice.CercaIp(IPAddress.Parse("198.51.102.0")))
        Assert.Same(sospetta, indice.CercaIp(IPAddress.Parse("203.0.113.9")))
        ' An IPv4-mapped address is found in the IPv4 range, and a longer spelling of 2001:db8::5
        ' still matches.
        Assert.Same(pericolosa, indice.CercaIp(IPAddress.Parse("::ffff:198.51.100.1")))
        Assert.Same(sospetta, indice.CercaIp(IPAddress.Parse("2001:0db8:0::5")))
        ' Two points, one IPv6, two ranges (the /25 merged into the /24, adjacent /24 apart).
        Assert.Equal(5, indice.TotaleVoci)
    End Sub

    <Fact>
    Public Sub IndiceMinacce_DominiSottodominiEAffidabili()
        Dim indice As New IndiceMinacce()
        ' Case and a trailing dot are ignored, and the entry is reported back as tracker.io.
        Assert.True(indice.AggiungiDominio("Tracker.IO.", sospetta))
        Assert.True(indice.AggiungiDominio("dev.tracker.io", pericolosa))
        Assert.True(indice.AggiungiDominio("evil.google.com", pericolosa))
        ' a.b is refused, as x.y was in the downloaded phishing list; a name without a dot or with
        ' a space is refused too.
        Assert.False(indice.AggiungiDominio("a.b", pericolosa))
        Assert.False(indice.AggiungiDominio("senzapunto", pericolosa))
        Assert.False(indice.AggiungiDominio("con spazio.com", pericolosa))

        Dim voce As String = Nothing
        ' The nearest listed name wins: badge.dev.tracker.io stops at dev.tracker.io (dangerous)
        ' rather than tracker.io.
        Assert.Same(pericolosa, indice.CercaDominio("badge.dev.tracker.io", voce))
        Assert.Equal("dev.tracker.io", voce)
        Assert.Same(sospetta, indice.CercaDominio("www.TRACKER.io.", voce))
        Assert.Equal("tracker.io", voce)
        ' A bare TLD finds nothing. evil.google.com was accepted on add but is not matched, and a
        ' miss resets voce to Nothing.
        Assert.Null(indice.CercaDominio("io", voce))
        Assert.Null(indice.CercaDominio("evil.google.com", voce))
        Assert.Null(voce)
    End Sub

End Class
