' Downloads public threat lists into a folder and builds an IndiceMinacce from the saved files.
' The constructor fixes the sources: four always, plus others enabled by the flags. AggiornaAsync
' downloads stale or forced sources in parallel, each through a temporary file, then rebuilds the
' whole index on a pool thread. It publishes the new index with a volatile write, so readers of
' Indice get either the old or the new complete index. Each FonteMinacce carries status back:
' Errore from download or read, and Voci and Aggiornata from the rebuild.
Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Gestisce il download e l'aggiornamento delle liste pubbliche di minacce.
''' Le fonti abuse.ch con licenza commerciale a pagamento sono attivate
''' solo se richiesto.
''' </summary>
Public NotInheritable Class ListeMinacce
    ''' <summary>
    ''' A single client is shared by all instances and all concurrent downloads, with a three-minute
    ''' timeout and a fixed User-Agent.
    ''' </summary>
    Private Shared ReadOnly Http As HttpClient = CreaClient()

    Private Shared Function CreaClient() As HttpClient
        Dim client As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(3)}
        client.DefaultRequestHeaders.UserAgent.ParseAdd("MonitorPC/1.0")
        Return client
    End Function

    Private ReadOnly _cartella As String
    Private ReadOnly _oreValidita As Integer
    ''' <summary>
    ''' Starts as IndiceMinacce.Vuoto so that Indice is usable before the first update. It is only
    ''' ever replaced as a whole reference.
    ''' </summary>
    Private _indice As IndiceMinacce = IndiceMinacce.Vuoto
    Public ReadOnly Fonti As New List(Of FonteMinacce)()

    Public Sub New(cartella As String, oreValidita As Integer, phishingEsteso As Boolean, abuseChCommerciali As Boolean)
        _cartella = cartella
        _oreValidita = oreValidita

        ' Fonti sempre attive.
        Aggiungi("Feodo Tracker", "https://feodotracker.abuse.ch/downloads/ipblocklist.txt", "feodo.txt",
                 FormatoLista.Ip, LivelloRischio.Pericoloso,
                 "server di comando di una botnet (abuse.ch)")
        Aggiungi("Spamhaus DROP", "https://www.spamhaus.org/drop/drop_v4.json", "spamhaus_drop.json",
                 FormatoLista.SpamhausJson, LivelloRischio.Pericoloso,
                 "rete gestita da criminali o dirottata (dati: The Spamhaus Project)")
        Aggiungi("Emerging Threats", "https://rules.emergingthreats.net/blockrules/compromised-ips.txt", "et_compromessi.txt",
                 FormatoLista.Ip, LivelloRischio.Pericoloso,
                 "host compromesso noto (Proofpoint ET)")
        Aggiungi("IPsum", "https://raw.githubusercontent.com/stamparm/ipsum/master/levels/3.txt", "ipsum3.txt",
                 FormatoLista.Ip, LivelloRischio.Sospetto,
                 "IP segnalato come malevolo da almeno 3 elenchi (attacchi, scansioni, spam)")

        ' Fonti abuse.ch con licenza commerciale a pagamento: attivate solo su richiesta.
        If abuseChCommerciali Then
            Aggiungi("URLhaus", "https://urlhaus.abuse.ch/downloads/hostfile/", "urlhaus.txt",
                     FormatoLista.FileHosts, LivelloRischio.Pericoloso,
                     "sito che distribuisce malware (abuse.ch)")
            Aggiungi("ThreatFox", "https://threatfox.abuse.ch/downloads/hostfile/", "threatfox.txt",
                     FormatoLista.FileHosts, LivelloRischio.Pericoloso,
                     "dominio di malware o di comando e controllo (abuse.ch)")
        End If

        If phishingEsteso Then
            Aggiungi("Phishing.Database", "https://raw.githubusercontent.com/Phishing-Database/Phishing.Database/master/phishing-domains-ACTIVE.txt", "phishing_database.txt",
                     FormatoLista.Domini, LivelloRischio.Pericoloso,
                     "sito di phishing o truffa (Phishing.Database)")
        End If
    End Sub

    Private Sub Aggiungi(nome As String, url As String, nomeFile As String, formato As FormatoLista, livello As LivelloRischio, descrizione As String)
        Fonti.Add(New FonteMinacce With {.Nome = nome, .Url = url, .NomeFile = nomeFile,
                                         .Formato = formato, .Livello = livello, .Descrizione = descrizione})
    End Sub

    Public ReadOnly Property Indice As IndiceMinacce
        Get
            Return Volatile.Read(_indice)
        End Get
    End Property

    ''' <summary>
    ''' Ricostruisce l'indice leggendo i file già scaricati sul disco.
    ''' </summary>
    Private Function Costruisci() As IndiceMinacce
        Dim indice As New IndiceMinacce()
        ' The Spamhaus JSON is scanned line by line, so only lines that contain a "cidr" field
        ' produce an entry; other lines simply fail to match.
        Dim rigaJson As New Regex("""cidr""\s*:\s*""([^""]+)""", RegexOptions.Compiled)

        For Each fonte In Fonti
            Dim percorso = Path.Combine(_cartella, fonte.NomeFile)
            ' Counts restart on every rebuild. For a missing file the placeholder error is set
            ' only if no download error is already recorded.
            fonte.Voci = 0
            If Not File.Exists(percorso) Then
                fonte.Aggiornata = Nothing
                If fonte.Errore = "" Then fonte.Errore = "non ancora scaricato"
                Continue For
            End If

            fonte.Aggiornata = File.GetLastWriteTime(percorso)
            Try
                For Each riga In File.ReadLines(percorso)
                    riga = riga.Trim()
                    ' Blank lines and lines starting with # or ; are skipped for every format.
                    If riga = "" OrElse riga.StartsWith("#") OrElse riga.StartsWith(";") Then Continue For
                    Dim aggiunto As Boolean
                    Select Case fonte.Formato
                        Case FormatoLista.Ip
                            ' ipsum riporta un contatore oltre l'indirizzo: lo si scarta.
                            aggiunto = indice.AggiungiIndirizzo(riga.Split(New Char() {" "c, vbTab(0)}, 2)(0), fonte)
                        Case FormatoLista.SpamhausJson
                            Dim coincidenza = rigaJson.Match(riga)
                            aggiunto = coincidenza.Success AndAlso indice.AggiungiIndirizzo(coincidenza.Groups(1).Value, fonte)
                        Case FormatoLista.FileHosts
                            ' Formato hosts: indirizzo, poi il dominio nella seconda colonna.
                            Dim colonne = riga.Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                            aggiunto = colonne.Length >= 2 AndAlso indice.AggiungiDominio(colonne(1), fonte)
                        Case FormatoLista.Domini
                            aggiunto = indice.AggiungiDominio(riga, fonte)
                        Case FormatoLista.Url
                            Dim indirizzoUri As Uri = Nothing
                            If Uri.TryCreate(riga, UriKind.Absolute, indirizzoUri) Then
                                aggiunto = If(indirizzoUri.HostNameType = UriHostNameType.Dns,
                                              indice.AggiungiDominio(indirizzoUri.Host, fonte),
                                              indice.AggiungiIndirizzo(indirizzoUri.Host.Trim("["c, "]"c), fonte))
                            End If
                    End Select
                    ' Voci counts only the entries the index accepted, as reported by the Aggiungi
                    ' methods.
                    If aggiunto Then fonte.Voci += 1
                Next
            Catch ex As IOException
                ' A read failure ends that source's loop part way. Entries already added stay in
                ' the index, and Voci keeps the partial count.
                fonte.Errore = "lettura non riuscita: " & ex.Message
            End Try
        Next

        ' Completa runs once, after every source has been loaded and before the index is returned
        ' for publishing.
        indice.Completa()
        Return indice
    End Function

    Public Async Function AggiornaAsync(forza As Boolean) As Task
        Directory.CreateDirectory(_cartella)
        Dim scaricamenti As New List(Of Task)()
        For Each fonte In Fonti
            Dim percorso = Path.Combine(_cartella, fonte.NomeFile)
            ' Example: with _oreValidita at 24, a file written 30 hours ago is stale and is
            ' downloaded again. A file written 2 hours ago is reused unless forza is set.
            Dim scaduta = Not File.Exists(percorso) OrElse
                          (DateTime.Now - File.GetLastWriteTime(percorso)).TotalHours >= _oreValidita
            If forza OrElse scaduta Then scaricamenti.Add(ScaricaAsync(fonte, percorso))
        Next
        ' ScaricaAsync records its own failures in Errore instead of throwing. The rebuild
        ' therefore still runs and uses any older file left on disk.
        Await Task.WhenAll(scaricamenti).ConfigureAwait(False)
        Dim nuovo = Await Task.Run(AddressOf Costruisci).ConfigureAwait(False)
        ' Swapping the reference publishes the finished index in one step, so readers never see
        ' one that is half built.
        Volatile.Write(_indice, nuovo)
    End Function

    Private Shared Async Function ScaricaAsync(fonte As FonteMinacce, percorso As String) As Task
        ' Writing to .tmp first keeps the previous list intact until the new one has been fully
        ' received.
        Dim temp = percorso & ".tmp"
        Try
            Using risposta = Await Http.GetAsync(ServiziPubblici.Indirizzo(fonte.Url), HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(False)
                risposta.EnsureSuccessStatusCode()
                Using flusso = Await risposta.Content.ReadAsStreamAsync().ConfigureAwait(False)
                    Using uscita = New FileStream(temp, FileMode.Create, FileAccess.Write)
                        Await flusso.CopyToAsync(uscita).ConfigureAwait(False)
                    End Using
                End Using
            End Using
            ' File.Replace needs an existing destination, so the first download of a source uses
            ' Move instead.
            If File.Exists(percorso) Then
                File.Replace(temp, percorso, Nothing)
            Else
                File.Move(temp, percorso)
            End If
            ' A successful download clears any earlier error for this source.
            fonte.Errore = ""
        Catch ex As Exception
            fonte.Errore = "download non riuscito: " & ex.Message
            Try
                ' The partial file is removed, and any failure to delete it is ignored so the
                ' recorded download error stands.
                If File.Exists(temp) Then File.Delete(temp)
            Catch
            End Try
        End Try
    End Function
End Class
