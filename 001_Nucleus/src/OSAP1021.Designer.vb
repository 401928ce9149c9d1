Partial Class OSAP1021
    Inherits System.Windows.Forms.Form

    'Megjegyzés: Az eljárás szükséges a Windows Form-tervezőhöz
    'Módosítás a Windows Form-tervezőből.  
    'Ne módosítsa a kódszerkesztőben.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.StatTabs = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.MF265 = New System.Windows.Forms.MaskedTextBox()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.M003 = New System.Windows.Forms.Label()
        Me.MV42 = New System.Windows.Forms.Label()
        Me.MF174 = New System.Windows.Forms.Label()
        Me.UGYHVEGE = New System.Windows.Forms.ComboBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.MF173 = New System.Windows.Forms.Label()
        Me.UGYHNAP = New System.Windows.Forms.ComboBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.MF287 = New System.Windows.Forms.Label()
        Me.SZERZMOD = New System.Windows.Forms.ComboBox()
        Me.LSZMOD = New System.Windows.Forms.Label()
        Me.MF084 = New System.Windows.Forms.Label()
        Me.TEK = New System.Windows.Forms.ComboBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.MF288 = New System.Windows.Forms.Label()
        Me.MVISZONY = New System.Windows.Forms.ComboBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.MF026 = New System.Windows.Forms.Label()
        Me.KORZET = New System.Windows.Forms.ComboBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.MF289 = New System.Windows.Forms.Label()
        Me.HELYETT = New System.Windows.Forms.ComboBox()
        Me.LHELYETT = New System.Windows.Forms.Label()
        Me.PRNAP = New System.Windows.Forms.MaskedTextBox()
        Me.PRHO = New System.Windows.Forms.MaskedTextBox()
        Me.PREV = New System.Windows.Forms.MaskedTextBox()
        Me.LHONELKULI = New System.Windows.Forms.Label()
        Me.MF028 = New System.Windows.Forms.Label()
        Me.PRAXTIP = New System.Windows.Forms.ComboBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.MF291 = New System.Windows.Forms.TextBox()
        Me.MF285 = New System.Windows.Forms.TextBox()
        Me.MF284 = New System.Windows.Forms.TextBox()
        Me.MF283 = New System.Windows.Forms.TextBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.MF101 = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.MF082 = New System.Windows.Forms.Label()
        Me.NEME = New System.Windows.Forms.ComboBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.MF282 = New System.Windows.Forms.TextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.VGEA002 = New System.Windows.Forms.MaskedTextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.MEGJEGYZES = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.KEMAIL = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.KFAX = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.KTELEFON = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.KNEV = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.JEMAIL = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.JFAX = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.JTELEFON = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.JBEOSZTAS = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.JHNEV = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.HATARIDO = New System.Windows.Forms.MaskedTextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.MF080 = New System.Windows.Forms.MaskedTextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.SZCIM = New System.Windows.Forms.TextBox()
        Me.IRSZ = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.NEV_G = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.MEGYE = New System.Windows.Forms.Label()
        Me.M005 = New System.Windows.Forms.MaskedTextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.M0581 = New System.Windows.Forms.MaskedTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.M003_G = New System.Windows.Forms.MaskedTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MF283_1 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.FECA238 = New System.Windows.Forms.MaskedTextBox()
        Me.Label53 = New System.Windows.Forms.Label()
        Me.FECA235 = New System.Windows.Forms.Label()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.Label52 = New System.Windows.Forms.Label()
        Me.FECA225 = New System.Windows.Forms.MaskedTextBox()
        Me.FECA224 = New System.Windows.Forms.MaskedTextBox()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.Label48 = New System.Windows.Forms.Label()
        Me.FECA223 = New System.Windows.Forms.MaskedTextBox()
        Me.FECA222 = New System.Windows.Forms.MaskedTextBox()
        Me.BREFRESH = New System.Windows.Forms.Button()
        Me.PTEKTELEP = New System.Windows.Forms.Panel()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.LIRSZAM = New System.Windows.Forms.Label()
        Me.RLIST = New System.Windows.Forms.ComboBox()
        Me.LTELEP = New System.Windows.Forms.Label()
        Me.BDELRENDELO = New System.Windows.Forms.Button()
        Me.RENDELO = New System.Windows.Forms.CheckedListBox()
        Me.BADDRENDELO = New System.Windows.Forms.Button()
        Me.RIRSZAM = New System.Windows.Forms.MaskedTextBox()
        Me.FECA236 = New System.Windows.Forms.MaskedTextBox()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.FECA237 = New System.Windows.Forms.MaskedTextBox()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.FECA219 = New System.Windows.Forms.MaskedTextBox()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.FECA234 = New System.Windows.Forms.MaskedTextBox()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.FECA233 = New System.Windows.Forms.MaskedTextBox()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.FECA232 = New System.Windows.Forms.MaskedTextBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.FECA231 = New System.Windows.Forms.MaskedTextBox()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.FECA230 = New System.Windows.Forms.MaskedTextBox()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.BEJLAKOS = New telroZo.Common.nedForms.nedListView()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.FECA408N_OSSZ = New System.Windows.Forms.Label()
        Me.FECA407N_OSSZ = New System.Windows.Forms.Label()
        Me.FECA406N_OSSZ = New System.Windows.Forms.Label()
        Me.FECA405N_OSSZ = New System.Windows.Forms.Label()
        Me.FECA404N_OSSZ = New System.Windows.Forms.Label()
        Me.FECA403N_OSSZ = New System.Windows.Forms.Label()
        Me.FECA402N_OSSZ = New System.Windows.Forms.Label()
        Me.FECA401N_OSSZ = New System.Windows.Forms.Label()
        Me.FECA408F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA407F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA406F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA405F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA404F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA403F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA402F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA401F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA305L_OSSZ = New System.Windows.Forms.Label()
        Me.FECA304L_OSSZ = New System.Windows.Forms.Label()
        Me.FECA303L_OSSZ = New System.Windows.Forms.Label()
        Me.FECA302L_OSSZ = New System.Windows.Forms.Label()
        Me.FECA301L_OSSZ = New System.Windows.Forms.Label()
        Me.FECA305F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA304F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA303F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA302F_OSSZ = New System.Windows.Forms.Label()
        Me.FECA301F_OSSZ = New System.Windows.Forms.Label()
        Me.BREFRESH2 = New System.Windows.Forms.Button()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.BETNOK = New telroZo.Common.nedForms.nedListView()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.BETFFIAK = New telroZo.Common.nedForms.nedListView()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.BETLANYOK = New telroZo.Common.nedForms.nedListView()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.BETFIUK = New telroZo.Common.nedForms.nedListView()
        Me.BGenXML = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MF290 = New System.Windows.Forms.Label()
        Me.MF290_1 = New System.Windows.Forms.Label()
        Me.FECA006 = New System.Windows.Forms.Label()
        Me.KSHLink = New System.Windows.Forms.LinkLabel()
        Me.StatTabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.PTEKTELEP.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatTabs
        '
        Me.StatTabs.Controls.Add(Me.TabPage1)
        Me.StatTabs.Controls.Add(Me.TabPage2)
        Me.StatTabs.Controls.Add(Me.TabPage3)
        Me.StatTabs.Location = New System.Drawing.Point(1, 2)
        Me.StatTabs.Name = "StatTabs"
        Me.StatTabs.SelectedIndex = 0
        Me.StatTabs.Size = New System.Drawing.Size(670, 609)
        Me.StatTabs.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.MF265)
        Me.TabPage1.Controls.Add(Me.Label43)
        Me.TabPage1.Controls.Add(Me.M003)
        Me.TabPage1.Controls.Add(Me.MV42)
        Me.TabPage1.Controls.Add(Me.MF174)
        Me.TabPage1.Controls.Add(Me.UGYHVEGE)
        Me.TabPage1.Controls.Add(Me.Label33)
        Me.TabPage1.Controls.Add(Me.MF173)
        Me.TabPage1.Controls.Add(Me.UGYHNAP)
        Me.TabPage1.Controls.Add(Me.Label31)
        Me.TabPage1.Controls.Add(Me.MF287)
        Me.TabPage1.Controls.Add(Me.SZERZMOD)
        Me.TabPage1.Controls.Add(Me.LSZMOD)
        Me.TabPage1.Controls.Add(Me.MF084)
        Me.TabPage1.Controls.Add(Me.TEK)
        Me.TabPage1.Controls.Add(Me.Label26)
        Me.TabPage1.Controls.Add(Me.MF288)
        Me.TabPage1.Controls.Add(Me.MVISZONY)
        Me.TabPage1.Controls.Add(Me.Label30)
        Me.TabPage1.Controls.Add(Me.MF026)
        Me.TabPage1.Controls.Add(Me.KORZET)
        Me.TabPage1.Controls.Add(Me.Label28)
        Me.TabPage1.Controls.Add(Me.MF289)
        Me.TabPage1.Controls.Add(Me.HELYETT)
        Me.TabPage1.Controls.Add(Me.LHELYETT)
        Me.TabPage1.Controls.Add(Me.PRNAP)
        Me.TabPage1.Controls.Add(Me.PRHO)
        Me.TabPage1.Controls.Add(Me.PREV)
        Me.TabPage1.Controls.Add(Me.LHONELKULI)
        Me.TabPage1.Controls.Add(Me.MF028)
        Me.TabPage1.Controls.Add(Me.PRAXTIP)
        Me.TabPage1.Controls.Add(Me.Label27)
        Me.TabPage1.Controls.Add(Me.MF291)
        Me.TabPage1.Controls.Add(Me.MF285)
        Me.TabPage1.Controls.Add(Me.MF284)
        Me.TabPage1.Controls.Add(Me.MF283)
        Me.TabPage1.Controls.Add(Me.Label25)
        Me.TabPage1.Controls.Add(Me.MF101)
        Me.TabPage1.Controls.Add(Me.Label24)
        Me.TabPage1.Controls.Add(Me.MF082)
        Me.TabPage1.Controls.Add(Me.NEME)
        Me.TabPage1.Controls.Add(Me.Label23)
        Me.TabPage1.Controls.Add(Me.MF282)
        Me.TabPage1.Controls.Add(Me.Label22)
        Me.TabPage1.Controls.Add(Me.Label21)
        Me.TabPage1.Controls.Add(Me.VGEA002)
        Me.TabPage1.Controls.Add(Me.Label20)
        Me.TabPage1.Controls.Add(Me.MEGJEGYZES)
        Me.TabPage1.Controls.Add(Me.Label17)
        Me.TabPage1.Controls.Add(Me.KEMAIL)
        Me.TabPage1.Controls.Add(Me.Label14)
        Me.TabPage1.Controls.Add(Me.KFAX)
        Me.TabPage1.Controls.Add(Me.Label15)
        Me.TabPage1.Controls.Add(Me.KTELEFON)
        Me.TabPage1.Controls.Add(Me.Label16)
        Me.TabPage1.Controls.Add(Me.KNEV)
        Me.TabPage1.Controls.Add(Me.Label18)
        Me.TabPage1.Controls.Add(Me.Label19)
        Me.TabPage1.Controls.Add(Me.JEMAIL)
        Me.TabPage1.Controls.Add(Me.Label13)
        Me.TabPage1.Controls.Add(Me.JFAX)
        Me.TabPage1.Controls.Add(Me.Label12)
        Me.TabPage1.Controls.Add(Me.JTELEFON)
        Me.TabPage1.Controls.Add(Me.Label11)
        Me.TabPage1.Controls.Add(Me.JBEOSZTAS)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.JHNEV)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.HATARIDO)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.MF080)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.SZCIM)
        Me.TabPage1.Controls.Add(Me.IRSZ)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.NEV_G)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.MEGYE)
        Me.TabPage1.Controls.Add(Me.M005)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.M0581)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.M003_G)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.MF283_1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 24)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(662, 581)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Előlap / praxis adatok"
        '
        'MF265
        '
        Me.MF265.Location = New System.Drawing.Point(350, 77)
        Me.MF265.Name = "MF265"
        Me.MF265.ReadOnly = True
        Me.MF265.Size = New System.Drawing.Size(75, 21)
        Me.MF265.TabIndex = 89
        '
        'Label43
        '
        Me.Label43.AutoSize = True
        Me.Label43.Location = New System.Drawing.Point(280, 80)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(68, 15)
        Me.Label43.TabIndex = 88
        Me.Label43.Text = "OEP kódja:"
        '
        'M003
        '
        Me.M003.AutoSize = True
        Me.M003.Location = New System.Drawing.Point(616, 8)
        Me.M003.Name = "M003"
        Me.M003.Size = New System.Drawing.Size(39, 15)
        Me.M003.TabIndex = 87
        Me.M003.Text = "M003"
        Me.M003.Visible = False
        '
        'MV42
        '
        Me.MV42.AutoSize = True
        Me.MV42.Location = New System.Drawing.Point(426, 80)
        Me.MV42.Name = "MV42"
        Me.MV42.Size = New System.Drawing.Size(39, 15)
        Me.MV42.TabIndex = 86
        Me.MV42.Text = "MV42"
        Me.MV42.Visible = False
        '
        'MF174
        '
        Me.MF174.AutoSize = True
        Me.MF174.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF174.Location = New System.Drawing.Point(635, 537)
        Me.MF174.Name = "MF174"
        Me.MF174.Size = New System.Drawing.Size(16, 15)
        Me.MF174.TabIndex = 85
        Me.MF174.Text = "..."
        '
        'UGYHVEGE
        '
        Me.UGYHVEGE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.UGYHVEGE.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.UGYHVEGE.FormattingEnabled = True
        Me.UGYHVEGE.Items.AddRange(New Object() {"változó telephelyű összevont háziorvosi ügyelet", "azonos telephelyű összevont háziorvosi ügyelet", "központi ügyelet"})
        Me.UGYHVEGE.Location = New System.Drawing.Point(220, 532)
        Me.UGYHVEGE.Name = "UGYHVEGE"
        Me.UGYHVEGE.Size = New System.Drawing.Size(285, 23)
        Me.UGYHVEGE.TabIndex = 29
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(5, 536)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(191, 15)
        Me.Label33.TabIndex = 83
        Me.Label33.Text = "Hétvégi ügyelet szervezési módja:"
        '
        'MF173
        '
        Me.MF173.AutoSize = True
        Me.MF173.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF173.Location = New System.Drawing.Point(635, 510)
        Me.MF173.Name = "MF173"
        Me.MF173.Size = New System.Drawing.Size(16, 15)
        Me.MF173.TabIndex = 82
        Me.MF173.Text = "..."
        '
        'UGYHNAP
        '
        Me.UGYHNAP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.UGYHNAP.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.UGYHNAP.FormattingEnabled = True
        Me.UGYHNAP.Items.AddRange(New Object() {"változó telephelyű összevont háziorvosi ügyelet", "azonos telephelyű összevont háziorvosi ügyelet", "központi ügyelet"})
        Me.UGYHNAP.Location = New System.Drawing.Point(220, 505)
        Me.UGYHNAP.Name = "UGYHNAP"
        Me.UGYHNAP.Size = New System.Drawing.Size(285, 23)
        Me.UGYHNAP.TabIndex = 28
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(5, 509)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(212, 15)
        Me.Label31.TabIndex = 80
        Me.Label31.Text = "Hétköznapi ügyelet szervezési módja:"
        '
        'MF287
        '
        Me.MF287.AutoSize = True
        Me.MF287.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF287.Location = New System.Drawing.Point(635, 483)
        Me.MF287.Name = "MF287"
        Me.MF287.Size = New System.Drawing.Size(16, 15)
        Me.MF287.TabIndex = 79
        Me.MF287.Text = "..."
        Me.MF287.Visible = False
        '
        'SZERZMOD
        '
        Me.SZERZMOD.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SZERZMOD.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SZERZMOD.FormattingEnabled = True
        Me.SZERZMOD.Items.AddRange(New Object() {"önkormányzattal, önkormányzati társulással kötött szerződés", "önkormányzati feladatokat ellátó egészségügyi intézménnyel kötött szerződés", "egyéb központi költségvetési intézménynél kötött szerződés"})
        Me.SZERZMOD.Location = New System.Drawing.Point(155, 478)
        Me.SZERZMOD.Name = "SZERZMOD"
        Me.SZERZMOD.Size = New System.Drawing.Size(460, 23)
        Me.SZERZMOD.TabIndex = 27
        Me.SZERZMOD.Visible = False
        '
        'LSZMOD
        '
        Me.LSZMOD.AutoSize = True
        Me.LSZMOD.Location = New System.Drawing.Point(5, 482)
        Me.LSZMOD.Name = "LSZMOD"
        Me.LSZMOD.Size = New System.Drawing.Size(147, 15)
        Me.LSZMOD.TabIndex = 77
        Me.LSZMOD.Text = "Ellátási szerződés módja:"
        Me.LSZMOD.Visible = False
        '
        'MF084
        '
        Me.MF084.AutoSize = True
        Me.MF084.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF084.Location = New System.Drawing.Point(635, 454)
        Me.MF084.Name = "MF084"
        Me.MF084.Size = New System.Drawing.Size(16, 15)
        Me.MF084.TabIndex = 76
        Me.MF084.Text = "..."
        '
        'TEK
        '
        Me.TEK.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TEK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.TEK.FormattingEnabled = True
        Me.TEK.Items.AddRange(New Object() {"Van", "Nincs"})
        Me.TEK.Location = New System.Drawing.Point(175, 450)
        Me.TEK.Name = "TEK"
        Me.TEK.Size = New System.Drawing.Size(60, 23)
        Me.TEK.TabIndex = 26
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(5, 454)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(168, 15)
        Me.Label26.TabIndex = 74
        Me.Label26.Text = "Területi ellátási kötelezettség:"
        '
        'MF288
        '
        Me.MF288.AutoSize = True
        Me.MF288.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF288.Location = New System.Drawing.Point(635, 428)
        Me.MF288.Name = "MF288"
        Me.MF288.Size = New System.Drawing.Size(16, 15)
        Me.MF288.TabIndex = 73
        Me.MF288.Text = "..."
        '
        'MVISZONY
        '
        Me.MVISZONY.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.MVISZONY.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MVISZONY.FormattingEnabled = True
        Me.MVISZONY.Items.AddRange(New Object() {"szabadfoglalkozás keretében", "egyéni egészségügyi vállalkozóként", "társas vállalkozás tagjaként", "közalkalmazotti jogviszonyban", "munkaviszonyban", "közszolgálati jogviszonyban, kormányzati szolgálati jogviszonyban", "szolgálati jogviszonyban", "egyéni cég tagjaként"})
        Me.MVISZONY.Location = New System.Drawing.Point(230, 423)
        Me.MVISZONY.Name = "MVISZONY"
        Me.MVISZONY.Size = New System.Drawing.Size(385, 23)
        Me.MVISZONY.TabIndex = 25
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(5, 427)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(225, 15)
        Me.Label30.TabIndex = 71
        Me.Label30.Text = "Az orvosi a feladatok ellátásának módja:"
        '
        'MF026
        '
        Me.MF026.AutoSize = True
        Me.MF026.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF026.Location = New System.Drawing.Point(635, 401)
        Me.MF026.Name = "MF026"
        Me.MF026.Size = New System.Drawing.Size(16, 15)
        Me.MF026.TabIndex = 70
        Me.MF026.Text = "..."
        '
        'KORZET
        '
        Me.KORZET.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.KORZET.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.KORZET.FormattingEnabled = True
        Me.KORZET.Items.AddRange(New Object() {"Felnőttek részére szervezett praxis", "Felnőttek és gyermekek részére szervezett praxis", "Gyermekek részére szervezett praxis", "Hajléktalanok ellátására szervezett szolgálat"})
        Me.KORZET.Location = New System.Drawing.Point(109, 396)
        Me.KORZET.Name = "KORZET"
        Me.KORZET.Size = New System.Drawing.Size(302, 23)
        Me.KORZET.TabIndex = 24
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(5, 400)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(98, 15)
        Me.Label28.TabIndex = 68
        Me.Label28.Text = "Praxisszervezés:"
        '
        'MF289
        '
        Me.MF289.AutoSize = True
        Me.MF289.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF289.Location = New System.Drawing.Point(635, 374)
        Me.MF289.Name = "MF289"
        Me.MF289.Size = New System.Drawing.Size(16, 15)
        Me.MF289.TabIndex = 67
        Me.MF289.Text = "..."
        Me.MF289.Visible = False
        '
        'HELYETT
        '
        Me.HELYETT.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.HELYETT.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.HELYETT.FormattingEnabled = True
        Me.HELYETT.Items.AddRange(New Object() {"teljes munkaidőben végzi", "részmunkaidőben végzi"})
        Me.HELYETT.Location = New System.Drawing.Point(435, 371)
        Me.HELYETT.Name = "HELYETT"
        Me.HELYETT.Size = New System.Drawing.Size(180, 23)
        Me.HELYETT.TabIndex = 23
        Me.HELYETT.Visible = False
        '
        'LHELYETT
        '
        Me.LHELYETT.AutoSize = True
        Me.LHELYETT.Location = New System.Drawing.Point(345, 375)
        Me.LHELYETT.Name = "LHELYETT"
        Me.LHELYETT.Size = New System.Drawing.Size(87, 15)
        Me.LHELYETT.TabIndex = 65
        Me.LHELYETT.Text = "a helyettesítést"
        Me.LHELYETT.Visible = False
        '
        'PRNAP
        '
        Me.PRNAP.Location = New System.Drawing.Point(317, 372)
        Me.PRNAP.Mask = "00"
        Me.PRNAP.Name = "PRNAP"
        Me.PRNAP.Size = New System.Drawing.Size(20, 21)
        Me.PRNAP.TabIndex = 22
        Me.PRNAP.Visible = False
        '
        'PRHO
        '
        Me.PRHO.Location = New System.Drawing.Point(296, 372)
        Me.PRHO.Mask = "00"
        Me.PRHO.Name = "PRHO"
        Me.PRHO.Size = New System.Drawing.Size(20, 21)
        Me.PRHO.TabIndex = 21
        Me.PRHO.Visible = False
        '
        'PREV
        '
        Me.PREV.Location = New System.Drawing.Point(260, 372)
        Me.PREV.Mask = "0000"
        Me.PREV.Name = "PREV"
        Me.PREV.Size = New System.Drawing.Size(35, 21)
        Me.PREV.TabIndex = 20
        Me.PREV.Visible = False
        '
        'LHONELKULI
        '
        Me.LHONELKULI.AutoSize = True
        Me.LHONELKULI.Location = New System.Drawing.Point(5, 375)
        Me.LHONELKULI.Name = "LHONELKULI"
        Me.LHONELKULI.Size = New System.Drawing.Size(253, 15)
        Me.LHONELKULI.TabIndex = 61
        Me.LHONELKULI.Text = "A praxisnak (év-hó-nap) óta nincs háziorvosa:"
        Me.LHONELKULI.Visible = False
        '
        'MF028
        '
        Me.MF028.AutoSize = True
        Me.MF028.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF028.Location = New System.Drawing.Point(635, 349)
        Me.MF028.Name = "MF028"
        Me.MF028.Size = New System.Drawing.Size(16, 15)
        Me.MF028.TabIndex = 60
        Me.MF028.Text = "..."
        '
        'PRAXTIP
        '
        Me.PRAXTIP.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PRAXTIP.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PRAXTIP.FormattingEnabled = True
        Me.PRAXTIP.Items.AddRange(New Object() {"Saját praxis v. praxis jog birtokosa alkalmazásában álló orvos által ellátott", "Helyettesítésben ellátott praxis", "Orvos nélküli, szerződéses orvosok által ellátott praxis"})
        Me.PRAXTIP.Location = New System.Drawing.Point(101, 344)
        Me.PRAXTIP.Name = "PRAXTIP"
        Me.PRAXTIP.Size = New System.Drawing.Size(431, 23)
        Me.PRAXTIP.TabIndex = 19
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(5, 348)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(80, 15)
        Me.Label27.TabIndex = 58
        Me.Label27.Text = "Praxis típusa:"
        '
        'MF291
        '
        Me.MF291.Location = New System.Drawing.Point(610, 320)
        Me.MF291.Name = "MF291"
        Me.MF291.Size = New System.Drawing.Size(47, 21)
        Me.MF291.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.MF291, "Házszám")
        '
        'MF285
        '
        Me.MF285.Location = New System.Drawing.Point(328, 320)
        Me.MF285.Name = "MF285"
        Me.MF285.Size = New System.Drawing.Size(281, 21)
        Me.MF285.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.MF285, "Közterület")
        '
        'MF284
        '
        Me.MF284.Location = New System.Drawing.Point(137, 320)
        Me.MF284.Name = "MF284"
        Me.MF284.Size = New System.Drawing.Size(190, 21)
        Me.MF284.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.MF284, "Település")
        '
        'MF283
        '
        Me.MF283.Location = New System.Drawing.Point(100, 320)
        Me.MF283.Name = "MF283"
        Me.MF283.Size = New System.Drawing.Size(36, 21)
        Me.MF283.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.MF283, "Irányítószám")
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(5, 323)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(92, 15)
        Me.Label25.TabIndex = 51
        Me.Label25.Text = "A rendelő címe:"
        '
        'MF101
        '
        Me.MF101.Location = New System.Drawing.Point(610, 295)
        Me.MF101.Name = "MF101"
        Me.MF101.ReadOnly = True
        Me.MF101.Size = New System.Drawing.Size(47, 21)
        Me.MF101.TabIndex = 50
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(526, 298)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(83, 15)
        Me.Label24.TabIndex = 49
        Me.Label24.Text = "pecsétszáma:"
        '
        'MF082
        '
        Me.MF082.AutoSize = True
        Me.MF082.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF082.Location = New System.Drawing.Point(497, 299)
        Me.MF082.Name = "MF082"
        Me.MF082.Size = New System.Drawing.Size(16, 15)
        Me.MF082.TabIndex = 48
        Me.MF082.Text = "..."
        '
        'NEME
        '
        Me.NEME.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.NEME.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.NEME.FormattingEnabled = True
        Me.NEME.Items.AddRange(New Object() {"Férfi", "Nő"})
        Me.NEME.Location = New System.Drawing.Point(435, 294)
        Me.NEME.Name = "NEME"
        Me.NEME.Size = New System.Drawing.Size(55, 23)
        Me.NEME.TabIndex = 14
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(393, 298)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(42, 15)
        Me.Label23.TabIndex = 46
        Me.Label23.Text = "neme:"
        '
        'MF282
        '
        Me.MF282.Location = New System.Drawing.Point(160, 295)
        Me.MF282.Name = "MF282"
        Me.MF282.ReadOnly = True
        Me.MF282.Size = New System.Drawing.Size(227, 21)
        Me.MF282.TabIndex = 45
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(5, 298)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(154, 15)
        Me.Label22.TabIndex = 44
        Me.Label22.Text = "Adatszolgáltató orvos neve:"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(168, 273)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(31, 15)
        Me.Label21.TabIndex = 43
        Me.Label21.Text = "perc"
        '
        'VGEA002
        '
        Me.VGEA002.Location = New System.Drawing.Point(130, 270)
        Me.VGEA002.Mask = "000"
        Me.VGEA002.Name = "VGEA002"
        Me.VGEA002.Size = New System.Drawing.Size(35, 21)
        Me.VGEA002.TabIndex = 13
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(5, 273)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(124, 15)
        Me.Label20.TabIndex = 41
        Me.Label20.Text = "Kitöltésre fordított idő:"
        '
        'MEGJEGYZES
        '
        Me.MEGJEGYZES.Location = New System.Drawing.Point(83, 245)
        Me.MEGJEGYZES.Name = "MEGJEGYZES"
        Me.MEGJEGYZES.ReadOnly = True
        Me.MEGJEGYZES.Size = New System.Drawing.Size(574, 21)
        Me.MEGJEGYZES.TabIndex = 40
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(5, 248)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(76, 15)
        Me.Label17.TabIndex = 39
        Me.Label17.Text = "Megjegyzés:"
        '
        'KEMAIL
        '
        Me.KEMAIL.Location = New System.Drawing.Point(504, 219)
        Me.KEMAIL.Name = "KEMAIL"
        Me.KEMAIL.Size = New System.Drawing.Size(153, 21)
        Me.KEMAIL.TabIndex = 12
        '
        'Label14
        '
        Me.Label14.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label14.Location = New System.Drawing.Point(504, 198)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(153, 20)
        Me.Label14.TabIndex = 37
        Me.Label14.Text = "e-mail címe"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'KFAX
        '
        Me.KFAX.Location = New System.Drawing.Point(398, 219)
        Me.KFAX.Name = "KFAX"
        Me.KFAX.Size = New System.Drawing.Size(105, 21)
        Me.KFAX.TabIndex = 11
        '
        'Label15
        '
        Me.Label15.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label15.Location = New System.Drawing.Point(398, 198)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(105, 20)
        Me.Label15.TabIndex = 35
        Me.Label15.Text = "faxszáma"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'KTELEFON
        '
        Me.KTELEFON.Location = New System.Drawing.Point(292, 219)
        Me.KTELEFON.Name = "KTELEFON"
        Me.KTELEFON.Size = New System.Drawing.Size(105, 21)
        Me.KTELEFON.TabIndex = 10
        '
        'Label16
        '
        Me.Label16.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label16.Location = New System.Drawing.Point(292, 198)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(105, 20)
        Me.Label16.TabIndex = 33
        Me.Label16.Text = "telefonszáma"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'KNEV
        '
        Me.KNEV.Location = New System.Drawing.Point(5, 219)
        Me.KNEV.Name = "KNEV"
        Me.KNEV.Size = New System.Drawing.Size(286, 21)
        Me.KNEV.TabIndex = 9
        '
        'Label18
        '
        Me.Label18.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label18.Location = New System.Drawing.Point(5, 198)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(286, 20)
        Me.Label18.TabIndex = 29
        Me.Label18.Text = "neve"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label19
        '
        Me.Label19.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Label19.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label19.Location = New System.Drawing.Point(5, 177)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(652, 20)
        Me.Label19.TabIndex = 28
        Me.Label19.Text = "A kitöltő adatai"
        Me.Label19.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'JEMAIL
        '
        Me.JEMAIL.Location = New System.Drawing.Point(504, 147)
        Me.JEMAIL.Name = "JEMAIL"
        Me.JEMAIL.Size = New System.Drawing.Size(153, 21)
        Me.JEMAIL.TabIndex = 8
        '
        'Label13
        '
        Me.Label13.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label13.Location = New System.Drawing.Point(504, 126)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(153, 20)
        Me.Label13.TabIndex = 26
        Me.Label13.Text = "e-mail címe"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'JFAX
        '
        Me.JFAX.Location = New System.Drawing.Point(398, 147)
        Me.JFAX.Name = "JFAX"
        Me.JFAX.Size = New System.Drawing.Size(105, 21)
        Me.JFAX.TabIndex = 7
        '
        'Label12
        '
        Me.Label12.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label12.Location = New System.Drawing.Point(398, 126)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(105, 20)
        Me.Label12.TabIndex = 24
        Me.Label12.Text = "faxszáma"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'JTELEFON
        '
        Me.JTELEFON.Location = New System.Drawing.Point(292, 147)
        Me.JTELEFON.Name = "JTELEFON"
        Me.JTELEFON.Size = New System.Drawing.Size(105, 21)
        Me.JTELEFON.TabIndex = 6
        '
        'Label11
        '
        Me.Label11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label11.Location = New System.Drawing.Point(292, 126)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(105, 20)
        Me.Label11.TabIndex = 22
        Me.Label11.Text = "telefonszáma"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'JBEOSZTAS
        '
        Me.JBEOSZTAS.Location = New System.Drawing.Point(186, 147)
        Me.JBEOSZTAS.Name = "JBEOSZTAS"
        Me.JBEOSZTAS.Size = New System.Drawing.Size(105, 21)
        Me.JBEOSZTAS.TabIndex = 5
        '
        'Label10
        '
        Me.Label10.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label10.Location = New System.Drawing.Point(186, 126)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(105, 20)
        Me.Label10.TabIndex = 20
        Me.Label10.Text = "beosztása"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'JHNEV
        '
        Me.JHNEV.Location = New System.Drawing.Point(5, 147)
        Me.JHNEV.Name = "JHNEV"
        Me.JHNEV.ReadOnly = True
        Me.JHNEV.Size = New System.Drawing.Size(180, 21)
        Me.JHNEV.TabIndex = 19
        '
        'Label9
        '
        Me.Label9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label9.Location = New System.Drawing.Point(5, 126)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(180, 20)
        Me.Label9.TabIndex = 18
        Me.Label9.Text = "neve"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Label8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label8.Location = New System.Drawing.Point(5, 105)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(652, 20)
        Me.Label8.TabIndex = 17
        Me.Label8.Text = "Az adatszolgáltatásért felelős orvos adatai:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'HATARIDO
        '
        Me.HATARIDO.Location = New System.Drawing.Point(587, 77)
        Me.HATARIDO.Name = "HATARIDO"
        Me.HATARIDO.ReadOnly = True
        Me.HATARIDO.Size = New System.Drawing.Size(70, 21)
        Me.HATARIDO.TabIndex = 16
        Me.HATARIDO.Text = "2024.02.15"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(465, 80)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(119, 15)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Beérkezési határidő:"
        '
        'MF080
        '
        Me.MF080.Location = New System.Drawing.Point(195, 77)
        Me.MF080.Name = "MF080"
        Me.MF080.ReadOnly = True
        Me.MF080.Size = New System.Drawing.Size(75, 21)
        Me.MF080.TabIndex = 14
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(5, 80)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(185, 15)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Háziorvosi szolgálat azonosítója:"
        '
        'SZCIM
        '
        Me.SZCIM.Location = New System.Drawing.Point(82, 53)
        Me.SZCIM.Name = "SZCIM"
        Me.SZCIM.Size = New System.Drawing.Size(575, 21)
        Me.SZCIM.TabIndex = 4
        '
        'IRSZ
        '
        Me.IRSZ.Location = New System.Drawing.Point(45, 53)
        Me.IRSZ.Name = "IRSZ"
        Me.IRSZ.Size = New System.Drawing.Size(36, 21)
        Me.IRSZ.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(5, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(39, 15)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Címe:"
        '
        'NEV_G
        '
        Me.NEV_G.Location = New System.Drawing.Point(45, 29)
        Me.NEV_G.Name = "NEV_G"
        Me.NEV_G.ReadOnly = True
        Me.NEV_G.Size = New System.Drawing.Size(612, 21)
        Me.NEV_G.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(5, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 15)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Neve:"
        '
        'MEGYE
        '
        Me.MEGYE.AutoSize = True
        Me.MEGYE.Location = New System.Drawing.Point(450, 8)
        Me.MEGYE.Name = "MEGYE"
        Me.MEGYE.Size = New System.Drawing.Size(16, 15)
        Me.MEGYE.TabIndex = 7
        Me.MEGYE.Text = "..."
        '
        'M005
        '
        Me.M005.Location = New System.Drawing.Point(425, 5)
        Me.M005.Mask = "00"
        Me.M005.Name = "M005"
        Me.M005.Size = New System.Drawing.Size(20, 21)
        Me.M005.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(375, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 15)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Megye:"
        '
        'M0581
        '
        Me.M0581.Location = New System.Drawing.Point(330, 5)
        Me.M0581.Mask = "0000"
        Me.M0581.Name = "M0581"
        Me.M0581.ReadOnly = True
        Me.M0581.Size = New System.Drawing.Size(35, 21)
        Me.M0581.TabIndex = 4
        Me.M0581.Text = "8621"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(180, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(148, 15)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Statisztikai főtevékenység:"
        '
        'M003_G
        '
        Me.M003_G.Location = New System.Drawing.Point(100, 5)
        Me.M003_G.Mask = "00000000"
        Me.M003_G.Name = "M003_G"
        Me.M003_G.Size = New System.Drawing.Size(65, 21)
        Me.M003_G.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 15)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "KSH törzsszám:"
        '
        'MF283_1
        '
        Me.MF283_1.AutoSize = True
        Me.MF283_1.Location = New System.Drawing.Point(616, 323)
        Me.MF283_1.Name = "MF283_1"
        Me.MF283_1.Size = New System.Drawing.Size(0, 15)
        Me.MF283_1.TabIndex = 56
        Me.MF283_1.Visible = False
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.FECA238)
        Me.TabPage2.Controls.Add(Me.Label53)
        Me.TabPage2.Controls.Add(Me.FECA235)
        Me.TabPage2.Controls.Add(Me.Label51)
        Me.TabPage2.Controls.Add(Me.Label52)
        Me.TabPage2.Controls.Add(Me.FECA225)
        Me.TabPage2.Controls.Add(Me.FECA224)
        Me.TabPage2.Controls.Add(Me.Label50)
        Me.TabPage2.Controls.Add(Me.Label49)
        Me.TabPage2.Controls.Add(Me.Label48)
        Me.TabPage2.Controls.Add(Me.FECA223)
        Me.TabPage2.Controls.Add(Me.FECA222)
        Me.TabPage2.Controls.Add(Me.BREFRESH)
        Me.TabPage2.Controls.Add(Me.PTEKTELEP)
        Me.TabPage2.Controls.Add(Me.FECA236)
        Me.TabPage2.Controls.Add(Me.Label42)
        Me.TabPage2.Controls.Add(Me.FECA237)
        Me.TabPage2.Controls.Add(Me.Label41)
        Me.TabPage2.Controls.Add(Me.FECA219)
        Me.TabPage2.Controls.Add(Me.Label40)
        Me.TabPage2.Controls.Add(Me.Label39)
        Me.TabPage2.Controls.Add(Me.FECA234)
        Me.TabPage2.Controls.Add(Me.Label38)
        Me.TabPage2.Controls.Add(Me.FECA233)
        Me.TabPage2.Controls.Add(Me.Label37)
        Me.TabPage2.Controls.Add(Me.FECA232)
        Me.TabPage2.Controls.Add(Me.Label36)
        Me.TabPage2.Controls.Add(Me.FECA231)
        Me.TabPage2.Controls.Add(Me.Label35)
        Me.TabPage2.Controls.Add(Me.FECA230)
        Me.TabPage2.Controls.Add(Me.Label34)
        Me.TabPage2.Controls.Add(Me.BEJLAKOS)
        Me.TabPage2.Controls.Add(Me.Label32)
        Me.TabPage2.Location = New System.Drawing.Point(4, 24)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(662, 581)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Bejelentkezettek száma / tevékenység adatok"
        '
        'FECA238
        '
        Me.FECA238.Location = New System.Drawing.Point(255, 468)
        Me.FECA238.Mask = "000000"
        Me.FECA238.Name = "FECA238"
        Me.FECA238.Size = New System.Drawing.Size(50, 21)
        Me.FECA238.TabIndex = 67
        '
        'Label53
        '
        Me.Label53.AutoSize = True
        Me.Label53.Location = New System.Drawing.Point(5, 471)
        Me.Label53.Name = "Label53"
        Me.Label53.Size = New System.Drawing.Size(189, 15)
        Me.Label53.TabIndex = 96
        Me.Label53.Text = "Telemedicinális ellátások száma:"
        '
        'FECA235
        '
        Me.FECA235.AutoSize = True
        Me.FECA235.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA235.Location = New System.Drawing.Point(615, 536)
        Me.FECA235.Name = "FECA235"
        Me.FECA235.Size = New System.Drawing.Size(16, 15)
        Me.FECA235.TabIndex = 95
        Me.FECA235.Text = "..."
        '
        'Label51
        '
        Me.Label51.AutoSize = True
        Me.Label51.Location = New System.Drawing.Point(567, 488)
        Me.Label51.Name = "Label51"
        Me.Label51.Size = New System.Drawing.Size(43, 15)
        Me.Label51.TabIndex = 93
        Me.Label51.Text = "egyéb:"
        '
        'Label52
        '
        Me.Label52.AutoSize = True
        Me.Label52.Location = New System.Drawing.Point(546, 464)
        Me.Label52.Name = "Label52"
        Me.Label52.Size = New System.Drawing.Size(64, 15)
        Me.Label52.TabIndex = 92
        Me.Label52.Text = "gondozás:"
        '
        'FECA225
        '
        Me.FECA225.Location = New System.Drawing.Point(613, 485)
        Me.FECA225.Mask = "000000"
        Me.FECA225.Name = "FECA225"
        Me.FECA225.Size = New System.Drawing.Size(45, 21)
        Me.FECA225.TabIndex = 79
        '
        'FECA224
        '
        Me.FECA224.Location = New System.Drawing.Point(613, 461)
        Me.FECA224.Mask = "000000"
        Me.FECA224.Name = "FECA224"
        Me.FECA224.Size = New System.Drawing.Size(45, 21)
        Me.FECA224.TabIndex = 77
        '
        'Label50
        '
        Me.Label50.AutoSize = True
        Me.Label50.Location = New System.Drawing.Point(392, 488)
        Me.Label50.Name = "Label50"
        Me.Label50.Size = New System.Drawing.Size(95, 15)
        Me.Label50.TabIndex = 89
        Me.Label50.Text = "kezelési ápolás:"
        '
        'Label49
        '
        Me.Label49.AutoSize = True
        Me.Label49.Location = New System.Drawing.Point(416, 464)
        Me.Label49.Name = "Label49"
        Me.Label49.Size = New System.Drawing.Size(71, 15)
        Me.Label49.TabIndex = 88
        Me.Label49.Text = "alapápolás:"
        '
        'Label48
        '
        Me.Label48.AutoSize = True
        Me.Label48.Location = New System.Drawing.Point(325, 464)
        Me.Label48.Name = "Label48"
        Me.Label48.Size = New System.Drawing.Size(89, 15)
        Me.Label48.TabIndex = 87
        Me.Label48.Text = "Ápolási esetek:"
        '
        'FECA223
        '
        Me.FECA223.Location = New System.Drawing.Point(490, 485)
        Me.FECA223.Mask = "000000"
        Me.FECA223.Name = "FECA223"
        Me.FECA223.Size = New System.Drawing.Size(45, 21)
        Me.FECA223.TabIndex = 78
        '
        'FECA222
        '
        Me.FECA222.Location = New System.Drawing.Point(490, 461)
        Me.FECA222.Mask = "000000"
        Me.FECA222.Name = "FECA222"
        Me.FECA222.Size = New System.Drawing.Size(45, 21)
        Me.FECA222.TabIndex = 76
        '
        'BREFRESH
        '
        Me.BREFRESH.Location = New System.Drawing.Point(542, 384)
        Me.BREFRESH.Name = "BREFRESH"
        Me.BREFRESH.Size = New System.Drawing.Size(113, 32)
        Me.BREFRESH.TabIndex = 84
        Me.BREFRESH.Text = "Adatok frissítése"
        Me.BREFRESH.UseVisualStyleBackColor = True
        '
        'PTEKTELEP
        '
        Me.PTEKTELEP.Controls.Add(Me.Label29)
        Me.PTEKTELEP.Controls.Add(Me.LIRSZAM)
        Me.PTEKTELEP.Controls.Add(Me.RLIST)
        Me.PTEKTELEP.Controls.Add(Me.LTELEP)
        Me.PTEKTELEP.Controls.Add(Me.BDELRENDELO)
        Me.PTEKTELEP.Controls.Add(Me.RENDELO)
        Me.PTEKTELEP.Controls.Add(Me.BADDRENDELO)
        Me.PTEKTELEP.Controls.Add(Me.RIRSZAM)
        Me.PTEKTELEP.Location = New System.Drawing.Point(2, 3)
        Me.PTEKTELEP.Name = "PTEKTELEP"
        Me.PTEKTELEP.Size = New System.Drawing.Size(660, 100)
        Me.PTEKTELEP.TabIndex = 83
        Me.PTEKTELEP.Visible = False
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.ForeColor = System.Drawing.Color.Maroon
        Me.Label29.Location = New System.Drawing.Point(3, 78)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(571, 15)
        Me.Label29.TabIndex = 83
        Me.Label29.Text = "A rendelővel is rendelkező települések esetében a település neve melletti jelölődob" & _
    "ozba pipát kell rakni."
        '
        'LIRSZAM
        '
        Me.LIRSZAM.AutoSize = True
        Me.LIRSZAM.Location = New System.Drawing.Point(56, 27)
        Me.LIRSZAM.Name = "LIRSZAM"
        Me.LIRSZAM.Size = New System.Drawing.Size(79, 15)
        Me.LIRSZAM.TabIndex = 82
        Me.LIRSZAM.Text = "Irányítószám:"
        '
        'RLIST
        '
        Me.RLIST.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.RLIST.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RLIST.FormattingEnabled = True
        Me.RLIST.Location = New System.Drawing.Point(57, 52)
        Me.RLIST.Name = "RLIST"
        Me.RLIST.Size = New System.Drawing.Size(130, 23)
        Me.RLIST.TabIndex = 2
        '
        'LTELEP
        '
        Me.LTELEP.AutoSize = True
        Me.LTELEP.Location = New System.Drawing.Point(3, 3)
        Me.LTELEP.Name = "LTELEP"
        Me.LTELEP.Size = New System.Drawing.Size(275, 15)
        Me.LTELEP.TabIndex = 14
        Me.LTELEP.Text = "Területi kötelezettség alapján ellátott települések:"
        '
        'BDELRENDELO
        '
        Me.BDELRENDELO.Location = New System.Drawing.Point(232, 52)
        Me.BDELRENDELO.Name = "BDELRENDELO"
        Me.BDELRENDELO.Size = New System.Drawing.Size(45, 23)
        Me.BDELRENDELO.TabIndex = 4
        Me.BDELRENDELO.Text = "Töröl"
        Me.BDELRENDELO.UseVisualStyleBackColor = True
        '
        'RENDELO
        '
        Me.RENDELO.ColumnWidth = 175
        Me.RENDELO.FormattingEnabled = True
        Me.RENDELO.Location = New System.Drawing.Point(288, 7)
        Me.RENDELO.MultiColumn = True
        Me.RENDELO.Name = "RENDELO"
        Me.RENDELO.Size = New System.Drawing.Size(365, 68)
        Me.RENDELO.TabIndex = 5
        '
        'BADDRENDELO
        '
        Me.BADDRENDELO.Location = New System.Drawing.Point(232, 22)
        Me.BADDRENDELO.Name = "BADDRENDELO"
        Me.BADDRENDELO.Size = New System.Drawing.Size(45, 23)
        Me.BADDRENDELO.TabIndex = 3
        Me.BADDRENDELO.Text = ">>"
        Me.BADDRENDELO.UseVisualStyleBackColor = True
        '
        'RIRSZAM
        '
        Me.RIRSZAM.Location = New System.Drawing.Point(137, 24)
        Me.RIRSZAM.Mask = "0000"
        Me.RIRSZAM.Name = "RIRSZAM"
        Me.RIRSZAM.Size = New System.Drawing.Size(35, 21)
        Me.RIRSZAM.TabIndex = 1
        '
        'FECA236
        '
        Me.FECA236.Location = New System.Drawing.Point(490, 533)
        Me.FECA236.Mask = "00000"
        Me.FECA236.Name = "FECA236"
        Me.FECA236.Size = New System.Drawing.Size(45, 21)
        Me.FECA236.TabIndex = 81
        '
        'Label42
        '
        Me.Label42.AutoSize = True
        Me.Label42.Location = New System.Drawing.Point(325, 536)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(141, 15)
        Me.Label42.TabIndex = 78
        Me.Label42.Text = "rendelőn kívüli ellátások:"
        '
        'FECA237
        '
        Me.FECA237.Location = New System.Drawing.Point(490, 509)
        Me.FECA237.Mask = "00000"
        Me.FECA237.Name = "FECA237"
        Me.FECA237.Size = New System.Drawing.Size(45, 21)
        Me.FECA237.TabIndex = 80
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(325, 512)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(162, 15)
        Me.Label41.TabIndex = 76
        Me.Label41.Text = "rendelőben történt ellátások:"
        '
        'FECA219
        '
        Me.FECA219.Location = New System.Drawing.Point(543, 437)
        Me.FECA219.Mask = "0"
        Me.FECA219.Name = "FECA219"
        Me.FECA219.Size = New System.Drawing.Size(17, 21)
        Me.FECA219.TabIndex = 75
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.Location = New System.Drawing.Point(325, 425)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(214, 30)
        Me.Label40.TabIndex = 74
        Me.Label40.Text = "Tárgyév december 31.-én a háziorvosi" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "szolgálatohoz tartozó ápolók száma:"
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(37, 557)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(50, 15)
        Me.Label39.TabIndex = 73
        Me.Label39.Text = "- egyéb:"
        '
        'FECA234
        '
        Me.FECA234.Location = New System.Drawing.Point(255, 554)
        Me.FECA234.Mask = "000000"
        Me.FECA234.Name = "FECA234"
        Me.FECA234.Size = New System.Drawing.Size(50, 21)
        Me.FECA234.TabIndex = 72
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(37, 533)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(215, 15)
        Me.Label38.TabIndex = 71
        Me.Label38.Text = "- diagnosztika (EKG, labor, képalkotó):"
        '
        'FECA233
        '
        Me.FECA233.Location = New System.Drawing.Point(255, 530)
        Me.FECA233.Mask = "000000"
        Me.FECA233.Name = "FECA233"
        Me.FECA233.Size = New System.Drawing.Size(50, 21)
        Me.FECA233.TabIndex = 70
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(5, 517)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(185, 15)
        Me.Label37.TabIndex = 69
        Me.Label37.Text = "Szakrendelésre utalások száma:"
        '
        'FECA232
        '
        Me.FECA232.Location = New System.Drawing.Point(255, 491)
        Me.FECA232.Mask = "000000"
        Me.FECA232.Name = "FECA232"
        Me.FECA232.Size = New System.Drawing.Size(50, 21)
        Me.FECA232.TabIndex = 68
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(5, 494)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(246, 15)
        Me.Label36.TabIndex = 67
        Me.Label36.Text = "Fekvőbeteg gyógyintézetbe utalások száma:"
        '
        'FECA231
        '
        Me.FECA231.Location = New System.Drawing.Point(255, 445)
        Me.FECA231.Mask = "000000"
        Me.FECA231.Name = "FECA231"
        Me.FECA231.Size = New System.Drawing.Size(50, 21)
        Me.FECA231.TabIndex = 66
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(5, 448)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(186, 15)
        Me.Label35.TabIndex = 65
        Me.Label35.Text = "Rendelőn kívüli ellátások száma:"
        '
        'FECA230
        '
        Me.FECA230.Location = New System.Drawing.Point(255, 422)
        Me.FECA230.Mask = "000000"
        Me.FECA230.Name = "FECA230"
        Me.FECA230.Size = New System.Drawing.Size(50, 21)
        Me.FECA230.TabIndex = 64
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(5, 425)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(196, 15)
        Me.Label34.TabIndex = 63
        Me.Label34.Text = "Rendelőben ellátott esetek száma:"
        '
        'BEJLAKOS
        '
        Me.BEJLAKOS.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.BEJLAKOS.BackColor = System.Drawing.Color.FloralWhite
        Me.BEJLAKOS.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.BEJLAKOS.FullRowSelect = True
        Me.BEJLAKOS.GridLines = True
        Me.BEJLAKOS.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.BEJLAKOS.HideSelection = False
        Me.BEJLAKOS.HoverSelection = True
        Me.BEJLAKOS.Location = New System.Drawing.Point(19, 123)
        Me.BEJLAKOS.MultiSelect = False
        Me.BEJLAKOS.Name = "BEJLAKOS"
        Me.BEJLAKOS.ShowItemToolTips = True
        Me.BEJLAKOS.Size = New System.Drawing.Size(517, 293)
        Me.BEJLAKOS.TabIndex = 17
        Me.BEJLAKOS.UseCompatibleStateImageBehavior = False
        Me.BEJLAKOS.View = System.Windows.Forms.View.Details
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(5, 105)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(330, 15)
        Me.Label32.TabIndex = 16
        Me.Label32.Text = "Praxishoz bejelentkezettek száma korcsoportos bontásban:"
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.FECA408N_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA407N_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA406N_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA405N_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA404N_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA403N_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA402N_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA401N_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA408F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA407F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA406F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA405F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA404F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA403F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA402F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA401F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA305L_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA304L_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA303L_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA302L_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA301L_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA305F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA304F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA303F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA302F_OSSZ)
        Me.TabPage3.Controls.Add(Me.FECA301F_OSSZ)
        Me.TabPage3.Controls.Add(Me.BREFRESH2)
        Me.TabPage3.Controls.Add(Me.Label47)
        Me.TabPage3.Controls.Add(Me.BETNOK)
        Me.TabPage3.Controls.Add(Me.Label46)
        Me.TabPage3.Controls.Add(Me.BETFFIAK)
        Me.TabPage3.Controls.Add(Me.Label45)
        Me.TabPage3.Controls.Add(Me.BETLANYOK)
        Me.TabPage3.Controls.Add(Me.Label44)
        Me.TabPage3.Controls.Add(Me.BETFIUK)
        Me.TabPage3.Location = New System.Drawing.Point(4, 24)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(662, 581)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Betegség statisztikák"
        '
        'FECA408N_OSSZ
        '
        Me.FECA408N_OSSZ.AutoSize = True
        Me.FECA408N_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA408N_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA408N_OSSZ.Location = New System.Drawing.Point(301, 394)
        Me.FECA408N_OSSZ.Name = "FECA408N_OSSZ"
        Me.FECA408N_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA408N_OSSZ.TabIndex = 111
        Me.FECA408N_OSSZ.Text = "0"
        Me.FECA408N_OSSZ.Visible = False
        '
        'FECA407N_OSSZ
        '
        Me.FECA407N_OSSZ.AutoSize = True
        Me.FECA407N_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA407N_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA407N_OSSZ.Location = New System.Drawing.Point(283, 394)
        Me.FECA407N_OSSZ.Name = "FECA407N_OSSZ"
        Me.FECA407N_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA407N_OSSZ.TabIndex = 110
        Me.FECA407N_OSSZ.Text = "0"
        Me.FECA407N_OSSZ.Visible = False
        '
        'FECA406N_OSSZ
        '
        Me.FECA406N_OSSZ.AutoSize = True
        Me.FECA406N_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA406N_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA406N_OSSZ.Location = New System.Drawing.Point(265, 394)
        Me.FECA406N_OSSZ.Name = "FECA406N_OSSZ"
        Me.FECA406N_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA406N_OSSZ.TabIndex = 109
        Me.FECA406N_OSSZ.Text = "0"
        Me.FECA406N_OSSZ.Visible = False
        '
        'FECA405N_OSSZ
        '
        Me.FECA405N_OSSZ.AutoSize = True
        Me.FECA405N_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA405N_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA405N_OSSZ.Location = New System.Drawing.Point(247, 394)
        Me.FECA405N_OSSZ.Name = "FECA405N_OSSZ"
        Me.FECA405N_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA405N_OSSZ.TabIndex = 108
        Me.FECA405N_OSSZ.Text = "0"
        Me.FECA405N_OSSZ.Visible = False
        '
        'FECA404N_OSSZ
        '
        Me.FECA404N_OSSZ.AutoSize = True
        Me.FECA404N_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA404N_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA404N_OSSZ.Location = New System.Drawing.Point(229, 394)
        Me.FECA404N_OSSZ.Name = "FECA404N_OSSZ"
        Me.FECA404N_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA404N_OSSZ.TabIndex = 107
        Me.FECA404N_OSSZ.Text = "0"
        Me.FECA404N_OSSZ.Visible = False
        '
        'FECA403N_OSSZ
        '
        Me.FECA403N_OSSZ.AutoSize = True
        Me.FECA403N_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA403N_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA403N_OSSZ.Location = New System.Drawing.Point(211, 394)
        Me.FECA403N_OSSZ.Name = "FECA403N_OSSZ"
        Me.FECA403N_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA403N_OSSZ.TabIndex = 106
        Me.FECA403N_OSSZ.Text = "0"
        Me.FECA403N_OSSZ.Visible = False
        '
        'FECA402N_OSSZ
        '
        Me.FECA402N_OSSZ.AutoSize = True
        Me.FECA402N_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA402N_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA402N_OSSZ.Location = New System.Drawing.Point(193, 394)
        Me.FECA402N_OSSZ.Name = "FECA402N_OSSZ"
        Me.FECA402N_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA402N_OSSZ.TabIndex = 105
        Me.FECA402N_OSSZ.Text = "0"
        Me.FECA402N_OSSZ.Visible = False
        '
        'FECA401N_OSSZ
        '
        Me.FECA401N_OSSZ.AutoSize = True
        Me.FECA401N_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA401N_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA401N_OSSZ.Location = New System.Drawing.Point(175, 394)
        Me.FECA401N_OSSZ.Name = "FECA401N_OSSZ"
        Me.FECA401N_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA401N_OSSZ.TabIndex = 104
        Me.FECA401N_OSSZ.Text = "0"
        Me.FECA401N_OSSZ.Visible = False
        '
        'FECA408F_OSSZ
        '
        Me.FECA408F_OSSZ.AutoSize = True
        Me.FECA408F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA408F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA408F_OSSZ.Location = New System.Drawing.Point(301, 263)
        Me.FECA408F_OSSZ.Name = "FECA408F_OSSZ"
        Me.FECA408F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA408F_OSSZ.TabIndex = 103
        Me.FECA408F_OSSZ.Text = "0"
        Me.FECA408F_OSSZ.Visible = False
        '
        'FECA407F_OSSZ
        '
        Me.FECA407F_OSSZ.AutoSize = True
        Me.FECA407F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA407F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA407F_OSSZ.Location = New System.Drawing.Point(283, 263)
        Me.FECA407F_OSSZ.Name = "FECA407F_OSSZ"
        Me.FECA407F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA407F_OSSZ.TabIndex = 102
        Me.FECA407F_OSSZ.Text = "0"
        Me.FECA407F_OSSZ.Visible = False
        '
        'FECA406F_OSSZ
        '
        Me.FECA406F_OSSZ.AutoSize = True
        Me.FECA406F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA406F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA406F_OSSZ.Location = New System.Drawing.Point(265, 263)
        Me.FECA406F_OSSZ.Name = "FECA406F_OSSZ"
        Me.FECA406F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA406F_OSSZ.TabIndex = 101
        Me.FECA406F_OSSZ.Text = "0"
        Me.FECA406F_OSSZ.Visible = False
        '
        'FECA405F_OSSZ
        '
        Me.FECA405F_OSSZ.AutoSize = True
        Me.FECA405F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA405F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA405F_OSSZ.Location = New System.Drawing.Point(247, 263)
        Me.FECA405F_OSSZ.Name = "FECA405F_OSSZ"
        Me.FECA405F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA405F_OSSZ.TabIndex = 100
        Me.FECA405F_OSSZ.Text = "0"
        Me.FECA405F_OSSZ.Visible = False
        '
        'FECA404F_OSSZ
        '
        Me.FECA404F_OSSZ.AutoSize = True
        Me.FECA404F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA404F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA404F_OSSZ.Location = New System.Drawing.Point(229, 263)
        Me.FECA404F_OSSZ.Name = "FECA404F_OSSZ"
        Me.FECA404F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA404F_OSSZ.TabIndex = 99
        Me.FECA404F_OSSZ.Text = "0"
        Me.FECA404F_OSSZ.Visible = False
        '
        'FECA403F_OSSZ
        '
        Me.FECA403F_OSSZ.AutoSize = True
        Me.FECA403F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA403F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA403F_OSSZ.Location = New System.Drawing.Point(211, 263)
        Me.FECA403F_OSSZ.Name = "FECA403F_OSSZ"
        Me.FECA403F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA403F_OSSZ.TabIndex = 98
        Me.FECA403F_OSSZ.Text = "0"
        Me.FECA403F_OSSZ.Visible = False
        '
        'FECA402F_OSSZ
        '
        Me.FECA402F_OSSZ.AutoSize = True
        Me.FECA402F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA402F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA402F_OSSZ.Location = New System.Drawing.Point(193, 263)
        Me.FECA402F_OSSZ.Name = "FECA402F_OSSZ"
        Me.FECA402F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA402F_OSSZ.TabIndex = 97
        Me.FECA402F_OSSZ.Text = "0"
        Me.FECA402F_OSSZ.Visible = False
        '
        'FECA401F_OSSZ
        '
        Me.FECA401F_OSSZ.AutoSize = True
        Me.FECA401F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA401F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA401F_OSSZ.Location = New System.Drawing.Point(175, 263)
        Me.FECA401F_OSSZ.Name = "FECA401F_OSSZ"
        Me.FECA401F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA401F_OSSZ.TabIndex = 96
        Me.FECA401F_OSSZ.Text = "0"
        Me.FECA401F_OSSZ.Visible = False
        '
        'FECA305L_OSSZ
        '
        Me.FECA305L_OSSZ.AutoSize = True
        Me.FECA305L_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA305L_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA305L_OSSZ.Location = New System.Drawing.Point(193, 134)
        Me.FECA305L_OSSZ.Name = "FECA305L_OSSZ"
        Me.FECA305L_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA305L_OSSZ.TabIndex = 95
        Me.FECA305L_OSSZ.Text = "0"
        Me.FECA305L_OSSZ.Visible = False
        '
        'FECA304L_OSSZ
        '
        Me.FECA304L_OSSZ.AutoSize = True
        Me.FECA304L_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA304L_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA304L_OSSZ.Location = New System.Drawing.Point(176, 134)
        Me.FECA304L_OSSZ.Name = "FECA304L_OSSZ"
        Me.FECA304L_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA304L_OSSZ.TabIndex = 94
        Me.FECA304L_OSSZ.Text = "0"
        Me.FECA304L_OSSZ.Visible = False
        '
        'FECA303L_OSSZ
        '
        Me.FECA303L_OSSZ.AutoSize = True
        Me.FECA303L_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA303L_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA303L_OSSZ.Location = New System.Drawing.Point(159, 134)
        Me.FECA303L_OSSZ.Name = "FECA303L_OSSZ"
        Me.FECA303L_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA303L_OSSZ.TabIndex = 93
        Me.FECA303L_OSSZ.Text = "0"
        Me.FECA303L_OSSZ.Visible = False
        '
        'FECA302L_OSSZ
        '
        Me.FECA302L_OSSZ.AutoSize = True
        Me.FECA302L_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA302L_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA302L_OSSZ.Location = New System.Drawing.Point(142, 134)
        Me.FECA302L_OSSZ.Name = "FECA302L_OSSZ"
        Me.FECA302L_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA302L_OSSZ.TabIndex = 92
        Me.FECA302L_OSSZ.Text = "0"
        Me.FECA302L_OSSZ.Visible = False
        '
        'FECA301L_OSSZ
        '
        Me.FECA301L_OSSZ.AutoSize = True
        Me.FECA301L_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA301L_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA301L_OSSZ.Location = New System.Drawing.Point(125, 134)
        Me.FECA301L_OSSZ.Name = "FECA301L_OSSZ"
        Me.FECA301L_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA301L_OSSZ.TabIndex = 91
        Me.FECA301L_OSSZ.Text = "0"
        Me.FECA301L_OSSZ.Visible = False
        '
        'FECA305F_OSSZ
        '
        Me.FECA305F_OSSZ.AutoSize = True
        Me.FECA305F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA305F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA305F_OSSZ.Location = New System.Drawing.Point(193, 5)
        Me.FECA305F_OSSZ.Name = "FECA305F_OSSZ"
        Me.FECA305F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA305F_OSSZ.TabIndex = 90
        Me.FECA305F_OSSZ.Text = "0"
        Me.FECA305F_OSSZ.Visible = False
        '
        'FECA304F_OSSZ
        '
        Me.FECA304F_OSSZ.AutoSize = True
        Me.FECA304F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA304F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA304F_OSSZ.Location = New System.Drawing.Point(176, 5)
        Me.FECA304F_OSSZ.Name = "FECA304F_OSSZ"
        Me.FECA304F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA304F_OSSZ.TabIndex = 89
        Me.FECA304F_OSSZ.Text = "0"
        Me.FECA304F_OSSZ.Visible = False
        '
        'FECA303F_OSSZ
        '
        Me.FECA303F_OSSZ.AutoSize = True
        Me.FECA303F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA303F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA303F_OSSZ.Location = New System.Drawing.Point(159, 5)
        Me.FECA303F_OSSZ.Name = "FECA303F_OSSZ"
        Me.FECA303F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA303F_OSSZ.TabIndex = 88
        Me.FECA303F_OSSZ.Text = "0"
        Me.FECA303F_OSSZ.Visible = False
        '
        'FECA302F_OSSZ
        '
        Me.FECA302F_OSSZ.AutoSize = True
        Me.FECA302F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA302F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA302F_OSSZ.Location = New System.Drawing.Point(142, 5)
        Me.FECA302F_OSSZ.Name = "FECA302F_OSSZ"
        Me.FECA302F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA302F_OSSZ.TabIndex = 87
        Me.FECA302F_OSSZ.Text = "0"
        Me.FECA302F_OSSZ.Visible = False
        '
        'FECA301F_OSSZ
        '
        Me.FECA301F_OSSZ.AutoSize = True
        Me.FECA301F_OSSZ.BackColor = System.Drawing.Color.White
        Me.FECA301F_OSSZ.ForeColor = System.Drawing.Color.CadetBlue
        Me.FECA301F_OSSZ.Location = New System.Drawing.Point(125, 5)
        Me.FECA301F_OSSZ.Name = "FECA301F_OSSZ"
        Me.FECA301F_OSSZ.Size = New System.Drawing.Size(14, 15)
        Me.FECA301F_OSSZ.TabIndex = 86
        Me.FECA301F_OSSZ.Text = "0"
        Me.FECA301F_OSSZ.Visible = False
        '
        'BREFRESH2
        '
        Me.BREFRESH2.Location = New System.Drawing.Point(542, 525)
        Me.BREFRESH2.Name = "BREFRESH2"
        Me.BREFRESH2.Size = New System.Drawing.Size(113, 25)
        Me.BREFRESH2.TabIndex = 85
        Me.BREFRESH2.Text = "Adatok frissítése"
        Me.BREFRESH2.UseVisualStyleBackColor = True
        '
        'Label47
        '
        Me.Label47.AutoSize = True
        Me.Label47.Location = New System.Drawing.Point(3, 395)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(138, 15)
        Me.Label47.TabIndex = 25
        Me.Label47.Text = "19 éves és idősebb, nők"
        '
        'BETNOK
        '
        Me.BETNOK.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.BETNOK.BackColor = System.Drawing.Color.FloralWhite
        Me.BETNOK.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.BETNOK.FullRowSelect = True
        Me.BETNOK.GridLines = True
        Me.BETNOK.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.BETNOK.HideSelection = False
        Me.BETNOK.HoverSelection = True
        Me.BETNOK.Location = New System.Drawing.Point(5, 413)
        Me.BETNOK.MultiSelect = False
        Me.BETNOK.Name = "BETNOK"
        Me.BETNOK.ShowItemToolTips = True
        Me.BETNOK.Size = New System.Drawing.Size(650, 105)
        Me.BETNOK.TabIndex = 24
        Me.BETNOK.UseCompatibleStateImageBehavior = False
        Me.BETNOK.View = System.Windows.Forms.View.Details
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Location = New System.Drawing.Point(5, 265)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(148, 15)
        Me.Label46.TabIndex = 23
        Me.Label46.Text = "19 éves és idősebb férfiak"
        '
        'BETFFIAK
        '
        Me.BETFFIAK.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.BETFFIAK.BackColor = System.Drawing.Color.FloralWhite
        Me.BETFFIAK.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.BETFFIAK.FullRowSelect = True
        Me.BETFFIAK.GridLines = True
        Me.BETFFIAK.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.BETFFIAK.HideSelection = False
        Me.BETFFIAK.HoverSelection = True
        Me.BETFFIAK.Location = New System.Drawing.Point(7, 283)
        Me.BETFFIAK.MultiSelect = False
        Me.BETFFIAK.Name = "BETFFIAK"
        Me.BETFFIAK.ShowItemToolTips = True
        Me.BETFFIAK.Size = New System.Drawing.Size(650, 105)
        Me.BETFFIAK.TabIndex = 22
        Me.BETFFIAK.UseCompatibleStateImageBehavior = False
        Me.BETFFIAK.View = System.Windows.Forms.View.Details
        '
        'Label45
        '
        Me.Label45.AutoSize = True
        Me.Label45.Location = New System.Drawing.Point(5, 135)
        Me.Label45.Name = "Label45"
        Me.Label45.Size = New System.Drawing.Size(105, 15)
        Me.Label45.TabIndex = 21
        Me.Label45.Text = "0-18 éves leányok"
        '
        'BETLANYOK
        '
        Me.BETLANYOK.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.BETLANYOK.BackColor = System.Drawing.Color.FloralWhite
        Me.BETLANYOK.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.BETLANYOK.FullRowSelect = True
        Me.BETLANYOK.GridLines = True
        Me.BETLANYOK.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.BETLANYOK.HideSelection = False
        Me.BETLANYOK.HoverSelection = True
        Me.BETLANYOK.Location = New System.Drawing.Point(7, 153)
        Me.BETLANYOK.MultiSelect = False
        Me.BETLANYOK.Name = "BETLANYOK"
        Me.BETLANYOK.ShowItemToolTips = True
        Me.BETLANYOK.Size = New System.Drawing.Size(650, 105)
        Me.BETLANYOK.TabIndex = 20
        Me.BETLANYOK.UseCompatibleStateImageBehavior = False
        Me.BETLANYOK.View = System.Windows.Forms.View.Details
        '
        'Label44
        '
        Me.Label44.AutoSize = True
        Me.Label44.Location = New System.Drawing.Point(5, 5)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(82, 15)
        Me.Label44.TabIndex = 19
        Me.Label44.Text = "0-18 éves fiúk"
        '
        'BETFIUK
        '
        Me.BETFIUK.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.BETFIUK.BackColor = System.Drawing.Color.FloralWhite
        Me.BETFIUK.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.BETFIUK.FullRowSelect = True
        Me.BETFIUK.GridLines = True
        Me.BETFIUK.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.BETFIUK.HideSelection = False
        Me.BETFIUK.HoverSelection = True
        Me.BETFIUK.Location = New System.Drawing.Point(7, 23)
        Me.BETFIUK.MultiSelect = False
        Me.BETFIUK.Name = "BETFIUK"
        Me.BETFIUK.ShowItemToolTips = True
        Me.BETFIUK.Size = New System.Drawing.Size(650, 105)
        Me.BETFIUK.TabIndex = 18
        Me.BETFIUK.UseCompatibleStateImageBehavior = False
        Me.BETFIUK.View = System.Windows.Forms.View.Details
        '
        'BGenXML
        '
        Me.BGenXML.Location = New System.Drawing.Point(520, 613)
        Me.BGenXML.Name = "BGenXML"
        Me.BGenXML.Size = New System.Drawing.Size(150, 23)
        Me.BGenXML.TabIndex = 1
        Me.BGenXML.Text = "XML generálása"
        Me.BGenXML.UseVisualStyleBackColor = True
        '
        'MF290
        '
        Me.MF290.AutoSize = True
        Me.MF290.ForeColor = System.Drawing.Color.CadetBlue
        Me.MF290.Location = New System.Drawing.Point(4, 617)
        Me.MF290.Name = "MF290"
        Me.MF290.Size = New System.Drawing.Size(21, 15)
        Me.MF290.TabIndex = 2
        Me.MF290.Text = "17"
        '
        'MF290_1
        '
        Me.MF290_1.AutoSize = True
        Me.MF290_1.Location = New System.Drawing.Point(25, 617)
        Me.MF290_1.Name = "MF290_1"
        Me.MF290_1.Size = New System.Drawing.Size(72, 15)
        Me.MF290_1.TabIndex = 3
        Me.MF290_1.Text = "Nucleus GP"
        '
        'FECA006
        '
        Me.FECA006.AutoSize = True
        Me.FECA006.Location = New System.Drawing.Point(99, 617)
        Me.FECA006.Name = "FECA006"
        Me.FECA006.Size = New System.Drawing.Size(16, 15)
        Me.FECA006.TabIndex = 4
        Me.FECA006.Text = "..."
        '
        'KSHLink
        '
        Me.KSHLink.AutoSize = True
        Me.KSHLink.Location = New System.Drawing.Point(213, 617)
        Me.KSHLink.Name = "KSHLink"
        Me.KSHLink.Size = New System.Drawing.Size(247, 15)
        Me.KSHLink.TabIndex = 5
        Me.KSHLink.TabStop = True
        Me.KSHLink.Text = "https://elektra.ksh.hu/asp/bejelentkezes.html"
        '
        'OSAP1021
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(674, 641)
        Me.Controls.Add(Me.KSHLink)
        Me.Controls.Add(Me.FECA006)
        Me.Controls.Add(Me.MF290_1)
        Me.Controls.Add(Me.MF290)
        Me.Controls.Add(Me.BGenXML)
        Me.Controls.Add(Me.StatTabs)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "OSAP1021"
        Me.Text = "OSAP1021"
        Me.StatTabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.PTEKTELEP.ResumeLayout(False)
        Me.PTEKTELEP.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
