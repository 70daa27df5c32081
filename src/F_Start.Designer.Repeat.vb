Partial Class F_Start
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_Start))
        Me.listView1 = New System.Windows.Forms.ListView
        Me.lbStatus = New System.Windows.Forms.Label
        Me.btnSchliessen = New System.Windows.Forms.Button
        Me.btnAusdruck = New System.Windows.Forms.Button
        Me.ofdVorlagen = New System.Windows.Forms.OpenFileDialog
        Me.lstLos = New System.Windows.Forms.ListBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.optPolter = New System.Windows.Forms.RadioButton
        Me.optLos = New System.Windows.Forms.RadioButton
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.cbEmail = New System.Windows.Forms.CheckBox
        Me.lblEinstellungen = New System.Windows.Forms.Label
        Me.cbVerdichtet = New System.Windows.Forms.CheckBox
        Me.cbEinzeln = New System.Windows.Forms.CheckBox
        Me.cbLosweise = New System.Windows.Forms.CheckBox
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.RadPolterLosStammnummer = New System.Windows.Forms.RadioButton
        Me.RadLosPolterStammnummer = New System.Windows.Forms.RadioButton
        Me.RadStammNummer = New System.Windows.Forms.RadioButton
        Me.RadSortiment = New System.Windows.Forms.RadioButton
        Me.RadEing = New System.Windows.Forms.RadioButton
        Me.RadListeLosWaldort = New System.Windows.Forms.RadioButton
        Me.RadWoListeLosStm = New System.Windows.Forms.RadioButton
        Me.RadWoEing = New System.Windows.Forms.RadioButton
        Me.lblSortiertNach = New System.Windows.Forms.Label
        Me.gpDatum = New System.Windows.Forms.GroupBox
        Me.cmbListenart = New System.Windows.Forms.ComboBox
        Me.lblListenartWaehlen = New System.Windows.Forms.Label
        Me.dtBis = New System.Windows.Forms.DateTimePicker
        Me.dtVon = New System.Windows.Forms.DateTimePicker
        Me.lblBis = New System.Windows.Forms.Label
        Me.lblVon = New System.Windows.Forms.Label
        Me.btnParamInfo = New System.Windows.Forms.Button
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.gpDatum.SuspendLayout()
        Me.SuspendLayout()
        '
        'listView1
        '
        Me.listView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.listView1.FullRowSelect = True
        Me.listView1.GridLines = True
        Me.listView1.HideSelection = False
        Me.listView1.Location = New System.Drawing.Point(6, 54)
        Me.listView1.MultiSelect = False
        Me.listView1.Name = "listView1"
        Me.listView1.Size = New System.Drawing.Size(530, 317)
        Me.listView1.TabIndex = 5
        Me.listView1.UseCompatibleStateImageBehavior = False
        Me.listView1.View = System.Windows.Forms.View.Details
        '
        'lbStatus
        '
        Me.lbStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbStatus.Location = New System.Drawing.Point(8, 572)
        Me.lbStatus.Name = "lbStatus"
        Me.lbStatus.Size = New System.Drawing.Size(290, 13)
        Me.lbStatus.TabIndex = 5
        Me.lbStatus.Text = "Info..."
        '
        'btnSchliessen
        '
        Me.btnSchliessen.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSchliessen.Location = New System.Drawing.Point(425, 562)
        Me.btnSchliessen.Name = "btnSchliessen"
        Me.btnSchliessen.Size = New System.Drawing.Size(111, 23)
        Me.btnSchliessen.TabIndex = 7
        Me.btnSchliessen.Text = "Schließen"
        Me.btnSchliessen.UseVisualStyleBackColor = True
        '
        'btnAusdruck
        '
        Me.btnAusdruck.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAusdruck.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAusdruck.Location = New System.Drawing.Point(308, 562)
        Me.btnAusdruck.Name = "btnAusdruck"
        Me.btnAusdruck.Size = New System.Drawing.Size(111, 23)
        Me.btnAusdruck.TabIndex = 6
        Me.btnAusdruck.Text = "Ausdruck"
        Me.btnAusdruck.UseVisualStyleBackColor = True
        '
        'ofdVorlagen
        '
        Me.ofdVorlagen.FileName = "Vorlagen"
        '
        'lstLos
        '
        Me.lstLos.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstLos.FormattingEnabled = True
        Me.lstLos.Location = New System.Drawing.Point(425, 422)
        Me.lstLos.Name = "lstLos"
        Me.lstLos.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstLos.Size = New System.Drawing.Size(111, 134)
        Me.lstLos.TabIndex = 24
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.optPolter)
        Me.Panel1.Controls.Add(Me.optLos)
        Me.Panel1.Location = New System.Drawing.Point(425, 398)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(111, 22)
        Me.Panel1.TabIndex = 25
        '
        'optPolter
        '
        Me.optPolter.AutoSize = True
        Me.optPolter.Location = New System.Drawing.Point(56, 3)
        Me.optPolter.Name = "optPolter"
        Me.optPolter.Size = New System.Drawing.Size(52, 17)
        Me.optPolter.TabIndex = 1
        Me.optPolter.Text = "Polter"
        Me.optPolter.UseVisualStyleBackColor = True
        '
        'optLos
        '
        Me.optLos.AutoSize = True
        Me.optLos.Checked = True
        Me.optLos.Location = New System.Drawing.Point(3, 3)
        Me.optLos.Name = "optLos"
        Me.optLos.Size = New System.Drawing.Size(42, 17)
        Me.optLos.TabIndex = 0
        Me.optLos.TabStop = True
        Me.optLos.Text = "Los"
        Me.optLos.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.AccessibleDescription = ""
        Me.Panel2.AccessibleName = ""
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.cbEmail)
        Me.Panel2.Controls.Add(Me.lblEinstellungen)
        Me.Panel2.Controls.Add(Me.cbVerdichtet)
        Me.Panel2.Controls.Add(Me.cbEinzeln)
        Me.Panel2.Controls.Add(Me.cbLosweise)
        Me.Panel2.Location = New System.Drawing.Point(6, 467)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(412, 89)
        Me.Panel2.TabIndex = 26
        '
        'cbEmail
        '
        Me.cbEmail.AutoSize = True
        Me.cbEmail.Location = New System.Drawing.Point(181, 21)
        Me.cbEmail.Name = "cbEmail"
        Me.cbEmail.Size = New System.Drawing.Size(93, 17)
        Me.cbEmail.TabIndex = 4
        Me.cbEmail.Text = "Email Versand"
        Me.cbEmail.UseVisualStyleBackColor = True
        '
        'lblEinstellungen
        '
        Me.lblEinstellungen.AutoSize = True
        Me.lblEinstellungen.Location = New System.Drawing.Point(3, 0)
        Me.lblEinstellungen.Name = "lblEinstellungen"
        Me.lblEinstellungen.Size = New System.Drawing.Size(70, 13)
        Me.lblEinstellungen.TabIndex = 3
        Me.lblEinstellungen.Text = "Einstellungen"
        '
        'cbVerdichtet
        '
        Me.cbVerdichtet.AutoSize = True
        Me.cbVerdichtet.Location = New System.Drawing.Point(6, 67)
        Me.cbVerdichtet.Name = "cbVerdichtet"
        Me.cbVerdichtet.Size = New System.Drawing.Size(74, 17)
        Me.cbVerdichtet.TabIndex = 2
        Me.cbVerdichtet.Text = "Verdichtet"
        Me.cbVerdichtet.UseVisualStyleBackColor = True
        '
        'cbEinzeln
        '
        Me.cbEinzeln.AutoSize = True
        Me.cbEinzeln.Location = New System.Drawing.Point(6, 44)
        Me.cbEinzeln.Name = "cbEinzeln"
        Me.cbEinzeln.Size = New System.Drawing.Size(60, 17)
        Me.cbEinzeln.TabIndex = 1
        Me.cbEinzeln.Text = "Einzeln"
        Me.cbEinzeln.UseVisualStyleBackColor = True
        '
        'cbLosweise
        '
        Me.cbLosweise.AutoSize = True
        Me.cbLosweise.Location = New System.Drawing.Point(6, 21)
        Me.cbLosweise.Name = "cbLosweise"
        Me.cbLosweise.Size = New System.Drawing.Size(70, 17)
        Me.cbLosweise.TabIndex = 0
        Me.cbLosweise.Text = "Losweise"
        Me.cbLosweise.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.AccessibleDescription = ""
        Me.Panel3.AccessibleName = ""
        Me.Panel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.RadPolterLosStammnummer)
        Me.Panel3.Controls.Add(Me.RadLosPolterStammnummer)
        Me.Panel3.Controls.Add(Me.RadStammNummer)
        Me.Panel3.Controls.Add(Me.RadSortiment)
        Me.Panel3.Controls.Add(Me.RadEing)
        Me.Panel3.Controls.Add(Me.RadListeLosWaldort)
        Me.Panel3.Controls.Add(Me.RadWoListeLosStm)
        Me.Panel3.Controls.Add(Me.RadWoEing)
        Me.Panel3.Controls.Add(Me.lblSortiertNach)
        Me.Panel3.Location = New System.Drawing.Point(6, 373)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(412, 92)
        Me.Panel3.TabIndex = 27
        '
        'RadPolterLosStammnummer
        '
        Me.RadPolterLosStammnummer.AutoSize = True
        Me.RadPolterLosStammnummer.Location = New System.Drawing.Point(222, 68)
        Me.RadPolterLosStammnummer.Name = "RadPolterLosStammnummer"
        Me.RadPolterLosStammnummer.Size = New System.Drawing.Size(150, 17)
        Me.RadPolterLosStammnummer.TabIndex = 11
        Me.RadPolterLosStammnummer.TabStop = True
        Me.RadPolterLosStammnummer.Text = "Polter, Los, Stammnummer"
        Me.RadPolterLosStammnummer.UseVisualStyleBackColor = True
        '
        'RadLosPolterStammnummer
        '
        Me.RadLosPolterStammnummer.AutoSize = True
        Me.RadLosPolterStammnummer.Location = New System.Drawing.Point(222, 50)
        Me.RadLosPolterStammnummer.Name = "RadLosPolterStammnummer"
        Me.RadLosPolterStammnummer.Size = New System.Drawing.Size(150, 17)
        Me.RadLosPolterStammnummer.TabIndex = 10
        Me.RadLosPolterStammnummer.TabStop = True
        Me.RadLosPolterStammnummer.Text = "Los, Polter, Stammnummer"
        Me.RadLosPolterStammnummer.UseVisualStyleBackColor = True
        '
        'RadStammNummer
        '
        Me.RadStammNummer.AutoSize = True
        Me.RadStammNummer.Location = New System.Drawing.Point(222, 32)
        Me.RadStammNummer.Name = "RadStammNummer"
        Me.RadStammNummer.Size = New System.Drawing.Size(94, 17)
        Me.RadStammNummer.TabIndex = 9
        Me.RadStammNummer.TabStop = True
        Me.RadStammNummer.Text = "Stammnummer"
        Me.RadStammNummer.UseVisualStyleBackColor = True
        '
        'RadSortiment
        '
        Me.RadSortiment.AutoSize = True
        Me.RadSortiment.Location = New System.Drawing.Point(222, 15)
        Me.RadSortiment.Name = "RadSortiment"
        Me.RadSortiment.Size = New System.Drawing.Size(185, 17)
        Me.RadSortiment.TabIndex = 8
        Me.RadSortiment.TabStop = True
        Me.RadSortiment.Text = "Sortiment, Los und Stammnummer"
        Me.RadSortiment.UseVisualStyleBackColor = True
        '
        'RadEing
        '
        Me.RadEing.AutoSize = True
        Me.RadEing.Location = New System.Drawing.Point(6, 68)
        Me.RadEing.Name = "RadEing"
        Me.RadEing.Size = New System.Drawing.Size(87, 17)
        Me.RadEing.TabIndex = 7
        Me.RadEing.TabStop = True
        Me.RadEing.Text = "Eingabefolge"
        Me.RadEing.UseVisualStyleBackColor = True
        '
        'RadListeLosWaldort
        '
        Me.RadListeLosWaldort.AutoSize = True
        Me.RadListeLosWaldort.Location = New System.Drawing.Point(6, 50)
        Me.RadListeLosWaldort.Name = "RadListeLosWaldort"
        Me.RadListeLosWaldort.Size = New System.Drawing.Size(178, 17)
        Me.RadListeLosWaldort.TabIndex = 6
        Me.RadListeLosWaldort.TabStop = True
        Me.RadListeLosWaldort.Text = "Los, Waldort und Stammnummer"
        Me.RadListeLosWaldort.UseVisualStyleBackColor = True
        '
        'RadWoListeLosStm
        '
        Me.RadWoListeLosStm.AutoSize = True
        Me.RadWoListeLosStm.Location = New System.Drawing.Point(6, 33)
        Me.RadWoListeLosStm.Name = "RadWoListeLosStm"
        Me.RadWoListeLosStm.Size = New System.Drawing.Size(178, 17)
        Me.RadWoListeLosStm.TabIndex = 5
        Me.RadWoListeLosStm.TabStop = True
        Me.RadWoListeLosStm.Text = "Waldort, Los und Stammnummer"
        Me.RadWoListeLosStm.UseVisualStyleBackColor = True
        '
        'RadWoEing
        '
        Me.RadWoEing.AutoSize = True
        Me.RadWoEing.Location = New System.Drawing.Point(6, 15)
        Me.RadWoEing.Name = "RadWoEing"
        Me.RadWoEing.Size = New System.Drawing.Size(148, 17)
        Me.RadWoEing.TabIndex = 4
        Me.RadWoEing.TabStop = True
        Me.RadWoEing.Text = "Waldort und Eingabefolge"
        Me.RadWoEing.UseVisualStyleBackColor = True
        '
        'lblSortiertNach
        '
        Me.lblSortiertNach.AutoSize = True
        Me.lblSortiertNach.Location = New System.Drawing.Point(3, 0)
        Me.lblSortiertNach.Name = "lblSortiertNach"
        Me.lblSortiertNach.Size = New System.Drawing.Size(67, 13)
        Me.lblSortiertNach.TabIndex = 3
        Me.lblSortiertNach.Text = "Sortiert nach"
        '
        'gpDatum
        '
        Me.gpDatum.Controls.Add(Me.cmbListenart)
        Me.gpDatum.Controls.Add(Me.lblListenartWaehlen)
        Me.gpDatum.Controls.Add(Me.dtBis)
        Me.gpDatum.Controls.Add(Me.dtVon)
        Me.gpDatum.Controls.Add(Me.lblBis)
        Me.gpDatum.Controls.Add(Me.lblVon)
        Me.gpDatum.Location = New System.Drawing.Point(6, 3)
        Me.gpDatum.Name = "gpDatum"
        Me.gpDatum.Size = New System.Drawing.Size(527, 45)
        Me.gpDatum.TabIndex = 28
        Me.gpDatum.TabStop = False
        '
        'cmbListenart
        '
        Me.cmbListenart.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbListenart.FormattingEnabled = True
        Me.cmbListenart.Location = New System.Drawing.Point(393, 13)
        Me.cmbListenart.Name = "cmbListenart"
        Me.cmbListenart.Size = New System.Drawing.Size(128, 21)
        Me.cmbListenart.TabIndex = 32
        '
        'lblListenartWaehlen
        '
        Me.lblListenartWaehlen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblListenartWaehlen.AutoSize = True
        Me.lblListenartWaehlen.Location = New System.Drawing.Point(291, 16)
        Me.lblListenartWaehlen.Name = "lblListenartWaehlen"
        Me.lblListenartWaehlen.Size = New System.Drawing.Size(96, 13)
        Me.lblListenartWaehlen.TabIndex = 31
        Me.lblListenartWaehlen.Text = "Listenart wählen ..."
        '
        'dtBis
        '
        Me.dtBis.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtBis.Location = New System.Drawing.Point(145, 12)
        Me.dtBis.Name = "dtBis"
        Me.dtBis.Size = New System.Drawing.Size(80, 20)
        Me.dtBis.TabIndex = 30
        '
        'dtVon
        '
        Me.dtVon.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtVon.Location = New System.Drawing.Point(37, 12)
        Me.dtVon.Name = "dtVon"
        Me.dtVon.Size = New System.Drawing.Size(80, 20)
        Me.dtVon.TabIndex = 29
        '
        'lblBis
        '
        Me.lblBis.AutoSize = True
        Me.lblBis.Location = New System.Drawing.Point(118, 16)
        Me.lblBis.Name = "lblBis"
        Me.lblBis.Size = New System.Drawing.Size(24, 13)
        Me.lblBis.TabIndex = 1
        Me.lblBis.Text = "Bis:"
        '
        'lblVon
        '
        Me.lblVon.AutoSize = True
        Me.lblVon.Location = New System.Drawing.Point(2, 15)
        Me.lblVon.Name = "lblVon"
        Me.lblVon.Size = New System.Drawing.Size(29, 13)
        Me.lblVon.TabIndex = 0
        Me.lblVon.Text = "Von:"
        '
        'btnParamInfo
        '
        Me.btnParamInfo.Location = New System.Drawing.Point(517, 374)
        Me.btnParamInfo.Name = "btnParamInfo"
        Me.btnParamInfo.Size = New System.Drawing.Size(15, 22)
        Me.btnParamInfo.TabIndex = 29
        Me.btnParamInfo.Text = "?"
        Me.btnParamInfo.UseVisualStyleBackColor = True
        '
        'F_Start
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(539, 590)
        Me.Controls.Add(Me.btnParamInfo)
        Me.Controls.Add(Me.gpDatum)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lstLos)
        Me.Controls.Add(Me.btnAusdruck)
        Me.Controls.Add(Me.btnSchliessen)
        Me.Controls.Add(Me.lbStatus)
        Me.Controls.Add(Me.listView1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "F_Start"
        Me.Text = "Holzlistenausdruck NG"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.gpDatum.ResumeLayout(False)
        Me.gpDatum.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
