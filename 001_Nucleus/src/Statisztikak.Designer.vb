Partial Class Statisztikak
    Inherits System.Windows.Forms.Form

    'Windows Form Designer által igényelt
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Statisztikak))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.RB_KARTYASZAM = New System.Windows.Forms.RadioButton
        Me.DT_KARTYAK = New System.Windows.Forms.DateTimePicker
        Me.FROM_RCPT = New System.Windows.Forms.DateTimePicker
        Me.RB_Receptek = New System.Windows.Forms.RadioButton
        Me.TO_RCPT = New System.Windows.Forms.DateTimePicker
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TO_ELL = New System.Windows.Forms.DateTimePicker
        Me.FROM_ELL = New System.Windows.Forms.DateTimePicker
        Me.RB_ELLATAS = New System.Windows.Forms.RadioButton
        Me.Label3 = New System.Windows.Forms.Label
        Me.TO_FORG = New System.Windows.Forms.DateTimePicker
        Me.FROM_FORG = New System.Windows.Forms.DateTimePicker
        Me.RB_FORG = New System.Windows.Forms.RadioButton
        Me.RB_BNO = New System.Windows.Forms.RadioButton
        Me.B_BNO = New System.Windows.Forms.Button
        Me.DT_KARTYAK2 = New System.Windows.Forms.DateTimePicker
        Me.RB_KARTYASZAM2 = New System.Windows.Forms.RadioButton
        Me.TO_NOV = New System.Windows.Forms.DateTimePicker
        Me.FROM_NOV = New System.Windows.Forms.DateTimePicker
        Me.RB_NOVFORG = New System.Windows.Forms.RadioButton
        Me.Label4 = New System.Windows.Forms.Label
        Me.RB_BETGY = New System.Windows.Forms.RadioButton
        Me.RB_BETFELN = New System.Windows.Forms.RadioButton
        Me.RB_InfluHeti = New System.Windows.Forms.RadioButton
        Me.INFL_EV = New System.Windows.Forms.MaskedTextBox
        Me.INFL_HET = New System.Windows.Forms.MaskedTextBox
        Me.RB_HMAP = New System.Windows.Forms.RadioButton
        Me.HMAP_EV = New System.Windows.Forms.MaskedTextBox
        Me.ELLSZER_EV = New System.Windows.Forms.MaskedTextBox
        Me.ELLSZER_HO = New System.Windows.Forms.MaskedTextBox
        Me.RB_ELLSZER = New System.Windows.Forms.RadioButton
        Me.RB_Daganat = New System.Windows.Forms.RadioButton
        Me.RB_GOND = New System.Windows.Forms.RadioButton
        Me.RB_InfluInf = New System.Windows.Forms.RadioButton
        Me.OSAPXML = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.TO_FORG2 = New System.Windows.Forms.DateTimePicker
        Me.FROM_FORG2 = New System.Windows.Forms.DateTimePicker
        Me.RB_FORG2 = New System.Windows.Forms.RadioButton
        Me.ANAPL_EV = New System.Windows.Forms.MaskedTextBox
        Me.ANAPL_HO = New System.Windows.Forms.MaskedTextBox
        Me.RB_ANAPLO = New System.Windows.Forms.RadioButton
        Me.OLIG_EV = New System.Windows.Forms.MaskedTextBox
        Me.OLIG_NEV = New System.Windows.Forms.MaskedTextBox
        Me.RB_OltasIgeny = New System.Windows.Forms.RadioButton
        Me.RB_SZURELO = New System.Windows.Forms.RadioButton
        Me.SZ_EV = New System.Windows.Forms.MaskedTextBox
        Me.SZ_HO = New System.Windows.Forms.MaskedTextBox
        Me.DT_KARTYAK3 = New System.Windows.Forms.DateTimePicker
        Me.RB_KARTYASZAM3 = New System.Windows.Forms.RadioButton
        Me.CB_OLIG = New System.Windows.Forms.CheckBox
        Me.RB_COVOLT = New System.Windows.Forms.RadioButton
        Me.Label6 = New System.Windows.Forms.Label
        Me.ELLSZER_HOIG = New System.Windows.Forms.MaskedTextBox
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 67.71301!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 32.28699!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(423, 499)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(285, 31)
        Me.TableLayoutPanel1.TabIndex = 39
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(4, 3)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(184, 25)
        Me.OK_Button.TabIndex = 50
        Me.OK_Button.Text = "Statisztika mutatása"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(196, 3)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(85, 25)
        Me.Cancel_Button.TabIndex = 51
        Me.Cancel_Button.Text = "Mégsem"
        '
        'RB_KARTYASZAM
        '
        Me.RB_KARTYASZAM.AutoSize = True
        Me.RB_KARTYASZAM.Location = New System.Drawing.Point(13, 12)
        Me.RB_KARTYASZAM.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_KARTYASZAM.Name = "RB_KARTYASZAM"
        Me.RB_KARTYASZAM.Size = New System.Drawing.Size(448, 18)
        Me.RB_KARTYASZAM.TabIndex = 2
        Me.RB_KARTYASZAM.TabStop = True
        Me.RB_KARTYASZAM.Text = "Bejelentkezettek száma egy adott napon, korcsoportos bontásban"
        Me.RB_KARTYASZAM.UseVisualStyleBackColor = True
        '
        'DT_KARTYAK
        '
        Me.DT_KARTYAK.CustomFormat = "yyyy.MM.dd"
        Me.DT_KARTYAK.Enabled = False
        Me.DT_KARTYAK.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DT_KARTYAK.Location = New System.Drawing.Point(584, 9)
        Me.DT_KARTYAK.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.DT_KARTYAK.Name = "DT_KARTYAK"
        Me.DT_KARTYAK.Size = New System.Drawing.Size(120, 22)
        Me.DT_KARTYAK.TabIndex = 3
        '
        'FROM_RCPT
        '
        Me.FROM_RCPT.CustomFormat = "yyyy.MM.dd"
        Me.FROM_RCPT.Enabled = False
        Me.FROM_RCPT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_RCPT.Location = New System.Drawing.Point(442, 32)
        Me.FROM_RCPT.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_RCPT.Name = "FROM_RCPT"
        Me.FROM_RCPT.Size = New System.Drawing.Size(120, 22)
        Me.FROM_RCPT.TabIndex = 5
        '
        'RB_Receptek
        '
        Me.RB_Receptek.AutoSize = True
        Me.RB_Receptek.Location = New System.Drawing.Point(13, 35)
        Me.RB_Receptek.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_Receptek.Name = "RB_Receptek"
        Me.RB_Receptek.Size = New System.Drawing.Size(285, 18)
        Me.RB_Receptek.TabIndex = 4
        Me.RB_Receptek.TabStop = True
        Me.RB_Receptek.Text = "Kiállított receptek száma időintervallumra"
        Me.RB_Receptek.UseVisualStyleBackColor = True
        '
        'TO_RCPT
        '
        Me.TO_RCPT.CustomFormat = "yyyy.MM.dd"
        Me.TO_RCPT.Enabled = False
        Me.TO_RCPT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_RCPT.Location = New System.Drawing.Point(584, 32)
        Me.TO_RCPT.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_RCPT.Name = "TO_RCPT"
        Me.TO_RCPT.Size = New System.Drawing.Size(120, 22)
        Me.TO_RCPT.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(566, 36)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(12, 14)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "-"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(566, 60)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(12, 14)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "-"
        '
        'TO_ELL
        '
        Me.TO_ELL.CustomFormat = "yyyy.MM.dd"
        Me.TO_ELL.Enabled = False
        Me.TO_ELL.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_ELL.Location = New System.Drawing.Point(584, 55)
        Me.TO_ELL.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_ELL.Name = "TO_ELL"
        Me.TO_ELL.Size = New System.Drawing.Size(120, 22)
        Me.TO_ELL.TabIndex = 10
        '
        'FROM_ELL
        '
        Me.FROM_ELL.CustomFormat = "yyyy.MM.dd"
        Me.FROM_ELL.Enabled = False
        Me.FROM_ELL.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_ELL.Location = New System.Drawing.Point(442, 55)
        Me.FROM_ELL.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_ELL.Name = "FROM_ELL"
        Me.FROM_ELL.Size = New System.Drawing.Size(120, 22)
        Me.FROM_ELL.TabIndex = 9
        '
        'RB_ELLATAS
        '
        Me.RB_ELLATAS.AutoSize = True
        Me.RB_ELLATAS.Location = New System.Drawing.Point(13, 58)
        Me.RB_ELLATAS.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_ELLATAS.Name = "RB_ELLATAS"
        Me.RB_ELLATAS.Size = New System.Drawing.Size(263, 18)
        Me.RB_ELLATAS.TabIndex = 8
        Me.RB_ELLATAS.TabStop = True
        Me.RB_ELLATAS.Text = "Ellátások száma, oka időintervallumra"
        Me.RB_ELLATAS.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(566, 80)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(12, 14)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "-"
        '
        'TO_FORG
        '
        Me.TO_FORG.CustomFormat = "yyyy.MM.dd"
        Me.TO_FORG.Enabled = False
        Me.TO_FORG.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_FORG.Location = New System.Drawing.Point(584, 78)
        Me.TO_FORG.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_FORG.Name = "TO_FORG"
        Me.TO_FORG.Size = New System.Drawing.Size(120, 22)
        Me.TO_FORG.TabIndex = 14
        '
        'FROM_FORG
        '
        Me.FROM_FORG.CustomFormat = "yyyy.MM.dd"
        Me.FROM_FORG.Enabled = False
        Me.FROM_FORG.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_FORG.Location = New System.Drawing.Point(442, 78)
        Me.FROM_FORG.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_FORG.Name = "FROM_FORG"
        Me.FROM_FORG.Size = New System.Drawing.Size(120, 22)
        Me.FROM_FORG.TabIndex = 13
        '
        'RB_FORG
        '
        Me.RB_FORG.AutoSize = True
        Me.RB_FORG.Location = New System.Drawing.Point(13, 81)
        Me.RB_FORG.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_FORG.Name = "RB_FORG"
        Me.RB_FORG.Size = New System.Drawing.Size(235, 18)
        Me.RB_FORG.TabIndex = 12
        Me.RB_FORG.TabStop = True
        Me.RB_FORG.Text = "Forgalmi adatok, időintervallumra"
        Me.RB_FORG.UseVisualStyleBackColor = True
        '
        'RB_BNO
        '
        Me.RB_BNO.AutoSize = True
        Me.RB_BNO.Location = New System.Drawing.Point(13, 104)
        Me.RB_BNO.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_BNO.Name = "RB_BNO"
        Me.RB_BNO.Size = New System.Drawing.Size(335, 18)
        Me.RB_BNO.TabIndex = 16
        Me.RB_BNO.TabStop = True
        Me.RB_BNO.Text = "Előforduló krónikus megbetegedések (saját lista)"
        Me.RB_BNO.UseVisualStyleBackColor = True
        '
        'B_BNO
        '
        Me.B_BNO.Enabled = False
        Me.B_BNO.Location = New System.Drawing.Point(442, 101)
        Me.B_BNO.Name = "B_BNO"
        Me.B_BNO.Size = New System.Drawing.Size(120, 23)
        Me.B_BNO.TabIndex = 17
        Me.B_BNO.Text = "Részletek"
        Me.B_BNO.UseVisualStyleBackColor = True
        '
        'DT_KARTYAK2
        '
        Me.DT_KARTYAK2.CustomFormat = "yyyy.MM.dd"
        Me.DT_KARTYAK2.Enabled = False
        Me.DT_KARTYAK2.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DT_KARTYAK2.Location = New System.Drawing.Point(584, 147)
        Me.DT_KARTYAK2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.DT_KARTYAK2.Name = "DT_KARTYAK2"
        Me.DT_KARTYAK2.Size = New System.Drawing.Size(120, 22)
        Me.DT_KARTYAK2.TabIndex = 20
        '
        'RB_KARTYASZAM2
        '
        Me.RB_KARTYASZAM2.AutoSize = True
        Me.RB_KARTYASZAM2.Location = New System.Drawing.Point(13, 150)
        Me.RB_KARTYASZAM2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_KARTYASZAM2.Name = "RB_KARTYASZAM2"
        Me.RB_KARTYASZAM2.Size = New System.Drawing.Size(522, 18)
        Me.RB_KARTYASZAM2.TabIndex = 19
        Me.RB_KARTYASZAM2.TabStop = True
        Me.RB_KARTYASZAM2.Text = "Bejelentkezettek száma egy adott napon, korcsoportos bontásban (2. bontás)"
        Me.RB_KARTYASZAM2.UseVisualStyleBackColor = True
        '
        'TO_NOV
        '
        Me.TO_NOV.CustomFormat = "yyyy.MM.dd"
        Me.TO_NOV.Enabled = False
        Me.TO_NOV.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_NOV.Location = New System.Drawing.Point(584, 170)
        Me.TO_NOV.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_NOV.Name = "TO_NOV"
        Me.TO_NOV.Size = New System.Drawing.Size(120, 22)
        Me.TO_NOV.TabIndex = 23
        '
        'FROM_NOV
        '
        Me.FROM_NOV.CustomFormat = "yyyy.MM.dd"
        Me.FROM_NOV.Enabled = False
        Me.FROM_NOV.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_NOV.Location = New System.Drawing.Point(442, 170)
        Me.FROM_NOV.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_NOV.Name = "FROM_NOV"
        Me.FROM_NOV.Size = New System.Drawing.Size(120, 22)
        Me.FROM_NOV.TabIndex = 22
        '
        'RB_NOVFORG
        '
        Me.RB_NOVFORG.AutoSize = True
        Me.RB_NOVFORG.Location = New System.Drawing.Point(13, 173)
        Me.RB_NOVFORG.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_NOVFORG.Name = "RB_NOVFORG"
        Me.RB_NOVFORG.Size = New System.Drawing.Size(362, 18)
        Me.RB_NOVFORG.TabIndex = 21
        Me.RB_NOVFORG.TabStop = True
        Me.RB_NOVFORG.Text = "Nővér tevékenység, forgalmi adatok, időintervallumra"
        Me.RB_NOVFORG.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(566, 172)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(12, 14)
        Me.Label4.TabIndex = 23
        Me.Label4.Text = "-"
        '
        'RB_BETGY
        '
        Me.RB_BETGY.AutoSize = True
        Me.RB_BETGY.Location = New System.Drawing.Point(13, 196)
        Me.RB_BETGY.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_BETGY.Name = "RB_BETGY"
        Me.RB_BETGY.Size = New System.Drawing.Size(424, 18)
        Me.RB_BETGY.TabIndex = 24
        Me.RB_BETGY.TabStop = True
        Me.RB_BETGY.Text = "Előforduló krónikus megbetegedések 18 év alatt, KSH által kért"
        Me.RB_BETGY.UseVisualStyleBackColor = True
        '
        'RB_BETFELN
        '
        Me.RB_BETFELN.AutoSize = True
        Me.RB_BETFELN.Location = New System.Drawing.Point(13, 218)
        Me.RB_BETFELN.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_BETFELN.Name = "RB_BETFELN"
        Me.RB_BETFELN.Size = New System.Drawing.Size(428, 18)
        Me.RB_BETFELN.TabIndex = 25
        Me.RB_BETFELN.TabStop = True
        Me.RB_BETFELN.Text = "Előforduló krónikus megbetegedések 18 év felett, KSH által kért"
        Me.RB_BETFELN.UseVisualStyleBackColor = True
        '
        'RB_InfluHeti
        '
        Me.RB_InfluHeti.AutoSize = True
        Me.RB_InfluHeti.Location = New System.Drawing.Point(13, 264)
        Me.RB_InfluHeti.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_InfluHeti.Name = "RB_InfluHeti"
        Me.RB_InfluHeti.Size = New System.Drawing.Size(163, 18)
        Me.RB_InfluHeti.TabIndex = 27
        Me.RB_InfluHeti.TabStop = True
        Me.RB_InfluHeti.Text = "Influenza hetijelentés"
        Me.RB_InfluHeti.UseVisualStyleBackColor = True
        '
        'INFL_EV
        '
        Me.INFL_EV.Enabled = False
        Me.INFL_EV.Location = New System.Drawing.Point(442, 261)
        Me.INFL_EV.Mask = "0000"
        Me.INFL_EV.Name = "INFL_EV"
        Me.INFL_EV.Size = New System.Drawing.Size(40, 22)
        Me.INFL_EV.TabIndex = 28
        '
        'INFL_HET
        '
        Me.INFL_HET.Enabled = False
        Me.INFL_HET.Location = New System.Drawing.Point(485, 261)
        Me.INFL_HET.Mask = "00"
        Me.INFL_HET.Name = "INFL_HET"
        Me.INFL_HET.Size = New System.Drawing.Size(25, 22)
        Me.INFL_HET.TabIndex = 29
        '
        'RB_HMAP
        '
        Me.RB_HMAP.AutoSize = True
        Me.RB_HMAP.Location = New System.Drawing.Point(13, 287)
        Me.RB_HMAP.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_HMAP.Name = "RB_HMAP"
        Me.RB_HMAP.Size = New System.Drawing.Size(266, 18)
        Me.RB_HMAP.TabIndex = 30
        Me.RB_HMAP.TabStop = True
        Me.RB_HMAP.Text = "Bejelentkezettek száma  (HMAP korfa)"
        Me.RB_HMAP.UseVisualStyleBackColor = True
        '
        'HMAP_EV
        '
        Me.HMAP_EV.Enabled = False
        Me.HMAP_EV.Location = New System.Drawing.Point(442, 284)
        Me.HMAP_EV.Mask = "0000"
        Me.HMAP_EV.Name = "HMAP_EV"
        Me.HMAP_EV.Size = New System.Drawing.Size(40, 22)
        Me.HMAP_EV.TabIndex = 31
        '
        'ELLSZER_EV
        '
        Me.ELLSZER_EV.Enabled = False
        Me.ELLSZER_EV.Location = New System.Drawing.Point(442, 307)
        Me.ELLSZER_EV.Mask = "0000"
        Me.ELLSZER_EV.Name = "ELLSZER_EV"
        Me.ELLSZER_EV.Size = New System.Drawing.Size(40, 22)
        Me.ELLSZER_EV.TabIndex = 33
        '
        'ELLSZER_HO
        '
        Me.ELLSZER_HO.Enabled = False
        Me.ELLSZER_HO.Location = New System.Drawing.Point(485, 307)
        Me.ELLSZER_HO.Mask = "00"
        Me.ELLSZER_HO.Name = "ELLSZER_HO"
        Me.ELLSZER_HO.Size = New System.Drawing.Size(25, 22)
        Me.ELLSZER_HO.TabIndex = 34
        '
        'RB_ELLSZER
        '
        Me.RB_ELLSZER.AutoSize = True
        Me.RB_ELLSZER.Location = New System.Drawing.Point(13, 311)
        Me.RB_ELLSZER.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_ELLSZER.Name = "RB_ELLSZER"
        Me.RB_ELLSZER.Size = New System.Drawing.Size(288, 18)
        Me.RB_ELLSZER.TabIndex = 32
        Me.RB_ELLSZER.TabStop = True
        Me.RB_ELLSZER.Text = "Ellenőrzött szer értesítők havi kimutatása"
        Me.RB_ELLSZER.UseVisualStyleBackColor = True
        '
        'RB_Daganat
        '
        Me.RB_Daganat.AutoSize = True
        Me.RB_Daganat.Location = New System.Drawing.Point(13, 241)
        Me.RB_Daganat.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_Daganat.Name = "RB_Daganat"
        Me.RB_Daganat.Size = New System.Drawing.Size(439, 18)
        Me.RB_Daganat.TabIndex = 26
        Me.RB_Daganat.TabStop = True
        Me.RB_Daganat.Text = "Előforduló daganatos megbetegedések (BNO alcsoportok szerint)"
        Me.RB_Daganat.UseVisualStyleBackColor = True
        '
        'RB_GOND
        '
        Me.RB_GOND.AutoSize = True
        Me.RB_GOND.Location = New System.Drawing.Point(13, 127)
        Me.RB_GOND.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_GOND.Name = "RB_GOND"
        Me.RB_GOND.Size = New System.Drawing.Size(151, 18)
        Me.RB_GOND.TabIndex = 18
        Me.RB_GOND.TabStop = True
        Me.RB_GOND.Text = "Gondozottak száma"
        Me.RB_GOND.UseVisualStyleBackColor = True
        '
        'RB_InfluInf
        '
        Me.RB_InfluInf.AutoSize = True
        Me.RB_InfluInf.Location = New System.Drawing.Point(13, 334)
        Me.RB_InfluInf.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_InfluInf.Name = "RB_InfluInf"
        Me.RB_InfluInf.Size = New System.Drawing.Size(609, 18)
        Me.RB_InfluInf.TabIndex = 36
        Me.RB_InfluInf.TabStop = True
        Me.RB_InfluInf.Text = "Betegség statisztika az influenza vonatkozásában fokozott kockázatnak kitett szemé" & _
            "lyekről "
        Me.RB_InfluInf.UseVisualStyleBackColor = True
        '
        'OSAPXML
        '
        Me.OSAPXML.Location = New System.Drawing.Point(587, 199)
        Me.OSAPXML.Name = "OSAPXML"
        Me.OSAPXML.Size = New System.Drawing.Size(115, 75)
        Me.OSAPXML.TabIndex = 36
        Me.OSAPXML.Text = "OSAP 1021 statisztika XML generálás 2023. évre"
        Me.OSAPXML.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(566, 380)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(12, 14)
        Me.Label5.TabIndex = 40
        Me.Label5.Text = "-"
        '
        'TO_FORG2
        '
        Me.TO_FORG2.CustomFormat = "yyyy.MM.dd"
        Me.TO_FORG2.Enabled = False
        Me.TO_FORG2.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_FORG2.Location = New System.Drawing.Point(584, 376)
        Me.TO_FORG2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_FORG2.Name = "TO_FORG2"
        Me.TO_FORG2.Size = New System.Drawing.Size(120, 22)
        Me.TO_FORG2.TabIndex = 41
        '
        'FROM_FORG2
        '
        Me.FROM_FORG2.CustomFormat = "yyyy.MM.dd"
        Me.FROM_FORG2.Enabled = False
        Me.FROM_FORG2.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_FORG2.Location = New System.Drawing.Point(442, 376)
        Me.FROM_FORG2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_FORG2.Name = "FROM_FORG2"
        Me.FROM_FORG2.Size = New System.Drawing.Size(120, 22)
        Me.FROM_FORG2.TabIndex = 40
        '
        'RB_FORG2
        '
        Me.RB_FORG2.AutoSize = True
        Me.RB_FORG2.Location = New System.Drawing.Point(13, 379)
        Me.RB_FORG2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_FORG2.Name = "RB_FORG2"
        Me.RB_FORG2.Size = New System.Drawing.Size(341, 18)
        Me.RB_FORG2.TabIndex = 39
        Me.RB_FORG2.TabStop = True
        Me.RB_FORG2.Text = "Forgalmi adatok időintervallumra, településenként"
        Me.RB_FORG2.UseVisualStyleBackColor = True
        '
        'ANAPL_EV
        '
        Me.ANAPL_EV.Enabled = False
        Me.ANAPL_EV.Location = New System.Drawing.Point(442, 399)
        Me.ANAPL_EV.Mask = "0000"
        Me.ANAPL_EV.Name = "ANAPL_EV"
        Me.ANAPL_EV.Size = New System.Drawing.Size(40, 22)
        Me.ANAPL_EV.TabIndex = 43
        '
        'ANAPL_HO
        '
        Me.ANAPL_HO.Enabled = False
        Me.ANAPL_HO.Location = New System.Drawing.Point(485, 399)
        Me.ANAPL_HO.Mask = "00"
        Me.ANAPL_HO.Name = "ANAPL_HO"
        Me.ANAPL_HO.Size = New System.Drawing.Size(25, 22)
        Me.ANAPL_HO.TabIndex = 44
        '
        'RB_ANAPLO
        '
        Me.RB_ANAPLO.AutoSize = True
        Me.RB_ANAPLO.Location = New System.Drawing.Point(13, 402)
        Me.RB_ANAPLO.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_ANAPLO.Name = "RB_ANAPLO"
        Me.RB_ANAPLO.Size = New System.Drawing.Size(204, 18)
        Me.RB_ANAPLO.TabIndex = 42
        Me.RB_ANAPLO.TabStop = True
        Me.RB_ANAPLO.Text = "Havi ápolási napló összesítő"
        Me.RB_ANAPLO.UseVisualStyleBackColor = True
        '
        'OLIG_EV
        '
        Me.OLIG_EV.Enabled = False
        Me.OLIG_EV.Location = New System.Drawing.Point(442, 422)
        Me.OLIG_EV.Mask = "0000"
        Me.OLIG_EV.Name = "OLIG_EV"
        Me.OLIG_EV.Size = New System.Drawing.Size(40, 22)
        Me.OLIG_EV.TabIndex = 46
        '
        'OLIG_NEV
        '
        Me.OLIG_NEV.Enabled = False
        Me.OLIG_NEV.Location = New System.Drawing.Point(485, 422)
        Me.OLIG_NEV.Mask = "0"
        Me.OLIG_NEV.Name = "OLIG_NEV"
        Me.OLIG_NEV.Size = New System.Drawing.Size(15, 22)
        Me.OLIG_NEV.TabIndex = 47
        '
        'RB_OltasIgeny
        '
        Me.RB_OltasIgeny.AutoSize = True
        Me.RB_OltasIgeny.Location = New System.Drawing.Point(13, 425)
        Me.RB_OltasIgeny.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_OltasIgeny.Name = "RB_OltasIgeny"
        Me.RB_OltasIgeny.Size = New System.Drawing.Size(351, 18)
        Me.RB_OltasIgeny.TabIndex = 45
        Me.RB_OltasIgeny.TabStop = True
        Me.RB_OltasIgeny.Text = "Negyedéves oltási igény (kötelező gyermekoltások)"
        Me.RB_OltasIgeny.UseVisualStyleBackColor = True
        '
        'RB_SZURELO
        '
        Me.RB_SZURELO.AutoSize = True
        Me.RB_SZURELO.Location = New System.Drawing.Point(13, 448)
        Me.RB_SZURELO.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_SZURELO.Name = "RB_SZURELO"
        Me.RB_SZURELO.Size = New System.Drawing.Size(282, 18)
        Me.RB_SZURELO.TabIndex = 49
        Me.RB_SZURELO.TabStop = True
        Me.RB_SZURELO.Text = "Esedékes gyermekori státuszvizsgálatok"
        Me.RB_SZURELO.UseVisualStyleBackColor = True
        '
        'SZ_EV
        '
        Me.SZ_EV.Enabled = False
        Me.SZ_EV.Location = New System.Drawing.Point(442, 445)
        Me.SZ_EV.Mask = "0000"
        Me.SZ_EV.Name = "SZ_EV"
        Me.SZ_EV.Size = New System.Drawing.Size(40, 22)
        Me.SZ_EV.TabIndex = 50
        '
        'SZ_HO
        '
        Me.SZ_HO.Enabled = False
        Me.SZ_HO.Location = New System.Drawing.Point(485, 445)
        Me.SZ_HO.Mask = "00"
        Me.SZ_HO.Name = "SZ_HO"
        Me.SZ_HO.Size = New System.Drawing.Size(25, 22)
        Me.SZ_HO.TabIndex = 51
        '
        'DT_KARTYAK3
        '
        Me.DT_KARTYAK3.CustomFormat = "yyyy.MM.dd"
        Me.DT_KARTYAK3.Enabled = False
        Me.DT_KARTYAK3.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DT_KARTYAK3.Location = New System.Drawing.Point(584, 353)
        Me.DT_KARTYAK3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.DT_KARTYAK3.Name = "DT_KARTYAK3"
        Me.DT_KARTYAK3.Size = New System.Drawing.Size(120, 22)
        Me.DT_KARTYAK3.TabIndex = 38
        '
        'RB_KARTYASZAM3
        '
        Me.RB_KARTYASZAM3.AutoSize = True
        Me.RB_KARTYASZAM3.Location = New System.Drawing.Point(13, 356)
        Me.RB_KARTYASZAM3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_KARTYASZAM3.Name = "RB_KARTYASZAM3"
        Me.RB_KARTYASZAM3.Size = New System.Drawing.Size(373, 18)
        Me.RB_KARTYASZAM3.TabIndex = 37
        Me.RB_KARTYASZAM3.TabStop = True
        Me.RB_KARTYASZAM3.Text = "Bejelentkezettek száma, adott napon, településenként"
        Me.RB_KARTYASZAM3.UseVisualStyleBackColor = True
        '
        'CB_OLIG
        '
        Me.CB_OLIG.AutoSize = True
        Me.CB_OLIG.Location = New System.Drawing.Point(527, 426)
        Me.CB_OLIG.Name = "CB_OLIG"
        Me.CB_OLIG.Size = New System.Drawing.Size(104, 18)
        Me.CB_OLIG.TabIndex = 48
        Me.CB_OLIG.Text = "Havi bontott"
        Me.CB_OLIG.UseVisualStyleBackColor = True
        '
        'RB_COVOLT
        '
        Me.RB_COVOLT.AutoSize = True
        Me.RB_COVOLT.Location = New System.Drawing.Point(13, 471)
        Me.RB_COVOLT.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_COVOLT.Name = "RB_COVOLT"
        Me.RB_COVOLT.Size = New System.Drawing.Size(313, 18)
        Me.RB_COVOLT.TabIndex = 52
        Me.RB_COVOLT.TabStop = True
        Me.RB_COVOLT.Text = "CoVid átoltottsági statisztika településenként"
        Me.RB_COVOLT.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(510, 310)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(12, 14)
        Me.Label6.TabIndex = 52
        Me.Label6.Text = "-"
        '
        'ELLSZER_HOIG
        '
        Me.ELLSZER_HOIG.Enabled = False
        Me.ELLSZER_HOIG.Location = New System.Drawing.Point(523, 307)
        Me.ELLSZER_HOIG.Mask = "00"
        Me.ELLSZER_HOIG.Name = "ELLSZER_HOIG"
        Me.ELLSZER_HOIG.Size = New System.Drawing.Size(25, 22)
        Me.ELLSZER_HOIG.TabIndex = 35
        '
        'Statisztikak
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(714, 536)
        Me.Controls.Add(Me.ELLSZER_HOIG)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.RB_COVOLT)
        Me.Controls.Add(Me.CB_OLIG)
        Me.Controls.Add(Me.DT_KARTYAK3)
        Me.Controls.Add(Me.RB_KARTYASZAM3)
        Me.Controls.Add(Me.SZ_EV)
        Me.Controls.Add(Me.SZ_HO)
        Me.Controls.Add(Me.RB_SZURELO)
        Me.Controls.Add(Me.OLIG_EV)
        Me.Controls.Add(Me.OLIG_NEV)
        Me.Controls.Add(Me.RB_OltasIgeny)
        Me.Controls.Add(Me.ANAPL_EV)
        Me.Controls.Add(Me.ANAPL_HO)
        Me.Controls.Add(Me.RB_ANAPLO)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TO_FORG2)
        Me.Controls.Add(Me.FROM_FORG2)
        Me.Controls.Add(Me.RB_FORG2)
        Me.Controls.Add(Me.OSAPXML)
        Me.Controls.Add(Me.RB_InfluInf)
        Me.Controls.Add(Me.RB_GOND)
        Me.Controls.Add(Me.RB_Daganat)
        Me.Controls.Add(Me.ELLSZER_EV)
        Me.Controls.Add(Me.ELLSZER_HO)
        Me.Controls.Add(Me.RB_ELLSZER)
        Me.Controls.Add(Me.HMAP_EV)
        Me.Controls.Add(Me.RB_HMAP)
        Me.Controls.Add(Me.INFL_EV)
        Me.Controls.Add(Me.INFL_HET)
        Me.Controls.Add(Me.RB_InfluHeti)
        Me.Controls.Add(Me.RB_BETFELN)
        Me.Controls.Add(Me.RB_BETGY)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TO_NOV)
        Me.Controls.Add(Me.FROM_NOV)
        Me.Controls.Add(Me.RB_NOVFORG)
        Me.Controls.Add(Me.DT_KARTYAK2)
        Me.Controls.Add(Me.RB_KARTYASZAM2)
        Me.Controls.Add(Me.B_BNO)
        Me.Controls.Add(Me.RB_BNO)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TO_FORG)
        Me.Controls.Add(Me.FROM_FORG)
        Me.Controls.Add(Me.RB_FORG)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TO_ELL)
        Me.Controls.Add(Me.FROM_ELL)
        Me.Controls.Add(Me.RB_ELLATAS)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TO_RCPT)
        Me.Controls.Add(Me.FROM_RCPT)
        Me.Controls.Add(Me.RB_Receptek)
        Me.Controls.Add(Me.DT_KARTYAK)
        Me.Controls.Add(Me.RB_KARTYASZAM)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Statisztikak"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Statisztikák"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
