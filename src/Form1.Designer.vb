<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Dim ChartArea1 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Legend1 As System.Windows.Forms.DataVisualization.Charting.Legend = New System.Windows.Forms.DataVisualization.Charting.Legend()
        Dim Series1 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim Series2 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Me.pnlContenuto = New System.Windows.Forms.Panel()
        Me.tabPrincipale = New System.Windows.Forms.TabControl()
        Me.tabTraffico = New System.Windows.Forms.TabPage()
        Me.chartTraffico = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.tlpTraffico = New System.Windows.Forms.TableLayoutPanel()
        Me.flpInterfaccia = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblInterfaccia = New System.Windows.Forms.Label()
        Me.cmbInterfaccia = New System.Windows.Forms.ComboBox()
        Me.lblDownloadOra = New System.Windows.Forms.Label()
        Me.lblUploadOra = New System.Windows.Forms.Label()
        Me.lblSessione = New System.Windows.Forms.Label()
        Me.lblPicco = New System.Windows.Forms.Label()
        Me.lblOggi = New System.Windows.Forms.Label()
        Me.lblMese = New System.Windows.Forms.Label()
        Me.lblDettagliInterfaccia = New System.Windows.Forms.Label()
        Me.tabConnessioni = New System.Windows.Forms.TabPage()
        Me.dgvConnessioni = New System.Windows.Forms.DataGridView()
        Me.colProcesso = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colProtocollo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLocale = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRemoto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStato = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colHost = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRischio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuVirusTotal = New System.Windows.Forms.ToolStripMenuItem()
        Me.chkSoloRischio = New System.Windows.Forms.CheckBox()
        Me.tabSicurezza = New System.Windows.Forms.TabPage()
        Me.dgvAvvisi = New System.Windows.Forms.DataGridView()
        Me.colAvvOra = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAvvLivello = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAvvOrigine = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAvvProcesso = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAvvIndirizzo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAvvHost = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAvvMotivo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblNotaSicurezza = New System.Windows.Forms.Label()
        Me.lblFonti = New System.Windows.Forms.Label()
        Me.dgvFonti = New System.Windows.Forms.DataGridView()
        Me.colFonNome = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFonDescrizione = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFonVoci = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFonAggiornata = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFonStato = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.flpSicurezza = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblStatoSicurezza = New System.Windows.Forms.Label()
        Me.btnAggiornaListe = New System.Windows.Forms.Button()
        Me.btnSvuotaAvvisi = New System.Windows.Forms.Button()
        Me.tmrSicurezza = New System.Windows.Forms.Timer(Me.components)
        Me.tmrListe = New System.Windows.Forms.Timer(Me.components)
        Me.menuConnessioni = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopiaIpRemoto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopiaRiga = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuInfoIpRemoto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuApriCartellaProcesso = New System.Windows.Forms.ToolStripMenuItem()
        Me.flpFiltri = New System.Windows.Forms.FlowLayoutPanel()
        Me.chkSoloStabilite = New System.Windows.Forms.CheckBox()
        Me.lblFiltro = New System.Windows.Forms.Label()
        Me.txtFiltro = New System.Windows.Forms.TextBox()
        Me.chkAggiornaAuto = New System.Windows.Forms.CheckBox()
        Me.btnAggiornaConnessioni = New System.Windows.Forms.Button()
        Me.lblConteggioConnessioni = New System.Windows.Forms.Label()
        Me.tabStorico = New System.Windows.Forms.TabPage()
        Me.dgvStorico = New System.Windows.Forms.DataGridView()
        Me.colGiorno = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRicevuti = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colInviati = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTotale = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblNotaStorico = New System.Windows.Forms.Label()
        Me.grpIpPubblico = New System.Windows.Forms.GroupBox()
        Me.tlpIp = New System.Windows.Forms.TableLayoutPanel()
        Me.lblIpV4 = New System.Windows.Forms.Label()
        Me.lblIpV6 = New System.Windows.Forms.Label()
        Me.lblProvider = New System.Windows.Forms.Label()
        Me.lblIpLocale = New System.Windows.Forms.Label()
        Me.lblUltimoControllo = New System.Windows.Forms.Label()
        Me.lblUltimoCambio = New System.Windows.Forms.Label()
        Me.flpPulsantiIp = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnAggiornaIp = New System.Windows.Forms.Button()
        Me.btnCopiaIp = New System.Windows.Forms.Button()
        Me.statusBarra = New System.Windows.Forms.StatusStrip()
        Me.lblStatoBarra = New System.Windows.Forms.ToolStripStatusLabel()
        Me.menuVassoio = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuApri = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepVassoio1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuIpPubblico = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAggiornaIp = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepVassoio2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAvvioAutomatico = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepVassoio3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEsci = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLicenza = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblLicenzaBarra = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tmrLicenza = New System.Windows.Forms.Timer(Me.components)
        Me.iconaVassoio = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.tmrCampionamento = New System.Windows.Forms.Timer(Me.components)
        Me.tmrIp = New System.Windows.Forms.Timer(Me.components)
        Me.tmrConnessioni = New System.Windows.Forms.Timer(Me.components)
        Me.tmrCambioRete = New System.Windows.Forms.Timer(Me.components)
        Me.pnlContenuto.SuspendLayout()
        Me.tabPrincipale.SuspendLayout()
        Me.tabTraffico.SuspendLayout()
        CType(Me.chartTraffico, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlpTraffico.SuspendLayout()
        Me.flpInterfaccia.SuspendLayout()
        Me.tabConnessioni.SuspendLayout()
        CType(Me.dgvConnessioni, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.menuConnessioni.SuspendLayout()
        Me.flpFiltri.SuspendLayout()
        Me.tabSicurezza.SuspendLayout()
        CType(Me.dgvAvvisi, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvFonti, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.flpSicurezza.SuspendLayout()
        Me.tabStorico.SuspendLayout()
        CType(Me.dgvStorico, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpIpPubblico.SuspendLayout()
        Me.tlpIp.SuspendLayout()
        Me.flpPulsantiIp.SuspendLayout()
        Me.statusBarra.SuspendLayout()
        Me.menuVassoio.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlContenuto
        '
        Me.pnlContenuto.Controls.Add(Me.tabPrincipale)
        Me.pnlContenuto.Controls.Add(Me.grpIpPubblico)
        Me.pnlContenuto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContenuto.Location = New System.Drawing.Point(0, 0)
        Me.pnlContenuto.Name = "pnlContenuto"
        Me.pnlContenuto.Padding = New System.Windows.Forms.Padding(8)
        Me.pnlContenuto.Size = New System.Drawing.Size(944, 658)
        Me.pnlContenuto.TabIndex = 0
        '
        'tabPrincipale
        '
        Me.tabPrincipale.Controls.Add(Me.tabTraffico)
        Me.tabPrincipale.Controls.Add(Me.tabConnessioni)
        Me.tabPrincipale.Controls.Add(Me.tabSicurezza)
        Me.tabPrincipale.Controls.Add(Me.tabStorico)
        Me.tabPrincipale.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabPrincipale.Location = New System.Drawing.Point(8, 136)
        Me.tabPrincipale.Name = "tabPrincipale"
        Me.tabPrincipale.SelectedIndex = 0
        Me.tabPrincipale.Size = New System.Drawing.Size(928, 514)
        Me.tabPrincipale.TabIndex = 1
        '
        'tabTraffico
        '
        Me.tabTraffico.Controls.Add(Me.chartTraffico)
        Me.tabTraffico.Controls.Add(Me.tlpTraffico)
        Me.tabTraffico.Location = New System.Drawing.Point(4, 24)
        Me.tabTraffico.Name = "tabTraffico"
        Me.tabTraffico.Padding = New System.Windows.Forms.Padding(6)
        Me.tabTraffico.Size = New System.Drawing.Size(920, 486)
        Me.tabTraffico.TabIndex = 0
        Me.tabTraffico.Text = "Traffico"
        Me.tabTraffico.UseVisualStyleBackColor = True
        '
        'chartTraffico
        '
        ChartArea1.AxisX.Interval = 20.0R
        ChartArea1.AxisX.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Seconds
        ChartArea1.AxisX.LabelStyle.Format = "HH:mm:ss"
        ChartArea1.AxisX.MajorGrid.LineColor = System.Drawing.Color.Gainsboro
        ChartArea1.AxisY.MajorGrid.LineColor = System.Drawing.Color.Gainsboro
        ChartArea1.AxisY.Minimum = 0.0R
        ChartArea1.AxisY.Title = "B/s"
        ChartArea1.Name = "Area"
        Me.chartTraffico.ChartAreas.Add(ChartArea1)
        Me.chartTraffico.Dock = System.Windows.Forms.DockStyle.Fill
        Legend1.Docking = System.Windows.Forms.DataVisualization.Charting.Docking.Top
        Legend1.Name = "Legenda"
        Me.chartTraffico.Legends.Add(Legend1)
        Me.chartTraffico.Location = New System.Drawing.Point(6, 190)
        Me.chartTraffico.Name = "chartTraffico"
        Series1.ChartArea = "Area"
        Series1.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Area
        Series1.Color = System.Drawing.Color.FromArgb(CType(CType(110, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(170, Byte), Integer), CType(CType(70, Byte), Integer))
        Series1.BorderColor = System.Drawing.Color.FromArgb(0, 150, 60)
        Series1.BorderWidth = 2
        Series1.Legend = "Legenda"
        Series1.Name = "Download"
        Series1.XValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.DateTime
        Series2.ChartArea = "Area"
        Series2.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series2.Color = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(0, Byte), Integer))
        Series2.BorderWidth = 2
        Series2.Legend = "Legenda"
        Series2.Name = "Upload"
        Series2.XValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.DateTime
        Me.chartTraffico.Series.Add(Series1)
        Me.chartTraffico.Series.Add(Series2)
        Me.chartTraffico.Size = New System.Drawing.Size(908, 290)
        Me.chartTraffico.TabIndex = 1
        '
        'tlpTraffico
        '
        Me.tlpTraffico.AutoSize = True
        Me.tlpTraffico.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpTraffico.ColumnCount = 2
        Me.tlpTraffico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpTraffico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpTraffico.Controls.Add(Me.flpInterfaccia, 0, 0)
        Me.tlpTraffico.Controls.Add(Me.lblDownloadOra, 0, 1)
        Me.tlpTraffico.Controls.Add(Me.lblUploadOra, 1, 1)
        Me.tlpTraffico.Controls.Add(Me.lblSessione, 0, 2)
        Me.tlpTraffico.Controls.Add(Me.lblPicco, 1, 2)
        Me.tlpTraffico.Controls.Add(Me.lblOggi, 0, 3)
        Me.tlpTraffico.Controls.Add(Me.lblMese, 1, 3)
        Me.tlpTraffico.Controls.Add(Me.lblDettagliInterfaccia, 0, 4)
        Me.tlpTraffico.Dock = System.Windows.Forms.DockStyle.Top
        Me.tlpTraffico.Location = New System.Drawing.Point(6, 6)
        Me.tlpTraffico.Name = "tlpTraffico"
        Me.tlpTraffico.RowCount = 5
        Me.tlpTraffico.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpTraffico.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpTraffico.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpTraffico.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpTraffico.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpTraffico.Size = New System.Drawing.Size(908, 184)
        Me.tlpTraffico.TabIndex = 0
        '
        'flpInterfaccia
        '
        Me.flpInterfaccia.AutoSize = True
        Me.tlpTraffico.SetColumnSpan(Me.flpInterfaccia, 2)
        Me.flpInterfaccia.Controls.Add(Me.lblInterfaccia)
        Me.flpInterfaccia.Controls.Add(Me.cmbInterfaccia)
        Me.flpInterfaccia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpInterfaccia.Location = New System.Drawing.Point(0, 0)
        Me.flpInterfaccia.Margin = New System.Windows.Forms.Padding(0)
        Me.flpInterfaccia.Name = "flpInterfaccia"
        Me.flpInterfaccia.Size = New System.Drawing.Size(908, 29)
        Me.flpInterfaccia.TabIndex = 0
        Me.flpInterfaccia.WrapContents = False
        '
        'lblInterfaccia
        '
        Me.lblInterfaccia.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblInterfaccia.AutoSize = True
        Me.lblInterfaccia.Location = New System.Drawing.Point(3, 7)
        Me.lblInterfaccia.Name = "lblInterfaccia"
        Me.lblInterfaccia.Size = New System.Drawing.Size(67, 15)
        Me.lblInterfaccia.TabIndex = 0
        Me.lblInterfaccia.Text = "Interfaccia:"
        '
        'cmbInterfaccia
        '
        Me.cmbInterfaccia.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbInterfaccia.FormattingEnabled = True
        Me.cmbInterfaccia.Location = New System.Drawing.Point(76, 3)
        Me.cmbInterfaccia.Name = "cmbInterfaccia"
        Me.cmbInterfaccia.Size = New System.Drawing.Size(480, 23)
        Me.cmbInterfaccia.TabIndex = 1
        '
        'lblDownloadOra
        '
        Me.lblDownloadOra.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblDownloadOra.AutoSize = True
        Me.lblDownloadOra.Font = New System.Drawing.Font("Segoe UI", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDownloadOra.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(150, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.lblDownloadOra.Location = New System.Drawing.Point(3, 35)
        Me.lblDownloadOra.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.lblDownloadOra.Name = "lblDownloadOra"
        Me.lblDownloadOra.Size = New System.Drawing.Size(140, 32)
        Me.lblDownloadOra.TabIndex = 1
        Me.lblDownloadOra.Text = "Download"
        '
        'lblUploadOra
        '
        Me.lblUploadOra.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblUploadOra.AutoSize = True
        Me.lblUploadOra.Font = New System.Drawing.Font("Segoe UI", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUploadOra.ForeColor = System.Drawing.Color.FromArgb(CType(CType(215, Byte), Integer), CType(CType(95, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblUploadOra.Location = New System.Drawing.Point(457, 35)
        Me.lblUploadOra.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.lblUploadOra.Name = "lblUploadOra"
        Me.lblUploadOra.Size = New System.Drawing.Size(107, 32)
        Me.lblUploadOra.TabIndex = 2
        Me.lblUploadOra.Text = "Upload"
        '
        'lblSessione
        '
        Me.lblSessione.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblSessione.AutoSize = True
        Me.lblSessione.Location = New System.Drawing.Point(3, 77)
        Me.lblSessione.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lblSessione.Name = "lblSessione"
        Me.lblSessione.Size = New System.Drawing.Size(66, 15)
        Me.lblSessione.TabIndex = 3
        Me.lblSessione.Text = "Dall'avvio: -"
        '
        'lblPicco
        '
        Me.lblPicco.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblPicco.AutoSize = True
        Me.lblPicco.Location = New System.Drawing.Point(457, 77)
        Me.lblPicco.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lblPicco.Name = "lblPicco"
        Me.lblPicco.Size = New System.Drawing.Size(44, 15)
        Me.lblPicco.TabIndex = 4
        Me.lblPicco.Text = "Picco: -"
        '
        'lblOggi
        '
        Me.lblOggi.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblOggi.AutoSize = True
        Me.lblOggi.Location = New System.Drawing.Point(3, 100)
        Me.lblOggi.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lblOggi.Name = "lblOggi"
        Me.lblOggi.Size = New System.Drawing.Size(40, 15)
        Me.lblOggi.TabIndex = 5
        Me.lblOggi.Text = "Oggi: -"
        '
        'lblMese
        '
        Me.lblMese.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblMese.AutoSize = True
        Me.lblMese.Location = New System.Drawing.Point(457, 100)
        Me.lblMese.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.lblMese.Name = "lblMese"
        Me.lblMese.Size = New System.Drawing.Size(80, 15)
        Me.lblMese.TabIndex = 6
        Me.lblMese.Text = "Questo mese: -"
        '
        'lblDettagliInterfaccia
        '
        Me.lblDettagliInterfaccia.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDettagliInterfaccia.AutoSize = True
        Me.tlpTraffico.SetColumnSpan(Me.lblDettagliInterfaccia, 2)
        Me.lblDettagliInterfaccia.ForeColor = System.Drawing.Color.DimGray
        Me.lblDettagliInterfaccia.Location = New System.Drawing.Point(3, 125)
        Me.lblDettagliInterfaccia.Margin = New System.Windows.Forms.Padding(3, 6, 3, 8)
        Me.lblDettagliInterfaccia.Name = "lblDettagliInterfaccia"
        Me.lblDettagliInterfaccia.Size = New System.Drawing.Size(902, 15)
        Me.lblDettagliInterfaccia.TabIndex = 7
        '
        'tabConnessioni
        '
        Me.tabConnessioni.Controls.Add(Me.dgvConnessioni)
        Me.tabConnessioni.Controls.Add(Me.flpFiltri)
        Me.tabConnessioni.Location = New System.Drawing.Point(4, 24)
        Me.tabConnessioni.Name = "tabConnessioni"
        Me.tabConnessioni.Padding = New System.Windows.Forms.Padding(6)
        Me.tabConnessioni.Size = New System.Drawing.Size(920, 486)
        Me.tabConnessioni.TabIndex = 1
        Me.tabConnessioni.Text = "Connessioni"
        Me.tabConnessioni.UseVisualStyleBackColor = True
        '
        'dgvConnessioni
        '
        Me.dgvConnessioni.AllowUserToAddRows = False
        Me.dgvConnessioni.AllowUserToDeleteRows = False
        Me.dgvConnessioni.AllowUserToResizeRows = False
        Me.dgvConnessioni.AutoGenerateColumns = False
        Me.dgvConnessioni.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvConnessioni.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvConnessioni.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colProcesso, Me.colPid, Me.colProtocollo, Me.colLocale, Me.colRemoto, Me.colHost, Me.colStato, Me.colRischio})
        Me.dgvConnessioni.ContextMenuStrip = Me.menuConnessioni
        Me.dgvConnessioni.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvConnessioni.Location = New System.Drawing.Point(6, 39)
        Me.dgvConnessioni.MultiSelect = False
        Me.dgvConnessioni.Name = "dgvConnessioni"
        Me.dgvConnessioni.ReadOnly = True
        Me.dgvConnessioni.RowHeadersVisible = False
        Me.dgvConnessioni.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvConnessioni.Size = New System.Drawing.Size(908, 441)
        Me.dgvConnessioni.TabIndex = 1
        '
        'colProcesso
        '
        Me.colProcesso.DataPropertyName = "Processo"
        Me.colProcesso.HeaderText = "Processo"
        Me.colProcesso.Name = "colProcesso"
        Me.colProcesso.ReadOnly = True
        Me.colProcesso.Width = 170
        '
        'colPid
        '
        Me.colPid.DataPropertyName = "PID"
        Me.colPid.HeaderText = "PID"
        Me.colPid.Name = "colPid"
        Me.colPid.ReadOnly = True
        Me.colPid.Width = 75
        '
        'colProtocollo
        '
        Me.colProtocollo.DataPropertyName = "Protocollo"
        Me.colProtocollo.HeaderText = "Protocollo"
        Me.colProtocollo.Name = "colProtocollo"
        Me.colProtocollo.ReadOnly = True
        Me.colProtocollo.Width = 90
        '
        'colLocale
        '
        Me.colLocale.DataPropertyName = "Locale"
        Me.colLocale.HeaderText = "Indirizzo locale"
        Me.colLocale.Name = "colLocale"
        Me.colLocale.ReadOnly = True
        Me.colLocale.Width = 210
        '
        'colRemoto
        '
        Me.colRemoto.DataPropertyName = "Remoto"
        Me.colRemoto.HeaderText = "Indirizzo remoto"
        Me.colRemoto.Name = "colRemoto"
        Me.colRemoto.ReadOnly = True
        Me.colRemoto.Width = 190
        '
        'colHost
        '
        Me.colHost.DataPropertyName = "Host"
        Me.colHost.HeaderText = "Nome (DNS)"
        Me.colHost.Name = "colHost"
        Me.colHost.ReadOnly = True
        Me.colHost.Width = 200
        '
        'colRischio
        '
        Me.colRischio.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colRischio.DataPropertyName = "Rischio"
        Me.colRischio.HeaderText = "Rischio"
        Me.colRischio.MinimumWidth = 120
        Me.colRischio.Name = "colRischio"
        Me.colRischio.ReadOnly = True
        '
        'colStato
        '
        Me.colStato.DataPropertyName = "Stato"
        Me.colStato.HeaderText = "Stato"
        Me.colStato.Name = "colStato"
        Me.colStato.ReadOnly = True
        Me.colStato.Width = 110
        '
        'menuConnessioni
        '
        Me.menuConnessioni.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopiaIpRemoto, Me.mnuCopiaRiga, Me.mnuInfoIpRemoto, Me.mnuVirusTotal, Me.mnuApriCartellaProcesso})
        Me.menuConnessioni.Name = "menuConnessioni"
        Me.menuConnessioni.Size = New System.Drawing.Size(290, 92)
        '
        'mnuCopiaIpRemoto
        '
        Me.mnuCopiaIpRemoto.Name = "mnuCopiaIpRemoto"
        Me.mnuCopiaIpRemoto.Size = New System.Drawing.Size(289, 22)
        Me.mnuCopiaIpRemoto.Text = "Copia l'indirizzo remoto"
        '
        'mnuCopiaRiga
        '
        Me.mnuCopiaRiga.Name = "mnuCopiaRiga"
        Me.mnuCopiaRiga.Size = New System.Drawing.Size(289, 22)
        Me.mnuCopiaRiga.Text = "Copia la riga"
        '
        'mnuInfoIpRemoto
        '
        Me.mnuInfoIpRemoto.Name = "mnuInfoIpRemoto"
        Me.mnuInfoIpRemoto.Size = New System.Drawing.Size(289, 22)
        Me.mnuInfoIpRemoto.Text = "Chi e' l'indirizzo remoto? (apre il browser)"
        '
        'mnuVirusTotal
        '
        Me.mnuVirusTotal.Name = "mnuVirusTotal"
        Me.mnuVirusTotal.Size = New System.Drawing.Size(289, 22)
        Me.mnuVirusTotal.Text = "Verifica su VirusTotal (apre il browser)"
        '
        'mnuApriCartellaProcesso
        '
        Me.mnuApriCartellaProcesso.Name = "mnuApriCartellaProcesso"
        Me.mnuApriCartellaProcesso.Size = New System.Drawing.Size(289, 22)
        Me.mnuApriCartellaProcesso.Text = "Apri la cartella del programma"
        '
        'flpFiltri
        '
        Me.flpFiltri.AutoSize = True
        Me.flpFiltri.Controls.Add(Me.chkSoloStabilite)
        Me.flpFiltri.Controls.Add(Me.chkSoloRischio)
        Me.flpFiltri.Controls.Add(Me.lblFiltro)
        Me.flpFiltri.Controls.Add(Me.txtFiltro)
        Me.flpFiltri.Controls.Add(Me.chkAggiornaAuto)
        Me.flpFiltri.Controls.Add(Me.btnAggiornaConnessioni)
        Me.flpFiltri.Controls.Add(Me.lblConteggioConnessioni)
        Me.flpFiltri.Dock = System.Windows.Forms.DockStyle.Top
        Me.flpFiltri.Location = New System.Drawing.Point(6, 6)
        Me.flpFiltri.Name = "flpFiltri"
        Me.flpFiltri.Size = New System.Drawing.Size(908, 33)
        Me.flpFiltri.TabIndex = 0
        '
        'chkSoloStabilite
        '
        Me.chkSoloStabilite.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.chkSoloStabilite.AutoSize = True
        Me.chkSoloStabilite.Checked = True
        Me.chkSoloStabilite.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSoloStabilite.Location = New System.Drawing.Point(3, 7)
        Me.chkSoloStabilite.Margin = New System.Windows.Forms.Padding(3, 3, 16, 3)
        Me.chkSoloStabilite.Name = "chkSoloStabilite"
        Me.chkSoloStabilite.Size = New System.Drawing.Size(194, 19)
        Me.chkSoloStabilite.TabIndex = 0
        Me.chkSoloStabilite.Text = "Solo connessioni stabilite (TCP)"
        Me.chkSoloStabilite.UseVisualStyleBackColor = True
        '
        'chkSoloRischio
        '
        Me.chkSoloRischio.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.chkSoloRischio.AutoSize = True
        Me.chkSoloRischio.Location = New System.Drawing.Point(216, 7)
        Me.chkSoloRischio.Margin = New System.Windows.Forms.Padding(3, 3, 16, 3)
        Me.chkSoloRischio.Name = "chkSoloRischio"
        Me.chkSoloRischio.Size = New System.Drawing.Size(92, 19)
        Me.chkSoloRischio.TabIndex = 6
        Me.chkSoloRischio.Text = "Solo a rischio"
        Me.chkSoloRischio.UseVisualStyleBackColor = True
        '
        'lblFiltro
        '
        Me.lblFiltro.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblFiltro.AutoSize = True
        Me.lblFiltro.Location = New System.Drawing.Point(216, 9)
        Me.lblFiltro.Name = "lblFiltro"
        Me.lblFiltro.Size = New System.Drawing.Size(37, 15)
        Me.lblFiltro.TabIndex = 1
        Me.lblFiltro.Text = "Filtro:"
        '
        'txtFiltro
        '
        Me.txtFiltro.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.txtFiltro.Location = New System.Drawing.Point(259, 5)
        Me.txtFiltro.Margin = New System.Windows.Forms.Padding(3, 3, 16, 3)
        Me.txtFiltro.Name = "txtFiltro"
        Me.txtFiltro.Size = New System.Drawing.Size(200, 23)
        Me.txtFiltro.TabIndex = 2
        '
        'chkAggiornaAuto
        '
        Me.chkAggiornaAuto.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.chkAggiornaAuto.AutoSize = True
        Me.chkAggiornaAuto.Checked = True
        Me.chkAggiornaAuto.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAggiornaAuto.Location = New System.Drawing.Point(478, 7)
        Me.chkAggiornaAuto.Name = "chkAggiornaAuto"
        Me.chkAggiornaAuto.Size = New System.Drawing.Size(158, 19)
        Me.chkAggiornaAuto.TabIndex = 3
        Me.chkAggiornaAuto.Text = "Aggiorna automaticamente"
        Me.chkAggiornaAuto.UseVisualStyleBackColor = True
        '
        'btnAggiornaConnessioni
        '
        Me.btnAggiornaConnessioni.AutoSize = True
        Me.btnAggiornaConnessioni.Location = New System.Drawing.Point(642, 3)
        Me.btnAggiornaConnessioni.Name = "btnAggiornaConnessioni"
        Me.btnAggiornaConnessioni.Size = New System.Drawing.Size(90, 27)
        Me.btnAggiornaConnessioni.TabIndex = 4
        Me.btnAggiornaConnessioni.Text = "Aggiorna ora"
        Me.btnAggiornaConnessioni.UseVisualStyleBackColor = True
        '
        'lblConteggioConnessioni
        '
        Me.lblConteggioConnessioni.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblConteggioConnessioni.AutoSize = True
        Me.lblConteggioConnessioni.ForeColor = System.Drawing.Color.DimGray
        Me.lblConteggioConnessioni.Location = New System.Drawing.Point(748, 9)
        Me.lblConteggioConnessioni.Margin = New System.Windows.Forms.Padding(13, 0, 3, 0)
        Me.lblConteggioConnessioni.Name = "lblConteggioConnessioni"
        Me.lblConteggioConnessioni.Size = New System.Drawing.Size(0, 15)
        Me.lblConteggioConnessioni.TabIndex = 5
        '
        'tabSicurezza
        '
        Me.tabSicurezza.Controls.Add(Me.dgvAvvisi)
        Me.tabSicurezza.Controls.Add(Me.lblNotaSicurezza)
        Me.tabSicurezza.Controls.Add(Me.lblFonti)
        Me.tabSicurezza.Controls.Add(Me.dgvFonti)
        Me.tabSicurezza.Controls.Add(Me.flpSicurezza)
        Me.tabSicurezza.Location = New System.Drawing.Point(4, 24)
        Me.tabSicurezza.Name = "tabSicurezza"
        Me.tabSicurezza.Padding = New System.Windows.Forms.Padding(6)
        Me.tabSicurezza.Size = New System.Drawing.Size(920, 486)
        Me.tabSicurezza.TabIndex = 3
        Me.tabSicurezza.Text = "Sicurezza"
        Me.tabSicurezza.UseVisualStyleBackColor = True
        '
        'dgvAvvisi
        '
        Me.dgvAvvisi.AllowUserToAddRows = False
        Me.dgvAvvisi.AllowUserToDeleteRows = False
        Me.dgvAvvisi.AllowUserToResizeRows = False
        Me.dgvAvvisi.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvAvvisi.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvAvvisi.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colAvvOra, Me.colAvvLivello, Me.colAvvOrigine, Me.colAvvProcesso, Me.colAvvIndirizzo, Me.colAvvHost, Me.colAvvMotivo})
        Me.dgvAvvisi.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvAvvisi.Location = New System.Drawing.Point(6, 67)
        Me.dgvAvvisi.MultiSelect = False
        Me.dgvAvvisi.Name = "dgvAvvisi"
        Me.dgvAvvisi.ReadOnly = True
        Me.dgvAvvisi.RowHeadersVisible = False
        Me.dgvAvvisi.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvAvvisi.Size = New System.Drawing.Size(908, 233)
        Me.dgvAvvisi.TabIndex = 2
        '
        'colAvvOra
        '
        Me.colAvvOra.HeaderText = "Quando"
        Me.colAvvOra.Name = "colAvvOra"
        Me.colAvvOra.ReadOnly = True
        Me.colAvvOra.Width = 125
        '
        'colAvvLivello
        '
        Me.colAvvLivello.HeaderText = "Livello"
        Me.colAvvLivello.Name = "colAvvLivello"
        Me.colAvvLivello.ReadOnly = True
        Me.colAvvLivello.Width = 90
        '
        'colAvvOrigine
        '
        Me.colAvvOrigine.HeaderText = "Rilevato da"
        Me.colAvvOrigine.Name = "colAvvOrigine"
        Me.colAvvOrigine.ReadOnly = True
        Me.colAvvOrigine.Width = 90
        '
        'colAvvProcesso
        '
        Me.colAvvProcesso.HeaderText = "Processo"
        Me.colAvvProcesso.Name = "colAvvProcesso"
        Me.colAvvProcesso.ReadOnly = True
        Me.colAvvProcesso.Width = 130
        '
        'colAvvIndirizzo
        '
        Me.colAvvIndirizzo.HeaderText = "Indirizzo"
        Me.colAvvIndirizzo.Name = "colAvvIndirizzo"
        Me.colAvvIndirizzo.ReadOnly = True
        Me.colAvvIndirizzo.Width = 120
        '
        'colAvvHost
        '
        Me.colAvvHost.HeaderText = "Nome (DNS)"
        Me.colAvvHost.Name = "colAvvHost"
        Me.colAvvHost.ReadOnly = True
        Me.colAvvHost.Width = 170
        '
        'colAvvMotivo
        '
        Me.colAvvMotivo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colAvvMotivo.HeaderText = "Motivo"
        Me.colAvvMotivo.MinimumWidth = 150
        Me.colAvvMotivo.Name = "colAvvMotivo"
        Me.colAvvMotivo.ReadOnly = True
        '
        'lblNotaSicurezza
        '
        Me.lblNotaSicurezza.AutoSize = True
        Me.lblNotaSicurezza.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblNotaSicurezza.ForeColor = System.Drawing.Color.DimGray
        Me.lblNotaSicurezza.Location = New System.Drawing.Point(6, 44)
        Me.lblNotaSicurezza.Name = "lblNotaSicurezza"
        Me.lblNotaSicurezza.Padding = New System.Windows.Forms.Padding(0, 2, 0, 6)
        Me.lblNotaSicurezza.Size = New System.Drawing.Size(0, 23)
        Me.lblNotaSicurezza.TabIndex = 1
        Me.lblNotaSicurezza.Text = "Connessioni e siti confrontati con elenchi pubblici di minacce. Rosso = pericoloso" &
    " (in un elenco di malware, phishing o botnet), giallo = sospetto (da verificare)." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Non sostituisce un antivirus: segnala solo ci" &
    "ò che è già noto o insolito."
        '
        'lblFonti
        '
        Me.lblFonti.AutoSize = True
        Me.lblFonti.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblFonti.Location = New System.Drawing.Point(6, 300)
        Me.lblFonti.Name = "lblFonti"
        Me.lblFonti.Padding = New System.Windows.Forms.Padding(0, 10, 0, 4)
        Me.lblFonti.Size = New System.Drawing.Size(203, 29)
        Me.lblFonti.TabIndex = 3
        Me.lblFonti.Text = "Elenchi di minacce usati per il confronto:"
        '
        'dgvFonti
        '
        Me.dgvFonti.AllowUserToAddRows = False
        Me.dgvFonti.AllowUserToDeleteRows = False
        Me.dgvFonti.AllowUserToResizeRows = False
        Me.dgvFonti.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvFonti.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFonti.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colFonNome, Me.colFonDescrizione, Me.colFonVoci, Me.colFonAggiornata, Me.colFonStato})
        Me.dgvFonti.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.dgvFonti.Location = New System.Drawing.Point(6, 329)
        Me.dgvFonti.Name = "dgvFonti"
        Me.dgvFonti.ReadOnly = True
        Me.dgvFonti.RowHeadersVisible = False
        Me.dgvFonti.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvFonti.Size = New System.Drawing.Size(908, 151)
        Me.dgvFonti.TabIndex = 4
        '
        'colFonNome
        '
        Me.colFonNome.HeaderText = "Elenco"
        Me.colFonNome.Name = "colFonNome"
        Me.colFonNome.ReadOnly = True
        Me.colFonNome.Width = 130
        '
        'colFonDescrizione
        '
        Me.colFonDescrizione.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colFonDescrizione.HeaderText = "Contenuto"
        Me.colFonDescrizione.Name = "colFonDescrizione"
        Me.colFonDescrizione.ReadOnly = True
        '
        'colFonVoci
        '
        Me.colFonVoci.HeaderText = "Voci"
        Me.colFonVoci.Name = "colFonVoci"
        Me.colFonVoci.ReadOnly = True
        Me.colFonVoci.Width = 80
        '
        'colFonAggiornata
        '
        Me.colFonAggiornata.HeaderText = "Scaricato"
        Me.colFonAggiornata.Name = "colFonAggiornata"
        Me.colFonAggiornata.ReadOnly = True
        Me.colFonAggiornata.Width = 115
        '
        'colFonStato
        '
        Me.colFonStato.HeaderText = "Stato"
        Me.colFonStato.Name = "colFonStato"
        Me.colFonStato.ReadOnly = True
        Me.colFonStato.Width = 170
        '
        'flpSicurezza
        '
        Me.flpSicurezza.AutoSize = True
        Me.flpSicurezza.Controls.Add(Me.lblStatoSicurezza)
        Me.flpSicurezza.Controls.Add(Me.btnAggiornaListe)
        Me.flpSicurezza.Controls.Add(Me.btnSvuotaAvvisi)
        Me.flpSicurezza.Dock = System.Windows.Forms.DockStyle.Top
        Me.flpSicurezza.Location = New System.Drawing.Point(6, 6)
        Me.flpSicurezza.Name = "flpSicurezza"
        Me.flpSicurezza.Size = New System.Drawing.Size(908, 38)
        Me.flpSicurezza.TabIndex = 0
        '
        'lblStatoSicurezza
        '
        Me.lblStatoSicurezza.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblStatoSicurezza.AutoSize = True
        Me.lblStatoSicurezza.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatoSicurezza.Location = New System.Drawing.Point(3, 8)
        Me.lblStatoSicurezza.Margin = New System.Windows.Forms.Padding(3, 0, 24, 0)
        Me.lblStatoSicurezza.Name = "lblStatoSicurezza"
        Me.lblStatoSicurezza.Size = New System.Drawing.Size(250, 21)
        Me.lblStatoSicurezza.TabIndex = 0
        Me.lblStatoSicurezza.Text = "Caricamento degli elenchi..."
        '
        'btnAggiornaListe
        '
        Me.btnAggiornaListe.AutoSize = True
        Me.btnAggiornaListe.Location = New System.Drawing.Point(280, 3)
        Me.btnAggiornaListe.Name = "btnAggiornaListe"
        Me.btnAggiornaListe.Size = New System.Drawing.Size(160, 30)
        Me.btnAggiornaListe.TabIndex = 1
        Me.btnAggiornaListe.Text = "Riscarica gli elenchi"
        Me.btnAggiornaListe.UseVisualStyleBackColor = True
        '
        'btnSvuotaAvvisi
        '
        Me.btnSvuotaAvvisi.AutoSize = True
        Me.btnSvuotaAvvisi.Location = New System.Drawing.Point(446, 3)
        Me.btnSvuotaAvvisi.Name = "btnSvuotaAvvisi"
        Me.btnSvuotaAvvisi.Size = New System.Drawing.Size(140, 30)
        Me.btnSvuotaAvvisi.TabIndex = 2
        Me.btnSvuotaAvvisi.Text = "Svuota l'elenco"
        Me.btnSvuotaAvvisi.UseVisualStyleBackColor = True
        '
        'tmrSicurezza
        '
        Me.tmrSicurezza.Interval = 10000
        '
        'tmrListe
        '
        Me.tmrListe.Interval = 3600000
        '
        'tabStorico
        '
        Me.tabStorico.Controls.Add(Me.dgvStorico)
        Me.tabStorico.Controls.Add(Me.lblNotaStorico)
        Me.tabStorico.Location = New System.Drawing.Point(4, 24)
        Me.tabStorico.Name = "tabStorico"
        Me.tabStorico.Padding = New System.Windows.Forms.Padding(6)
        Me.tabStorico.Size = New System.Drawing.Size(920, 486)
        Me.tabStorico.TabIndex = 2
        Me.tabStorico.Text = "Storico giornaliero"
        Me.tabStorico.UseVisualStyleBackColor = True
        '
        'dgvStorico
        '
        Me.dgvStorico.AllowUserToAddRows = False
        Me.dgvStorico.AllowUserToDeleteRows = False
        Me.dgvStorico.AllowUserToResizeRows = False
        Me.dgvStorico.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvStorico.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvStorico.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colGiorno, Me.colRicevuti, Me.colInviati, Me.colTotale})
        Me.dgvStorico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvStorico.Location = New System.Drawing.Point(6, 31)
        Me.dgvStorico.Name = "dgvStorico"
        Me.dgvStorico.ReadOnly = True
        Me.dgvStorico.RowHeadersVisible = False
        Me.dgvStorico.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvStorico.Size = New System.Drawing.Size(908, 449)
        Me.dgvStorico.TabIndex = 1
        '
        'colGiorno
        '
        Me.colGiorno.HeaderText = "Giorno"
        Me.colGiorno.Name = "colGiorno"
        Me.colGiorno.ReadOnly = True
        Me.colGiorno.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colGiorno.Width = 200
        '
        'colRicevuti
        '
        Me.colRicevuti.HeaderText = "Ricevuti (download)"
        Me.colRicevuti.Name = "colRicevuti"
        Me.colRicevuti.ReadOnly = True
        Me.colRicevuti.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colRicevuti.Width = 160
        '
        'colInviati
        '
        Me.colInviati.HeaderText = "Inviati (upload)"
        Me.colInviati.Name = "colInviati"
        Me.colInviati.ReadOnly = True
        Me.colInviati.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colInviati.Width = 160
        '
        'colTotale
        '
        Me.colTotale.HeaderText = "Totale"
        Me.colTotale.Name = "colTotale"
        Me.colTotale.ReadOnly = True
        Me.colTotale.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colTotale.Width = 160
        '
        'lblNotaStorico
        '
        Me.lblNotaStorico.AutoSize = True
        Me.lblNotaStorico.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblNotaStorico.ForeColor = System.Drawing.Color.DimGray
        Me.lblNotaStorico.Location = New System.Drawing.Point(6, 6)
        Me.lblNotaStorico.Name = "lblNotaStorico"
        Me.lblNotaStorico.Padding = New System.Windows.Forms.Padding(0, 0, 0, 10)
        Me.lblNotaStorico.Size = New System.Drawing.Size(0, 25)
        Me.lblNotaStorico.TabIndex = 0
        '
        'grpIpPubblico
        '
        Me.grpIpPubblico.Controls.Add(Me.tlpIp)
        Me.grpIpPubblico.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpIpPubblico.Location = New System.Drawing.Point(8, 8)
        Me.grpIpPubblico.Name = "grpIpPubblico"
        Me.grpIpPubblico.Padding = New System.Windows.Forms.Padding(10, 4, 10, 8)
        Me.grpIpPubblico.Size = New System.Drawing.Size(928, 128)
        Me.grpIpPubblico.TabIndex = 0
        Me.grpIpPubblico.TabStop = False
        Me.grpIpPubblico.Text = "IP pubblico"
        '
        'tlpIp
        '
        Me.tlpIp.ColumnCount = 3
        Me.tlpIp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45.0!))
        Me.tlpIp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 55.0!))
        Me.tlpIp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpIp.Controls.Add(Me.lblIpV4, 0, 0)
        Me.tlpIp.Controls.Add(Me.lblIpV6, 0, 1)
        Me.tlpIp.Controls.Add(Me.lblProvider, 0, 2)
        Me.tlpIp.Controls.Add(Me.lblIpLocale, 1, 0)
        Me.tlpIp.Controls.Add(Me.lblUltimoControllo, 1, 1)
        Me.tlpIp.Controls.Add(Me.lblUltimoCambio, 1, 2)
        Me.tlpIp.Controls.Add(Me.flpPulsantiIp, 2, 0)
        Me.tlpIp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpIp.Location = New System.Drawing.Point(10, 20)
        Me.tlpIp.Name = "tlpIp"
        Me.tlpIp.RowCount = 3
        Me.tlpIp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpIp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpIp.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpIp.Size = New System.Drawing.Size(908, 100)
        Me.tlpIp.TabIndex = 0
        '
        'lblIpV4
        '
        Me.lblIpV4.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblIpV4.AutoSize = True
        Me.lblIpV4.Font = New System.Drawing.Font("Segoe UI", 20.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIpV4.Location = New System.Drawing.Point(3, 0)
        Me.lblIpV4.Name = "lblIpV4"
        Me.lblIpV4.Size = New System.Drawing.Size(175, 37)
        Me.lblIpV4.TabIndex = 0
        Me.lblIpV4.Text = "in lettura..."
        '
        'lblIpV6
        '
        Me.lblIpV6.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblIpV6.AutoSize = True
        Me.lblIpV6.Location = New System.Drawing.Point(3, 42)
        Me.lblIpV6.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.lblIpV6.Name = "lblIpV6"
        Me.lblIpV6.Size = New System.Drawing.Size(43, 15)
        Me.lblIpV6.TabIndex = 1
        Me.lblIpV6.Text = "IPv6: -"
        '
        'lblProvider
        '
        Me.lblProvider.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblProvider.AutoSize = True
        Me.lblProvider.ForeColor = System.Drawing.Color.DimGray
        Me.lblProvider.Location = New System.Drawing.Point(3, 63)
        Me.lblProvider.Margin = New System.Windows.Forms.Padding(3)
        Me.lblProvider.Name = "lblProvider"
        Me.lblProvider.Size = New System.Drawing.Size(63, 15)
        Me.lblProvider.TabIndex = 2
        Me.lblProvider.Text = "Provider: -"
        '
        'lblIpLocale
        '
        Me.lblIpLocale.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblIpLocale.AutoSize = True
        Me.lblIpLocale.Location = New System.Drawing.Point(357, 11)
        Me.lblIpLocale.Name = "lblIpLocale"
        Me.lblIpLocale.Size = New System.Drawing.Size(63, 15)
        Me.lblIpLocale.TabIndex = 3
        Me.lblIpLocale.Text = "IP locale: -"
        '
        'lblUltimoControllo
        '
        Me.lblUltimoControllo.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblUltimoControllo.AutoSize = True
        Me.lblUltimoControllo.Location = New System.Drawing.Point(357, 42)
        Me.lblUltimoControllo.Margin = New System.Windows.Forms.Padding(3, 5, 3, 3)
        Me.lblUltimoControllo.Name = "lblUltimoControllo"
        Me.lblUltimoControllo.Size = New System.Drawing.Size(0, 15)
        Me.lblUltimoControllo.TabIndex = 4
        '
        'lblUltimoCambio
        '
        Me.lblUltimoCambio.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblUltimoCambio.AutoSize = True
        Me.lblUltimoCambio.ForeColor = System.Drawing.Color.DimGray
        Me.lblUltimoCambio.Location = New System.Drawing.Point(357, 63)
        Me.lblUltimoCambio.Margin = New System.Windows.Forms.Padding(3)
        Me.lblUltimoCambio.Name = "lblUltimoCambio"
        Me.lblUltimoCambio.Size = New System.Drawing.Size(0, 15)
        Me.lblUltimoCambio.TabIndex = 5
        '
        'flpPulsantiIp
        '
        Me.flpPulsantiIp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.flpPulsantiIp.AutoSize = True
        Me.flpPulsantiIp.Controls.Add(Me.btnAggiornaIp)
        Me.flpPulsantiIp.Controls.Add(Me.btnCopiaIp)
        Me.flpPulsantiIp.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flpPulsantiIp.Location = New System.Drawing.Point(766, 0)
        Me.flpPulsantiIp.Margin = New System.Windows.Forms.Padding(0)
        Me.flpPulsantiIp.Name = "flpPulsantiIp"
        Me.tlpIp.SetRowSpan(Me.flpPulsantiIp, 3)
        Me.flpPulsantiIp.Size = New System.Drawing.Size(142, 66)
        Me.flpPulsantiIp.TabIndex = 6
        Me.flpPulsantiIp.WrapContents = False
        '
        'btnAggiornaIp
        '
        Me.btnAggiornaIp.Location = New System.Drawing.Point(3, 3)
        Me.btnAggiornaIp.Name = "btnAggiornaIp"
        Me.btnAggiornaIp.Size = New System.Drawing.Size(136, 27)
        Me.btnAggiornaIp.TabIndex = 0
        Me.btnAggiornaIp.Text = "Controlla ora"
        Me.btnAggiornaIp.UseVisualStyleBackColor = True
        '
        'btnCopiaIp
        '
        Me.btnCopiaIp.Enabled = False
        Me.btnCopiaIp.Location = New System.Drawing.Point(3, 36)
        Me.btnCopiaIp.Name = "btnCopiaIp"
        Me.btnCopiaIp.Size = New System.Drawing.Size(136, 27)
        Me.btnCopiaIp.TabIndex = 1
        Me.btnCopiaIp.Text = "Copia IP"
        Me.btnCopiaIp.UseVisualStyleBackColor = True
        '
        'statusBarra
        '
        Me.statusBarra.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatoBarra, Me.lblLicenzaBarra})
        Me.statusBarra.Location = New System.Drawing.Point(0, 658)
        Me.statusBarra.Name = "statusBarra"
        Me.statusBarra.Size = New System.Drawing.Size(944, 22)
        Me.statusBarra.TabIndex = 1
        '
        'lblStatoBarra
        '
        Me.lblStatoBarra.Name = "lblStatoBarra"
        Me.lblStatoBarra.Size = New System.Drawing.Size(929, 17)
        Me.lblStatoBarra.Spring = True
        Me.lblStatoBarra.Text = "Pronto"
        Me.lblStatoBarra.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'menuVassoio
        '
        Me.menuVassoio.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuApri, Me.sepVassoio1, Me.mnuIpPubblico, Me.mnuAggiornaIp, Me.sepVassoio2, Me.mnuAvvioAutomatico, Me.mnuLicenza, Me.sepVassoio3, Me.mnuEsci})
        Me.menuVassoio.Name = "menuVassoio"
        Me.menuVassoio.Size = New System.Drawing.Size(260, 132)
        '
        'mnuApri
        '
        Me.mnuApri.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.mnuApri.Name = "mnuApri"
        Me.mnuApri.Size = New System.Drawing.Size(259, 22)
        Me.mnuApri.Text = "Apri MonitorPC"
        '
        'sepVassoio1
        '
        Me.sepVassoio1.Name = "sepVassoio1"
        Me.sepVassoio1.Size = New System.Drawing.Size(256, 6)
        '
        'mnuIpPubblico
        '
        Me.mnuIpPubblico.Name = "mnuIpPubblico"
        Me.mnuIpPubblico.Size = New System.Drawing.Size(259, 22)
        Me.mnuIpPubblico.Text = "IP pubblico: -"
        Me.mnuIpPubblico.ToolTipText = "Clic per copiarlo negli appunti"
        '
        'mnuAggiornaIp
        '
        Me.mnuAggiornaIp.Name = "mnuAggiornaIp"
        Me.mnuAggiornaIp.Size = New System.Drawing.Size(259, 22)
        Me.mnuAggiornaIp.Text = "Controlla l'IP pubblico ora"
        '
        'sepVassoio2
        '
        Me.sepVassoio2.Name = "sepVassoio2"
        Me.sepVassoio2.Size = New System.Drawing.Size(256, 6)
        '
        'mnuAvvioAutomatico
        '
        Me.mnuAvvioAutomatico.Name = "mnuAvvioAutomatico"
        Me.mnuAvvioAutomatico.Size = New System.Drawing.Size(259, 22)
        Me.mnuAvvioAutomatico.Text = "Avvia con Windows"
        '
        'sepVassoio3
        '
        Me.sepVassoio3.Name = "sepVassoio3"
        Me.sepVassoio3.Size = New System.Drawing.Size(256, 6)
        '
        'mnuEsci
        '
        Me.mnuEsci.Name = "mnuEsci"
        Me.mnuEsci.Size = New System.Drawing.Size(259, 22)
        Me.mnuEsci.Text = "Esci"
        '
        'mnuLicenza
        '
        Me.mnuLicenza.Name = "mnuLicenza"
        Me.mnuLicenza.Size = New System.Drawing.Size(259, 22)
        Me.mnuLicenza.Text = "Licenza e informazioni..."
        '
        'lblLicenzaBarra
        '
        Me.lblLicenzaBarra.IsLink = True
        Me.lblLicenzaBarra.Name = "lblLicenzaBarra"
        Me.lblLicenzaBarra.Size = New System.Drawing.Size(60, 17)
        Me.lblLicenzaBarra.Text = "Licenza"
        Me.lblLicenzaBarra.ToolTipText = "Licenza e informazioni"
        '
        'tmrLicenza
        '
        Me.tmrLicenza.Interval = 3600000
        '
        'iconaVassoio
        '
        Me.iconaVassoio.ContextMenuStrip = Me.menuVassoio
        Me.iconaVassoio.Text = "MonitorPC"
        '
        'tmrCampionamento
        '
        Me.tmrCampionamento.Interval = 1000
        '
        'tmrIp
        '
        Me.tmrIp.Interval = 300000
        '
        'tmrConnessioni
        '
        Me.tmrConnessioni.Interval = 3000
        '
        'tmrCambioRete
        '
        Me.tmrCambioRete.Interval = 5000
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(944, 680)
        Me.Controls.Add(Me.pnlContenuto)
        Me.Controls.Add(Me.statusBarra)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(760, 560)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MonitorPC - traffico di rete e IP pubblico"
        Me.pnlContenuto.ResumeLayout(False)
        Me.tabPrincipale.ResumeLayout(False)
        Me.tabTraffico.ResumeLayout(False)
        Me.tabTraffico.PerformLayout()
        CType(Me.chartTraffico, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlpTraffico.ResumeLayout(False)
        Me.tlpTraffico.PerformLayout()
        Me.flpInterfaccia.ResumeLayout(False)
        Me.flpInterfaccia.PerformLayout()
        Me.tabConnessioni.ResumeLayout(False)
        Me.tabConnessioni.PerformLayout()
        CType(Me.dgvConnessioni, System.ComponentModel.ISupportInitialize).EndInit()
        Me.menuConnessioni.ResumeLayout(False)
        Me.flpFiltri.ResumeLayout(False)
        Me.flpFiltri.PerformLayout()
        Me.tabSicurezza.ResumeLayout(False)
        Me.tabSicurezza.PerformLayout()
        CType(Me.dgvAvvisi, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvFonti, System.ComponentModel.ISupportInitialize).EndInit()
        Me.flpSicurezza.ResumeLayout(False)
        Me.flpSicurezza.PerformLayout()
        Me.tabStorico.ResumeLayout(False)
        Me.tabStorico.PerformLayout()
        CType(Me.dgvStorico, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpIpPubblico.ResumeLayout(False)
        Me.tlpIp.ResumeLayout(False)
        Me.tlpIp.PerformLayout()
        Me.flpPulsantiIp.ResumeLayout(False)
        Me.statusBarra.ResumeLayout(False)
        Me.statusBarra.PerformLayout()
        Me.menuVassoio.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlContenuto As Panel
    Friend WithEvents tabPrincipale As TabControl
    Friend WithEvents tabTraffico As TabPage
    Friend WithEvents chartTraffico As DataVisualization.Charting.Chart
    Friend WithEvents tlpTraffico As TableLayoutPanel
    Friend WithEvents flpInterfaccia As FlowLayoutPanel
    Friend WithEvents lblInterfaccia As Label
    Friend WithEvents cmbInterfaccia As ComboBox
    Friend WithEvents lblDownloadOra As Label
    Friend WithEvents lblUploadOra As Label
    Friend WithEvents lblSessione As Label
    Friend WithEvents lblPicco As Label
    Friend WithEvents lblOggi As Label
    Friend WithEvents lblMese As Label
    Friend WithEvents lblDettagliInterfaccia As Label
    Friend WithEvents tabConnessioni As TabPage
    Friend WithEvents dgvConnessioni As DataGridView
    Friend WithEvents colProcesso As DataGridViewTextBoxColumn
    Friend WithEvents colPid As DataGridViewTextBoxColumn
    Friend WithEvents colProtocollo As DataGridViewTextBoxColumn
    Friend WithEvents colLocale As DataGridViewTextBoxColumn
    Friend WithEvents colRemoto As DataGridViewTextBoxColumn
    Friend WithEvents colStato As DataGridViewTextBoxColumn
    Friend WithEvents menuConnessioni As ContextMenuStrip
    Friend WithEvents mnuCopiaIpRemoto As ToolStripMenuItem
    Friend WithEvents mnuCopiaRiga As ToolStripMenuItem
    Friend WithEvents mnuInfoIpRemoto As ToolStripMenuItem
    Friend WithEvents mnuApriCartellaProcesso As ToolStripMenuItem
    Friend WithEvents flpFiltri As FlowLayoutPanel
    Friend WithEvents chkSoloStabilite As CheckBox
    Friend WithEvents lblFiltro As Label
    Friend WithEvents txtFiltro As TextBox
    Friend WithEvents chkAggiornaAuto As CheckBox
    Friend WithEvents btnAggiornaConnessioni As Button
    Friend WithEvents lblConteggioConnessioni As Label
    Friend WithEvents tabStorico As TabPage
    Friend WithEvents dgvStorico As DataGridView
    Friend WithEvents colGiorno As DataGridViewTextBoxColumn
    Friend WithEvents colRicevuti As DataGridViewTextBoxColumn
    Friend WithEvents colInviati As DataGridViewTextBoxColumn
    Friend WithEvents colTotale As DataGridViewTextBoxColumn
    Friend WithEvents lblNotaStorico As Label
    Friend WithEvents grpIpPubblico As GroupBox
    Friend WithEvents tlpIp As TableLayoutPanel
    Friend WithEvents lblIpV4 As Label
    Friend WithEvents lblIpV6 As Label
    Friend WithEvents lblProvider As Label
    Friend WithEvents lblIpLocale As Label
    Friend WithEvents lblUltimoControllo As Label
    Friend WithEvents lblUltimoCambio As Label
    Friend WithEvents flpPulsantiIp As FlowLayoutPanel
    Friend WithEvents btnAggiornaIp As Button
    Friend WithEvents btnCopiaIp As Button
    Friend WithEvents statusBarra As StatusStrip
    Friend WithEvents lblStatoBarra As ToolStripStatusLabel
    Friend WithEvents menuVassoio As ContextMenuStrip
    Friend WithEvents mnuApri As ToolStripMenuItem
    Friend WithEvents sepVassoio1 As ToolStripSeparator
    Friend WithEvents mnuIpPubblico As ToolStripMenuItem
    Friend WithEvents mnuAggiornaIp As ToolStripMenuItem
    Friend WithEvents sepVassoio2 As ToolStripSeparator
    Friend WithEvents mnuAvvioAutomatico As ToolStripMenuItem
    Friend WithEvents sepVassoio3 As ToolStripSeparator
    Friend WithEvents mnuEsci As ToolStripMenuItem
    Friend WithEvents mnuLicenza As ToolStripMenuItem
    Friend WithEvents lblLicenzaBarra As ToolStripStatusLabel
    Friend WithEvents tmrLicenza As Timer
    Friend WithEvents iconaVassoio As NotifyIcon
    Friend WithEvents tmrCampionamento As Timer
    Friend WithEvents tmrIp As Timer
    Friend WithEvents tmrConnessioni As Timer
    Friend WithEvents tmrCambioRete As Timer
    Friend WithEvents colHost As DataGridViewTextBoxColumn
    Friend WithEvents colRischio As DataGridViewTextBoxColumn
    Friend WithEvents mnuVirusTotal As ToolStripMenuItem
    Friend WithEvents chkSoloRischio As CheckBox
    Friend WithEvents tabSicurezza As TabPage
    Friend WithEvents dgvAvvisi As DataGridView
    Friend WithEvents colAvvOra As DataGridViewTextBoxColumn
    Friend WithEvents colAvvLivello As DataGridViewTextBoxColumn
    Friend WithEvents colAvvOrigine As DataGridViewTextBoxColumn
    Friend WithEvents colAvvProcesso As DataGridViewTextBoxColumn
    Friend WithEvents colAvvIndirizzo As DataGridViewTextBoxColumn
    Friend WithEvents colAvvHost As DataGridViewTextBoxColumn
    Friend WithEvents colAvvMotivo As DataGridViewTextBoxColumn
    Friend WithEvents lblNotaSicurezza As Label
    Friend WithEvents lblFonti As Label
    Friend WithEvents dgvFonti As DataGridView
    Friend WithEvents colFonNome As DataGridViewTextBoxColumn
    Friend WithEvents colFonDescrizione As DataGridViewTextBoxColumn
    Friend WithEvents colFonVoci As DataGridViewTextBoxColumn
    Friend WithEvents colFonAggiornata As DataGridViewTextBoxColumn
    Friend WithEvents colFonStato As DataGridViewTextBoxColumn
    Friend WithEvents flpSicurezza As FlowLayoutPanel
    Friend WithEvents lblStatoSicurezza As Label
    Friend WithEvents btnAggiornaListe As Button
    Friend WithEvents btnSvuotaAvvisi As Button
    Friend WithEvents tmrSicurezza As Timer
    Friend WithEvents tmrListe As Timer
End Class
