' Runs the main window of a traffic and connection monitor, kept alive in the notification area. A
' one-second timer samples every interface, keeps a per-interface speed history plus a combined
' one, and feeds the chart, the labels, the tray icon and the on-disk daily totals. Other timers
' refresh the public IP, the connection grid, the threat checks against downloaded lists, and the
' licence state. Each async refresh has a Boolean guard that drops overlapping runs. Closing with
' the window's X only hides the form; a real exit needs _uscitaRichiesta set first.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms.DataVisualization.Charting

Public Class Form1

    ''' <summary>Secondi conservati nel grafico di traffico.</summary>
    Private Const SECONDI_GRAFICO As Integer = 120
    ''' <summary>Sotto questa velocità (2 KB/s) il traffico non è "attività".</summary>
    Private Const SOGLIA_ATTIVITA As Double = 1024 * 2
    ''' <summary>
    ''' Per-user registry key read and written by the start-with-Windows menu item; VALORE_AVVIO is
    ''' the value name there and also the balloon title and the name passed to ControlloProva.
    ''' </summary>
    Private Const CHIAVE_AVVIO As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const VALORE_AVVIO As String = "MonitorPC"

    ''' <summary>Voce della casella delle interfacce; ToString mostra il testo già pronto da usare.</summary>
    Private Class VoceInterfaccia
        ''' <summary>
        ''' Interface Id, matched against StatoInterfaccia.Id and used as the key into _storie.
        ''' </summary>
        Public Id As String
        Public Testo As String

        ''' <summary>
        ''' The ComboBox shows an item's ToString, so it shows the prepared "name (description)"
        ''' text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Testo
        End Function
    End Class

    ''' <summary>Identificativo della voce "tutte le interfacce" nella casella.</summary>
    Private Const ID_TUTTE As String = ""

    Private ReadOnly _monitor As MonitorTraffico
    ''' <summary>
    ''' One speed history per interface Id, plus the combined one under ID_TUTTE; entries are
    ''' created on demand by Storia and never removed.
    ''' </summary>
    Private ReadOnly _storie As Dictionary(Of String, StoriaVelocita)
    ''' <summary>
    ''' Latest sample from the traffic monitor, read by MostraTraffico and DescriviInterfaccia for
    ''' session totals and interface details.
    ''' </summary>
    Private _ultimiStati As List(Of StatoInterfaccia)
    ''' <summary>
    ''' Joined "Id=Name" list from the last sample; the ComboBox is rebuilt only when this changes.
    ''' </summary>
    Private _firmaInterfacce As String
    Private _storico As Storico
    Private _registroIp As RegistroIp
    Private _ip As InfoIpPubblico
    ''' <summary>
    ''' Reentrancy guards for the async public-IP read, the connection analysis and the list update;
    ''' a call that finds its flag set returns at once.
    ''' </summary>
    Private _letturaIpInCorso As Boolean
    Private _analisiInCorso As Boolean
    ''' <summary>
    ''' Counts sampling ticks since the last save; the history is written when it reaches 60.
    ''' </summary>
    Private _secondiDalSalvataggio As Integer
    Private _liste As ListeMinacce
    Private _sorveglianza As Sorveglianza
    Private _aggiornamentoListeInCorso As Boolean
    ''' <summary>
    ''' Keys of alerts already shown, so each key reaches the grid, the log and the counters once
    ''' per run.
    ''' </summary>
    Private ReadOnly _avvisiVisti As HashSet(Of String)
    Private _percorsoAvvisi As String
    Private _pericolosiRilevati As Integer
    Private _sospettiRilevati As Integer
    ''' <summary>
    ''' Time of the last threat balloon, used for the 30-second throttle; MinValue lets the first
    ''' one through.
    ''' </summary>
    Private _ultimaNotificaMinaccia As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Set just before each balloon, so a click on the balloon knows whether to open the Security
    ''' tab.
    ''' </summary>
    Private _notificaDiSicurezza As Boolean
    ''' <summary>
    ''' Window title without the trial suffix, so MostraLicenza can rebuild it without appending
    ''' twice.
    ''' </summary>
    Private _titoloBase As String
    Private _tabellaConnessioni As DataTable
    Private _iconeVassoio As Icon()
    ''' <summary>
    ''' Index of the tray icon in use; -1 forces the first AggiornaIconaVassoio call to set one.
    ''' </summary>
    Private _iconaMostrata As Integer = -1
    ''' <summary>
    ''' When False, a user close is turned into hiding to the tray in FormClosing.
    ''' </summary>
    Private _uscitaRichiesta As Boolean
    ''' <summary>
    ''' The "still running" balloon is shown only on the first hide of the run.
    ''' </summary>
    Private _avvisoVassoioMostrato As Boolean
    Private _controlloProva As ControlloProva

    Private Shared ReadOnly GIU As String = "↓"
    Private Shared ReadOnly SU As String = "↑"
    Private Shared ReadOnly SfondoPericoloso As Color = Color.FromArgb(255, 215, 215)
    Private Shared ReadOnly SfondoSospetto As Color = Color.FromArgb(255, 244, 200)

    ''' <summary>
    ''' The ReadOnly collections must be created here; doing it before InitializeComponent means
    ''' they already exist for any handler that runs while the controls are set up.
    ''' </summary>
    Public Sub New()
        _monitor = New MonitorTraffico()
        _storie = New Dictionary(Of String, StoriaVelocita)()
        _ultimiStati = New List(Of StatoInterfaccia)()
        _avvisiVisti = New HashSet(Of String)()
        InitializeComponent()
    End Sub

    ' --- Avvio, vassoio e barra d'avanzamento ---

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The tray icon is set up first, so later code can show balloons through it.
        PreparaVassoio()
        Dim cartella = Impostazioni.CartellaDati()
        Try
            ' If the history file can't be loaded, a Storico with no path keeps totals in memory
            ' only, and Percorso is then Nothing, which the label below reports.
            _storico = New Storico(IO.Path.Combine(cartella, "traffico.csv"))
        Catch ex As Exception
            ' Storico non leggibile: il monitoraggio continua senza memoria su disco.
            _storico = New Storico(Nothing)
            lblStatoBarra.Text = "Storico non leggibile (" & ex.Message & "): i totali non verranno salvati."
        End Try
        _registroIp = New RegistroIp(IO.Path.Combine(cartella, "ip_pubblico.log"))
        lblNotaStorico.Text = "Traffico di tutte le interfacce, contato solo mentre MonitorPC e' in esecuzione. " &
                              "File: " & If(_storico.Percorso, "(solo in memoria)")

        ' The table and the surveillance are prepared before the first sample, because the timers
        ' started below rely on them.
        PreparaTabellaConnessioni()
        PreparaSorveglianza(cartella)

        ' Primo campionamento e prima lettura dell'IP: poi il Timer riprende ogni secondo.
        _ultimiStati = _monitor.Campiona()
        ' Fills the ComboBox; setting its selection raises SelectedIndexChanged, and _storico is
        ' already set, so the traffic view is drawn.
        AggiornaElencoInterfacce(_ultimiStati)
        MostraTraffico()
        MostraIpLocale()
        MostraUltimoCambio()

        ' Minutes to milliseconds: a value of 5 gives 5 * 60 * 1000 = 300000 ms; the highest
        ' allowed value, 1440, gives 86400000, still within Integer.
        tmrIp.Interval = Impostazioni.Intero("IntervalloIpMinuti", 5, 1, 1440) * 60 * 1000
        ' Seconds to milliseconds, for example 3 gives 3000 ms.
        tmrConnessioni.Interval = Impostazioni.Intero("IntervalloConnessioniSecondi", 3, 1, 60) * 1000
        tmrCampionamento.Start()
        tmrIp.Start()
        ' The handler is removed in FormClosing; until then this static event keeps a reference to
        ' the form.
        AddHandler NetworkChange.NetworkAddressChanged, AddressOf Rete_IndirizzoCambiato
        ' First public IP read at start instead of waiting for the first tmrIp tick.
        AggiornaIpPubblico()

        If AvvioNelVassoioRichiesto() Then
            ' Deferred with BeginInvoke so the hide runs after Load returns; a Hide inside Load
            ' would be undone when WinForms shows the form.
            BeginInvoke(New MethodInvoker(AddressOf NascondiNelVassoio))
        End If

        ' Captured before MostraLicenza may add the trial suffix.
        _titoloBase = Text

        ' Licenza: mostrata in barra e ricontrollata periodicamente.
        MostraLicenza(True)
        tmrLicenza.Start()
        ' Runs only in trial mode without an online check; the helper gets a callback that reruns
        ' the licence tick and another that sets the exit flag and closes the form.
        If GestioneLicenza.Situazione().Stato = StatoLicenza.Prova AndAlso Not GestioneLicenza.VerificataOnline Then
            _controlloProva = New ControlloProva(VALORE_AVVIO, AddressOf GestioneLicenza.ContattaServizio,
                Sub(esito As EsitoServizio) tmrLicenza_Tick(Me, EventArgs.Empty),
                Sub()
                    _uscitaRichiesta = True
                    Close()
                End Sub)
            _controlloProva.Avvia()
        End If
    End Sub

    Private Shared Function AvvioNelVassoioRichiesto() As Boolean
        ' The first argument is the executable path, which never equals "/tray"; the match ignores
        ' case, like the switch written by ImpostaAvvioAutomatico.
        For Each a In Environment.GetCommandLineArgs()
            If String.Equals(a, "/tray", StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Sub PreparaVassoio()
        Try
            ' Uses the icon embedded in the executable when it can be read.
            Me.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
            ' Senza icona del programma si usa quella di ripiego.
        End Try
        ' Builds the tray icons once; AggiornaIconaVassoio indexes them from 0 to 3, so at least
        ' four are needed.
        _iconeVassoio = IconaAttivita.CreaIcone(SystemInformation.SmallIconSize.Width)
        ' Draws the idle state and a tooltip before any sample exists.
        AggiornaIconaVassoio(0, 0)
        iconaVassoio.Visible = True
    End Sub

    ''' <summary>Riusa le icone del disegno precedente e aggiorna la punta del vassoio.</summary>
    Private Sub AggiornaIconaVassoio(rx As Double, tx As Double)
        ' Bit 1 marks download and bit 2 marks upload at or above 2048 B/s; for example rx 3000
        ' and tx 500 give 1 Or 0 = 1, and both above the threshold give 3.
        Dim idx = If(rx >= SOGLIA_ATTIVITA, 1, 0) Or If(tx >= SOGLIA_ATTIVITA, 2, 0)
        ' The icon is reassigned only when the activity state changes, not on every tick.
        If idx <> _iconaMostrata Then
            iconaVassoio.Icon = _iconeVassoio(idx)
            _iconaMostrata = idx
        End If
        Dim punta = GIU & " " & Formato.FormattaVelocita(rx) & "   " & SU & " " & Formato.FormattaVelocita(tx)
        If _ip IsNot Nothing Then punta &= vbCrLf & "IP " & _ip.Principale
        ' NotifyIcon.Text refuses texts longer than 63 characters, so the tooltip is cut to fit.
        iconaVassoio.Text = Formato.Accorcia(punta, 63)
    End Sub

    Private Sub NascondiNelVassoio()
        ' Visible becomes False here, which stops MostraTraffico on each tick and the connection
        ' timer just below.
        Hide()
        ' Mono recreates the window when ShowInTaskbar is set and raises Load again; there a
        ' hidden window has no taskbar entry anyway.
        If Type.GetType("Mono.Runtime") Is Nothing Then ShowInTaskbar = False
        AggiornaTimerConnessioni()
        If Not _avvisoVassoioMostrato Then
            _avvisoVassoioMostrato = True
            ' Cleared so a click on this balloon doesn't jump to the Security tab.
            _notificaDiSicurezza = False
            iconaVassoio.ShowBalloonTip(5000, VALORE_AVVIO,
                "Il monitoraggio continua qui. Doppio clic per riaprire la finestra, " &
                "'Esci' dal menu per chiudere.", ToolTipIcon.Info)
        End If
    End Sub

    Friend Sub MostraDalVassoio()
        Show()
        ' Mirrors the hide path, restoring the taskbar entry outside Mono.
        If Type.GetType("Mono.Runtime") Is Nothing Then ShowInTaskbar = True
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
        ' The labels and chart were not updated while hidden, so they are redrawn at once.
        MostraTraffico()
        AggiornaTimerConnessioni()
        ' The grid is refreshed right away rather than at the next timer tick.
        If tabPrincipale.SelectedTab Is tabConnessioni Then AggiornaConnessioni()
    End Sub

    Private Sub iconaVassoio_MouseDoubleClick(sender As Object, e As MouseEventArgs) _
        Handles iconaVassoio.MouseDoubleClick
        If e.Button = MouseButtons.Left Then MostraDalVassoio()
    End Sub

    Private Sub iconaVassoio_BalloonTipClicked(sender As Object, e As EventArgs) _
        Handles iconaVassoio.BalloonTipClicked
        ' A click on a security balloon opens the Security tab before the window is shown.
        If _notificaDiSicurezza Then tabPrincipale.SelectedTab = tabSicurezza
        MostraDalVassoio()
    End Sub

    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Minimizing goes to the tray instead of the taskbar.
        If WindowState = FormWindowState.Minimized Then NascondiNelVassoio()
    End Sub

    Private Sub menuVassoio_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) _
        Handles menuVassoio.Opening
        ' Recomputed each time the menu opens, so it shows the current IP and registry state.
        mnuIpPubblico.Text = "IP pubblico: " & If(_ip Is Nothing, "non ancora letto", _ip.Principale)
        mnuIpPubblico.Enabled = (_ip IsNot Nothing)
        mnuAvvioAutomatico.Checked = AvvioAutomaticoAttivo()
    End Sub

    Private Sub mnuApri_Click(sender As Object, e As EventArgs) Handles mnuApri.Click
        MostraDalVassoio()
    End Sub

    Private Sub mnuIpPubblico_Click(sender As Object, e As EventArgs) Handles mnuIpPubblico.Click
        CopiaIp()
    End Sub

    Private Sub mnuAggiornaIp_Click(sender As Object, e As EventArgs) Handles mnuAggiornaIp.Click
        AggiornaIpPubblico()
    End Sub

    Private Sub mnuAvvioAutomatico_Click(sender As Object, e As EventArgs) Handles mnuAvvioAutomatico.Click
        ImpostaAvvioAutomatico(Not AvvioAutomaticoAttivo())
    End Sub

    Private Sub mnuEsci_Click(sender As Object, e As EventArgs) Handles mnuEsci.Click
        _uscitaRichiesta = True
        ' The flag must be set before Close, otherwise FormClosing cancels and hides.
        Close()
    End Sub

    Private Shared Function AvvioAutomaticoAttivo() As Boolean
        Using chiave = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CHIAVE_AVVIO, False)
            ' A missing key or a missing value both read as disabled.
            Return chiave IsNot Nothing AndAlso chiave.GetValue(VALORE_AVVIO) IsNot Nothing
        End Using
    End Function

    Private Sub ImpostaAvvioAutomatico(attiva As Boolean)
        Try
            Using chiave = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(CHIAVE_AVVIO)
                If attiva Then
                    ' The path is quoted so spaces survive, and "/tray" makes the next logon start
                    ' hidden, as checked by AvvioNelVassoioRichiesto.
                    chiave.SetValue(VALORE_AVVIO, """" & Application.ExecutablePath & """ /tray")
                Else
                    ' False stops DeleteValue from throwing when the value is already absent.
                    chiave.DeleteValue(VALORE_AVVIO, False)
                End If
            End Using
            lblStatoBarra.Text = If(attiva,
                "MonitorPC partira' con Windows, nel vassoio.",
                "MonitorPC non partira' piu' con Windows.")
        Catch ex As Exception
            ' Registry errors are shown to the user; the checkmark is recomputed from the registry
            ' the next time the menu opens.
            MessageBox.Show(ex.Message, "Avvio con Windows", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' --- Campionamento del traffico (ogni secondo) ---

    Private Sub tmrCampionamento_Tick(sender As Object, e As EventArgs) Handles tmrCampionamento.Tick
        ' Each state carries per-second speeds, bytes for this interval, and session totals.
        Dim stati = _monitor.Campiona()
        Dim istante = DateTime.Now
        Dim rxTotale As Double
        Dim txTotale As Double
        Dim rxIntervallo As Long
        Dim txIntervallo As Long

        For Each s In stati
            ' Each interface's history keeps at most SECONDI_GRAFICO samples.
            Storia(s.Id).Aggiungi(istante, s.RxAlSecondo, s.TxAlSecondo, SECONDI_GRAFICO)
            rxTotale += s.RxAlSecondo                  ' velocità totale = somma delle singole
            txTotale += s.TxAlSecondo
            ' Byte counts for this interval, summed as Long to avoid overflow before going to the
            ' daily history.
            rxIntervallo += s.RxIntervallo
            txIntervallo += s.TxIntervallo
        Next

        ' ID_TUTTE is the history IdSelezionato reads for the total.
        Storia(ID_TUTTE).Aggiungi(istante, rxTotale, txTotale, SECONDI_GRAFICO)
        ' Kept for MostraTraffico and DescriviInterfaccia, which work without sampling again.
        _ultimiStati = stati
        _storico.Aggiungi(istante, rxIntervallo, txIntervallo)
        _secondiDalSalvataggio += 1
        ' With a one-second interval this saves about once a minute; SalvaStorico resets the
        ' counter.
        If _secondiDalSalvataggio >= 60 Then SalvaStorico()

        ' Cheap when nothing changed, because the signature comparison returns early.
        AggiornaElencoInterfacce(stati)
        AggiornaIconaVassoio(rxTotale, txTotale)
        ' Drawing is skipped while hidden; the tray icon above is still updated.
        If Me.Visible Then MostraTraffico()
    End Sub

    Private Function Storia(id As String) As StoriaVelocita
        Dim s As StoriaVelocita = Nothing
        ' Creates the history on first use, so callers never get Nothing, even for an unknown Id.
        If Not _storie.TryGetValue(id, s) Then
            s = New StoriaVelocita()
            _storie(id) = s
        End If
        Return s
    End Function

    Private Function IdSelezionato() As String
        Dim voce = TryCast(cmbInterfaccia.SelectedItem, VoceInterfaccia)
        ' Before the ComboBox is filled, or with no selection, the combined view is assumed.
        Return If(voce Is Nothing, ID_TUTTE, voce.Id)
    End Function

    Private Sub AggiornaElencoInterfacce(stati As List(Of StatoInterfaccia))
        ' Any added, removed or renamed interface changes this string, for example
        ' "3=Ethernet|7=Wi-Fi".
        Dim firma = String.Join("|", stati.Select(Function(s) s.Id & "=" & s.Nome))
        If firma = _firmaInterfacce Then Return
        _firmaInterfacce = firma

        ' The selection is read before Clear, so the same interface can be chosen again after the
        ' rebuild.
        Dim id = IdSelezionato()
        Dim daSelezionare = 0   ' la voce "tutte le interfacce"
        cmbInterfaccia.BeginUpdate()
        cmbInterfaccia.Items.Clear()
        cmbInterfaccia.Items.Add(New VoceInterfaccia() With {
            .Id = ID_TUTTE, .Testo = "Tutte le interfacce attive"})
        For Each s In stati.OrderBy(Function(x) x.Nome)
            ' Items.Count before the Add is the index this item is about to get.
            If s.Id = id Then daSelezionare = cmbInterfaccia.Items.Count
            cmbInterfaccia.Items.Add(New VoceInterfaccia() With {
                .Id = s.Id, .Testo = s.Nome & "  (" & s.Descrizione & ")"})
        Next
        ' If the chosen interface vanished, the index stays 0 and the combined view is shown.
        cmbInterfaccia.SelectedIndex = daSelezionare
        cmbInterfaccia.EndUpdate()
    End Sub

    Private Sub cmbInterfaccia_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cmbInterfaccia.SelectedIndexChanged
        ' The ComboBox can raise this before Load has created _storico, which MostraTraffico
        ' needs.
        If _storico Is Nothing Then Return   ' evento sparato prima di Load
        MostraTraffico()
    End Sub

    Private Sub MostraTraffico()
        Dim id = IdSelezionato()
        Dim storiaScelta = Storia(id)
        Dim oraRx As Double, oraTx As Double
        ' With an empty history, the current speeds stay 0.
        If storiaScelta.Campioni.Count > 0 Then
            oraRx = storiaScelta.Ultimo.Rx
            oraTx = storiaScelta.Ultimo.Tx
        End If

        lblDownloadOra.Text = GIU & " " & Formato.FormattaVelocita(oraRx)
        lblUploadOra.Text = SU & " " & Formato.FormattaVelocita(oraTx)
        lblPicco.Text = "Picco dall'avvio:   " & GIU & " " & Formato.FormattaVelocita(storiaScelta.PiccoRx) &
                        "    " & SU & " " & Formato.FormattaVelocita(storiaScelta.PiccoTx)

        Dim avvioRx As Long, avvioTx As Long
        If id = ID_TUTTE Then
            ' The combined view takes session totals from the monitor, not from summing the
            ' current interfaces.
            avvioRx = _monitor.RxSessione
            avvioTx = _monitor.TxSessione
        Else
            ' An interface missing from the latest sample leaves its session totals at 0.
            Dim s = _ultimiStati.FirstOrDefault(Function(x) x.Id = id)
            If s IsNot Nothing Then
                avvioRx = s.RxSessione
                avvioTx = s.TxSessione
            End If
        End If
        lblSessione.Text = "Dall'avvio:   ricevuti " & Formato.FormattaByte(avvioRx) &
                           "    inviati " & Formato.FormattaByte(avvioTx)

        ' Tutte le interfacce, indipendentemente da quella mostrata nel grafico.
        Dim oggi = _storico.Giorno(Date.Today)
        Dim mese = _storico.Mese(Date.Today)
        lblOggi.Text = "Oggi (tutte le interfacce):   " & GIU & " " & Formato.FormattaByte(oggi(0)) &
                       "    " & SU & " " & Formato.FormattaByte(oggi(1))
        lblMese.Text = "Questo mese:   " & GIU & " " & Formato.FormattaByte(mese(0)) &
                       "    " & SU & " " & Formato.FormattaByte(mese(1))

        lblDettagliInterfaccia.Text = DescriviInterfaccia(id)
        DisegnaGrafico(storiaScelta)
    End Sub

    Private Function DescriviInterfaccia(id As String) As String
        If id = ID_TUTTE Then
            ' Lists the interfaces of the latest sample, in their order.
            Return String.Format("{0} interfacce attive: {1}", _ultimiStati.Count,
                String.Join(", ", _ultimiStati.Select(Function(x) x.Nome)))
        End If
        Dim stato = _ultimiStati.FirstOrDefault(Function(x) x.Id = id)
        If stato Is Nothing Then Return "Interfaccia non piu' attiva."

        Dim parti As New List(Of String)
        parti.Add(stato.TipoLeggibile)
        ' Only details that are actually present are joined, so a missing gateway or MAC leaves no
        ' empty field.
        If stato.VelocitaLink > 0 Then parti.Add("collegamento " & Formato.FormattaBit(stato.VelocitaLink))
        If stato.IndirizziIpv4 <> "" Then parti.Add("IP " & stato.IndirizziIpv4)
        If stato.Gateway <> "" Then parti.Add("gateway " & stato.Gateway)
        If stato.Mac <> "" Then parti.Add("MAC " & stato.Mac)
        Return String.Join("   ·   ", parti)
    End Function

    ''' <summary>Grafico finestra scorrevole degli ultimi 2 minuti, scala unità KB/MB/GB.</summary>
    Private Sub DisegnaGrafico(s As StoriaVelocita)
        ' The peak over the window picks the unit, so every point is divided by the same divisor.
        Dim massimo As Double = 0
        For Each c In s.Campioni
            massimo = Math.Max(massimo, Math.Max(c.Rx, c.Tx))
        Next
        Dim divisore As Double
        ' ScegliUnita returns the axis title and sets the divisor through its ByRef argument.
        Dim unita = Formato.ScegliUnita(massimo, divisore)

        Dim serieRx = chartTraffico.Series("Download")
        Dim serieTx = chartTraffico.Series("Upload")
        ' The points are rebuilt with updates suspended, so the chart redraws once and not per
        ' point.
        serieRx.Points.SuspendUpdates()
        serieTx.Points.SuspendUpdates()
        serieRx.Points.Clear()
        serieTx.Points.Clear()
        For Each c In s.Campioni
            serieRx.Points.AddXY(c.Istante, c.Rx / divisore)
            serieTx.Points.AddXY(c.Istante, c.Tx / divisore)
        Next

        Dim ora = DateTime.Now
        With chartTraffico.ChartAreas(0)
            ' The X range always covers the last SECONDI_GRAFICO seconds up to now, so the chart
            ' scrolls even when samples are missing.
            .AxisX.Minimum = ora.AddSeconds(-SECONDI_GRAFICO).ToOADate()
            .AxisX.Maximum = ora.ToOADate()
            .AxisY.Title = unita
            ' When the scaled peak is below 1, for example 0.3, the top is fixed at 1 so near-idle
            ' noise doesn't fill the chart; otherwise NaN restores automatic scaling.
            .AxisY.Maximum = If(massimo / divisore < 1, 1, Double.NaN)
        End With
        serieRx.Points.ResumeUpdates()
        serieTx.Points.ResumeUpdates()
    End Sub

    Private Sub SalvaStorico()
        ' Reset before saving, so a failing save is retried a minute later and not every second.
        _secondiDalSalvataggio = 0
        Try
            _storico.Salva()
        Catch ex As Exception
            lblStatoBarra.Text = "Impossibile salvare lo storico: " & ex.Message
        End Try
    End Sub

    ' --- IP pubblico ---

    Private Sub tmrIp_Tick(sender As Object, e As EventArgs) Handles tmrIp.Tick
        AggiornaIpPubblico()
    End Sub

    Private Sub btnAggiornaIp_Click(sender As Object, e As EventArgs) Handles btnAggiornaIp.Click
        AggiornaIpPubblico()
    End Sub

    Private Sub btnCopiaIp_Click(sender As Object, e As EventArgs) Handles btnCopiaIp.Click
        CopiaIp()
    End Sub

    Private Async Sub AggiornaIpPubblico()
        ' A timer tick, a button press or a network change during a read is dropped instead of
        ' starting a second request.
        If _letturaIpInCorso Then Return
        _letturaIpInCorso = True
        btnAggiornaIp.Enabled = False
        mnuAggiornaIp.Enabled = False
        lblUltimoControllo.Text = "Controllo dell'IP pubblico in corso..."
        Try
            ' The previous result is passed to the reader; after the Await, execution is back on
            ' the UI thread, so MostraIp can touch controls.
            MostraIp(Await IpPubblico.LeggiAsync(_ip))
        Catch ex As Exception
            ' Un controllo fallito non cancella l'ultimo IP noto.
            lblUltimoControllo.Text = "Controllo non riuscito alle " &
                DateTime.Now.ToString("HH:mm:ss") & ": " & ex.Message
            ' The last known IP stays shown; the placeholder appears only if no read has ever
            ' succeeded.
            If _ip Is Nothing Then lblIpV4.Text = "non disponibile"
        Finally
            ' Runs on success and on failure, so the buttons and the guard never stay locked.
            _letturaIpInCorso = False
            btnAggiornaIp.Enabled = True
            mnuAggiornaIp.Enabled = True
        End Try
    End Sub

    Private Sub MostraIp(info As InfoIpPubblico)
        ' Read before Registra, which may replace it, so the old and new IP can be shown together.
        Dim ipPrecedente = _registroIp.UltimoIp
        _ip = info
        lblIpV4.Text = If(info.Ipv4, "IPv4 non disponibile")
        lblIpV6.Text = "IPv6: " & If(info.Ipv6, "non disponibile")
        Dim provider = If(info.Organizzazione = "", "sconosciuto", info.Organizzazione)
        If info.Localita <> "" Then provider &= "   ·   " & info.Localita
        ' The attribution is added only when organization data came back.
        If info.Organizzazione <> "" Then provider &= "   (dati IPinfo.io)"
        lblProvider.Text = "Provider: " & provider
        lblUltimoControllo.Text = "Ultimo controllo: " & info.Istante.ToString("HH:mm:ss")
        btnCopiaIp.Enabled = True

        ' Reported only when Registra returns True and an earlier IP was already logged, so the
        ' first IP ever recorded is not called a change.
        If _registroIp.Registra(info) AndAlso ipPrecedente IsNot Nothing Then
            lblStatoBarra.Text = "IP pubblico cambiato alle " & info.Istante.ToString("HH:mm") &
                                 ": " & ipPrecedente & " -> " & info.Principale
            ' Segnalazione secondaria, disattivabile: non sostituisce quella sulla sicurezza.
            If Impostazioni.Booleano("NotificaCambioIp", True) Then
                _notificaDiSicurezza = False
                iconaVassoio.ShowBalloonTip(8000, "IP pubblico cambiato",
                    ipPrecedente & "  ->  " & info.Principale, ToolTipIcon.Info)
            End If
        End If
        MostraUltimoCambio()
    End Sub

    Private Sub MostraUltimoCambio()
        ' With no recorded change the label is emptied rather than left stale.
        If _registroIp.UltimoCambio.HasValue Then
            lblUltimoCambio.Text = "IP " & _registroIp.UltimoIp & " in uso almeno dal " &
                _registroIp.UltimoCambio.Value.ToString("dd/MM/yyyy HH:mm")
        Else
            lblUltimoCambio.Text = ""
        End If
    End Sub

    Private Sub CopiaIp()
        If _ip Is Nothing Then Return
        Try
            ' The clipboard can be held by another process, which raises ExternalException.
            Clipboard.SetText(_ip.Principale)
            lblStatoBarra.Text = "IP " & _ip.Principale & " copiato negli appunti."
        Catch ex As Runtime.InteropServices.ExternalException
            lblStatoBarra.Text = "Appunti occupati da un altro programma, riprova."
        End Try
    End Sub

    ''' <summary>Mostra il primo IP IPv4 (e l'interfaccia) delle reti attive con uscita internet.</summary>
    Private Sub MostraIpLocale()
        Dim riga = "IP locale: nessuna rete con gateway"
        Try
            For Each iface In NetworkInterface.GetAllNetworkInterfaces()
                If iface.OperationalStatus <> OperationalStatus.Up OrElse
                   iface.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                Dim prop = iface.GetIPProperties()
                Dim gateway = prop.GatewayAddresses _
                                  .Select(Function(g) g.Address) _
                                  .FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork AndAlso
                                                              Not a.Equals(IPAddress.Any))
                If gateway Is Nothing Then Continue For
                ' Interfaces with a gateway but no IPv4 address are skipped and the search goes
                ' on.
                Dim ipv4 = prop.UnicastAddresses _
                               .Select(Function(u) u.Address) _
                               .FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
                If ipv4 IsNot Nothing Then
                    ' Placeholder {3} is the separator dot, placed before the gateway at {2}.
                    riga = String.Format("IP locale: {0} ({1})   {3}   gateway {2}",
                                         ipv4, iface.Name, gateway, "·"c)
                    Exit For
                End If
            Next
        Catch ex As NetworkInformationException
            ' Interfacce non leggibili in questo momento: riga generica.
        End Try
        lblIpLocale.Text = riga
    End Sub

    Private Sub Rete_IndirizzoCambiato(sender As Object, e As EventArgs)
        ' NetworkAddressChanged arrives on a worker thread, possibly while the form is being
        ' destroyed; without a handle BeginInvoke can't be used.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        Try
            BeginInvoke(New MethodInvoker(
                Sub()
                    ' Breve attesa che la rete si assesti, poi controllo.
                    tmrCambioRete.Stop()
                    ' Stop then Start restarts the delay, so a burst of address changes leads to a
                    ' single check.
                    tmrCambioRete.Start()
                End Sub))
        Catch ex As InvalidOperationException
            ' Finestra già in chiusura.
        End Try
    End Sub

    Private Sub tmrCambioRete_Tick(sender As Object, e As EventArgs) Handles tmrCambioRete.Tick
        ' One-shot: stopped at once so the check runs once per burst.
        tmrCambioRete.Stop()
        MostraIpLocale()
        AggiornaIpPubblico()
    End Sub

    ' --- Connessioni: processi, remoto, rischio ---

    Private Sub PreparaTabellaConnessioni()
        _tabellaConnessioni = New DataTable("Connessioni")
        With _tabellaConnessioni.Columns
            ' These column names are used as they are by the row filter, ChiaveRiga, the context
            ' menus and the painting code.
            .Add("Processo", GetType(String))
            .Add("PID", GetType(Integer))
            .Add("Protocollo", GetType(String))
            .Add("Locale", GetType(String))
            .Add("Remoto", GetType(String))
            .Add("IpRemoto", GetType(String))
            .Add("Stato", GetType(String))
            .Add("Host", GetType(String))
            .Add("Livello", GetType(Integer))
            ' Livello holds the risk level as Integer so the filter can compare it numerically.
            .Add("Rischio", GetType(String))   ' testo integrale, per il filtro e il suggerimento
        End With
        ' Binding to DefaultView lets RowFilter hide rows without rebuilding the table.
        dgvConnessioni.DataSource = _tabellaConnessioni.DefaultView
        ApplicaFiltroConnessioni()
    End Sub

    Private Sub tabPrincipale_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles tabPrincipale.SelectedIndexChanged
        AggiornaTimerConnessioni()
        If tabPrincipale.SelectedTab Is tabConnessioni Then AggiornaConnessioni()
        If tabPrincipale.SelectedTab Is tabSicurezza Then MostraFonti()
        If tabPrincipale.SelectedTab Is tabStorico Then MostraStorico()
    End Sub

    Private Sub AggiornaTimerConnessioni()
        ' The periodic refresh runs only while the option is checked, the window is visible and
        ' the Connections tab is open; the security timer covers the rest.
        tmrConnessioni.Enabled = chkAggiornaAuto.Checked AndAlso Me.Visible AndAlso
                                 (tabPrincipale.SelectedTab Is tabConnessioni)
    End Sub

    Private Sub tmrConnessioni_Tick(sender As Object, e As EventArgs) Handles tmrConnessioni.Tick
        AggiornaConnessioni()
    End Sub

    Private Sub btnAggiornaConnessioni_Click(sender As Object, e As EventArgs) _
        Handles btnAggiornaConnessioni.Click
        AggiornaConnessioni()
    End Sub

    Private Sub chkAggiornaAuto_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkAggiornaAuto.CheckedChanged
        AggiornaTimerConnessioni()
    End Sub

    Private Sub chkSoloStabilite_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkSoloStabilite.CheckedChanged
        ApplicaFiltroConnessioni()
    End Sub

    Private Sub chkSoloRischio_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkSoloRischio.CheckedChanged
        ApplicaFiltroConnessioni()
    End Sub

    Private Sub txtFiltro_TextChanged(sender As Object, e As EventArgs) Handles txtFiltro.TextChanged
        ApplicaFiltroConnessioni()
    End Sub

    Private Sub AggiornaConnessioni()
        ' True forces the grid to be refilled even if the Connections tab is not showing.
        AnalizzaConnessioni(True)
    End Sub

    ''' <summary>Elenco e sorveglianza nello stesso passaggio: la lista delle connessioni
    ''' viene letta una volta sola. <paramref name="aggiornaGriglia"/> decide se rifare la
    ''' tabella: col timer di sorveglianza si toccano griglia e selezione solo se l'elenco
    ''' è già a schermo.</summary>
    Private Async Sub AnalizzaConnessioni(aggiornaGriglia As Boolean)
        ' A call made while an analysis runs is dropped, so a manual refresh that lands during a
        ' surveillance tick does nothing.
        If _analisiInCorso Then Return
        _analisiInCorso = True
        Try
            Dim elenco As List(Of Connessione) = Nothing
            Dim avvisi As List(Of Avviso) = Nothing
            ' Copied to a local before the background lambda reads it.
            Dim sorv = _sorveglianza
            ' Lettura di rete e controllo locale fuori dalla UI.
            Await Task.Run(Sub()
                               elenco = Connessioni.Leggi()
                               If sorv IsNot Nothing Then avvisi = sorv.Analizza(elenco)
                           End Sub)
            ' Only when surveillance is on; with it off, avvisi stays Nothing.
            If avvisi IsNot Nothing Then RegistraAvvisi(avvisi)
            ' From the surveillance timer, the grid is refilled only when it is on screen.
            If aggiornaGriglia OrElse
               (Me.Visible AndAlso tabPrincipale.SelectedTab Is tabConnessioni) Then
                RiempiTabellaConnessioni(elenco)
            End If
        Catch ex As Exception
            ' If the read fails, the error appears in place of the count and the grid keeps the
            ' previous rows.
            lblConteggioConnessioni.Text = "Errore: " & ex.Message
        Finally
            _analisiInCorso = False
        End Try
    End Sub

    Private Sub RiempiTabellaConnessioni(elenco As List(Of Connessione))
        ' Scroll position and selected row key are saved before the rows are rebuilt.
        Dim primaVisibile = dgvConnessioni.FirstDisplayedScrollingRowIndex
        Dim selezionata = ChiaveRiga(RigaSelezionata())

        ' BeginLoadData suspends notifications and constraints while all rows are added, and
        ' EndLoadData applies them once.
        _tabellaConnessioni.BeginLoadData()
        _tabellaConnessioni.Rows.Clear()
        For Each c In elenco
            Dim remoto As String = ""
            Dim ipRemoto As String = ""
            ' Listening sockets, whose remote end is missing or a wildcard address, get empty
            ' remote fields, which also disables the remote items in the context menu.
            If c.IndirizzoRemoto IsNot Nothing AndAlso Not IndirizzoNullo(c.IndirizzoRemoto) Then
                remoto = PuntoFinale(c.IndirizzoRemoto, c.PortaRemota)
                ipRemoto = c.IndirizzoRemoto.ToString()
            End If
            ' Values are added in column order, as defined in PreparaTabellaConnessioni.
            _tabellaConnessioni.Rows.Add(c.Processo, c.Pid, c.Protocollo,
                                         PuntoFinale(c.IndirizzoLocale, c.PortaLocale),
                                         remoto, ipRemoto, c.Stato, c.Host,
                                         CInt(c.Livello), TestoRischio(c.Livello, c.Motivo))
        Next
        _tabellaConnessioni.EndLoadData()

        ' LoadData azzera le selezioni: le si ripristina sul solito elemento, se è ancora qui.
        If selezionata IsNot Nothing Then
            For Each riga As DataGridViewRow In dgvConnessioni.Rows
                ' Rows match on the key built by ChiaveRiga, so the same connection is selected
                ' again even after its position changed.
                If ChiaveRiga(TryCast(riga.DataBoundItem, DataRowView)) = selezionata Then
                    dgvConnessioni.CurrentCell = riga.Cells(0)
                    Exit For
                End If
            Next
        End If
        ' Restored only if that row index still exists after the rows changed.
        If primaVisibile >= 0 AndAlso primaVisibile < dgvConnessioni.RowCount Then
            dgvConnessioni.FirstDisplayedScrollingRowIndex = primaVisibile
        End If
        AggiornaConteggioConnessioni()
    End Sub

    Private Shared Function IndirizzoNullo(ip As IPAddress) As Boolean
        ' True for the IPv4 and IPv6 wildcard addresses.
        Return ip.Equals(IPAddress.Any) OrElse ip.Equals(IPAddress.IPv6Any)
    End Function

    Private Shared Function PuntoFinale(ip As IPAddress, porta As Integer) As String
        If ip.AddressFamily = AddressFamily.InterNetworkV6 Then
            Return "[" & ip.ToString() & "]:" & porta
        End If
        Return ip.ToString() & ":" & porta
    End Function

    ''' <summary>Identità di una riga per ripristinare la selezione dopo il ricarico.</summary>
    Private Shared Function ChiaveRiga(riga As DataRowView) As String
        If riga Is Nothing Then Return Nothing
        ' PID, protocol and both endpoints together identify a connection, so two sockets of one
        ' process stay distinct.
        Return String.Join("|", riga("PID"), riga("Protocollo"), riga("Locale"), riga("Remoto"))
    End Function

    Private Function RigaSelezionata() As DataRowView
        If dgvConnessioni.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(dgvConnessioni.CurrentRow.DataBoundItem, DataRowView)
    End Function

    Private Sub ApplicaFiltroConnessioni()
        If _tabellaConnessioni Is Nothing Then Return
        Dim criteri As New List(Of String)
        ' This compares against the exact state text in the Stato column.
        If chkSoloStabilite.Checked Then criteri.Add("Stato = 'Stabilita'")
        If chkSoloRischio.Checked Then criteri.Add("Livello > 0")
        Dim testo = txtFiltro.Text.Trim()
        If testo <> "" Then
            ' The text is escaped once and then used in each column's LIKE.
            Dim t = EscapeLike(testo)
            criteri.Add(String.Format(
                "(Processo LIKE '*{0}*' OR Locale LIKE '*{0}*' OR Remoto LIKE '*{0}*' OR " &
                "Protocollo LIKE '*{0}*' OR Stato LIKE '*{0}*' OR Host LIKE '*{0}*' OR " &
                "Rischio LIKE '*{0}*' OR Convert(PID, 'System.String') LIKE '*{0}*')", t))
        End If
        ' Criteria are combined with AND; with none checked and no text, the empty filter shows
        ' every row.
        _tabellaConnessioni.DefaultView.RowFilter = String.Join(" AND ", criteri)
        AggiornaConteggioConnessioni()
    End Sub

    ''' <summary>
    ''' Makes user text literal inside a DataView LIKE pattern: "a*b'" becomes "a[*]b''", so the
    ''' star is no longer a wildcard and the quote doesn't end the string.
    ''' </summary>
    Private Shared Function EscapeLike(testo As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In testo
            Select Case c
                Case "%"c, "*"c, "["c, "]"c
                    sb.Append("["c).Append(c).Append("]"c)
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    Private Sub AggiornaConteggioConnessioni()
        ' Shown as visible rows over total rows, for example "12 di 80 voci".
        lblConteggioConnessioni.Text = String.Format("{0} di {1} voci",
            _tabellaConnessioni.DefaultView.Count, _tabellaConnessioni.Rows.Count)
    End Sub

    Private Sub dgvConnessioni_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) _
        Handles dgvConnessioni.CellMouseDown
        ' Il tasto destro seleziona la riga su cui si clicca, come da consuetudine.
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 Then
            ' ColumnIndex is -1 on the row header, so it is raised to 0 to select a real cell.
            dgvConnessioni.CurrentCell = dgvConnessioni.Rows(e.RowIndex).Cells(Math.Max(0, e.ColumnIndex))
        End If
    End Sub

    Private Sub menuConnessioni_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) _
        Handles menuConnessioni.Opening
        Dim riga = RigaSelezionata()
        If riga Is Nothing Then
            ' With no current row the menu doesn't open at all, so the item handlers can assume a
            ' row but still check it.
            e.Cancel = True
            Return
        End If
        ' IpRemoto is an empty string for listening sockets, as filled in
        ' RiempiTabellaConnessioni.
        Dim haRemoto As Boolean = CStr(riga("IpRemoto")) <> ""
        mnuCopiaIpRemoto.Enabled = haRemoto
        mnuInfoIpRemoto.Enabled = haRemoto
        mnuVirusTotal.Enabled = haRemoto
    End Sub

    Private Sub mnuVirusTotal_Click(sender As Object, e As EventArgs) Handles mnuVirusTotal.Click
        Dim riga = RigaSelezionata()
        If riga Is Nothing Then Return
        ' Nome DNS noto -> dominio; altrimenti l'IP remoto.
        Dim host As String = TryCast(riga("Host"), String)
        If host Is Nothing Then host = ""
        Dim ip As IPAddress = Nothing
        ' CheckHostName returns Dns only for names, not for IP literals, so numeric hosts fall
        ' through to the IP branch.
        If host <> "" AndAlso Uri.CheckHostName(host) = UriHostNameType.Dns Then
            ApriEsterno("https://www.virustotal.com/gui/domain/" & Uri.EscapeDataString(host))
        ElseIf IPAddress.TryParse(CStr(riga("IpRemoto")), ip) Then
            ' The IP comes from IPAddress.TryParse, so only a well-formed address reaches the
            ' link.
            ApriEsterno("https://www.virustotal.com/gui/ip-address/" & ip.ToString())
        End If
    End Sub

    ''' <summary>Colora le righe a rischio prima che la tabella le disegni.</summary>
    Private Sub dgvConnessioni_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) _
        Handles dgvConnessioni.RowPrePaint
        Dim vista = TryCast(dgvConnessioni.Rows(e.RowIndex).DataBoundItem, DataRowView)
        ' Rows without a bound level are left as they are.
        If vista Is Nothing OrElse IsDBNull(vista("Livello")) Then Return
        Dim stile = dgvConnessioni.Rows(e.RowIndex).DefaultCellStyle
        Select Case CType(CInt(vista("Livello")), LivelloRischio)
            Case LivelloRischio.Pericoloso
                stile.BackColor = SfondoPericoloso
            Case LivelloRischio.Sospetto
                stile.BackColor = SfondoSospetto
            Case Else
                ' Rows with no risk get the default colour again, so a tint is never left from an
                ' earlier paint.
                stile.BackColor = Color.Empty
        End Select
    End Sub

    Private Sub dgvConnessioni_CellToolTipTextNeeded(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs) _
        Handles dgvConnessioni.CellToolTipTextNeeded
        ' Only the risk column gets a tooltip, showing the full reason text, which may not fit in
        ' the cell.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> colRischio.Index Then Return
        Dim vista = TryCast(dgvConnessioni.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If vista IsNot Nothing Then e.ToolTipText = CStr(vista("Rischio"))
    End Sub

    ''' <summary>
    ''' Builds the text shown and searched in the Rischio column; other levels give an empty string,
    ''' so the filter finds nothing for them.
    ''' </summary>
    Private Shared Function TestoRischio(livello As LivelloRischio, motivo As String) As String
        Select Case livello
            Case LivelloRischio.Pericoloso : Return "PERICOLOSO: " & motivo
            Case LivelloRischio.Sospetto : Return "Sospetto: " & motivo
            Case Else : Return ""
        End Select
    End Function

    Private Sub mnuCopiaIpRemoto_Click(sender As Object, e As EventArgs) Handles mnuCopiaIpRemoto.Click
        Dim riga = RigaSelezionata()
        If riga IsNot Nothing Then CopiaTesto(CStr(riga("IpRemoto")))
    End Sub

    Private Sub mnuCopiaRiga_Click(sender As Object, e As EventArgs) Handles mnuCopiaRiga.Click
        Dim riga = RigaSelezionata()
        If riga Is Nothing Then Return
        ' Tab-separated, so the copied line pastes into spreadsheet columns.
        CopiaTesto(String.Join(vbTab, riga("Processo"), riga("PID"), riga("Protocollo"),
                               riga("Locale"), riga("Remoto"), riga("Stato")))
    End Sub

    Private Sub mnuInfoIpRemoto_Click(sender As Object, e As EventArgs) Handles mnuInfoIpRemoto.Click
        Dim riga = RigaSelezionata()
        If riga Is Nothing Then Return
        Dim ip As IPAddress = Nothing
        ' Si apre solo l'indirizzo IP: nessun host o percorso locale finisce nel browser.
        If IPAddress.TryParse(CStr(riga("IpRemoto")), ip) Then
            ApriEsterno("https://ipinfo.io/" & ip.ToString())
        End If
    End Sub

    Private Sub mnuApriCartellaProcesso_Click(sender As Object, e As EventArgs) _
        Handles mnuApriCartellaProcesso.Click
        Dim riga = RigaSelezionata()
        If riga Is Nothing Then Return
        ' The path is looked up by PID at click time, so a process that has ended shows the
        ' message instead.
        Dim percorso = Connessioni.PercorsoProcesso(CInt(riga("PID")))
        If percorso Is Nothing OrElse Not IO.File.Exists(percorso) Then
            MessageBox.Show("Percorso del programma non accessibile (processo di sistema o terminato).",
                            "Apri cartella", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Explorer's "/select," switch opens the folder with the file selected; the path is quoted
        ' for spaces.
        Process.Start("explorer.exe", "/select,""" & percorso & """")
    End Sub

    Private Sub CopiaTesto(testo As String)
        Try
            Clipboard.SetText(testo)
            lblStatoBarra.Text = "Copiato negli appunti."
        Catch ex As Runtime.InteropServices.ExternalException
            lblStatoBarra.Text = "Appunti occupati da un altro programma, riprova."
        End Try
    End Sub

    ' --- Licenza e versione di prova ---

    Private Sub MostraLicenza(Optional avvisaSeInScadenza As Boolean = False)
        ' Reads the licence state again on each call, so the title and bar follow activations made
        ' elsewhere.
        Dim s = GestioneLicenza.Situazione()
        Select Case s.Stato
            Case StatoLicenza.Prova
                Text = _titoloBase & "  [versione di prova]"
                lblLicenzaBarra.Text = "Prova: " &
                    If(s.GiorniRimasti = 1, "ultimo giorno", s.GiorniRimasti & " giorni rimanenti") & " - Attiva"
                lblLicenzaBarra.LinkColor = If(s.GiorniRimasti <= 7, Color.DarkOrange, Color.SteelBlue)
                ' The expiry balloon is shown only when the caller asks, which happens only at
                ' Load, not on every timer tick.
                If avvisaSeInScadenza AndAlso s.GiorniRimasti <= 7 Then
                    _notificaDiSicurezza = False
                    iconaVassoio.ShowBalloonTip(8000, "MonitorPC - versione di prova",
                        s.Descrizione() & ". Per continuare dopo la prova serve una licenza: " &
                        "menu 'Licenza e informazioni'.", ToolTipIcon.Info)
                End If
            Case StatoLicenza.Attiva
                Text = _titoloBase
                lblLicenzaBarra.Text = "Licenza: " & Formato.Accorcia(s.Licenza.Intestatario, 30)
                lblLicenzaBarra.LinkColor = Color.DimGray
            Case Else
                Text = _titoloBase
                lblLicenzaBarra.Text = s.Descrizione()
                lblLicenzaBarra.LinkColor = Color.Firebrick
        End Select
    End Sub

    Private Sub lblLicenzaBarra_Click(sender As Object, e As EventArgs) Handles lblLicenzaBarra.Click
        ApriLicenza()
    End Sub

    Private Sub mnuLicenza_Click(sender As Object, e As EventArgs) Handles mnuLicenza.Click
        ApriLicenza()
    End Sub

    Private Sub ApriLicenza()
        Using f As New FormLicenza(GestioneLicenza.Situazione(), False)
            ' With the window hidden in the tray, the dialog gets no owner instead of an invisible
            ' one.
            f.ShowDialog(If(Me.Visible, CType(Me, IWin32Window), Nothing))
            ' Il modulo può attivare o cambiare licenza senza che il timer intervenga.
            If Not f.Situazione.Utilizzabile Then
                LicenzaNonPiuValida()
                ' Return inside Using still disposes the dialog before leaving.
                Return
            End If
        End Using
        MostraLicenza()
    End Sub

    Private Sub tmrLicenza_Tick(sender As Object, e As EventArgs) Handles tmrLicenza.Tick
        ' Also run by the trial helper's callback from Load, not only by the timer.
        If GestioneLicenza.Situazione().Utilizzabile Then
            MostraLicenza()
        Else
            LicenzaNonPiuValida()
        End If
    End Sub

    Private Sub LicenzaNonPiuValida()
        ' The licence, surveillance and connection timers stop so they don't fire behind the modal
        ' dialog; sampling and IP timers keep running.
        tmrLicenza.Stop()
        tmrSicurezza.Stop()
        tmrConnessioni.Stop()
        Using f As New FormLicenza(GestioneLicenza.Situazione(), True)
            If f.ShowDialog() = DialogResult.OK Then
                MostraLicenza()
                tmrLicenza.Start()
                ' The surveillance timer is restarted only if surveillance was created at startup.
                If _sorveglianza IsNot Nothing Then tmrSicurezza.Start()
                AggiornaTimerConnessioni()
                Return
            End If
        End Using
        ' Licenza non più valida e non riattivata: si esce.
        _uscitaRichiesta = True
        Close()
    End Sub

    ' --- Sicurezza: sorveglianza delle connessioni ---

    Private Sub PreparaSorveglianza(cartella As String)
        ' With surveillance off, _liste and _sorveglianza stay Nothing, and every security method
        ' checks for that.
        If Not Impostazioni.Booleano("SorveglianzaAttiva", True) Then
            btnAggiornaListe.Enabled = False
            AggiornaStatoSicurezza()
            Return
        End If
        ' Arguments are read from settings: the update interval in hours, then two Boolean choices
        ' of extra sources.
        _liste = New ListeMinacce(IO.Path.Combine(cartella, "elenchi"),
            Impostazioni.Intero("AggiornamentoListeOre", 12, 1, 168),
            Impostazioni.Booleano("ListaPhishingEstesa", True),
            Impostazioni.Booleano("ElenchiAbuseChCommerciali", False))
        _sorveglianza = New Sorveglianza(_liste)
        _percorsoAvvisi = IO.Path.Combine(cartella, "avvisi.log")
        ' Seconds to milliseconds, for example 10 gives 10000 ms.
        tmrSicurezza.Interval = Impostazioni.Intero("IntervalloSorveglianzaSecondi", 10, 3, 600) * 1000
        tmrSicurezza.Start()
        tmrListe.Start()
        MostraFonti()
        ' Prima lettura degli elenchi: da subito controllo locale, poi l'aggiornamento in rete.
        AggiornaListe(False)
    End Sub

    Private Sub tmrSicurezza_Tick(sender As Object, e As EventArgs) Handles tmrSicurezza.Tick
        ' False: surveillance refills the grid only when it is on screen.
        AnalizzaConnessioni(False)
    End Sub

    ''' <summary>Ogni ora controlla se gli elenchi vanno riscaricati; l'aggiornamento
    ''' manuale è nella scheda Sicurezza.</summary>
    Private Sub tmrListe_Tick(sender As Object, e As EventArgs) Handles tmrListe.Tick
        AggiornaListe(False)
    End Sub

    Private Sub btnAggiornaListe_Click(sender As Object, e As EventArgs) Handles btnAggiornaListe.Click
        AggiornaListe(True)
    End Sub

    Private Async Sub AggiornaListe(forza As Boolean)
        ' Does nothing when surveillance is off or an update is already running.
        If _liste Is Nothing OrElse _aggiornamentoListeInCorso Then Return
        _aggiornamentoListeInCorso = True
        btnAggiornaListe.Enabled = False
        ' Called while the flag is set, so the status can say that lists are downloading when none
        ' are loaded yet.
        AggiornaStatoSicurezza()
        Try
            Await _liste.AggiornaAsync(forza)
        Catch ex As Exception
            ' A failed download is shown in the status bar; the lists already loaded stay in use.
            lblStatoBarra.Text = "Aggiornamento degli elenchi di minacce non riuscito: " & ex.Message
        Finally
            _aggiornamentoListeInCorso = False
            btnAggiornaListe.Enabled = True
        End Try
        ' Runs after success or failure, so the sources table and status show the outcome either
        ' way.
        MostraFonti()
        AggiornaStatoSicurezza()
        ' Nuovo confronto delle connessioni con gli elenchi aggiornati.
        AnalizzaConnessioni(False)
    End Sub

    ''' <summary>Accoda in griglia e nel registro i segnalati non ancora visti. Solo le
    ''' minacce pericolose vengono annunciate nel vassoio.</summary>
    Private Sub RegistraAvvisi(avvisi As List(Of Avviso))
        Dim nuoviPericolosi As New List(Of Avviso)
        ' Sorted by level before each is inserted at the top, so the last one inserted ends up in
        ' the first row.
        For Each a In avvisi.OrderBy(Function(x) x.Livello)
            ' HashSet.Add returns False for a key already seen, so a repeated connection is not
            ' reported again.
            If Not _avvisiVisti.Add(a.Chiave) Then Continue For
            ' A PID of 0 or less is left out of the label.
            Dim etichettaProcesso = If(a.Pid > 0, a.Processo & " (" & a.Pid & ")", a.Processo)
            dgvAvvisi.Rows.Insert(0, a.Istante.ToString("dd/MM HH:mm:ss"), NomeLivello(a.Livello),
                                  a.Origine, etichettaProcesso, a.Indirizzo, a.Host, a.Motivo)
            dgvAvvisi.Rows(0).DefaultCellStyle.BackColor =
                If(a.Livello = LivelloRischio.Pericoloso, SfondoPericoloso, SfondoSospetto)
            If a.Livello = LivelloRischio.Pericoloso Then
                _pericolosiRilevati += 1
                nuoviPericolosi.Add(a)
            Else
                _sospettiRilevati += 1
            End If
            ' Each new alert is also appended to the log file, if one is configured.
            ScriviRegistroAvvisi(a)
        Next
        ' Only dangerous alerts can raise a balloon; suspicious ones update the grid and counters
        ' only.
        If nuoviPericolosi.Count > 0 Then NotificaMinacce(nuoviPericolosi)
        AggiornaStatoSicurezza()
    End Sub

    ''' <summary>Al massimo una notifica di vassoio ogni 30 secondi; disattivabile con
    ''' l'impostazione NotificaMinacce.</summary>
    Private Sub NotificaMinacce(nuovi As List(Of Avviso))
        If Not Impostazioni.Booleano("NotificaMinacce", True) Then Return
        ' Alerts within 30 seconds of the last balloon get none of their own: after one at
        ' 10:00:00, one at 10:00:20 is skipped and one at 10:00:31 is shown; skipped alerts stay
        ' in the grid.
        If (DateTime.Now - _ultimaNotificaMinaccia).TotalSeconds < 30 Then Return
        _ultimaNotificaMinaccia = DateTime.Now
        Dim testo As String
        If nuovi.Count = 1 Then
            Dim a = nuovi(0)
            ' A single alert shows process, destination and reason; the host is preferred to the
            ' address when known.
            testo = If(a.Processo <> "", a.Processo & " -> ", "") &
                    If(a.Host <> "", a.Host, a.Indirizzo) & vbCrLf & a.Motivo
        Else
            testo = nuovi.Count & " nuove segnalazioni. Apri la scheda Sicurezza per i dettagli."
        End If
        _notificaDiSicurezza = True
        ' Trimmed to 250 characters to fit the balloon text.
        iconaVassoio.ShowBalloonTip(15000, "MonitorPC - connessione pericolosa",
                                    Formato.Accorcia(testo, 250), ToolTipIcon.Warning)
    End Sub

    Private Sub ScriviRegistroAvvisi(a As Avviso)
        ' Nothing when surveillance is off, so no file is written.
        If _percorsoAvvisi Is Nothing Then Return
        Try
            ' One semicolon-separated line per alert; semicolons in the reason become commas so
            ' the field count stays the same.
            IO.File.AppendAllText(_percorsoAvvisi,
                String.Join(";", a.Istante.ToString("yyyy-MM-dd HH:mm:ss"), NomeLivello(a.Livello),
                            a.Origine, a.Processo, a.Pid, a.Indirizzo, a.Host,
                            a.Motivo.Replace(";", ",")) & Environment.NewLine)
        Catch ex As IO.IOException
            ' Registro non scrivibile: la griglia in finestra resta disponibile.
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Level name used in the alert grid and in the log file.
    ''' </summary>
    Private Shared Function NomeLivello(livello As LivelloRischio) As String
        Select Case livello
            Case LivelloRischio.Pericoloso : Return "Pericoloso"
            Case LivelloRischio.Sospetto : Return "Sospetto"
            Case Else : Return ""
        End Select
    End Function

    Private Sub AggiornaStatoSicurezza()
        Const ICONA = ChrW(9888) & " "
        ' Branches are checked in priority order: off, dangerous, suspicious, downloading, clear.
        If _liste Is Nothing Then
            lblStatoSicurezza.Text = "Sorveglianza disattivata (SorveglianzaAttiva in App.config)"
            lblStatoSicurezza.ForeColor = Color.DimGray
        ElseIf _pericolosiRilevati > 0 Then
            lblStatoSicurezza.Text = ICONA & _pericolosiRilevati & " segnalazioni pericolose" &
                If(_sospettiRilevati > 0, ", " & _sospettiRilevati & " sospette", "")
            lblStatoSicurezza.ForeColor = Color.Firebrick
        ElseIf _sospettiRilevati > 0 Then
            lblStatoSicurezza.Text = "Nessuna minaccia nota, " & _sospettiRilevati &
                " cose sospette da verificare"
            lblStatoSicurezza.ForeColor = Color.DarkGoldenrod
        ElseIf _aggiornamentoListeInCorso AndAlso _liste.Indice.TotaleVoci = 0 Then
            lblStatoSicurezza.Text = "Scaricamento degli elenchi di minacce..."
            lblStatoSicurezza.ForeColor = Color.DimGray
        Else
            lblStatoSicurezza.Text = ChrW(10004) & " Nessuna minaccia rilevata  (" &
                _liste.Indice.TotaleVoci.ToString("N0") & " indirizzi e siti negli elenchi)"
            lblStatoSicurezza.ForeColor = Color.ForestGreen
        End If
        ' The tab title carries the dangerous count, so it is visible from other tabs.
        tabSicurezza.Text = If(_pericolosiRilevati > 0,
            "Sicurezza (" & _pericolosiRilevati & ")", "Sicurezza")
    End Sub

    Private Sub MostraFonti()
        dgvFonti.Rows.Clear()
        If _liste Is Nothing Then Return
        For Each f In _liste.Fonti
            ' Rows.Add returns the new row's index, used below to colour its status cell.
            Dim i = dgvFonti.Rows.Add(f.Nome, f.Descrizione &
                If(f.Livello = LivelloRischio.Pericoloso, "  [pericoloso]", "  [sospetto]"),
                f.Voci.ToString("N0"),
                If(f.Aggiornata.HasValue, f.Aggiornata.Value.ToString("dd/MM HH:mm"), "-"),
                If(f.Errore = "", "OK", f.Errore))
            ' Only sources with an error get a red status cell.
            If f.Errore <> "" Then
                dgvFonti.Rows(i).Cells(colFonStato.Index).Style.ForeColor = Color.Firebrick
            End If
        Next
    End Sub

    Private Sub btnSvuotaAvvisi_Click(sender As Object, e As EventArgs) Handles btnSvuotaAvvisi.Click
        ' Counters and grid are reset, but _avvisiVisti is kept, so cleared alerts don't come back
        ' at the next check.
        dgvAvvisi.Rows.Clear()
        _pericolosiRilevati = 0
        _sospettiRilevati = 0
        AggiornaStatoSicurezza()
    End Sub

    Private Sub MostraStorico()
        dgvStorico.Rows.Clear()
        ' Each entry is a day with its received and sent bytes at indexes 0 and 1; the last column
        ' is their sum.
        For Each riga In _storico.Giorni()
            dgvStorico.Rows.Add(riga.Key.ToString("dddd dd/MM/yyyy"),
                Formato.FormattaByte(riga.Value(0)), Formato.FormattaByte(riga.Value(1)),
                Formato.FormattaByte(riga.Value(0) + riga.Value(1)))
        Next
    End Sub

    ' --- Chiusura ---

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a user close without the exit flag is cancelled; closes from the system, such as
        ' shutdown, or with the flag set go on.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not _uscitaRichiesta Then
            ' La X non chiude il programma: il monitoraggio continua nel vassoio.
            e.Cancel = True
            NascondiNelVassoio()
            Return
        End If
        ' Unhooked first, so no network event queues work on a form being torn down.
        RemoveHandler NetworkChange.NetworkAddressChanged, AddressOf Rete_IndirizzoCambiato
        tmrCampionamento.Stop()
        tmrIp.Stop()
        tmrConnessioni.Stop()
        tmrCambioRete.Stop()
        tmrSicurezza.Stop()
        tmrListe.Stop()
        tmrLicenza.Stop()
        ' Writes the totals gathered since the last periodic save.
        If _storico IsNot Nothing Then SalvaStorico()
        ' Hiding the tray icon before exit removes it from the notification area at once.
        iconaVassoio.Visible = False
        If _iconeVassoio IsNot Nothing Then
            For Each ic In _iconeVassoio
                ic.Dispose()
            Next
        End If
    End Sub

End Class
