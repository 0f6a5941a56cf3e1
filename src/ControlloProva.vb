''' <summary>
''' Segue gli istanti di avvio del programma per verificare periodicamente
''' (con interrogazione del servizio) il periodo di prova. Se la verifica
''' non riesce per troppo tempo, avvisa l'utente, ritenta una volta e, in
''' caso di nuovo fallimento, chiude il programma.
''' 
''' La verifica richiede la rete e puo' fallire o impiegare del tempo:
''' gira quindi su un Timer, in un Task separato, senza congelare l'interfaccia.
''' 
''' Accorgimento contro il cambio manuale dell'orologio di sistema: se la
''' verifica va avanti a lungo senza riuscire, non ci si affida al solo
''' clock della macchina ma si esige la conferma dal server.
''' </summary>
Public NotInheritable Class ControlloProva
    Implements IDisposable

    Public Const MESSAGGIO As String = "Si prega di connettersi a internet per poter verificare il periodo di prova in corso. Grazie"

    ''' <summary>Oltre questo intervallo senza verifica riuscita non ci si fida piu' del clock locale.</summary>
    Public Shared ReadOnly TempoSenzaVerifica As TimeSpan = TimeSpan.FromMinutes(5)

    Private ReadOnly _titolo As String
    Private ReadOnly _verifica As Func(Of EsitoServizio)
    Private ReadOnly _verificato As Action(Of EsitoServizio)
    Private ReadOnly _chiudi As Action
    ''' <summary>
    ''' The Tick event runs on the UI thread every 30 seconds. With the five-minute limit, that
    ''' gives about ten failed checks before the user is warned.
    ''' </summary>
    Private ReadOnly _timer As New Timer() With {.Interval = 30000}
    Private ReadOnly _tempo As New Stopwatch()
    Private _occupato As Boolean

    Public Sub New(titolo As String, verifica As Func(Of EsitoServizio), verificato As Action(Of EsitoServizio), chiudi As Action)
        _titolo = titolo
        _verifica = verifica
        _verificato = verificato
        _chiudi = chiudi
        AddHandler _timer.Tick, AddressOf Controlla
    End Sub

    ''' <summary>Fa ripartire la rilevazione da zero (all'avvio del programma).</summary>
    Public Sub Avvia()
        ' The Stopwatch measures elapsed time independently of the system clock, so changing
        ' the date or time does not shorten or extend the five-minute limit.
        _tempo.Restart()
        _timer.Start()
    End Sub

    Public ReadOnly Property InCorso As Boolean
        Get
            Return _timer.Enabled
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

    Private Async Sub Controlla(sender As Object, e As EventArgs)
        ' Controlla awaits the network check, so a new Tick can arrive while a check is still
        ' pending. This flag skips those ticks instead of starting overlapping checks.
        If _occupato Then Return
        _occupato = True
        Try
            ' Task.Run keeps the network call off the UI thread. The code after Await resumes
            ' on the UI thread, so MessageBox and the callbacks run there.
            Dim esito = Await Task.Run(_verifica)

            If esito.Raggiunto Then
                ' The timer is stopped before the callback so that no further checks start
                ' after a success. Only Avvia restarts it.
                _timer.Stop()
                _verificato(esito)
                Return
            End If

            If _tempo.Elapsed < TempoSenzaVerifica Then Return

            ' troppo tempo senza verifica riuscita: avviso e nuovo tentativo
            ' (il clock della macchina va bene solo se confermato dal
            ' server; altrimenti il programma viene chiuso)
            _timer.Stop()
            MessageBox.Show(MESSAGGIO, _titolo, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Dim conferma = Await Task.Run(_verifica)
            If Not conferma.Raggiunto Then
                MessageBox.Show("Non e' stato possibile verificare il periodo di prova: il programma viene chiuso." & vbCrLf & vbCrLf &
                                "Riaprilo quando il computer e' collegato a Internet.",
                                _titolo, MessageBoxButtons.OK, MessageBoxIcon.Error)
                _chiudi()
                Return
            End If
            ' The timer stays stopped after this confirmation. Checking resumes only when
            ' Avvia is called again.
            _verificato(conferma)
        Finally
            ' The flag is cleared on every exit, including the early Returns.
            _occupato = False
        End Try
    End Sub
End Class
