''' <summary>
''' A license dialog that shows the current license state and lets the user activate, load a license
''' file, remove the license, or open the purchase and legal texts. It keeps a SituazioneLicenza
''' snapshot supplied by the caller. Activation and removal both re-read that snapshot from
''' GestioneLicenza and redraw the upper part through MostraSituazione. The obbligatoria flag marks
''' use at startup: the close button then reads "Esci" when no license is usable, and a successful
''' activation closes the dialog by itself. Every close sets DialogResult from whether the latest
''' snapshot is usable, so the caller can tell whether to continue.
''' </summary>
Public Class FormLicenza

    ''' <summary>
    ''' Replaced after each successful activation or removal, so the Situazione property and the
    ''' closing result always reflect the latest state.
    ''' </summary>
    Private _situazione As SituazioneLicenza
    Private ReadOnly _obbligatoria As Boolean

    Public Sub New(ByVal situazione As SituazioneLicenza, ByVal obbligatoria As Boolean)
        InitializeComponent()
        _situazione = situazione
        _obbligatoria = obbligatoria
    End Sub

    ' La situazione ricalcolata dopo l'uso della maschera.
    Public ReadOnly Property Situazione As SituazioneLicenza
        Get
            Return _situazione
        End Get
    End Property

    ' ---- Maschera -------------------------------------------------------------------

    Private Sub FormLicenza_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            Me.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            picLogo.Image = New Icon(Me.Icon, 48, 48).ToBitmap()
        Catch
            ' icona decorativa: se non si carica, la maschera resta.
        End Try
        lblVersione.Text = "Versione " & My.Application.Info.Version.ToString(3) & _
            "   ·   " & My.Application.Info.Copyright
        MostraSituazione()
    End Sub

    ' Riempie la parte alta della maschera in base allo stato della licenza.
    Private Sub MostraSituazione()
        lblStato.Text = _situazione.Descrizione()
        ' The remove button appears only when the state is Attiva or Scaduta, and is hidden during
        ' the trial and in any other state.
        btnRimuovi.Visible = _situazione.Stato = StatoLicenza.Attiva OrElse _
                             _situazione.Stato = StatoLicenza.Scaduta
        Select Case _situazione.Stato
            Case StatoLicenza.Prova
                ' The trial label turns orange in the last week: 7 days left is orange, 8 days
                ' left is still blue.
                lblStato.ForeColor = If(_situazione.GiorniRimasti <= 7, Color.DarkOrange, Color.SteelBlue)
                lblDettaglio.Text = "Tutte le funzioni sono disponibili. Al termine della prova serve una licenza."
                btnChiudi.Text = "Continua la prova"
            Case StatoLicenza.Attiva
                lblStato.ForeColor = Color.ForestGreen
                lblStato.Text = "Licenza attiva"
                lblDettaglio.Text = Formato.Accorcia(_situazione.DescrizioneLicenza(), 70)
                btnChiudi.Text = "Chiudi"
            ' Every state other than Prova and Attiva lands here in red, showing the notice from
            ' the license state or, if that is empty, a default request for the activation code.
            Case Else
                lblStato.ForeColor = Color.Firebrick
                lblDettaglio.Text = If(String.IsNullOrEmpty(_situazione.Avviso), _
                    "Per continuare a usare MonitorPC inserisci il codice di attivazione.", _
                    _situazione.Avviso)
                btnChiudi.Text = If(_obbligatoria, "Esci", "Chiudi")
        End Select
    End Sub

    ' ---- Attivazione ----------------------------------------------------------------

    ' Apre la registrazione per ricevere il codice di attivazione.
    Private Sub btnRegistrati_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRegistrati.Click
        ' On OK the focus moves to the key box so the code just received can be pasted straight
        ' away.
        Using registrazione As New FormRegistrazione(GestioneLicenza.Client, "MonitorPC")
            If registrazione.ShowDialog(Me) = DialogResult.OK Then
                txtChiave.Focus()
            End If
        End Using
    End Sub

    ' Attivazione con la chiave o il codice incollati a mano. Se la maschera e' aperta
    ' dalla richiesta all'avvio, ad attivazione riuscita chiude (DialogResult.OK).
    Private Async Sub btnAttiva_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAttiva.Click
        ' Input that is blank or only whitespace does nothing except return the focus to the box.
        If txtChiave.Text.Trim() = "" Then txtChiave.Focus() : Return
        ' Disabling the button stops a second activation from starting while the first is still
        ' running.
        btnAttiva.Enabled = False
        UseWaitCursor = True
        ' The text is read into a local variable on the UI thread because the lambda below runs on
        ' a worker thread.
        Dim chiave As String = txtChiave.Text
        ' Attiva returns Nothing on success or an error message otherwise, and it runs off the UI
        ' thread so the dialog keeps responding.
        Dim errore As String = Await Task.Run(Function() GestioneLicenza.Attiva(chiave))
        UseWaitCursor = False
        btnAttiva.Enabled = True
        If errore IsNot Nothing Then
            MessageBox.Show(errore, "Attivazione non riuscita", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' The refreshed snapshot drives both the redrawn labels and the DialogResult chosen in
        ' FormClosing.
        _situazione = GestioneLicenza.Situazione()
        txtChiave.Clear()
        MostraSituazione()
        MessageBox.Show("Grazie! MonitorPC e' attivato." & vbCrLf & vbCrLf & _
                        "Licenza " & _situazione.DescrizioneLicenza() & ".", "Licenza attivata", _
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' When the dialog was not opened as mandatory, it stays open and shows the new state.
        If _obbligatoria Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ' Attivazione caricando la licenza da un file (..._Licenza_*.lic ricevuto per email).
    Private Sub btnDaFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDaFile.Click
        If dlgApriLicenza.ShowDialog(Me) <> DialogResult.OK Then Return
        Try
            ' The trimmed file content goes through the same path as a manually entered key. The
            ' Try covers only the reading of the file, because activation failures are reported by
            ' btnAttiva_Click itself.
            txtChiave.Text = System.IO.File.ReadAllText(dlgApriLicenza.FileName).Trim()
            btnAttiva.PerformClick()
        Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse _
                                   TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(ex.Message, "Lettura del file", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Rimuove la licenza installata (per spostarla su un altro computer). La chiave va
    ' conservata: serve per riattivare.
    Private Sub btnRimuovi_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRimuovi.Click
        If MessageBox.Show("Togliere la licenza da questo computer? Potrai attivarla su un altro." & vbCrLf & _
                           "Conserva la chiave: servira' per riattivarla.", "Rimuovi licenza", _
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' Rimuovi follows the same convention as Attiva: Nothing means success, otherwise the text
        ' to show.
        Dim errore As String = GestioneLicenza.Rimuovi()
        If errore IsNot Nothing Then
            MessageBox.Show(errore, "Rimuovi licenza", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        _situazione = GestioneLicenza.Situazione()
        MostraSituazione()
    End Sub

    ' ---- Acquisto e varie -----------------------------------------------------------

    Private Sub lnkSito_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkSito.LinkClicked
        ApriEsterno("https://www.software-house.example")
    End Sub

    Private Sub lnkAcquista_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkAcquista.LinkClicked
        Try
            ' EscapeDataString encodes the subject for the URI, so the space becomes %20.
            ApriEsterno("mailto:info@software-house.example?subject=" & _
                Uri.EscapeDataString("Licenza MonitorPC"))
        Catch ex As System.ComponentModel.Win32Exception
            Clipboard.SetText("info@software-house.example")
            MessageBox.Show("Indirizzo copiato negli appunti: info@software-house.example", _
                "Acquisto", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub btnContratto_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnContratto.Click
        TestiLegali.Apri(TestiLegali.Contratto())
    End Sub

    Private Sub btnTerzeParti_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnTerzeParti.Click
        TestiLegali.Apri("THIRD-PARTY-NOTICES.txt")
    End Sub

    Private Sub btnChiudi_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnChiudi.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' This runs on every close path (the close button, Me.Close after activation, the window's own
    ''' close) and overwrites any DialogResult set earlier, so the result depends only on the latest
    ''' snapshot's Utilizzabile.
    ''' </summary>
    Private Sub FormLicenza_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Chiusa la maschera senza attivare, all'avvio serve sapere se si puo' proseguire.
        Me.DialogResult = If(_situazione.Utilizzabile, DialogResult.OK, DialogResult.Cancel)
    End Sub
End Class
