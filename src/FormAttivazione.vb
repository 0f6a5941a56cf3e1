''' <summary>
''' Finestra di attivazione della licenza con il codice ricevuto per email.
''' </summary>
Public Class FormAttivazione

    ''' <summary>
    ''' Kept only to open the registration dialog with the same client and to name the program in
    ''' the window title and success message.
    ''' </summary>
    Private ReadOnly _client As ClientLicenze
    Private ReadOnly _nomeProgramma As String
    ' Completa l'attivazione, restituisce un messaggio d'errore o Nothing.
    Private ReadOnly _attiva As Func(Of String, String)

    ''' <param name="messaggio">Spiegazione mostrata sopra il campo del codice.</param>
    ''' <param name="attiva">Completa l'attivazione con il codice inserito.</param>
    ''' <param name="testoChiudi">Etichetta del tasto di uscita.</param>
    Public Sub New(client As ClientLicenze, nomeProgramma As String, messaggio As String,
                   attiva As Func(Of String, String), testoChiudi As String)
        _client = client
        _nomeProgramma = nomeProgramma
        ' AttivaClic runs this delegate through Task.Run, off the UI thread, so it must not touch
        ' this form's controls. It returns Nothing on success and error text otherwise.
        _attiva = attiva

        Text = nomeProgramma & " - attivazione"
        Font = New Font("Segoe UI", 9.0F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        AutoScaleMode = AutoScaleMode.Font
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = New Padding(16)
        ' ExtractAssociatedIcon can throw ArgumentException; the exception is swallowed, so the
        ' form simply keeps its default icon.
        Try
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch ex As ArgumentException
        End Try

        Dim principale As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.TopDown,
            .AutoSize = True,
            .WrapContents = False,
            .Dock = DockStyle.Fill
        }
        ' MaximumSize with height 0 makes the label wrap at 460 pixels and grow downward instead
        ' of widening the auto-sized window.
        principale.Controls.Add(New Label() With {
            .Text = messaggio,
            .AutoSize = True,
            .MaximumSize = New Size(460, 0),
            .Margin = New Padding(0, 0, 0, 12)
        })
        principale.Controls.Add(New Label() With {
            .Text = "Codice di attivazione ricevuto per email:",
            .AutoSize = True
        })
        txtCodice.Width = 460
        txtCodice.Font = New Font("Consolas", 11.0F)
        ' Upper casing applies to what is typed or pasted, so the code reaches _attiva in
        ' capitals.
        txtCodice.CharacterCasing = CharacterCasing.Upper
        principale.Controls.Add(txtCodice)
        lblErrore.AutoSize = True
        lblErrore.MaximumSize = New Size(460, 0)
        lblErrore.ForeColor = Color.Firebrick
        principale.Controls.Add(lblErrore)

        Dim pulsanti = New FlowLayoutPanel() With {
            .AutoSize = True,
            .WrapContents = False,
            .Margin = New Padding(0, 10, 0, 0)
        }
        btnAttiva.Text = "Attiva"
        btnAttiva.Size = New Size(110, 30)
        ' Built from the form's Font, so it must come after the Segoe UI font is set above.
        btnAttiva.Font = New Font(Font, FontStyle.Bold)
        AddHandler btnAttiva.Click, AddressOf AttivaClic
        Dim btnRegistrati As New Button() With {.Text = "Non hai il codice? Registrati...", .Size = New Size(220, 30)}
        ' Registration opens modally, owned by this window, and is disposed afterwards. On OK,
        ' focus returns to the code field so the emailed code can be pasted straight in.
        AddHandler btnRegistrati.Click, Sub()
                                            Using registrazione As New FormRegistrazione(_client, _nomeProgramma)
                                                If registrazione.ShowDialog(Me) = DialogResult.OK Then txtCodice.Focus()
                                            End Using
                                        End Sub
        Dim btnChiudi As New Button() With {.Text = testoChiudi, .Size = New Size(110, 30),
                                            .DialogResult = DialogResult.Cancel}
        pulsanti.Controls.AddRange({btnAttiva, btnRegistrati, btnChiudi})
        principale.Controls.Add(pulsanti)

        Controls.Add(principale)
        ' Enter triggers AttivaClic through btnAttiva, and Escape triggers btnChiudi, which closes
        ' the form with Cancel.
        AcceptButton = btnAttiva
        CancelButton = btnChiudi
    End Sub

    Private Async Sub AttivaClic(sender As Object, e As EventArgs)
        Dim codice = txtCodice.Text.Trim()
        ' A blank or spaces-only code just refocuses the field and shows no message.
        If codice = "" Then
            txtCodice.Focus()
            Exit Sub
        End If
        ' The button stays disabled until the activation finishes, so a second click cannot start
        ' a concurrent activation.
        btnAttiva.Enabled = False
        UseWaitCursor = True
        lblErrore.Text = ""
        ' Await resumes on the UI thread, so the lines after it can safely update the controls.
        Dim errore = Await Task.Run(Function() _attiva(codice))
        UseWaitCursor = False
        btnAttiva.Enabled = True
        If errore IsNot Nothing Then
            lblErrore.Text = errore
        Else
            MessageBox.Show(Me, "Grazie! " & _nomeProgramma & " e' attivato su questo computer.",
                            "Licenza attivata", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Setting DialogResult to OK is how whoever called ShowDialog learns that activation
            ' succeeded.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

End Class
