' Talks to the license service through JSON POST requests and accepts a license state only inside
' an envelope whose dati text carries a valid ECDSA P-256 signature under CHIAVE_PUBBLICA. Avvio
' and Attiva go through ChiamataFirmata, which calls Chiamata, verifies the reply with
' LeggiFirmato and saves the raw reply unless it is older than the saved one. Rilascia and
' Registra use the unsigned Chiamata and report only success or the service's message.
' StatoSalvato rereads and reverifies the saved file on every call, and LeggiFirmato rejects
' states for another product or machine id.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports Microsoft.Win32

''' <summary>Client del servizio licenze. Invia le richieste al servizio e
''' verifica la firma crittografica delle risposte con la chiave pubblica
''' incorporata qui.</summary>
Public NotInheritable Class ClientLicenze
    ' Chiave pubblica ECDSA P-256 (coordinate X e Y concatenate) con cui si
    ' verifica la firma delle risposte del servizio.
    Public Const CHIAVE_PUBBLICA As String =
        "UaAnUbLFIwjNGawZ03kV7k7A4muh5ZwQ6mwPVk0EONMGQUNew0D5oyfrT" &
        "CSa947+zTZZWCkwODht9co2cqYhsA=="

    ' L'URL predefinito, imbarcato nella libreria: senza configurazione il
    ' software parla col servizio. Il campo URL del Registro ne fa la
    ' deviazione, non il valore di base.
    Public Const URL_PREDEFINITO = "https://www.sollazo-lab.it:479"

    ' Tempo massimo di attesa delle chiamate al servizio.
    Private Const ATTESA_MS As Integer = 15000
    ''' <summary>
    ''' Sent in every request and compared with the prodotto field of each signed state.
    ''' </summary>
    Private ReadOnly _prodotto As String
    ''' <summary>
    ''' Path of the cached signed response; its folder is created on first save.
    ''' </summary>
    Private ReadOnly _fileStato As String
    ''' <summary>
    ''' Shared by all instances, both for request bodies and for parsing responses.
    ''' </summary>
    Private Shared ReadOnly Json As New JavaScriptSerializer()

    Public Sub New(prodotto As String, fileStato As String)
        _prodotto = prodotto
        _fileStato = fileStato
    End Sub

    ''' <summary>URL del servizio: variabile d'ambiente, altrimenti chiave di
    ''' registro LOCAL_MACHINE, altrimenti quello predefinito; senza barra finale.</summary>
    Public Shared ReadOnly Property UrlServizio As String
        Get
            ' The environment variable comes first. Next is the Url value under LOCAL_MACHINE,
            ' read through the 64-bit registry view even from a 32-bit process. URL_PREDEFINITO is
            ' the last fallback.
            Dim url = Environment.GetEnvironmentVariable("SOLLAZO_LICENZE_URL")
            If String.IsNullOrWhiteSpace(url) Then
                Try
                    Using chiave = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                        Using k = chiave.OpenSubKey("SOFTWARE\SollaZo\Licenze")
                            ' A missing key gives Nothing through ?., and TryCast turns a
                            ' non-string value into Nothing, so both fall through to the default.
                            url = TryCast(k?.GetValue("Url"), String)
                        End Using
                    End Using
                Catch ex As Exception When TypeOf ex Is System.Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException
                End Try
            End If
            If String.IsNullOrWhiteSpace(url) Then url = URL_PREDEFINITO
            ' Every request path starts with a slash, so a configured value ending in / would
            ' otherwise produce a double slash.
            Return url.Trim().TrimEnd("/"c)
        End Get
    End Property

    ''' <summary>Identificativo stabile della macchina locale: lo stesso sia qui
    ''' sia lato servizio. Il GUID Windows è ridotto a un'impronta SHA-256.</summary>
    Public Shared ReadOnly Property IdMacchina As String
        Get
            Dim id As String = Nothing
            Try
                Using chiave = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                    Using k = chiave.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                        id = TryCast(k?.GetValue("MachineGuid"), String)
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is System.Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException
            End Try
            ' Falling back to the computer name changes the id, so any state saved under the
            ' GUID-based id no longer matches.
            If String.IsNullOrWhiteSpace(id) Then id = Environment.MachineName

            Using sha As SHA256 = SHA256.Create()
                ' The id is trimmed, lower-cased and prefixed before hashing, so letter case in
                ' the GUID does not change the result. The service must apply the same steps, or
                ' the comparison in LeggiFirmato fails.
                Dim [byte] = sha.ComputeHash(Encoding.UTF8.GetBytes("SollaZo|" & id.Trim().ToLowerInvariant()))
                ' Only the first 16 of the 32 hash bytes are kept, giving 32 lowercase hex
                ' characters; the registry is read and the hash recomputed on every access.
                Return BitConverter.ToString([byte], 0, 16).Replace("-", "").ToLowerInvariant()
            End Using
        End Get
    End Property

    ''' <summary>Comunica l'avvio del programma al servizio e restituisce lo stato
    ''' firmato, che viene salvato in locale.</summary>
    Public Function Avvio(versione As String, codice As String) As EsitoServizio
        ' A blank codice is sent as JSON null rather than an empty string.
        Return ChiamataFirmata("/api/installazioni/avvio", New Dictionary(Of String, Object) From {
            {"prodotto", _prodotto}, {"idMacchina", IdMacchina},
            {"nomeComputer", Environment.MachineName}, {"versione", versione},
            {"codice", If(String.IsNullOrWhiteSpace(codice), Nothing, codice.Trim())}})
    End Function

    ''' <summary>Attiva un codice di licenza su questa macchina.</summary>
    Public Function Attiva(codice As String) As EsitoServizio
        ' codice must not be Nothing, since it is trimmed without a check.
        Return ChiamataFirmata("/api/attivazioni", New Dictionary(Of String, Object) From {
            {"prodotto", _prodotto}, {"codice", codice.Trim()}, {"idMacchina", IdMacchina},
            {"nomeComputer", Environment.MachineName}})
    End Function

    ''' <summary>Rilascia l'attivazione del codice su questa macchina e, se il
    ''' rilascio riesce, aggiorna lo stato con un nuovo avvio.</summary>
    Public Function Rilascia(codice As String) As EsitoServizio
        Dim esito = Chiamata("/api/attivazioni/rilascio", New Dictionary(Of String, Object) From {
            {"prodotto", _prodotto}, {"codice", codice.Trim()}, {"idMacchina", IdMacchina}})
        ' The release reply is not signed, so a fresh Avvio refreshes the saved signed state. Its
        ' outcome is discarded, and esito reports only the release.
        If esito.Ok Then Avvio(Nothing, Nothing)
        Return esito
    End Function

    ''' <summary>Invia al servizio i dati di registrazione dell'utente.</summary>
    Public Function Registra(d As DatiRegistrazione) As EsitoServizio
        ' Every string field of d except Cellulare is trimmed directly and must not be Nothing; a
        ' blank Cellulare is sent as null.
        Return Chiamata("/api/registrazioni", New Dictionary(Of String, Object) From {
            {"prodotto", _prodotto}, {"nome", d.Nome.Trim()}, {"cognome", d.Cognome.Trim()},
            {"email", d.Email.Trim()}, {"azienda", d.Azienda.Trim()},
            {"cellulare", If(String.IsNullOrWhiteSpace(d.Cellulare), Nothing, d.Cellulare.Trim())},
            {"accettaPrivacy", d.AccettaPrivacy}, {"accettaGdpr", d.AccettaGdpr},
            {"consensoMarketing", d.ConsensoMarketing}, {"idMacchina", IdMacchina}})
    End Function

    ''' <summary>L'ultimo stato firmato salvato in locale, oppure Nothing se
    ''' manca o non è valido.</summary>
    Public Function StatoSalvato() As StatoServizio
        Try
            If Not File.Exists(_fileStato) Then Return Nothing
            ' The file is parsed and its signature checked again on each call, so an edited file
            ' reads as Nothing rather than as a state.
            Return LeggiFirmato(File.ReadAllText(_fileStato, Encoding.UTF8))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return Nothing
        End Try
    End Function

    ''' <summary>Chiama il servizio, verifica la risposta firmata e la salva nel
    ''' file di stato se non è più vecchia di quella già salvata.</summary>
    Private Function ChiamataFirmata(percorso As String, corpo As Dictionary(Of String, Object)) As EsitoServizio
        Dim testo As String = Nothing
        Dim esito = Chiamata(percorso, corpo, testo)
        If Not esito.Ok Then Return esito

        Dim stato = LeggiFirmato(testo)
        ' The service answered, so Raggiunto is True, but Ok stays False because the envelope
        ' failed verification or belongs to another product or machine.
        If stato Is Nothing Then Return New EsitoServizio() With {.Raggiunto = True, .Messaggio = "Risposta del servizio licenze non valida."}

        Dim salvato = StatoSalvato()
        ' Equal server times overwrite, but an older response never replaces a newer saved one; an
        ' unreadable saved file counts as absent.
        If salvato Is Nothing OrElse stato.OraServer >= salvato.OraServer Then Salva(testo)
        esito.Stato = stato
        Return esito
    End Function

    Private Function Chiamata(percorso As String, corpo As Dictionary(Of String, Object)) As EsitoServizio
        Dim testoIgnorato As String = Nothing
        ' Delegates to the three-argument form and drops the response body.
        Return Chiamata(percorso, corpo, testoIgnorato)
    End Function

    Private Function Chiamata(percorso As String, corpo As Dictionary(Of String, Object), ByRef testo As String) As EsitoServizio
        Try
            ' WebRequest.Create throws NotSupportedException for an unsupported URL scheme, and
            ' the last Catch reports that as unreachable.
            Dim r = CType(WebRequest.Create(UrlServizio & percorso), HttpWebRequest)
            r.Method = "POST"
            r.ContentType = "application/json; charset=utf-8"
            r.Accept = "application/json"
            ' Timeout covers obtaining the request stream and the response, while ReadWriteTimeout
            ' covers reads and writes on those streams; each is 15 seconds.
            r.Timeout = ATTESA_MS
            r.ReadWriteTimeout = ATTESA_MS
            ' Without an entry assembly or a version, the header is the product name followed by a
            ' bare slash.
            r.UserAgent = _prodotto & "/" & Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.ToString()
            Dim byteCorpo = Encoding.UTF8.GetBytes(Json.Serialize(corpo))

            Using flusso = r.GetRequestStream()
                flusso.Write(byteCorpo, 0, byteCorpo.Length)
            End Using

            Using risposta = CType(r.GetResponse(), HttpWebResponse)
                ' testo is set only on this path, so callers must check Ok before using it, as
                ' ChiamataFirmata does.
                testo = LeggiTesto(risposta)
            End Using
            ' Any response GetResponse returns without throwing counts as Ok; Messaggio is the
            ' body's messaggio field, or empty.
            Return New EsitoServizio() With {.Ok = True, .Raggiunto = True, .Messaggio = Messaggio(testo, "messaggio")}
        Catch ex As WebException When ex.Response IsNot Nothing
            Using risposta = CType(ex.Response, HttpWebResponse)
                Dim testoErrore = Messaggio(LeggiTesto(risposta), "errore")
                ' Without an errore field the numeric status is shown, so a 403 reply yields a
                ' message ending in errore 403.
                If String.IsNullOrEmpty(testoErrore) Then testoErrore = "Il servizio licenze ha risposto con l'errore " & CInt(risposta.StatusCode) & "."
                Return New EsitoServizio() With {.Raggiunto = True, .Messaggio = testoErrore}
            End Using
        Catch ex As Exception When TypeOf ex Is WebException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is NotSupportedException
            ' With no response at all, such as a DNS failure or a timeout, Raggiunto stays False.
            Return New EsitoServizio() With {.Messaggio = "Servizio licenze non raggiungibile: controlla la connessione a Internet."}
        End Try
    End Function

    Private Shared Function LeggiTesto(risposta As HttpWebResponse) As String
        Using l As New StreamReader(risposta.GetResponseStream(), Encoding.UTF8)
            Return l.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' A missing field or a caught parse failure gives an empty string, while a field whose value
    ''' is not a string gives Nothing.
    ''' </summary>
    Private Shared Function Messaggio(testo As String, campo As String) As String
        Try
            Dim e As Dictionary(Of String, Object) = Json.Deserialize(Of Dictionary(Of String, Object))(testo)
            Dim v As Object = Nothing
            If e IsNot Nothing AndAlso e.TryGetValue(campo, v) Then Return TryCast(v, String)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
        End Try
        Return ""
    End Function

    Private Function LeggiFirmato(testo As String) As StatoServizio
        Try
            ' The envelope holds the signed payload as a JSON string in dati and its base64
            ' signature in firma. A missing key makes the indexer throw KeyNotFoundException,
            ' which the Catch below handles.
            Dim avvolucro As Dictionary(Of String, Object) = Json.Deserialize(Of Dictionary(Of String, Object))(testo)
            Dim dati As String = TryCast(avvolucro?("dati"), String)
            Dim firma As String = TryCast(avvolucro?("firma"), String)
            If dati Is Nothing OrElse firma Is Nothing Then Return Nothing

            Using verificatore As ECDsa = ChiaveLicenza.CaricaChiavePubblica(CHIAVE_PUBBLICA)
                ' The signature covers the exact UTF-8 bytes of the dati string, so any
                ' reformatting of dati breaks verification. dati is parsed only after it verifies.
                If Not verificatore.VerifyData(Encoding.UTF8.GetBytes(dati), Convert.FromBase64String(firma), HashAlgorithmName.SHA256) Then
                    Return Nothing
                End If
            End Using

            Dim m As Dictionary(Of String, Object) = Json.Deserialize(Of Dictionary(Of String, Object))(dati)
            Dim r As New StatoServizio() With {
                .Prodotto = Campo(m, "prodotto"), .IdMacchina = Campo(m, "idMacchina"),
                .Stato = Campo(m, "stato"), .OraServer = DataUtc(Campo(m, "oraServer")),
                .InizioProva = DataUtc(Campo(m, "inizioProva")), .FineProva = DataUtc(Campo(m, "fineProva")),
                .GiorniRimasti = Convert.ToInt32(If(m("giorniRimasti"), 0), Globalization.CultureInfo.InvariantCulture),
                .Intestatario = Campo(m, "intestatario"), .CodiceFinale = Campo(m, "codiceFinale"),
                .UrlAssistente = Campo(m, "urlAssistente"), .Avviso = Campo(m, "avviso")}
            Dim scadenza = Campo(m, "scadenzaLicenza")
            ' scadenzaLicenza is optional, but when present it must be exactly yyyy-MM-dd.
            If Not String.IsNullOrEmpty(scadenza) Then r.ScadenzaLicenza = Date.ParseExact(scadenza, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            ' A validly signed state for another product or machine is rejected, so a state file
            ' copied from elsewhere reads as Nothing.
            If r.Prodotto <> _prodotto OrElse r.IdMacchina <> IdMacchina Then Return Nothing
            Return r
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse
                TypeOf ex Is FormatException OrElse TypeOf ex Is KeyNotFoundException OrElse
                TypeOf ex Is CryptographicException OrElse TypeOf ex Is InvalidCastException
            Return Nothing
        End Try
    End Function

    Private Shared Function Campo(d As Dictionary(Of String, Object), nome As String) As String
        Dim v As Object = Nothing
        ' Numbers and booleans become text in the invariant culture; a missing key or JSON null
        ' gives Nothing.
        If d.TryGetValue(nome, v) AndAlso v IsNot Nothing Then Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        Return Nothing
    End Function

    Private Shared Function DataUtc(testo As String) As Date
        ' Text without an offset is taken as UTC, and text with one is converted to UTC:
        ' 10:00+02:00 becomes 08:00.
        Return Date.Parse(testo, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal)
    End Function

    Private Sub Salva(testo As String)
        Try
            ' Write failures of the caught kinds are swallowed, so the state is simply not cached.
            Directory.CreateDirectory(Path.GetDirectoryName(_fileStato))
            ' Written as UTF-8 without a byte order mark, and StatoSalvato reads it back as UTF-8.
            File.WriteAllText(_fileStato, testo, New UTF8Encoding(False))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub
End Class
