Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Decide se una connessione e' sospetta, confrontandola con le liste delle
''' minacce e con qualche indizio "euristico".
'''
''' <para>
''' Contro i falsi positivi: scartati subito gli indirizzi non pubblici (PC
''' della stessa rete, sistema, multicast), e sui domini conta soltanto l'esito
''' della ricerca in lista, mai una semplice corrispondenza di parole.
''' </para>
''' </summary>
Public NotInheritable Class Sorveglianza

    ''' <summary>Porte associate a strumenti offensivi noti.</summary>
    Private Shared ReadOnly PorteSospette As New Dictionary(Of Integer, String) From {
        {4444, "porta 4444, tipica delle shell remote (Metasploit)"},
        {1337, "porta 1337, usata spesso da backdoor"},
        {31337, "porta 31337, usata spesso da backdoor"},
        {12345, "porta 12345, usata spesso da trojan"},
        {6666, "porta IRC, canale di comando di vecchie botnet"},
        {6667, "porta IRC, canale di comando di vecchie botnet"},
        {6697, "porta IRC, canale di comando di vecchie botnet"},
        {9001, "porta della rete Tor"},
        {9030, "porta della rete Tor"},
        {9050, "porta della rete Tor"},
        {9150, "porta della rete Tor"}
    }

    ''' <summary>
    ''' Estensioni di dominio da anni cavalcate dalle truffe: registrabili a
    ''' poco o nessun prezzo e dal modello d'uso delle botnet.
    ''' </summary>
    Private Shared ReadOnly DominiPrimoLivelloAbusati As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "zip", "mov", "top", "tk", "ml", "ga", "cf", "gq", "icu", "cyou",
        "rest", "cfd", "sbs", "click", "country", "kim", "work", "support",
        "buzz", "monster", "bar", "quest", "lol", "hair"
    }

    ''' <summary>Cartelle dove i programmi normali non si trovano.</summary>
    Private Shared ReadOnly CartelleSospette() As String = {
        "\appdata\local\temp\", "\windows\temp\", "\downloads\",
        "\users\public\", "\$recycle.bin\"
    }

    Private ReadOnly _liste As ListeMinacce
    Private ReadOnly _dns As New CacheDns()
    ''' <summary>PID -> Tuple(processo, percorso del file eseguibile).</summary>
    Private ReadOnly _percorsi As New Dictionary(Of Integer, Tuple(Of String, String))

    Public Sub New(liste As ListeMinacce)
        _liste = liste
    End Sub

    Public Function Analizza(elenco As List(Of Connessione)) As List(Of Avviso)
        Dim indice = _liste.Indice
        Dim adesso = DateTime.Now
        Dim avvisi As New List(Of Avviso)

        ' The DNS cache is refreshed before the loop, so every connection in this pass is matched
        ' against the same set of resolved names.
        _dns.Aggiorna()
        ' Paths are refreshed before any lookup so that PercorsoDi sees only PIDs that are in the
        ' current list.
        AggiornaPercorsi(elenco)

        For Each connessione In elenco
            ' A connection with no remote address, or with a non-public one, never gets a reason,
            ' a level or an alert.
            If connessione.IndirizzoRemoto Is Nothing OrElse
               Not IndirizzoPubblico(connessione.IndirizzoRemoto) Then Continue For

            ' La risoluzione inversa e' spesso l'unico nome disponibile.
            Dim nomi = _dns.Nomi(connessione.IndirizzoRemoto)
            If nomi.Count > 0 Then connessione.Host = nomi(0)

            ' Ogni motivo viene accodato con il livello che l'ha generato, cosi'
            ' il livello finale e' quello del segnale piu' grave.
            Dim motivi As New List(Of String)
            Dim livello = LivelloRischio.Nessuno
            Dim segna = Sub(l As LivelloRischio, motivo As String)
                            ' Levels only go up, because LivelloRischio is ordered by severity.
                            ' Identical reasons are kept once: two names ending in ".top" give one
                            ' line, not two.
                            If l > livello Then livello = l
                            If Not motivi.Contains(motivo) Then motivi.Add(motivo)
                        End Sub

            ' 1) Indirizzo in lista: l'evidenza piu' forte.
            Dim fonte = indice.CercaIp(connessione.IndirizzoRemoto)
            If fonte IsNot Nothing Then
                segna(fonte.Livello, "IP in elenco " & fonte.Nome & ": " & fonte.Descrizione)
            End If

            ' 2) Uno dei domini con cui il PC ha risolto questo indirizzo.
            For Each nome In nomi
                Dim trovato As String = Nothing
                fonte = indice.CercaDominio(nome, trovato)
                If fonte IsNot Nothing Then
                    ' If several names are in a list, the last match becomes the Host.
                    connessione.Host = nome
                    segna(fonte.Livello, "dominio " & trovato & " in elenco " & fonte.Nome & ": " & fonte.Descrizione)
                End If
            Next

            ' 3) Indizi "euristici". Agiscono sempre come sospetto, mai come
            ' certezza: concorrono, insieme, all'eventuale segnalazione.
            Dim nomePorta As String = Nothing
            If PorteSospette.TryGetValue(connessione.PortaRemota, nomePorta) Then
                segna(LivelloRischio.Sospetto, nomePorta)
            End If
            For Each nome In nomi
                Dim regola = RegolaDominio(nome)
                If regola IsNot Nothing Then segna(LivelloRischio.Sospetto, regola)
            Next
            ' The path is Nothing for PIDs that AggiornaPercorsi did not cache, so those
            ' connections get no folder check.
            Dim percorso = PercorsoDi(connessione.Pid)
            If percorso IsNot Nothing AndAlso
               CartelleSospette.Any(Function(s) percorso.IndexOf(s, StringComparison.OrdinalIgnoreCase) >= 0) Then
                segna(LivelloRischio.Sospetto, "programma avviato da una cartella insolita: " & percorso)
            End If

            ' With no signal, the connection's Livello and Motivo are left untouched.
            If livello = LivelloRischio.Nessuno Then Continue For

            connessione.Livello = livello
            connessione.Motivo = String.Join("; ", motivi)
            avvisi.Add(New Avviso With {
                .Istante = adesso,
                .Livello = livello,
                .Origine = "Connessione",
                .Processo = connessione.Processo,
                .Pid = connessione.Pid,
                .Indirizzo = connessione.IndirizzoRemoto.ToString(),
                .Host = connessione.Host,
                .Motivo = connessione.Motivo})
        Next

        ' Segnalazioni dovute alle sole richieste DNS: anche quando al momento
        ' non resta una connessione aperta verso l'indirizzo sospetto.
        Dim perHost As New Dictionary(Of String, List(Of String))
        ' The address-to-names map is inverted into name-to-addresses, so each looked-up name
        ' gives one alert listing all of its addresses.
        For Each coppia In _dns.Tutte()
            For Each host In coppia.Value
                Dim indirizzi As List(Of String) = Nothing
                If Not perHost.TryGetValue(host, indirizzi) Then
                    indirizzi = New List(Of String)
                    perHost(host) = indirizzi
                End If
                indirizzi.Add(coppia.Key)
            Next
        Next
        For Each coppia In perHost
            Dim trovato As String = Nothing
            Dim fonte = indice.CercaDominio(coppia.Key, trovato)
            ' DNS-only alerts come from list matches alone. The port, folder and domain-ending
            ' heuristics are not applied here.
            If fonte Is Nothing Then Continue For
            avvisi.Add(New Avviso With {
                .Istante = adesso,
                .Livello = fonte.Livello,
                .Origine = "DNS",
                .Indirizzo = String.Join(", ", coppia.Value.OrderBy(Function(x) x)),
                .Host = coppia.Key,
                .Motivo = "il PC ha cercato " & trovato & ", in elenco " & fonte.Nome & ": " & fonte.Descrizione})
        Next

        Return avvisi
    End Function

    ''' <summary>Riconosce un dominio sospetto da regole a costo minimo.</summary>
    Private Shared Function RegolaDominio(nome As String) As String
        ' Any label beginning with "xn--" is an internationalised (punycode) name, wherever it
        ' sits in the domain.
        Dim etichette = nome.Split("."c)
        If etichette.Any(Function(p) p.StartsWith("xn--", StringComparison.OrdinalIgnoreCase)) Then
            Return "dominio con caratteri internazionali (" & nome & "): puo' imitare un sito noto"
        End If
        ' A name with no dot is taken whole. A trailing dot leaves an empty ending, which matches
        ' no entry.
        Dim dopoIlPunto = nome.Substring(nome.LastIndexOf("."c) + 1)
        If DominiPrimoLivelloAbusati.Contains(dopoIlPunto) Then
            Return "dominio ." & dopoIlPunto & ", estensione molto usata per truffe e malware"
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Vero se l'indirizzo e' pubblico: gli indirizzi di loopback, della rete
    ''' interna e della rete di sistema non possono ospitare C2 esterni e sono
    ''' esclusi a priori da ricerca e segnalazioni.
    ''' </summary>
    Public Shared Function IndirizzoPubblico(ip As IPAddress) As Boolean
        If IPAddress.IsLoopback(ip) Then Return False
        If ip.AddressFamily = AddressFamily.InterNetworkV6 Then
            ' An IPv4-mapped IPv6 address is judged by the IPv4 rules.
            If ip.IsIPv4MappedToIPv6 Then Return IndirizzoPubblico(ip.MapToIPv4())
            If ip.IsIPv6LinkLocal OrElse ip.IsIPv6SiteLocal OrElse ip.IsIPv6Multicast Then Return False
            Dim prima = ip.GetAddressBytes()(0)
            ' Excludes ::/8, which includes the unspecified address, and fc00::/7, the
            ' unique-local range. For example, 0xFD And 0xFE = 0xFC.
            Return prima <> 0 AndAlso (prima And &HFE) <> &HFC
        End If
        Dim b = ip.GetAddressBytes()
        ' 0/8, 10/8 (private), 127/8 (loopback), and 224 and above (multicast and reserved).
        If b(0) = 0 OrElse b(0) = 10 OrElse b(0) = 127 OrElse b(0) >= 224 Then Return False
        If b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31 Then Return False
        If b(0) = 192 AndAlso b(1) = 168 Then Return False
        If b(0) = 169 AndAlso b(1) = 254 Then Return False
        ' 172.16/12 and 192.168/16 are private, 169.254/16 is link-local, and 100.64/10 is shared
        ' carrier-grade NAT space.
        If b(0) = 100 AndAlso b(1) >= 64 AndAlso b(1) <= 127 Then Return False
        Return True
    End Function

    Private Sub AggiornaPercorsi(elenco As List(Of Connessione))
        Dim pidAttivi As New HashSet(Of Integer)(elenco.Select(Function(c) c.Pid))
        ' Entries for PIDs that are no longer in the list are dropped first, so the cache never
        ' outlives the connections.
        For Each pid In _percorsi.Keys.Where(Function(p) Not pidAttivi.Contains(p)).ToList()
            _percorsi.Remove(pid)
        Next
        For Each connessione In elenco
            ' PIDs up to 4, which are Windows' idle and System processes, are not looked up.
            If connessione.IndirizzoRemoto Is Nothing OrElse connessione.Pid <= 4 Then Continue For
            Dim info As Tuple(Of String, String) = Nothing
            ' A changed process name under the same PID means the PID was reused, so the cached
            ' path is replaced.
            If Not _percorsi.TryGetValue(connessione.Pid, info) OrElse info.Item1 <> connessione.Processo Then
                _percorsi(connessione.Pid) = Tuple.Create(connessione.Processo, Connessioni.PercorsoProcesso(connessione.Pid))
            End If
        Next
    End Sub

    Private Function PercorsoDi(pid As Integer) As String
        Dim info As Tuple(Of String, String) = Nothing
        Return If(_percorsi.TryGetValue(pid, info), info.Item2, Nothing)
    End Function
End Class
