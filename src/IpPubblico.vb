Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' LETTURA DELL'INDIRIZZO IP PUBBLICO CORRENTEMENTE ATTIVO
''' </summary>
Public NotInheritable Class IpPubblico
    ''' <summary>
    ''' ELENCO DEI SERVIZI WEB (INDIPENDENTI) CHE, A UNA QUALSIASI RICHIESTA,
    ''' RISPONDONO CON L'INDIRIZZO IP PUBBLICO IPV4 DEL RICHIEDENTE
    ''' </summary>
    Private Shared ReadOnly ServiziIpv4 As String() =
     {
        "https://api.ipify.org",
        "https://checkip.amazonaws.com",
        "https://ipv4.icanhazip.com"
     }

    ''' <summary>
    ''' ELENCO DEI SERVIZI WEB (INDIPENDENTI) CHE, A UNA QUALSIASI RICHIESTA,
    ''' RISPONDONO CON L'INDIRIZZO IP PUBBLICO IPV6 DEL RICHIEDENTE, SE PRESENTE
    ''' </summary>
    Private Shared ReadOnly ServiziIpv6 As String() =
     {
        "https://api6.ipify.org",
        "https://ipv6.icanhazip.com"
     }

    ''' <summary>
    ''' One shared client serves every call. The 6-second timeout applies to each request, so a
    ''' family with three failing services can take about 18 seconds.
    ''' </summary>
    Private Shared ReadOnly Http As HttpClient = CreaClient()

    Private Shared Function CreaClient() As HttpClient
        Dim client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(6)}
        client.DefaultRequestHeaders.UserAgent.ParseAdd("MonitorPC/1.0")
        Return client
    End Function

    ''' <summary>
    ''' RICERCA SU UN JSON PUBBLICO DI UN SPECIFICO CAMPO CHE CONTIENE UNA STRINGA
    ''' </summary>
    ''' <param name="json">JSON PUBBLICO</param>
    ''' <param name="nome">NOME DEL CAMPO RICERCATO</param>
    ''' <returns>VALORE DEL CAMPO RICERCATO O "" SE NON TROVATO</returns>
    Private Shared Function CampoJson(json As String, nome As String) As String
        ' Matches "name": "value" and allows escaped characters inside the value. Only the
        ' first occurrence is taken, and non-string values such as numbers give "". nome goes
        ' into the pattern unescaped, so it must contain no regex metacharacters.
        Dim m = Regex.Match(json, """" & nome & """\s*:\s*""((?:[^""\\]|\\.)*)""")
        If Not m.Success Then Return ""
        Return Regex.Unescape(m.Groups(1).Value)
    End Function

    ''' <summary>
    ''' LETTURA ASINCRONA (NON BLOCCANTE) DELL'INDIRIZZO IP PUBBLICO CORRENTEMENTE ATTIVO -
    ''' VENGONO CERCATI SIA L'IPV4 SIA L'IPV6; COME PRINCIPALE SI PREFERISCE L'IPV4
    ''' E, IN SUA ASSENZA, SI IMPIEGA L'IPV6
    ''' </summary>
    ''' <returns>INDIRIZZO IP PUBBLICO CORRENTEMENTE ATTIVO, GEOLOCALIZZATO E CON PROVIDER DI CORRENTE RIFERIMENTO</returns>
    ''' <param name="precedente">IP RILEVATO AL GIRO PRECEDENTE: SE COINCIDE SE NE RIUSANO PROVIDER E LOCALITA'</param>
    ''' <exception cref="WebException">NESSUNO DEI SERVIZI WEB INTERROGATI HA RISPOSTO</exception>
    Public Shared Async Function LeggiAsync(precedente As InfoIpPubblico) As Task(Of InfoIpPubblico)
        ' Both families are queried at the same time, so the total wait is that of the slower
        ' family, not the sum of both.
        Dim ipv4Task As Task(Of String) = PrimoValidoAsync(ServiziIpv4, AddressFamily.InterNetwork)
        Dim ipv6Task As Task(Of String) = PrimoValidoAsync(ServiziIpv6, AddressFamily.InterNetworkV6)
        Await Task.WhenAll(ipv4Task, ipv6Task).ConfigureAwait(False)

        ' Reading .Result is safe here. PrimoValidoAsync catches every error, so both tasks
        ' have already completed normally after WhenAll.
        Dim info As New InfoIpPubblico With {
            .Ipv4 = ipv4Task.Result,
            .Ipv6 = ipv6Task.Result,
            .Istante = Date.Now
        }

        ' Throws only when neither family answered. A missing IPv6 on its own is normal.
        If info.Principale Is Nothing Then Throw New WebException("nessun servizio ha risposto (connessione a Internet assente?)")

        ' la geolocalizzazione copre interi prefissi: se l'IP non e' cambiato
        ' manteniamo quella acquisita senza interrogare ancora ipinfo.io
        If precedente IsNot Nothing AndAlso precedente.Principale = info.Principale AndAlso precedente.Organizzazione <> "" Then
            info.Organizzazione = precedente.Organizzazione
            info.Localita = precedente.Localita
        Else
            Await LeggiDettagliAsync(info).ConfigureAwait(False)
        End If
        Return info
    End Function

    ''' <summary>
    ''' RICERCA ASINCRONA DELL'INDIRIZZO IP PUBBLICO DI UNA FAMIGLIA
    ''' ====================================================================================================
    ''' I SERVIZI VENGONO INTERROGATI IN ORDINE FINCHE' UNO NON RISPONDE CON UN INDIRIZZO VALIDO DELLA
    ''' FAMIGLIA RICHIESTA; ERRORI E TIMEOUT FANNO PASSARE AL SERVIZIO SUCCESSIVO
    ''' ====================================================================================================
    ''' </summary>
    ''' <param name="servizi">SERVIZI WEB DA INTERROGARE</param>
    ''' <param name="famiglia">FAMIGLIA DI INDIRIZZI ATTESA (IPV4 O IPV6)</param>
    ''' <returns>STRINGA DELL'IP PUBBLICO CORRENTE O NULLA</returns>
    Private Shared Async Function PrimoValidoAsync(servizi As String(), famiglia As AddressFamily) As Task(Of String)
        For Each servizio In servizi
            Try
                Dim risposta As String = Await Http.GetStringAsync(ServiziPubblici.Indirizzo(servizio)).ConfigureAwait(False)
                Dim ip As IPAddress = Nothing
                ' Trim removes the trailing newline that some services send. The family check
                ' rejects an IPv4 answer given to an IPv6 request, and ToString normalises the
                ' text so later comparisons stay consistent.
                If IPAddress.TryParse(risposta.Trim(), ip) AndAlso ip.AddressFamily = famiglia Then Return ip.ToString()
            Catch
            End Try
        Next

        ' Nothing means every service failed or gave an answer of the wrong family.
        Return Nothing
    End Function

    ''' <summary>
    ''' ARRICCHIMENTO ASINCRONO DELL'INDIRIZZO IP OTTENUTO CON
    ''' LOCALITA' E PROVIDER
    ''' ====================================================================================================
    ''' LE INFORMAZIONI SI OTTENGONO DAL SERVIZIO (WEB) PUBBLICO IPINFO.IO.
    ''' NESSUN ERRORE VIENE SEGNALATO SE L'ARRICCHIMENTO DEI DETTAGLI NON SI
    ''' E' COMPIUTO (L'IP PRINCIPALE RESTA COMUNQUE DISPONIBILE)
    ''' ====================================================================================================
    ''' </summary>
    ''' <param name="info">IDENTIFICAZIONE DELL'INDIRIZZO IP PUBBLICO RILEVATO CHE VERRA'
    ''' ARRICCHITO CON LOCALITA' E PROVIDER</param>
    Private Shared Async Function LeggiDettagliAsync(info As InfoIpPubblico) As Task
        Try
            ' If this fails, Organizzazione and Localita stay "", so the next LeggiAsync call
            ' retries the lookup.
            Dim json As String = Await Http.GetStringAsync(ServiziPubblici.Indirizzo("https://ipinfo.io/" & info.Principale & "/json")).ConfigureAwait(False)
            info.Organizzazione = CampoJson(json, "org")
            Dim parti() As String = {CampoJson(json, "city"), CampoJson(json, "region"), CampoJson(json, "country")}
            ' Empty parts are dropped and repeated ones merged. For example, city "Singapore",
            ' region "Singapore", country "SG" gives "Singapore, SG".
            info.Localita = String.Join(", ", parti.Where(Function(p) p <> "").Distinct())
        Catch
        End Try
    End Function
End Class
