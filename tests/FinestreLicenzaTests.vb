Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Registrazione, attivazione e controllo della prova contro il server sostitutivo, che rifiuta
''' ogni richiesta, e la finestra principale in prova che va nel vassoio e ne torna e che tiene la
''' riga corrente delle connessioni quando l'elenco si aggiorna. Le finestre
''' girano sotto Xvfb, con la coda dei messaggi smaltita dal test.
''' </summary>
Public Class FinestreLicenzaTests
    Implements IClassFixture(Of ServerDiProva)

    ''' <summary>
    ''' Reads a private instance field by reflection, so tests can reach the forms' controls and
    ''' flags; a wrong name makes GetField return Nothing and the call throw.
    ''' </summary>
    Private Shared Function Campo(Of T)(oggetto As Object, nome As String) As T
        Return CType(oggetto.GetType().GetField(nome, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oggetto), T)
    End Function

    ''' <summary>
    ''' Invokes a private instance handler with a null sender and empty EventArgs, the signature of
    ''' a click handler.
    ''' </summary>
    Private Shared Sub Chiama(oggetto As Object, metodo As String)
        oggetto.GetType().GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oggetto, {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>Runs the test with the program's UI synchronization context, pumping messages while waiting.</summary>
    Private Shared Sub ConInterfaccia(prova As Action(Of Func(Of Func(Of Boolean), Boolean)))
        ' The current context is saved so the Finally block can restore it, leaving later tests on
        ' this thread without the Windows Forms context.
        Dim precedente = SynchronizationContext.Current
        ' With WindowsFormsSynchronizationContext installed, continuations started from the forms
        ' are posted back to this thread, where the pumping loop below runs them.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Try
            ' The wait function polls the condition, pumping messages with DoEvents and sleeping
            ' 10 ms between checks for up to 20 seconds, then returns the condition's final value
            ' so that a timeout reaches the assertion as False.
            prova(Function(condizione)
                      Dim limite = Date.Now.AddSeconds(20)
                      While Not condizione() AndAlso Date.Now < limite
                          Application.DoEvents()
                          Thread.Sleep(10)
                      End While
                      Return condizione()
                  End Function)
        Finally
            SynchronizationContext.SetSynchronizationContext(precedente)
        End Try
    End Sub

    <Fact>
    Public Sub Registrazione_ControlliInOrdinePoiRifiutoDelServizio()
        ConInterfaccia(
            Sub(attendi)
                Using finestra As New FormRegistrazione(GestioneLicenza.Client, "MonitorPC")
                    finestra.Show()
                    Dim esito = Campo(Of Label)(finestra, "lblEsito")
                    ' Each pair names the field filled at that step and the message expected
                    ' afterwards, which fixes the order of the checks: name, surname, email,
                    ' company, then the privacy consent.
                    Dim passi = {
                        Tuple.Create("txtNome", "Inserisci il cognome."),
                        Tuple.Create("txtCognome", "Inserisci un indirizzo email valido."),
                        Tuple.Create("txtEmail", "Inserisci il nome dell'azienda."),
                        Tuple.Create("txtAzienda", "Per registrarti devi accettare l'informativa sulla privacy e il trattamento dei dati.")}
                    ' A name made only of spaces counts as empty.
                    Campo(Of TextBox)(finestra, "txtNome").Text = "   "
                    Chiama(finestra, "Registra")
                    Assert.Equal("Inserisci il nome.", esito.Text)
                    ' An email without a domain is set early, so after the surname is filled the
                    ' email step is reported as invalid until the loop replaces it with a full
                    ' address.
                    Campo(Of TextBox)(finestra, "txtEmail").Text = "mario.rossi"
                    For Each passo In passi
                        Campo(Of TextBox)(finestra, passo.Item1).Text = If(passo.Item1 = "txtEmail", "mario@rossi.example", "Rossi")
                        Chiama(finestra, "Registra")
                        Assert.Equal(passo.Item2, esito.Text)
                    Next
                    ' Ticking only the privacy box still leaves the same consent message, so the
                    ' second box is required as well.
                    Campo(Of CheckBox)(finestra, "chkPrivacy").Checked = True
                    Chiama(finestra, "Registra")
                    Assert.Equal(passi.Last().Item2, esito.Text)

                    Campo(Of CheckBox)(finestra, "chkGdpr").Checked = True
                    Chiama(finestra, "Registra")
                    ' With every field valid the request reaches the test server, which refuses
                    ' it; the label shows the refusal text, the button is enabled again and the
                    ' dialog stays open with no result.
                    Assert.True(attendi(Function() esito.Text = ServerServizi.ServerServizi.RIFIUTO), esito.Text)
                    Assert.True(Campo(Of Button)(finestra, "btnRegistra").Enabled)
                    Assert.Equal(DialogResult.None, finestra.DialogResult)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Attivazione_CodiceVuotoNonChiamaPoiRifiuto()
        ConInterfaccia(
            Sub(attendi)
                Dim chiamate = 0
                ' The wrapper counts calls to the real activation, which shows that a blank code
                ' is stopped by the form before any request is made.
                Dim attiva = Function(codice As String)
                                 Interlocked.Increment(chiamate)
                                 Return GestioneLicenza.Attiva(codice)
                             End Function
                Using finestra As New FormAttivazione(GestioneLicenza.Client, "MonitorPC", "Prova terminata.", attiva, "Esci")
                    finestra.Show()
                    Dim codice = Campo(Of TextBox)(finestra, "txtCodice")
                    Dim errore = Campo(Of Label)(finestra, "lblErrore")
                    codice.Text = "   "
                    Chiama(finestra, "AttivaClic")
                    Assert.Equal(0, chiamate)
                    Assert.Equal("", errore.Text)

                    codice.Text = "abcd-1234"
                    Chiama(finestra, "AttivaClic")
                    ' Activation completes asynchronously, so the test waits for the error label
                    ' to fill before checking that it holds the server's refusal and that exactly
                    ' one call was made.
                    Assert.True(attendi(Function() errore.Text <> ""))
                    Assert.Equal(ServerServizi.ServerServizi.RIFIUTO, errore.Text)
                    Assert.Equal(1, chiamate)
                    Assert.True(Campo(Of Button)(finestra, "btnAttiva").Enabled)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub FormLicenza_ChiusuraAnnullataSeLaSituazioneNonEUtilizzabile()
        ' Each case pairs a licence state with the DialogResult expected after Close: the expired
        ' trial must come back as Cancel, the running trial as OK.
        For Each caso In {Tuple.Create(StatoLicenza.ProvaScaduta, DialogResult.Cancel), Tuple.Create(StatoLicenza.Prova, DialogResult.OK)}
            Using finestra As New FormLicenza(New SituazioneLicenza With {.Stato = caso.Item1, .GiorniRimasti = 3}, True)
                finestra.Show()
                finestra.Close()
                Assert.Equal(caso.Item2, finestra.DialogResult)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ControlloProva_ServizioRaggiunto_FermaEPassaLEsito()
        ConInterfaccia(
            Sub(attendi)
                Dim ricevuto As EsitoServizio = Nothing
                Dim chiuso = False
                ' The check receives the service contact function and two callbacks, one for the
                ' outcome and one for closing, and the test records what each receives.
                Using controllo As New ControlloProva("MonitorPC", AddressOf GestioneLicenza.ContattaServizio,
                                                      Sub(e) ricevuto = e, Sub() chiuso = True)
                    controllo.Avvia()
                    Assert.True(controllo.InCorso)
                    ' Controlla is called directly instead of waiting for the schedule that Avvia
                    ' starts; once the server answers, the outcome arrives as reached, the check
                    ' is no longer in progress, and the close callback has not run.
                    Chiama(controllo, "Controlla")
                    Assert.True(attendi(Function() ricevuto IsNot Nothing))
                    Assert.True(ricevuto.Raggiunto)
                    Assert.False(controllo.InCorso)
                    Assert.False(chiuso)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Form1_VassoioERitorno_SuffissoDiProvaUnaVolta()
        ' The data folder (LocalApplicationData under Mono) goes to a temporary one for this test.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "MonitorPC.Tests", Guid.NewGuid().ToString("N")))
        Try
            ConInterfaccia(
                Sub(attendi)
                    Using finestra As New Form1()
                        finestra.Show()
                        Application.DoEvents()
                        ' Hiding to the tray is private, so it is invoked by reflection; the form
                        ' must stay invisible until MostraDalVassoio brings it back.
                        finestra.GetType().GetMethod("NascondiNelVassoio", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(finestra, Nothing)
                        Assert.False(finestra.Visible)
                        finestra.MostraDalVassoio()
                        Application.DoEvents()
                        Assert.True(finestra.Visible)
                        ' The trial suffix must appear exactly once in the title, even after the
                        ' form has been hidden and shown again.
                        Assert.Equal("MonitorPC - traffico di rete e IP pubblico  [versione di prova]", finestra.Text)
                        ' The exit handler ends the form through the menu path before Using
                        ' disposes it.
                        Chiama(finestra, "mnuEsci_Click")
                    End Using
                End Sub)
        Finally
            ' Clearing the variable in Finally returns later tests to the default data folder.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub Form1_AggiornaConnessioni_LaRigaCorrenteResta()
        ' As in the tray test, the data folder goes to a fresh temporary directory.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "MonitorPC.Tests", Guid.NewGuid().ToString("N")))
        ' An established connection of the test's own, since the grid shows only established ones at first.
        Dim ascolto As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ascolto.Start()
        Dim cliente As New Net.Sockets.TcpClient()
        cliente.Connect(CType(ascolto.LocalEndpoint, Net.IPEndPoint))
        Dim accolto = ascolto.AcceptTcpClient()
        Try
            ' The client's local endpoint text identifies its row through the grid's Locale
            ' column.
            Dim locale = cliente.Client.LocalEndPoint.ToString()
            ConInterfaccia(
                Sub(attendi)
                    Using finestra As New Form1()
                        finestra.Show()
                        ' The analysis flag is read by reflection, and the grid is checked only
                        ' once the flag is False and the row has appeared.
                        Dim inAnalisi = Function() Campo(Of Boolean)(finestra, "_analisiInCorso")
                        Dim rigaDi = Function() finestra.dgvConnessioni.Rows.Cast(Of DataGridViewRow)().
                            FirstOrDefault(Function(r) CStr(CType(r.DataBoundItem, Data.DataRowView)("Locale")) = locale)
                        finestra.tabPrincipale.SelectedTab = finestra.tabConnessioni
                        Assert.True(attendi(Function() Not inAnalisi() AndAlso rigaDi() IsNot Nothing))
                        finestra.dgvConnessioni.CurrentCell = rigaDi().Cells(0)
                        ' The refresh rebuilds the list; after the analysis ends, RigaSelezionata
                        ' must return the same bound item as the row with the test's endpoint,
                        ' meaning the current row was restored rather than reset.
                        Chiama(finestra, "btnAggiornaConnessioni_Click")
                        Assert.True(attendi(Function() Not inAnalisi()))
                        Dim corrente = finestra.GetType().GetMethod("RigaSelezionata", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(finestra, Nothing)
                        Assert.Same(rigaDi().DataBoundItem, corrente)
                        Chiama(finestra, "mnuEsci_Click")
                    End Using
                End Sub)
        Finally
            ' The sockets are closed and the listener stopped even when the form code fails.
            cliente.Close()
            accolto.Close()
            ascolto.Stop()
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Nothing)
        End Try
    End Sub

End Class
