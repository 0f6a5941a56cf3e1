' Decides the program's licence state and handles activation and removal, keeping its values under
' one per-user registry key. An offline key is checked against the embedded public key, and a
' valid one always takes priority. Without one, the online service client's saved state is used,
' and when that is absent or inactive the program is in trial. Attiva and Rimuovi return Nothing
' on success and a message to show otherwise. VerificataOnline turns True only after
' ContattaServizio reaches the service or an online activation succeeds.
Imports System.IO
Imports Microsoft.Win32

Public Module GestioneLicenza
    Public Const GIORNI_PROVA As Integer = 30

    Public Const PRODOTTO As String = "monitorpc"

    Public Const CONTATTO_ACQUISTO As String = "info@sollazo.it"

    Public Const SITO As String = "https://www.sollazo.it"

    ''' <summary>Chiave pubblica che verifica le chiavi e i token del servizio.</summary>
    Private Const CHIAVE_PUBBLICA As String = "zjsVfW2VpPD2o8hG0s1sgOsKdejuwbJruoqXZFsb1N/EqO8+wP3pm47GJK0k4s7rqdhf/Cl2FyZRgRa2jCuE5Q=="

    Private Const CHIAVE_REGISTRO As String = "Software\SollaZo\MonitorPC"

    Private Const VALORE_LICENZA As String = "Licenza"
    Private Const VALORE_CODICE As String = "CodiceAttivazione"

    ''' <summary>
    ''' Nothing in this module sets it back to False, so it stays True for the rest of the run.
    ''' </summary>
    Private _verificataOnline As Boolean

    Public ReadOnly Client As New ClientLicenze("monitorpc",
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "SollaZo", "MonitorPC", "licenza-servizio.json"))

    Public Function ContattaServizio() As EsitoServizio
        ' The stored activation code is Nothing when it is missing or the registry cannot be read.
        Dim esito = Client.Avvio(My.Application.Info.Version.ToString(), LeggiRegistro(VALORE_CODICE))
        If esito.Raggiunto Then _verificataOnline = True
        Return esito
    End Function

    ''' <summary>
    ''' True se le informazioni sull'attivazione provengono dal servizio
    ''' online appena contattato e non dallo stato conservato in locale: la
    ''' licenza autentica salvata sul computer prevale sempre (scenario di
    ''' lavoro senza internet).
    ''' </summary>
    Public ReadOnly Property VerificataOnline As Boolean
        Get
            Return _verificataOnline
        End Get
    End Property

    Public Function Situazione() As SituazioneLicenza
        Dim adesso = DateTime.UtcNow
        Dim oggi = DateTime.Today
        Dim licenza = LicenzaSalvata()
        If licenza IsNot Nothing Then
            ' Today is compared with the expiry date, so a key that expires on a given day still
            ' counts as active on that day.
            If licenza.Scadenza.HasValue AndAlso oggi > licenza.Scadenza.Value Then
                Return New SituazioneLicenza With {.Stato = StatoLicenza.Scaduta, .Licenza = licenza}
            End If
            Return New SituazioneLicenza With {
                .Stato = StatoLicenza.Attiva, .Licenza = licenza,
                .GiorniRimasti = If(licenza.Scadenza Is Nothing, -1,
                                    CInt((licenza.Scadenza.Value - oggi).TotalDays) + 1)}
        End If

        ' This is reached only when no stored key verifies.
        Dim stato = Client.StatoSalvato()
        If stato IsNot Nothing AndAlso stato.Attiva Then
            Dim dalServizio As New ChiaveLicenza With {
                .Intestatario = If(stato.Intestatario, ""), .Scadenza = stato.ScadenzaLicenza}
            If stato.ScadenzaLicenza.HasValue AndAlso oggi > stato.ScadenzaLicenza.Value Then
                Return New SituazioneLicenza With {
                    .Stato = StatoLicenza.Scaduta, .Licenza = dalServizio,
                    .DalServizio = True, .CodiceFinale = stato.CodiceFinale}
            End If
            Return New SituazioneLicenza With {
                .Stato = StatoLicenza.Attiva, .Licenza = dalServizio,
                .DalServizio = True, .CodiceFinale = stato.CodiceFinale,
                .GiorniRimasti = If(stato.ScadenzaLicenza Is Nothing, -1,
                                    CInt((stato.ScadenzaLicenza.Value - oggi).TotalDays) + 1)}
        End If

        ' With no saved service state at all, the full trial period is reported.
        If stato Is Nothing Then
            Return New SituazioneLicenza With {.Stato = StatoLicenza.Prova, .GiorniRimasti = GIORNI_PROVA}
        End If
        Return New SituazioneLicenza With {
            .Stato = If(stato.ProvaInCorso(adesso), StatoLicenza.Prova, StatoLicenza.ProvaScaduta),
            .GiorniRimasti = Math.Max(0, Math.Min(GIORNI_PROVA, stato.GiorniRimastiA(adesso))),
            .Avviso = stato.Avviso}
    End Function

    Public Function Attiva(testo As String) As String
        testo = testo.Trim()
        ' Text with this prefix, in any letter case, is verified offline as a signed key. Any
        ' other text is sent to the service as an activation code.
        If testo.StartsWith("MPC1-", StringComparison.OrdinalIgnoreCase) Then
            Return AttivaChiave(testo)
        End If

        Dim esito = Client.Attiva(testo)
        If Not esito.Ok Then Return esito.Messaggio

        _verificataOnline = True
        ' Registry write errors are swallowed here, so activation still reports success even if
        ' the code was not saved.
        ScriviRegistro(VALORE_CODICE, testo.ToUpperInvariant())
        Return Nothing
    End Function

    Private Function AttivaChiave(testo As String) As String
        Dim errore As String = Nothing
        Dim licenza = VerificaTesto(testo, errore)
        If licenza Is Nothing Then Return errore

        ' An expired key is refused before anything is stored.
        If licenza.Scadenza IsNot Nothing AndAlso DateTime.Today > licenza.Scadenza.Value Then
            Return "Questa licenza e' scaduta il " & licenza.Scadenza.Value.ToString("dd/MM/yyyy") & "."
        End If

        ' Unlike ScriviRegistro, this write has no error handling, so registry exceptions reach
        ' the caller.
        Using chiave = Registry.CurrentUser.CreateSubKey(CHIAVE_REGISTRO)
            chiave.SetValue(VALORE_LICENZA, testo)
        End Using
        Return Nothing
    End Function

    Public Function Rimuovi() As String
        Dim codice = LeggiRegistro(VALORE_CODICE)
        ' The code is released on the service only when no valid local key exists. If the release
        ' fails, nothing is deleted and the service's message is returned.
        If LicenzaSalvata() Is Nothing AndAlso Not String.IsNullOrEmpty(codice) Then
            Dim esito = Client.Rilascia(codice)
            If Not esito.Ok Then Return esito.Messaggio
        End If

        Using chiave = Registry.CurrentUser.OpenSubKey(CHIAVE_REGISTRO, True)
            If chiave Is Nothing Then Return Nothing
            ' Only one value is deleted: the local key if it verifies, otherwise the activation
            ' code.
            If LicenzaSalvata() IsNot Nothing Then
                chiave.DeleteValue(VALORE_LICENZA, False)
            Else
                chiave.DeleteValue(VALORE_CODICE, False)
            End If
        End Using
        Return Nothing
    End Function

    Private Function LicenzaSalvata() As ChiaveLicenza
        Dim testo = LeggiRegistro(VALORE_LICENZA)
        If String.IsNullOrWhiteSpace(testo) Then Return Nothing
        ' The error text is discarded, so a stored key that fails verification is treated as
        ' absent, and Situazione falls back to the service state or the trial.
        Return VerificaTesto(testo, Nothing)
    End Function

    Private Function VerificaTesto(testo As String, ByRef errore As String) As ChiaveLicenza
        ' The public key is loaded on every call and disposed afterwards.
        Using ecdsa = ChiaveLicenza.CaricaChiavePubblica(CHIAVE_PUBBLICA)
            Return ChiaveLicenza.Verifica(testo, ecdsa, errore)
        End Using
    End Function

    Private Function LeggiRegistro(nome As String) As String
        Try
            Using chiave = Registry.CurrentUser.OpenSubKey(CHIAVE_REGISTRO, False)
                ' A missing subkey or a value that is not a string both give Nothing.
                Return TryCast(chiave?.GetValue(nome), String)
            End Using
        Catch ex As Exception When TypeOf ex Is System.Security.SecurityException OrElse
                                   TypeOf ex Is IO.IOException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Failures are deliberately ignored, and the caller is not told about them.
    ''' </summary>
    Private Sub ScriviRegistro(nome As String, valore As String)
        Try
            Using chiave = Registry.CurrentUser.CreateSubKey(CHIAVE_REGISTRO)
                chiave.SetValue(nome, valore)
            End Using
        Catch ex As Exception When TypeOf ex Is System.Security.SecurityException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is IO.IOException
        End Try
    End Sub
End Module
