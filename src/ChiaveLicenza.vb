' Encodes license data into a compact binary record and signs it with ECDSA P-256 over SHA-256.
' Record and 64-byte signature are written as hyphen-grouped base32-style text behind a fixed
' prefix, and Verifica reverses this. Firma runs Serializza then Formatta; Verifica runs
' Decodifica, checks the signature over all but the last 64 bytes, and only then parses the
' record. Dates are stored as 16-bit day counts from Origine, and Formatta and Decodifica must
' share ALFABETO and the 5-bit grouping for keys to round-trip.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Una chiave di licenza decodificata. La verifica avviene con la chiave
''' pubblica di MonitorPC.
''' </summary>
Public NotInheritable Class ChiaveLicenza

    ''' <summary>
    ''' Decodifica requires the cleaned text to start with these four characters, and Formatta emits
    ''' them as the first hyphen group.
    ''' </summary>
    Public Const PREFISSO As String = "MPC1"

    Private Const VERSIONE_FORMATO As Byte = 1
    ''' <summary>
    ''' SignData returns a P-256 signature as r and s concatenated, 32 bytes each, and Verifica
    ''' splits the decoded key at this fixed offset from its end.
    ''' </summary>
    Private Const LUNGHEZZA_FIRMA As Integer = 64

    ''' <summary>
    ''' Holds 32 symbols, so each carries exactly 5 bits; I, O, 0 and 1 are absent, and Decodifica
    ''' rejects any character not listed here.
    ''' </summary>
    Private Const ALFABETO As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
    ''' <summary>
    ''' Day zero for Giorni and for decoding in Verifica; changing it shifts every date in existing
    ''' keys.
    ''' </summary>
    Private Shared ReadOnly Origine As New DateTime(2020, 1, 1)

    Property Seriale As UInteger
    Property Intestatario As String = ""
    Property Postazioni As Integer = 1

    ''' <summary>Giorno di emissione.</summary>
    Property Emessa As DateTime
    ''' <summary>Nulla se la licenza non scade.</summary>
    Property Scadenza As DateTime?

    ''' <summary>Firma i dati della licenza e restituisce la chiave in formato testo.</summary>
    Public Function Firma(chiavePrivata As ECDsa) As String

        Dim interni() As Byte = Serializza()
        Dim firmaDati() As Byte = chiavePrivata.SignData(interni, HashAlgorithmName.SHA256)
        ' A signature of another length would break the fixed split in Verifica, so the key is
        ' refused here instead of being emitted.
        If firmaDati.Length <> LUNGHEZZA_FIRMA Then Throw New CryptographicException("Firma di lunghezza inattesa.")
        Return Formatta(interni.Concat(firmaDati).ToArray())

    End Function

    ''' <summary>
    ''' BinaryWriter writes the fields little-endian in this order: version byte, 4-byte serial,
    ''' 2-byte issue day, 2-byte expiry day (0 for none), 2-byte seat count, 1-byte name length,
    ''' then the name bytes. That is 12 bytes plus the name, and Verifica reads them back in the
    ''' same order.
    ''' </summary>
    Private Function Serializza() As Byte()

        Dim byteIntestatario() As Byte = Encoding.UTF8.GetBytes(Me.Intestatario.Trim())
        ' The 120-byte cap keeps the length within the single byte written below; it counts UTF-8
        ' bytes, so an accented letter uses two.
        If byteIntestatario.Length = 0 OrElse byteIntestatario.Length > 120 Then Throw New ArgumentException("L'intestatario deve avere da 1 a 120 byte.")
        If Me.Postazioni < 1 OrElse Me.Postazioni > 65535 Then Throw New ArgumentException("Postazioni non valide.")
        Using memoria As New MemoryStream(),
              scrittore As New BinaryWriter(memoria)
            scrittore.Write(VERSIONE_FORMATO)
            scrittore.Write(Me.Seriale)
            scrittore.Write(Giorni(Me.Emessa))
            ' 0 is reserved to mean no expiry, and Verifica maps it back to Nothing.
            scrittore.Write(If(Me.Scadenza.HasValue, Giorni(Me.Scadenza.Value), CUShort(0)))
            scrittore.Write(CUShort(Me.Postazioni))
            scrittore.Write(CByte(byteIntestatario.Length))
            scrittore.Write(byteIntestatario)
            Return memoria.ToArray()
        End Using

    End Function

    ''' <summary>
    ''' Counts whole days from Origine with the time of day dropped, so a date ten days after
    ''' Origine gives 10. CUShort throws OverflowException for dates before Origine or more than
    ''' 65535 days after it.
    ''' </summary>
    Private Shared Function Giorni(giorno As DateTime) As UShort
        Return CUShort((giorno.Date - Origine).TotalDays)
    End Function

    ''' <summary>
    ''' Decodifica e verifica una chiave di licenza. In caso di esito negativo
    ''' la funzione restituisce Nulla e riporta in <paramref name="errore"/>
    ''' la ragione.
    ''' </summary>
    Public Shared Function Verifica(testo As String, chiavePubblica As ECDsa, ByRef errore As String) As ChiaveLicenza

        errore = Nothing

        Dim dati() As Byte = Decodifica(testo)
        ' Text without the prefix, with a character outside ALFABETO, or decoding to fewer than 80
        ' bytes is rejected before the signature is checked.
        If dati Is Nothing OrElse dati.Length < 16 + LUNGHEZZA_FIRMA Then
            errore = "Il testo non e' una chiave di licenza di MonitorPC: controlla di averla copiata per intero."
            Return Nothing
        End If

        Dim interni() As Byte = dati.Take(dati.Length - LUNGHEZZA_FIRMA).ToArray()
        Dim firmaDati() As Byte = dati.Skip(interni.Length).ToArray()
        ' The signature is checked over the raw record before any field is parsed, so a record is
        ' decoded only once it verifies.
        If Not chiavePubblica.VerifyData(interni, firmaDati, HashAlgorithmName.SHA256) Then
            errore = "Chiave di licenza non valida (firma non riconosciuta)."
            Return Nothing
        End If

        Try
            Using lettore As New BinaryReader(New MemoryStream(interni))
                If lettore.ReadByte() <> VERSIONE_FORMATO Then
                    errore = "Chiave creata per una versione diversa di MonitorPC."
                    Return Nothing
                End If
                Dim chiave As New ChiaveLicenza With {
                    .Seriale = lettore.ReadUInt32()
                }
                ' Day counts come back as midnight of that day, so any time of day set on Emessa
                ' before signing is lost.
                chiave.Emessa = Origine.AddDays(lettore.ReadUInt16())
                Dim giorniScadenza As UShort = lettore.ReadUInt16()
                If giorniScadenza > 0 Then chiave.Scadenza = Origine.AddDays(giorniScadenza)
                chiave.Postazioni = lettore.ReadUInt16()
                Dim lunghezza As Integer = lettore.ReadByte()
                ' ReadBytes returns fewer bytes rather than throwing on a short record, so only
                ' the fixed-size reads above raise EndOfStreamException.
                chiave.Intestatario = Encoding.UTF8.GetString(lettore.ReadBytes(lunghezza))
                Return chiave
            End Using
        Catch ex As EndOfStreamException
            errore = "Chiave di licenza incompleta."
            Return Nothing
        End Try

    End Function

    ''' <summary>Carica la chiave pubblica dal testo base64 con le coordinate X e Y.</summary>
    Public Shared Function CaricaChiavePubblica(base64 As String) As ECDsa

        ' The decoded text must hold X in its first 32 bytes and Y in the next 32; invalid base64
        ' throws FormatException.
        Dim punto() As Byte = Convert.FromBase64String(base64)
        Return EcdsaPortabile.Crea(New ECParameters With {
            .Curve = ECCurve.NamedCurves.nistP256,
            .Q = New ECPoint With {
                .X = punto.Take(32).ToArray(),
                .Y = punto.Skip(32).Take(32).ToArray()
            }
        })

    End Function

    ''' <summary>
    ''' Bytes enter accumulo from the right and 5-bit symbols leave from the top. A first byte 0xFF
    ''' gives bits 11111, so ALFABETO(31) is emitted and 3 bits stay pending. Leftover bits at the
    ''' end are left-aligned and zero-padded into one last symbol, so 86 bytes (688 bits) give 138
    ''' symbols.
    ''' </summary>
    Private Shared Function Formatta(byteChiave() As Byte) As String

        Dim testo As New StringBuilder()
        Dim accumulo As Integer = 0
        Dim bitAccumulati As Integer = 0
        For Each b As Byte In byteChiave
            accumulo = (accumulo << 8) Or b
            bitAccumulati += 8
            While bitAccumulati >= 5
                testo.Append(ALFABETO(accumulo >> (bitAccumulati - 5) And &H1F))
                bitAccumulati -= 5
            End While
            ' Drops the bits already emitted, so accumulo never holds more than 12 bits.
            accumulo = accumulo And ((1 << bitAccumulati) - 1)
        Next
        If bitAccumulati > 0 Then testo.Append(ALFABETO((accumulo << (5 - bitAccumulati)) And &H1F))

        Dim gruppi As New List(Of String) From {PREFISSO}
        ' Splits the symbols into groups of five, the last possibly shorter: 138 symbols give 27
        ' full groups and one of three after the prefix.
        For i As Integer = 0 To testo.Length - 1 Step 5
            gruppi.Add(testo.ToString(i, Math.Min(5, testo.Length - i)))
        Next
        Return String.Join("-", gruppi)

    End Function

    Private Shared Function Decodifica(testo As String) As Byte()

        If testo Is Nothing Then Return Nothing
        Dim sorgente As New StringBuilder()
        ' Case, hyphens and spaces are ignored, so keys typed in lower case or regrouped still
        ' decode.
        For Each c As Char In testo.ToUpperInvariant()
            If Char.IsLetterOrDigit(c) Then sorgente.Append(c)
        Next
        If sorgente.Length < PREFISSO.Length OrElse sorgente.ToString(0, PREFISSO.Length) <> PREFISSO Then Return Nothing
        sorgente.Remove(0, PREFISSO.Length)

        Dim uscita As New List(Of Byte)()
        Dim accumulo As Integer = 0
        Dim bitAccumulati As Integer = 0
        For Each c As Char In sorgente.ToString()
            Dim valore As Integer = ALFABETO.IndexOf(c)
            If valore < 0 Then Return Nothing
            accumulo = (accumulo << 5) Or valore
            bitAccumulati += 5
            ' Each symbol adds 5 bits, so at most one byte is produced per symbol. Trailing bits
            ' fewer than 8 are Formatta's padding and are discarded: 138 symbols give 690 bits, 86
            ' bytes and 2 dropped bits.
            If bitAccumulati >= 8 Then
                uscita.Add(CByte((accumulo >> (bitAccumulati - 8)) And &HFF))
                bitAccumulati -= 8
                accumulo = accumulo And ((1 << bitAccumulati) - 1)
            End If
        Next
        Return uscita.ToArray()

    End Function

    ''' <summary>Descrizione dei diritti concessi dalla licenza.</summary>
    Public Function Descrizione() As String
        Return $"intestata a {Intestatario}, {Postazioni} {If(Postazioni = 1, "postazione", "postazioni")}, " &
               $"{If(Scadenza.HasValue, "valida fino al " & Scadenza.Value.ToString("dd/MM/yyyy"), "perpetua")}, " &
               $"n. {Seriale}"
    End Function

End Class
