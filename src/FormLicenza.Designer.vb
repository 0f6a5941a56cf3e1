<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLicenza
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.lblProdotto = New System.Windows.Forms.Label()
        Me.lblVersione = New System.Windows.Forms.Label()
        Me.lnkSito = New System.Windows.Forms.LinkLabel()
        Me.grpStato = New System.Windows.Forms.GroupBox()
        Me.lblStato = New System.Windows.Forms.Label()
        Me.lblDettaglio = New System.Windows.Forms.Label()
        Me.btnRimuovi = New System.Windows.Forms.Button()
        Me.grpAttivazione = New System.Windows.Forms.GroupBox()
        Me.lblIstruzioni = New System.Windows.Forms.Label()
        Me.txtChiave = New System.Windows.Forms.TextBox()
        Me.btnDaFile = New System.Windows.Forms.Button()
        Me.btnRegistrati = New System.Windows.Forms.Button()
        Me.btnAttiva = New System.Windows.Forms.Button()
        Me.lnkAcquista = New System.Windows.Forms.LinkLabel()
        Me.btnContratto = New System.Windows.Forms.Button()
        Me.btnTerzeParti = New System.Windows.Forms.Button()
        Me.btnChiudi = New System.Windows.Forms.Button()
        Me.dlgApriLicenza = New System.Windows.Forms.OpenFileDialog()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpStato.SuspendLayout()
        Me.grpAttivazione.SuspendLayout()
        Me.SuspendLayout()
        '
        'picLogo
        '
        Me.picLogo.Location = New System.Drawing.Point(16, 16)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(48, 48)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picLogo.TabIndex = 0
        Me.picLogo.TabStop = False
        '
        'lblProdotto
        '
        Me.lblProdotto.AutoSize = True
        Me.lblProdotto.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProdotto.Location = New System.Drawing.Point(74, 12)
        Me.lblProdotto.Name = "lblProdotto"
        Me.lblProdotto.Size = New System.Drawing.Size(110, 25)
        Me.lblProdotto.TabIndex = 1
        Me.lblProdotto.Text = "MonitorPC"
        '
        'lblVersione
        '
        Me.lblVersione.AutoSize = True
        Me.lblVersione.ForeColor = System.Drawing.Color.DimGray
        Me.lblVersione.Location = New System.Drawing.Point(77, 42)
        Me.lblVersione.Name = "lblVersione"
        Me.lblVersione.Size = New System.Drawing.Size(300, 15)
        Me.lblVersione.TabIndex = 2
        Me.lblVersione.Text = "Versione"
        '
        'lnkSito
        '
        Me.lnkSito.AutoSize = True
        Me.lnkSito.Location = New System.Drawing.Point(77, 62)
        Me.lnkSito.Name = "lnkSito"
        Me.lnkSito.Size = New System.Drawing.Size(100, 15)
        Me.lnkSito.TabIndex = 3
        Me.lnkSito.TabStop = True
        Me.lnkSito.Text = "www.software-house.example"
        '
        'grpStato
        '
        Me.grpStato.Controls.Add(Me.lblStato)
        Me.grpStato.Controls.Add(Me.lblDettaglio)
        Me.grpStato.Controls.Add(Me.btnRimuovi)
        Me.grpStato.Location = New System.Drawing.Point(16, 92)
        Me.grpStato.Name = "grpStato"
        Me.grpStato.Size = New System.Drawing.Size(588, 78)
        Me.grpStato.TabIndex = 4
        Me.grpStato.TabStop = False
        Me.grpStato.Text = "Stato"
        '
        'lblStato
        '
        Me.lblStato.AutoSize = True
        Me.lblStato.Font = New System.Drawing.Font("Segoe UI", 10.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStato.Location = New System.Drawing.Point(12, 22)
        Me.lblStato.Name = "lblStato"
        Me.lblStato.Size = New System.Drawing.Size(50, 19)
        Me.lblStato.TabIndex = 0
        Me.lblStato.Text = "Stato"
        '
        'lblDettaglio
        '
        Me.lblDettaglio.AutoSize = True
        Me.lblDettaglio.ForeColor = System.Drawing.Color.DimGray
        Me.lblDettaglio.Location = New System.Drawing.Point(13, 48)
        Me.lblDettaglio.Name = "lblDettaglio"
        Me.lblDettaglio.Size = New System.Drawing.Size(60, 15)
        Me.lblDettaglio.TabIndex = 1
        Me.lblDettaglio.Text = "Dettaglio"
        '
        'btnRimuovi
        '
        Me.btnRimuovi.Location = New System.Drawing.Point(452, 40)
        Me.btnRimuovi.Name = "btnRimuovi"
        Me.btnRimuovi.Size = New System.Drawing.Size(124, 28)
        Me.btnRimuovi.TabIndex = 2
        Me.btnRimuovi.Text = "Rimuovi licenza"
        Me.btnRimuovi.UseVisualStyleBackColor = True
        Me.btnRimuovi.Visible = False
        '
        'grpAttivazione
        '
        Me.grpAttivazione.Controls.Add(Me.lblIstruzioni)
        Me.grpAttivazione.Controls.Add(Me.txtChiave)
        Me.grpAttivazione.Controls.Add(Me.btnDaFile)
        Me.grpAttivazione.Controls.Add(Me.btnRegistrati)
        Me.grpAttivazione.Controls.Add(Me.btnAttiva)
        Me.grpAttivazione.Controls.Add(Me.lnkAcquista)
        Me.grpAttivazione.Location = New System.Drawing.Point(16, 180)
        Me.grpAttivazione.Name = "grpAttivazione"
        Me.grpAttivazione.Size = New System.Drawing.Size(588, 196)
        Me.grpAttivazione.TabIndex = 5
        Me.grpAttivazione.TabStop = False
        Me.grpAttivazione.Text = "Attivazione"
        '
        'lblIstruzioni
        '
        Me.lblIstruzioni.AutoSize = True
        Me.lblIstruzioni.Location = New System.Drawing.Point(12, 22)
        Me.lblIstruzioni.Name = "lblIstruzioni"
        Me.lblIstruzioni.Size = New System.Drawing.Size(330, 15)
        Me.lblIstruzioni.TabIndex = 0
        Me.lblIstruzioni.Text = "Incolla il codice di attivazione ricevuto per email (MPC-...) o la chiave di licen" & _
    "za (MPC1-...):"
        '
        'txtChiave
        '
        Me.txtChiave.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtChiave.Location = New System.Drawing.Point(15, 44)
        Me.txtChiave.Multiline = True
        Me.txtChiave.Name = "txtChiave"
        Me.txtChiave.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtChiave.Size = New System.Drawing.Size(561, 76)
        Me.txtChiave.TabIndex = 1
        '
        'btnDaFile
        '
        Me.btnDaFile.Location = New System.Drawing.Point(15, 128)
        Me.btnDaFile.Name = "btnDaFile"
        Me.btnDaFile.Size = New System.Drawing.Size(150, 28)
        Me.btnDaFile.TabIndex = 2
        Me.btnDaFile.Text = "Carica da file .lic..."
        Me.btnDaFile.UseVisualStyleBackColor = True
        '
        'btnRegistrati
        '
        Me.btnRegistrati.Location = New System.Drawing.Point(175, 128)
        Me.btnRegistrati.Name = "btnRegistrati"
        Me.btnRegistrati.Size = New System.Drawing.Size(200, 28)
        Me.btnRegistrati.TabIndex = 5
        Me.btnRegistrati.Text = "Registrati per il codice..."
        Me.btnRegistrati.UseVisualStyleBackColor = True
        '
        'btnAttiva
        '
        Me.btnAttiva.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAttiva.Location = New System.Drawing.Point(436, 128)
        Me.btnAttiva.Name = "btnAttiva"
        Me.btnAttiva.Size = New System.Drawing.Size(140, 28)
        Me.btnAttiva.TabIndex = 3
        Me.btnAttiva.Text = "Attiva"
        Me.btnAttiva.UseVisualStyleBackColor = True
        '
        'lnkAcquista
        '
        Me.lnkAcquista.AutoSize = True
        Me.lnkAcquista.Location = New System.Drawing.Point(12, 166)
        Me.lnkAcquista.Name = "lnkAcquista"
        Me.lnkAcquista.Size = New System.Drawing.Size(300, 15)
        Me.lnkAcquista.TabIndex = 4
        Me.lnkAcquista.TabStop = True
        Me.lnkAcquista.Text = "Per acquistare una licenza scrivi a info@software-house.example"
        '
        'btnContratto
        '
        Me.btnContratto.Location = New System.Drawing.Point(16, 390)
        Me.btnContratto.Name = "btnContratto"
        Me.btnContratto.Size = New System.Drawing.Size(160, 30)
        Me.btnContratto.TabIndex = 6
        Me.btnContratto.Text = "Contratto di licenza"
        Me.btnContratto.UseVisualStyleBackColor = True
        '
        'btnTerzeParti
        '
        Me.btnTerzeParti.Location = New System.Drawing.Point(182, 390)
        Me.btnTerzeParti.Name = "btnTerzeParti"
        Me.btnTerzeParti.Size = New System.Drawing.Size(230, 30)
        Me.btnTerzeParti.TabIndex = 7
        Me.btnTerzeParti.Text = "Componenti e servizi di terze parti"
        Me.btnTerzeParti.UseVisualStyleBackColor = True
        '
        'btnChiudi
        '
        Me.btnChiudi.Location = New System.Drawing.Point(474, 390)
        Me.btnChiudi.Name = "btnChiudi"
        Me.btnChiudi.Size = New System.Drawing.Size(130, 30)
        Me.btnChiudi.TabIndex = 8
        Me.btnChiudi.Text = "Chiudi"
        Me.btnChiudi.UseVisualStyleBackColor = True
        '
        'dlgApriLicenza
        '
        Me.dlgApriLicenza.Filter = "Licenza MonitorPC (*.lic;*.txt)|*.lic;*.txt|Tutti i file (*.*)|*.*"
        Me.dlgApriLicenza.Title = "Scegli il file della licenza"
        '
        'FormLicenza
        '
        Me.AcceptButton = Me.btnAttiva
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(620, 436)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.lblProdotto)
        Me.Controls.Add(Me.lblVersione)
        Me.Controls.Add(Me.lnkSito)
        Me.Controls.Add(Me.grpStato)
        Me.Controls.Add(Me.grpAttivazione)
        Me.Controls.Add(Me.btnContratto)
        Me.Controls.Add(Me.btnTerzeParti)
        Me.Controls.Add(Me.btnChiudi)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormLicenza"
        Me.ShowInTaskbar = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MonitorPC - licenza e informazioni"
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpStato.ResumeLayout(False)
        Me.grpStato.PerformLayout()
        Me.grpAttivazione.ResumeLayout(False)
        Me.grpAttivazione.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblProdotto As System.Windows.Forms.Label
    Friend WithEvents lblVersione As System.Windows.Forms.Label
    Friend WithEvents lnkSito As System.Windows.Forms.LinkLabel
    Friend WithEvents grpStato As System.Windows.Forms.GroupBox
    Friend WithEvents lblStato As System.Windows.Forms.Label
    Friend WithEvents lblDettaglio As System.Windows.Forms.Label
    Friend WithEvents btnRimuovi As System.Windows.Forms.Button
    Friend WithEvents grpAttivazione As System.Windows.Forms.GroupBox
    Friend WithEvents lblIstruzioni As System.Windows.Forms.Label
    Friend WithEvents txtChiave As System.Windows.Forms.TextBox
    Friend WithEvents btnRegistrati As System.Windows.Forms.Button
    Friend WithEvents btnDaFile As System.Windows.Forms.Button
    Friend WithEvents btnAttiva As System.Windows.Forms.Button
    Friend WithEvents lnkAcquista As System.Windows.Forms.LinkLabel
    Friend WithEvents btnContratto As System.Windows.Forms.Button
    Friend WithEvents btnTerzeParti As System.Windows.Forms.Button
    Friend WithEvents btnChiudi As System.Windows.Forms.Button
    Friend WithEvents dlgApriLicenza As System.Windows.Forms.OpenFileDialog
End Class
