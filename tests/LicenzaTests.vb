Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Asn1.Sec
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

''' <summary>Chiavi di licenza firmate e risposte firmate del servizio, con una coppia di chiavi del test.</summary>
Public Class LicenzaTests

    ''' <summary>
    ''' These texts are compared exactly with the messages that verification and activation return.
    ''' </summary>
    Private Const NON_CHIAVE = "Il testo non e' una chiave di licenza di MonitorPC: controlla di averla copiata per intero."
    Private Const FIRMA_ERRATA = "Chiave di licenza non valida (firma non riconosciuta)."

    ''' <summary>A P-256 key pair: the private ECDsa, and the public one loaded as the program loads its own.</summary>
    Private Shared Function CoppiaDiChiavi() As Tuple(Of ECDsa, ECDsa)
        ' BouncyCastle generates a P-256 key pair, and its public point is normalized to affine
        ' coordinates so that X and Y can be taken out.
        Dim generatore As New ECKeyPairGenerator()
        generatore.Init(New ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, New SecureRandom()))
        Dim coppia = generatore.GenerateKeyPair()
        Dim q = CType(coppia.Public, ECPublicKeyParameters).Q.Normalize()
        Dim x = q.AffineXCoord.GetEncoded(), y = q.AffineYCoord.GetEncoded()
        ' D is encoded as an unsigned 32-byte array, padded on the left, because ECParameters
        ' needs fields of the curve's length even when the integer has leading zero bytes.
        Dim privata = EcdsaPortabile.Crea(New ECParameters With {.Curve = ECCurve.NamedCurves.nistP256,
            .Q = New ECPoint With {.X = x, .Y = y},
            .D = Org.BouncyCastle.Utilities.BigIntegers.AsUnsignedByteArray(32, CType(coppia.Private, ECPrivateKeyParameters).D)})
        ' The public key reaches CaricaChiavePubblica as Base64 of X followed by Y, 64 bytes, the
        ' same form the program loads for its own key.
        Return Tuple.Create(privata, ChiaveLicenza.CaricaChiavePubblica(Convert.ToBase64String(x.Concat(y).ToArray())))
    End Function

    ''' <summary>
    ''' Calls a private static method of ChiaveLicenza by name, giving the tests direct access to
    ''' its decoding and formatting steps.
    ''' </summary>
    Private Shared Function Privato(nome As String, ParamArray argomenti As Object()) As Object
        Return GetType(ChiaveLicenza).GetMethod(nome, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, argomenti)
    End Function

    <Fact>
    Public Sub Chiave_FirmaEVerifica_CampiMaiuscoleTratti()
        Dim chiavi = CoppiaDiChiavi()
        Dim originale As New ChiaveLicenza With {.Intestatario = "Studio Bianchi & C.", .Seriale = 4000000001UI, .Postazioni = 12,
                                                 .Emessa = #2026-02-03 15:30:00#, .Scadenza = #2028-12-31#}
        Dim testo = originale.Firma(chiavi.Item1)
        Assert.StartsWith("MPC1-", testo)

        ' errore starts out non-null, so the test shows that a successful verification sets it to
        ' Nothing.
        Dim errore As String = "x"
        Dim letta = ChiaveLicenza.Verifica(testo, chiavi.Item2, errore)
        Assert.Null(errore)
        Assert.Equal("Studio Bianchi & C.", letta.Intestatario)
        Assert.Equal(4000000001UI, letta.Seriale)
        Assert.Equal(12, letta.Postazioni)
        ' Only the date of issue survives the round trip: the time of day is dropped, so the value
        ' read back is midnight of that day.
        Assert.Equal(#2026-02-03#, letta.Emessa)
        Assert.Equal(#2028-12-31#, letta.Scadenza.Value)

        ' Lower case, missing dashes and surrounding spaces are still accepted, so verification
        ' normalizes all three before decoding.
        Dim riscritta = " " & testo.ToLowerInvariant().Replace("-", "") & " "
        Assert.Equal(4000000001UI, ChiaveLicenza.Verifica(riscritta, chiavi.Item2, errore).Seriale)
        ' With no expiry set, the signed key reads back with Scadenza empty.
        Dim senzaScadenza = New ChiaveLicenza With {.Intestatario = "Verdi", .Emessa = #2026-01-01#}.Firma(chiavi.Item1)
        Assert.False(ChiaveLicenza.Verifica(senzaScadenza, chiavi.Item2, errore).Scadenza.HasValue)
    End Sub

    <Fact>
    Public Sub Chiave_Rifiuti_FirmaLetteraPrefissoLunghezzaVersione()
        Dim chiavi = CoppiaDiChiavi()
        Dim testo = New ChiaveLicenza With {.Intestatario = "Rossi", .Seriale = 9, .Emessa = #2026-01-01#}.Firma(chiavi.Item1)
        Dim errore As String = Nothing

        ' A character near the middle, moved past a dash if it lands on one, is swapped between A
        ' and B; the text still decodes, but the signature no longer matches.
        Dim i = testo.Length \ 2
        If testo(i) = "-"c Then i += 1
        Dim alterata = testo.Substring(0, i) & If(testo(i) = "A"c, "B", "A") & testo.Substring(i + 1)
        Assert.Null(ChiaveLicenza.Verifica(alterata, chiavi.Item2, errore))
        Assert.Equal(FIRMA_ERRATA, errore)

        ' Dropping the first five characters removes the prefix, and the text is no longer
        ' accepted as a key.
        Assert.Null(ChiaveLicenza.Verifica(testo.Substring(5), chiavi.Item2, errore))
        Assert.Equal(NON_CHIAVE, errore)
        Assert.Null(ChiaveLicenza.Verifica("MPC1-ABCDE-FGHJK", chiavi.Item2, errore))
        Assert.Equal(NON_CHIAVE, errore)
        Assert.Null(ChiaveLicenza.Verifica("MPC1-ABCDE-0OI1", chiavi.Item2, errore))
        Assert.Equal(NON_CHIAVE, errore)

        ' A correctly signed body whose format version is not 1.
        Dim dati = CType(Privato("Decodifica", testo), Byte())
        Dim interni = dati.Take(dati.Length - 64).ToArray()
        interni(0) = 2
        ' Formatta turns the re-signed bytes back into key text.
        Dim versione2 = CStr(Privato("Formatta", interni.Concat(chiavi.Item1.SignData(interni, HashAlgorithmName.SHA256)).ToArray()))
        Assert.Null(ChiaveLicenza.Verifica(versione2, chiavi.Item2, errore))
        Assert.Equal("Chiave creata per una versione diversa di MonitorPC.", errore)
    End Sub

    <Fact>
    Public Sub GestioneLicenza_ChiaveNonDelProdotto_RifiutataENonSalvata()
        ' A key signed with the test's own pair does not match the program's public key, so
        ' activation reports an unrecognized signature.
        Dim testo = New ChiaveLicenza With {.Intestatario = "Rossi", .Emessa = #2026-01-01#}.Firma(CoppiaDiChiavi().Item1)
        Assert.Equal(FIRMA_ERRATA, GestioneLicenza.Attiva(testo))
        Assert.Equal(NON_CHIAVE, GestioneLicenza.Attiva("MPC1-NON-UNA-CHIAVE"))
        ' After both refusals no licence value may be stored under the program's registry key, and
        ' the state stays a trial.
        Using chiave = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SollaZo\MonitorPC")
            Assert.Null(chiave?.GetValue("Licenza"))
        End Using
        Assert.Equal(StatoLicenza.Prova, GestioneLicenza.Situazione().Stato)
    End Sub

    <Fact>
    Public Sub StatoSalvato_FirmatoConUnAltraChiave_Ignorato()
        ' The JSON is a well-formed state claiming an active licence for this machine, but it is
        ' signed with a key that is not the service's, so StatoSalvato must ignore it.
        Dim dati = "{""prodotto"":""monitorpc"",""idMacchina"":""" & ClientLicenze.IdMacchina & """,""stato"":""attiva""," &
                   """oraServer"":""2026-12-01T10:00:00Z"",""inizioProva"":""2026-11-01T10:00:00Z"",""fineProva"":""2026-12-01T10:00:00Z""," &
                   """giorniRimasti"":0,""intestatario"":""Falso""}"
        Dim firma = Convert.ToBase64String(CoppiaDiChiavi().Item1.SignData(Encoding.UTF8.GetBytes(dati), HashAlgorithmName.SHA256))
        Dim percorso = Path.Combine(Path.GetTempPath(), "MonitorPC.Tests", Guid.NewGuid().ToString("N") & ".json")
        Directory.CreateDirectory(Path.GetDirectoryName(percorso))
        File.WriteAllText(percorso, New Web.Script.Serialization.JavaScriptSerializer().Serialize(
            New Dictionary(Of String, Object) From {{"dati", dati}, {"firma", firma}}))
        Assert.Null(New ClientLicenze("monitorpc", percorso).StatoSalvato())
        ' A signature that is not valid Base64 also yields Nothing rather than an exception.
        File.WriteAllText(percorso, "{""dati"": ""x"", ""firma"": ""non base64!""}")
        Assert.Null(New ClientLicenze("monitorpc", percorso).StatoSalvato())
    End Sub

End Class
