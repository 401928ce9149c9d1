<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Statisztikak
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Statisztikak))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.RB_LETSZAM_NAP = New System.Windows.Forms.RadioButton()
        Me.DT_LETSZAM_NAP = New System.Windows.Forms.DateTimePicker()
        Me.RB_LETSZAM_FELEV = New System.Windows.Forms.RadioButton()
        Me.CB_LETSZ_EV = New System.Windows.Forms.ComboBox()
        Me.CB_LETSZ_IDSZ = New System.Windows.Forms.ComboBox()
        Me.CB_TEAOR_EV = New System.Windows.Forms.ComboBox()
        Me.RB_LETSZAM_TEAOR = New System.Windows.Forms.RadioButton()
        Me.CB_FIZTERH_EV = New System.Windows.Forms.ComboBox()
        Me.RB_LETSZAM_FIZTERH = New System.Windows.Forms.RadioButton()
        Me.CB_EXP_EV = New System.Windows.Forms.ComboBox()
        Me.RB_EXPOZICIOK = New System.Windows.Forms.RadioButton()
        Me.CB_JARVKIEM_EV = New System.Windows.Forms.ComboBox()
        Me.RB_JARVKIEM = New System.Windows.Forms.RadioButton()
        Me.CB_FOGLMEGBET_EV = New System.Windows.Forms.ComboBox()
        Me.RB_FOGLMEGBET = New System.Windows.Forms.RadioButton()
        Me.CB_ELLATASOK_EV = New System.Windows.Forms.ComboBox()
        Me.RB_ELLATASOK = New System.Windows.Forms.RadioButton()
        Me.CB_GONDOZASOK_EV = New System.Windows.Forms.ComboBox()
        Me.RB_GONDOZASOK = New System.Windows.Forms.RadioButton()
        Me.CB_SZURESEK_EV = New System.Windows.Forms.ComboBox()
        Me.RB_SZURESEK = New System.Windows.Forms.RadioButton()
        Me.CB_OLTASOK_EV = New System.Windows.Forms.ComboBox()
        Me.RB_OLTASOK = New System.Windows.Forms.RadioButton()
        Me.CsakMegjelentek = New System.Windows.Forms.CheckBox()
        Me.RB_LETSZAM_EUCSOP = New System.Windows.Forms.RadioButton()
        Me.CB_EUCSOP_EV = New System.Windows.Forms.ComboBox()
        Me.CB_ALK_EV = New System.Windows.Forms.ComboBox()
        Me.RB_ALK = New System.Windows.Forms.RadioButton()
        Me.CB_MERET_EV = New System.Windows.Forms.ComboBox()
        Me.RB_LETSZAM_MERET = New System.Windows.Forms.RadioButton()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(398, 425)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(214, 29)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(138, 23)
        Me.OK_Button.TabIndex = 24
        Me.OK_Button.Text = "Statisztika mutatása"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(147, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(64, 23)
        Me.Cancel_Button.TabIndex = 25
        Me.Cancel_Button.Text = "Mégsem"
        '
        'RB_LETSZAM_NAP
        '
        Me.RB_LETSZAM_NAP.AutoSize = True
        Me.RB_LETSZAM_NAP.Location = New System.Drawing.Point(10, 10)
        Me.RB_LETSZAM_NAP.Name = "RB_LETSZAM_NAP"
        Me.RB_LETSZAM_NAP.Size = New System.Drawing.Size(208, 17)
        Me.RB_LETSZAM_NAP.TabIndex = 1
        Me.RB_LETSZAM_NAP.TabStop = True
        Me.RB_LETSZAM_NAP.Text = "Munkavállalói létszám egy adott napon"
        Me.RB_LETSZAM_NAP.UseVisualStyleBackColor = True
        '
        'DT_LETSZAM_NAP
        '
        Me.DT_LETSZAM_NAP.CustomFormat = "yyyy.MM.dd"
        Me.DT_LETSZAM_NAP.Enabled = False
        Me.DT_LETSZAM_NAP.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DT_LETSZAM_NAP.Location = New System.Drawing.Point(250, 10)
        Me.DT_LETSZAM_NAP.Name = "DT_LETSZAM_NAP"
        Me.DT_LETSZAM_NAP.Size = New System.Drawing.Size(84, 20)
        Me.DT_LETSZAM_NAP.TabIndex = 2
        '
        'RB_LETSZAM_FELEV
        '
        Me.RB_LETSZAM_FELEV.AutoSize = True
        Me.RB_LETSZAM_FELEV.Location = New System.Drawing.Point(10, 33)
        Me.RB_LETSZAM_FELEV.Name = "RB_LETSZAM_FELEV"
        Me.RB_LETSZAM_FELEV.Size = New System.Drawing.Size(190, 17)
        Me.RB_LETSZAM_FELEV.TabIndex = 3
        Me.RB_LETSZAM_FELEV.TabStop = True
        Me.RB_LETSZAM_FELEV.Text = "Munkavállalói létszám adott félévre"
        Me.RB_LETSZAM_FELEV.UseVisualStyleBackColor = True
        '
        'CB_LETSZ_EV
        '
        Me.CB_LETSZ_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_LETSZ_EV.Enabled = False
        Me.CB_LETSZ_EV.FormattingEnabled = True
        Me.CB_LETSZ_EV.Location = New System.Drawing.Point(250, 32)
        Me.CB_LETSZ_EV.Name = "CB_LETSZ_EV"
        Me.CB_LETSZ_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_LETSZ_EV.TabIndex = 4
        '
        'CB_LETSZ_IDSZ
        '
        Me.CB_LETSZ_IDSZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_LETSZ_IDSZ.Enabled = False
        Me.CB_LETSZ_IDSZ.FormattingEnabled = True
        Me.CB_LETSZ_IDSZ.Items.AddRange(New Object() {"1. félév", "2. félév"})
        Me.CB_LETSZ_IDSZ.Location = New System.Drawing.Point(315, 32)
        Me.CB_LETSZ_IDSZ.Name = "CB_LETSZ_IDSZ"
        Me.CB_LETSZ_IDSZ.Size = New System.Drawing.Size(59, 21)
        Me.CB_LETSZ_IDSZ.TabIndex = 5
        '
        'CB_TEAOR_EV
        '
        Me.CB_TEAOR_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_TEAOR_EV.Enabled = False
        Me.CB_TEAOR_EV.FormattingEnabled = True
        Me.CB_TEAOR_EV.Location = New System.Drawing.Point(425, 124)
        Me.CB_TEAOR_EV.Name = "CB_TEAOR_EV"
        Me.CB_TEAOR_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_TEAOR_EV.TabIndex = 11
        '
        'RB_LETSZAM_TEAOR
        '
        Me.RB_LETSZAM_TEAOR.AutoSize = True
        Me.RB_LETSZAM_TEAOR.Location = New System.Drawing.Point(10, 125)
        Me.RB_LETSZAM_TEAOR.Name = "RB_LETSZAM_TEAOR"
        Me.RB_LETSZAM_TEAOR.Size = New System.Drawing.Size(406, 17)
        Me.RB_LETSZAM_TEAOR.TabIndex = 10
        Me.RB_LETSZAM_TEAOR.TabStop = True
        Me.RB_LETSZAM_TEAOR.Text = "Munkavállalói létszám nemzetgazdasági ágak szerinti bontásban egy adott évre *"
        Me.RB_LETSZAM_TEAOR.UseVisualStyleBackColor = True
        '
        'CB_FIZTERH_EV
        '
        Me.CB_FIZTERH_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_FIZTERH_EV.Enabled = False
        Me.CB_FIZTERH_EV.FormattingEnabled = True
        Me.CB_FIZTERH_EV.Location = New System.Drawing.Point(425, 147)
        Me.CB_FIZTERH_EV.Name = "CB_FIZTERH_EV"
        Me.CB_FIZTERH_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_FIZTERH_EV.TabIndex = 13
        '
        'RB_LETSZAM_FIZTERH
        '
        Me.RB_LETSZAM_FIZTERH.AutoSize = True
        Me.RB_LETSZAM_FIZTERH.Location = New System.Drawing.Point(10, 148)
        Me.RB_LETSZAM_FIZTERH.Name = "RB_LETSZAM_FIZTERH"
        Me.RB_LETSZAM_FIZTERH.Size = New System.Drawing.Size(383, 17)
        Me.RB_LETSZAM_FIZTERH.TabIndex = 12
        Me.RB_LETSZAM_FIZTERH.TabStop = True
        Me.RB_LETSZAM_FIZTERH.Text = "Munkavállalói létszám fizikai megterhelés szerinti bontásban egy adott évre *"
        Me.RB_LETSZAM_FIZTERH.UseVisualStyleBackColor = True
        '
        'CB_EXP_EV
        '
        Me.CB_EXP_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_EXP_EV.Enabled = False
        Me.CB_EXP_EV.FormattingEnabled = True
        Me.CB_EXP_EV.Location = New System.Drawing.Point(520, 193)
        Me.CB_EXP_EV.Name = "CB_EXP_EV"
        Me.CB_EXP_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_EXP_EV.TabIndex = 15
        '
        'RB_EXPOZICIOK
        '
        Me.RB_EXPOZICIOK.AutoSize = True
        Me.RB_EXPOZICIOK.Location = New System.Drawing.Point(10, 194)
        Me.RB_EXPOZICIOK.Name = "RB_EXPOZICIOK"
        Me.RB_EXPOZICIOK.Size = New System.Drawing.Size(447, 17)
        Me.RB_EXPOZICIOK.TabIndex = 14
        Me.RB_EXPOZICIOK.TabStop = True
        Me.RB_EXPOZICIOK.Text = "Expozícióknak kitett munkavállalók száma expozíciók szerinti bontásban egy adott é" & _
    "vre *"
        Me.RB_EXPOZICIOK.UseVisualStyleBackColor = True
        '
        'CB_JARVKIEM_EV
        '
        Me.CB_JARVKIEM_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_JARVKIEM_EV.Enabled = False
        Me.CB_JARVKIEM_EV.FormattingEnabled = True
        Me.CB_JARVKIEM_EV.Location = New System.Drawing.Point(520, 216)
        Me.CB_JARVKIEM_EV.Name = "CB_JARVKIEM_EV"
        Me.CB_JARVKIEM_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_JARVKIEM_EV.TabIndex = 17
        '
        'RB_JARVKIEM
        '
        Me.RB_JARVKIEM.AutoSize = True
        Me.RB_JARVKIEM.Location = New System.Drawing.Point(10, 217)
        Me.RB_JARVKIEM.Name = "RB_JARVKIEM"
        Me.RB_JARVKIEM.Size = New System.Drawing.Size(404, 17)
        Me.RB_JARVKIEM.TabIndex = 16
        Me.RB_JARVKIEM.TabStop = True
        Me.RB_JARVKIEM.Text = "Járványügyi szempontból kiemelt munkakörben dolgozók száma egy adott évre *"
        Me.RB_JARVKIEM.UseVisualStyleBackColor = True
        '
        'CB_FOGLMEGBET_EV
        '
        Me.CB_FOGLMEGBET_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_FOGLMEGBET_EV.Enabled = False
        Me.CB_FOGLMEGBET_EV.FormattingEnabled = True
        Me.CB_FOGLMEGBET_EV.Location = New System.Drawing.Point(520, 239)
        Me.CB_FOGLMEGBET_EV.Name = "CB_FOGLMEGBET_EV"
        Me.CB_FOGLMEGBET_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_FOGLMEGBET_EV.TabIndex = 19
        '
        'RB_FOGLMEGBET
        '
        Me.RB_FOGLMEGBET.AutoSize = True
        Me.RB_FOGLMEGBET.Location = New System.Drawing.Point(10, 240)
        Me.RB_FOGLMEGBET.Name = "RB_FOGLMEGBET"
        Me.RB_FOGLMEGBET.Size = New System.Drawing.Size(493, 17)
        Me.RB_FOGLMEGBET.TabIndex = 18
        Me.RB_FOGLMEGBET.TabStop = True
        Me.RB_FOGLMEGBET.Text = "Felismert foglalkozási megbetegedések száma megbetegedések szerinti bontásban egy " & _
    "adott évre *"
        Me.RB_FOGLMEGBET.UseVisualStyleBackColor = True
        '
        'CB_ELLATASOK_EV
        '
        Me.CB_ELLATASOK_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_ELLATASOK_EV.Enabled = False
        Me.CB_ELLATASOK_EV.FormattingEnabled = True
        Me.CB_ELLATASOK_EV.Location = New System.Drawing.Point(340, 285)
        Me.CB_ELLATASOK_EV.Name = "CB_ELLATASOK_EV"
        Me.CB_ELLATASOK_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_ELLATASOK_EV.TabIndex = 21
        '
        'RB_ELLATASOK
        '
        Me.RB_ELLATASOK.AutoSize = True
        Me.RB_ELLATASOK.Location = New System.Drawing.Point(10, 286)
        Me.RB_ELLATASOK.Name = "RB_ELLATASOK"
        Me.RB_ELLATASOK.Size = New System.Drawing.Size(265, 17)
        Me.RB_ELLATASOK.TabIndex = 20
        Me.RB_ELLATASOK.TabStop = True
        Me.RB_ELLATASOK.Text = "Ellátások száma ellátás-típusonként egy adott évre"
        Me.RB_ELLATASOK.UseVisualStyleBackColor = True
        '
        'CB_GONDOZASOK_EV
        '
        Me.CB_GONDOZASOK_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_GONDOZASOK_EV.Enabled = False
        Me.CB_GONDOZASOK_EV.FormattingEnabled = True
        Me.CB_GONDOZASOK_EV.Location = New System.Drawing.Point(340, 331)
        Me.CB_GONDOZASOK_EV.Name = "CB_GONDOZASOK_EV"
        Me.CB_GONDOZASOK_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_GONDOZASOK_EV.TabIndex = 25
        '
        'RB_GONDOZASOK
        '
        Me.RB_GONDOZASOK.AutoSize = True
        Me.RB_GONDOZASOK.Location = New System.Drawing.Point(10, 332)
        Me.RB_GONDOZASOK.Name = "RB_GONDOZASOK"
        Me.RB_GONDOZASOK.Size = New System.Drawing.Size(312, 17)
        Me.RB_GONDOZASOK.TabIndex = 24
        Me.RB_GONDOZASOK.TabStop = True
        Me.RB_GONDOZASOK.Text = "Gondozottak száma gondozási csoportonként egy adott évre"
        Me.RB_GONDOZASOK.UseVisualStyleBackColor = True
        '
        'CB_SZURESEK_EV
        '
        Me.CB_SZURESEK_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_SZURESEK_EV.Enabled = False
        Me.CB_SZURESEK_EV.FormattingEnabled = True
        Me.CB_SZURESEK_EV.Location = New System.Drawing.Point(340, 354)
        Me.CB_SZURESEK_EV.Name = "CB_SZURESEK_EV"
        Me.CB_SZURESEK_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_SZURESEK_EV.TabIndex = 27
        '
        'RB_SZURESEK
        '
        Me.RB_SZURESEK.AutoSize = True
        Me.RB_SZURESEK.Location = New System.Drawing.Point(10, 355)
        Me.RB_SZURESEK.Name = "RB_SZURESEK"
        Me.RB_SZURESEK.Size = New System.Drawing.Size(277, 17)
        Me.RB_SZURESEK.TabIndex = 26
        Me.RB_SZURESEK.TabStop = True
        Me.RB_SZURESEK.Text = "Szűrések száma szűrés csoportonként egy adott évre"
        Me.RB_SZURESEK.UseVisualStyleBackColor = True
        '
        'CB_OLTASOK_EV
        '
        Me.CB_OLTASOK_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_OLTASOK_EV.Enabled = False
        Me.CB_OLTASOK_EV.FormattingEnabled = True
        Me.CB_OLTASOK_EV.Location = New System.Drawing.Point(340, 377)
        Me.CB_OLTASOK_EV.Name = "CB_OLTASOK_EV"
        Me.CB_OLTASOK_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_OLTASOK_EV.TabIndex = 29
        '
        'RB_OLTASOK
        '
        Me.RB_OLTASOK.AutoSize = True
        Me.RB_OLTASOK.Location = New System.Drawing.Point(10, 378)
        Me.RB_OLTASOK.Name = "RB_OLTASOK"
        Me.RB_OLTASOK.Size = New System.Drawing.Size(315, 17)
        Me.RB_OLTASOK.TabIndex = 28
        Me.RB_OLTASOK.TabStop = True
        Me.RB_OLTASOK.Text = "Oltások száma oltóanyagonként csoportosítva egy adott évre"
        Me.RB_OLTASOK.UseVisualStyleBackColor = True
        '
        'CsakMegjelentek
        '
        Me.CsakMegjelentek.AutoSize = True
        Me.CsakMegjelentek.Location = New System.Drawing.Point(10, 428)
        Me.CsakMegjelentek.Name = "CsakMegjelentek"
        Me.CsakMegjelentek.Size = New System.Drawing.Size(368, 17)
        Me.CsakMegjelentek.TabIndex = 30
        Me.CsakMegjelentek.Text = "* Csak az adott időszakban vizsgálaton megjelent dolgozók beszámítása"
        Me.CsakMegjelentek.UseVisualStyleBackColor = True
        '
        'RB_LETSZAM_EUCSOP
        '
        Me.RB_LETSZAM_EUCSOP.AutoSize = True
        Me.RB_LETSZAM_EUCSOP.Location = New System.Drawing.Point(10, 102)
        Me.RB_LETSZAM_EUCSOP.Name = "RB_LETSZAM_EUCSOP"
        Me.RB_LETSZAM_EUCSOP.Size = New System.Drawing.Size(394, 17)
        Me.RB_LETSZAM_EUCSOP.TabIndex = 8
        Me.RB_LETSZAM_EUCSOP.TabStop = True
        Me.RB_LETSZAM_EUCSOP.Text = "Munkavállalói létszám foglalkozásegészségügyi osztályonként egy adott évre *"
        Me.RB_LETSZAM_EUCSOP.UseVisualStyleBackColor = True
        '
        'CB_EUCSOP_EV
        '
        Me.CB_EUCSOP_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_EUCSOP_EV.Enabled = False
        Me.CB_EUCSOP_EV.FormattingEnabled = True
        Me.CB_EUCSOP_EV.Location = New System.Drawing.Point(425, 101)
        Me.CB_EUCSOP_EV.Name = "CB_EUCSOP_EV"
        Me.CB_EUCSOP_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_EUCSOP_EV.TabIndex = 9
        '
        'CB_ALK_EV
        '
        Me.CB_ALK_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_ALK_EV.Enabled = False
        Me.CB_ALK_EV.FormattingEnabled = True
        Me.CB_ALK_EV.Location = New System.Drawing.Point(340, 308)
        Me.CB_ALK_EV.Name = "CB_ALK_EV"
        Me.CB_ALK_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_ALK_EV.TabIndex = 23
        '
        'RB_ALK
        '
        Me.RB_ALK.AutoSize = True
        Me.RB_ALK.Location = New System.Drawing.Point(10, 309)
        Me.RB_ALK.Name = "RB_ALK"
        Me.RB_ALK.Size = New System.Drawing.Size(304, 17)
        Me.RB_ALK.TabIndex = 22
        Me.RB_ALK.TabStop = True
        Me.RB_ALK.Text = "Alkalmassági vizsgálatok száma, eredménye egy adott évre"
        Me.RB_ALK.UseVisualStyleBackColor = True
        '
        'CB_MERET_EV
        '
        Me.CB_MERET_EV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_MERET_EV.Enabled = False
        Me.CB_MERET_EV.FormattingEnabled = True
        Me.CB_MERET_EV.Location = New System.Drawing.Point(425, 78)
        Me.CB_MERET_EV.Name = "CB_MERET_EV"
        Me.CB_MERET_EV.Size = New System.Drawing.Size(59, 21)
        Me.CB_MERET_EV.TabIndex = 7
        '
        'RB_LETSZAM_MERET
        '
        Me.RB_LETSZAM_MERET.AutoSize = True
        Me.RB_LETSZAM_MERET.Location = New System.Drawing.Point(10, 79)
        Me.RB_LETSZAM_MERET.Name = "RB_LETSZAM_MERET"
        Me.RB_LETSZAM_MERET.Size = New System.Drawing.Size(317, 17)
        Me.RB_LETSZAM_MERET.TabIndex = 6
        Me.RB_LETSZAM_MERET.TabStop = True
        Me.RB_LETSZAM_MERET.Text = "Munkavállalói létszám foglalkoztató mérete szerint adott évre *"
        Me.RB_LETSZAM_MERET.UseVisualStyleBackColor = True
        '
        'Statisztikak
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(614, 456)
        Me.Controls.Add(Me.CB_MERET_EV)
        Me.Controls.Add(Me.RB_LETSZAM_MERET)
        Me.Controls.Add(Me.CB_ALK_EV)
        Me.Controls.Add(Me.RB_ALK)
        Me.Controls.Add(Me.CB_EUCSOP_EV)
        Me.Controls.Add(Me.RB_LETSZAM_EUCSOP)
        Me.Controls.Add(Me.CsakMegjelentek)
        Me.Controls.Add(Me.CB_OLTASOK_EV)
        Me.Controls.Add(Me.RB_OLTASOK)
        Me.Controls.Add(Me.CB_SZURESEK_EV)
        Me.Controls.Add(Me.RB_SZURESEK)
        Me.Controls.Add(Me.CB_GONDOZASOK_EV)
        Me.Controls.Add(Me.RB_GONDOZASOK)
        Me.Controls.Add(Me.CB_ELLATASOK_EV)
        Me.Controls.Add(Me.RB_ELLATASOK)
        Me.Controls.Add(Me.CB_FOGLMEGBET_EV)
        Me.Controls.Add(Me.RB_FOGLMEGBET)
        Me.Controls.Add(Me.CB_JARVKIEM_EV)
        Me.Controls.Add(Me.RB_JARVKIEM)
        Me.Controls.Add(Me.CB_EXP_EV)
        Me.Controls.Add(Me.RB_EXPOZICIOK)
        Me.Controls.Add(Me.CB_FIZTERH_EV)
        Me.Controls.Add(Me.RB_LETSZAM_FIZTERH)
        Me.Controls.Add(Me.CB_TEAOR_EV)
        Me.Controls.Add(Me.RB_LETSZAM_TEAOR)
        Me.Controls.Add(Me.CB_LETSZ_IDSZ)
        Me.Controls.Add(Me.CB_LETSZ_EV)
        Me.Controls.Add(Me.RB_LETSZAM_FELEV)
        Me.Controls.Add(Me.DT_LETSZAM_NAP)
        Me.Controls.Add(Me.RB_LETSZAM_NAP)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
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
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents RB_LETSZAM_NAP As System.Windows.Forms.RadioButton
    Friend WithEvents DT_LETSZAM_NAP As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_LETSZAM_FELEV As System.Windows.Forms.RadioButton
    Friend WithEvents CB_LETSZ_EV As System.Windows.Forms.ComboBox
    Friend WithEvents CB_LETSZ_IDSZ As System.Windows.Forms.ComboBox
    Friend WithEvents CB_TEAOR_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_LETSZAM_TEAOR As System.Windows.Forms.RadioButton
    Friend WithEvents CB_FIZTERH_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_LETSZAM_FIZTERH As System.Windows.Forms.RadioButton
    Friend WithEvents CB_EXP_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_EXPOZICIOK As System.Windows.Forms.RadioButton
    Friend WithEvents CB_JARVKIEM_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_JARVKIEM As System.Windows.Forms.RadioButton
    Friend WithEvents CB_FOGLMEGBET_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_FOGLMEGBET As System.Windows.Forms.RadioButton
    Friend WithEvents CB_ELLATASOK_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_ELLATASOK As System.Windows.Forms.RadioButton
    Friend WithEvents CB_GONDOZASOK_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_GONDOZASOK As System.Windows.Forms.RadioButton
    Friend WithEvents CB_SZURESEK_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_SZURESEK As System.Windows.Forms.RadioButton
    Friend WithEvents CB_OLTASOK_EV As System.Windows.Forms.ComboBox
    Friend WithEvents RB_OLTASOK As System.Windows.Forms.RadioButton
    Friend WithEvents CsakMegjelentek As CheckBox
    Friend WithEvents RB_LETSZAM_EUCSOP As RadioButton
    Friend WithEvents CB_EUCSOP_EV As ComboBox
    Friend WithEvents CB_ALK_EV As ComboBox
    Friend WithEvents RB_ALK As RadioButton
    Friend WithEvents CB_MERET_EV As ComboBox
    Friend WithEvents RB_LETSZAM_MERET As RadioButton
End Class
