''' <summary>
''' Modulo di registrazione richiesto prima del rilascio del codice di
''' attivazione. I campi obbligatori sono nome, cognome, email e nome
''' azienda; il cellulare e' facoltativo. Sono richiesti esplicito consenso al
''' trattamento dei dati (GDPR) e alla privacy, mentre l'adesione al marketing
''' e' facoltativa e non blocca la registrazione.
''' </summary>
Public Class FormRegistrazione

    ''' <summary>
    ''' Used only in Registra, where the request runs on a background thread.
    ''' </summary>
    Private ReadOnly _client As ClientLicenze

    Public Sub New(client As ClientLicenze, nomeProgramma As String)
        _client = client

        Text = nomeProgramma & " - registrazione"
        Font = New Font("Segoe UI", 9.0F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ' As a child dialog, it stays out of the taskbar and is centred on the form that opened
        ' it.
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        AutoScaleMode = AutoScaleMode.Font
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = New Padding(16)

        ' The first column sizes itself to the longest label, and the second gives every field the
        ' same fixed 300-pixel width.
        Dim griglia As New TableLayoutPanel() With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill}
        griglia.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        griglia.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 300.0F))

        Dim introduzione As New Label() With {
            .Text = "Registrati per ricevere per email il codice di attivazione di " &
                    nomeProgramma & ".",
            .AutoSize = True,
            .MaximumSize = New Size(420, 0),
            .Margin = New Padding(0, 0, 0, 10)
        }
        ' The introduction takes row 0 across both columns, which is why the field rows start at
        ' 1.
        griglia.Controls.Add(introduzione, 0, 0)
        griglia.SetColumnSpan(introduzione, 2)

        Dim riga = 1
        ' Each tuple holds a label text, its text box and a MaxLength. For example, Email accepts
        ' at most 254 typed characters.
        Dim campi = {
            Tuple.Create("Nome", txtNome, 100),
            Tuple.Create("Cognome", txtCognome, 100),
            Tuple.Create("Email", txtEmail, 254),
            Tuple.Create("Azienda", txtAzienda, 200),
            Tuple.Create("Cellulare (facoltativo)", txtCellulare, 25)
        }
        ' Each tuple becomes one row, label in column 0 and box in column 1, filling rows 1 to 5.
        For Each campo In campi
            griglia.Controls.Add(New Label() With {
                .Text = campo.Item1,
                .AutoSize = True,
                .Anchor = AnchorStyles.Left,
                .Margin = New Padding(0, 6, 10, 0)
            }, 0, riga)
            campo.Item2.Dock = DockStyle.Fill
            campo.Item2.MaxLength = campo.Item3
            griglia.Controls.Add(campo.Item2, 1, riga)
            riga += 1
        Next

        Dim link As New LinkLabel() With {
            .Text = "Leggi l'informativa sulla privacy",
            .AutoSize = True,
            .Margin = New Padding(0, 12, 0, 2)
        }
        AddHandler link.LinkClicked, Sub() ApriInformativa()
        chkPrivacy.Text = "Ho letto l'informativa sulla privacy."
        chkGdpr.Text = "Acconsento al trattamento dei miei dati personali per la gestione" & vbCrLf &
                       "della licenza, ai sensi del Regolamento UE 2016/679 (GDPR)."
        chkMarketing.Text = "Acconsento a ricevere comunicazioni su novita' e offerte (facoltativo)."
        ' CType gives the array the element type Control, so the link and the check boxes share
        ' one loop. Only check boxes get auto-size and the 4-pixel top margin. The four items fill
        ' rows 6 to 9, spanning both columns.
        For Each controllo In {CType(link, Control), chkPrivacy, chkGdpr, chkMarketing}
            If TypeOf controllo Is CheckBox Then
                controllo.AutoSize = True
                controllo.Margin = New Padding(0, 4, 0, 0)
            End If
            griglia.Controls.Add(controllo, 0, riga)
            griglia.SetColumnSpan(controllo, 2)
            riga += 1
        Next

        lblEsito.AutoSize = True
        lblEsito.MaximumSize = New Size(420, 0)
        lblEsito.ForeColor = Color.Firebrick
        lblEsito.Margin = New Padding(0, 8, 0, 0)
        ' The result label goes in row 10. Registra always resets its colour to red before writing
        ' to it.
        griglia.Controls.Add(lblEsito, 0, riga)
        griglia.SetColumnSpan(lblEsito, 2)
        riga += 1

        ' With RightToLeft, the first button added, Annulla, sits at the right edge and Registrati
        ' to its left.
        Dim pulsanti = New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 12, 0, 0)
        }
        btnAnnulla.Text = "Annulla"
        btnAnnulla.Size = New Size(100, 30)
        ' Cancel closes the dialog without the OK result, so the activation window does not
        ' refocus its code field.
        btnAnnulla.DialogResult = DialogResult.Cancel
        btnRegistra.Text = "Registrati"
        btnRegistra.Size = New Size(120, 30)
        btnRegistra.Font = New Font(Font, FontStyle.Bold)
        AddHandler btnRegistra.Click, AddressOf Registra
        pulsanti.Controls.Add(btnAnnulla)
        pulsanti.Controls.Add(btnRegistra)
        griglia.Controls.Add(pulsanti, 0, riga)
        griglia.SetColumnSpan(pulsanti, 2)

        Controls.Add(griglia)
        AcceptButton = btnRegistra
        CancelButton = btnAnnulla
    End Sub

    Private Sub ApriInformativa()
        Try
            ' If opening fails with a Win32Exception, the page address is shown in a message box
            ' instead so it can be opened by hand.
            ApriEsterno(ClientLicenze.UrlServizio & "/privacy.html")
        Catch ex As System.ComponentModel.Win32Exception
            MessageBox.Show(Me, ClientLicenze.UrlServizio & "/privacy.html",
                            "Informativa sulla privacy", MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order, and only the first failing one is reported. The text is checked trimmed
    ''' but sent exactly as typed.
    ''' </summary>
    Private Async Sub Registra(sender As Object, e As EventArgs)
        Dim errore As String = Nothing
        If txtNome.Text.Trim() = "" Then
            errore = "Inserisci il nome."
        ElseIf txtCognome.Text.Trim() = "" Then
            errore = "Inserisci il cognome."
        ElseIf Not txtEmail.Text.Contains("@") OrElse Not txtEmail.Text.Contains(".") Then
            errore = "Inserisci un indirizzo email valido."
        ElseIf txtAzienda.Text.Trim() = "" Then
            errore = "Inserisci il nome dell'azienda."
        ElseIf chkPrivacy.Checked = False OrElse chkGdpr.Checked = False Then
            errore = "Per registrarti devi accettare l'informativa sulla privacy e il trattamento dei dati."
        End If
        lblEsito.ForeColor = Color.Firebrick
        ' If(errore, "") also clears a message left over from an earlier failed attempt.
        lblEsito.Text = If(errore, "")
        If errore IsNot Nothing Then Exit Sub

        ' All values are read into dati on the UI thread, so the background lambda below never
        ' reads controls.
        Dim dati = New DatiRegistrazione() With {
            .Nome = txtNome.Text,
            .Cognome = txtCognome.Text,
            .Email = txtEmail.Text,
            .Azienda = txtAzienda.Text,
            .Cellulare = txtCellulare.Text,
            .AccettaPrivacy = chkPrivacy.Checked,
            .AccettaGdpr = chkGdpr.Checked,
            .ConsensoMarketing = chkMarketing.Checked
        }
        btnRegistra.Enabled = False
        UseWaitCursor = True
        Dim esito = Await Task.Run(Function() _client.Registra(dati))
        UseWaitCursor = False
        btnRegistra.Enabled = True
        ' On failure, the service message stays in the form for correction. On success, it is
        ' shown together with instructions, then the dialog closes with OK.
        If Not esito.Ok Then
            lblEsito.Text = esito.Messaggio
        Else
            MessageBox.Show(Me, esito.Messaggio & vbCrLf & vbCrLf &
                            "Poi incolla il codice ricevuto nella finestra di attivazione.",
                            "Registrazione inviata", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

End Class
