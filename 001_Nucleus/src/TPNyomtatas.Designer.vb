<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TPNyomtatas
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.NYTIP_K = New System.Windows.Forms.RadioButton()
        Me.NYTIP_SZ = New System.Windows.Forms.RadioButton()
        Me.P1 = New System.Windows.Forms.Panel()
        Me.MUNKOR = New System.Windows.Forms.Label()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.TP_JELL = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.CIMSOR = New System.Windows.Forms.Label()
        Me.TELEPULES = New System.Windows.Forms.Label()
        Me.IRSZAM = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ANYJA_NEVE = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TAJ_SZAMA = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.SZUL_EVE = New System.Windows.Forms.Label()
        Me.NEVE = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.P_GY = New System.Windows.Forms.Panel()
        Me.KOV_VIZSG_MEGJ = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.KOV_VIZSG = New System.Windows.Forms.DateTimePicker()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GY_SZULNAP = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GY_SZUL_HO = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.GY_ANYJANEVE = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GY_TAJ = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.GY_SZUL_EV = New System.Windows.Forms.Label()
        Me.GYERMEK_NEVE = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.P_TIP1 = New System.Windows.Forms.Panel()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.KIJARHAT_IG = New System.Windows.Forms.MaskedTextBox()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.KIJARHAT_TOL = New System.Windows.Forms.MaskedTextBox()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.SZTPSZ = New System.Windows.Forms.ComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.TP_KEZD_NAP = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.JARO1 = New System.Windows.Forms.RadioButton()
        Me.FEKVO1 = New System.Windows.Forms.RadioButton()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.BAL_DATE = New System.Windows.Forms.DateTimePicker()
        Me.TP_KEZD_HO = New System.Windows.Forms.Label()
        Me.L5 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.UB_UZEMBEN = New System.Windows.Forms.CheckBox()
        Me.TP_KEZD_EV = New System.Windows.Forms.Label()
        Me.UZ_BAL = New System.Windows.Forms.CheckBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.P_TIP2 = New System.Windows.Forms.Panel()
        Me.CB_NODATE = New System.Windows.Forms.CheckBox()
        Me.P_ID2 = New System.Windows.Forms.Panel()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.ID2KIJARHAT_IG = New System.Windows.Forms.MaskedTextBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.ID2KIJARHAT_TOL = New System.Windows.Forms.MaskedTextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.ID2KORHAZBA = New System.Windows.Forms.CheckBox()
        Me.ID2GYHELYRE = New System.Windows.Forms.CheckBox()
        Me.L4 = New System.Windows.Forms.Label()
        Me.ID2KORHAZBA_DT = New System.Windows.Forms.DateTimePicker()
        Me.L3 = New System.Windows.Forms.Label()
        Me.ID2GYHELYRE_DT = New System.Windows.Forms.DateTimePicker()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.ID2KEZDEV = New System.Windows.Forms.Label()
        Me.Label53 = New System.Windows.Forms.Label()
        Me.ID2KEZDHO = New System.Windows.Forms.Label()
        Me.Label61 = New System.Windows.Forms.Label()
        Me.ID2KEZDNAP = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.JARO3 = New System.Windows.Forms.RadioButton()
        Me.FEKVO3 = New System.Windows.Forms.RadioButton()
        Me.Label63 = New System.Windows.Forms.Label()
        Me.ID2VEGEV = New System.Windows.Forms.Label()
        Me.Label65 = New System.Windows.Forms.Label()
        Me.ID2VEGHO = New System.Windows.Forms.Label()
        Me.Label68 = New System.Windows.Forms.Label()
        Me.ID2VEGNAP = New System.Windows.Forms.Label()
        Me.P_ID1 = New System.Windows.Forms.Panel()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.ID1KIJARHAT_IG = New System.Windows.Forms.MaskedTextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.ID1KIJARHAT_TOL = New System.Windows.Forms.MaskedTextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.ID1KORHAZBA = New System.Windows.Forms.CheckBox()
        Me.ID1GYHELYRE = New System.Windows.Forms.CheckBox()
        Me.L2 = New System.Windows.Forms.Label()
        Me.ID1KORHAZBA_DT = New System.Windows.Forms.DateTimePicker()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.L1 = New System.Windows.Forms.Label()
        Me.ID1GYHELYRE_DT = New System.Windows.Forms.DateTimePicker()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.ID1KEZDEV = New System.Windows.Forms.Label()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.ID1KEZDHO = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.ID1KEZDNAP = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.JARO2 = New System.Windows.Forms.RadioButton()
        Me.FEKVO2 = New System.Windows.Forms.RadioButton()
        Me.Label48 = New System.Windows.Forms.Label()
        Me.ID1VEGEV = New System.Windows.Forms.Label()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.ID1VEGHO = New System.Windows.Forms.Label()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.ID1VEGNAP = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.IDVEG = New System.Windows.Forms.DateTimePicker()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.IDKEZD = New System.Windows.Forms.DateTimePicker()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.KKEPESHO = New System.Windows.Forms.Label()
        Me.Label58 = New System.Windows.Forms.Label()
        Me.KKEPESEV = New System.Windows.Forms.Label()
        Me.Label60 = New System.Windows.Forms.Label()
        Me.NYOMTATAS = New System.Windows.Forms.Button()
        Me.Label77 = New System.Windows.Forms.Label()
        Me.KKEPESNAP = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TP_NAPLOSSZ = New System.Windows.Forms.Label()
        Me.DestPrinter = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.CB_Center = New System.Windows.Forms.CheckBox()
        Me.MEGJNYOMTATAS = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.P1.SuspendLayout()
        Me.P_GY.SuspendLayout()
        Me.P_TIP1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.P_TIP2.SuspendLayout()
        Me.P_ID2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.P_ID1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.NYTIP_K)
        Me.GroupBox1.Controls.Add(Me.NYTIP_SZ)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(448, 64)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "A nyomtatvány típusa"
        '
        'NYTIP_K
        '
        Me.NYTIP_K.AutoSize = True
        Me.NYTIP_K.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.NYTIP_K.Location = New System.Drawing.Point(7, 41)
        Me.NYTIP_K.Name = "NYTIP_K"
        Me.NYTIP_K.Size = New System.Drawing.Size(368, 17)
        Me.NYTIP_K.TabIndex = 1
        Me.NYTIP_K.TabStop = True
        Me.NYTIP_K.Text = "Orvosi igazolás folyamatos keresőképtelenségről / Keskeny nyomtatvány"
        Me.NYTIP_K.UseVisualStyleBackColor = True
        '
        'NYTIP_SZ
        '
        Me.NYTIP_SZ.AutoSize = True
        Me.NYTIP_SZ.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.NYTIP_SZ.Location = New System.Drawing.Point(7, 20)
        Me.NYTIP_SZ.Name = "NYTIP_SZ"
        Me.NYTIP_SZ.Size = New System.Drawing.Size(438, 17)
        Me.NYTIP_SZ.TabIndex = 0
        Me.NYTIP_SZ.TabStop = True
        Me.NYTIP_SZ.Text = "Orvosi igazolás a keresőképtelen (terhességi) álllományba vételről / Széles nyomtat" & _
    "vány"
        Me.NYTIP_SZ.UseVisualStyleBackColor = True
        '
        'P1
        '
        Me.P1.Controls.Add(Me.MUNKOR)
        Me.P1.Controls.Add(Me.Label41)
        Me.P1.Controls.Add(Me.TP_JELL)
        Me.P1.Controls.Add(Me.Label15)
        Me.P1.Controls.Add(Me.CIMSOR)
        Me.P1.Controls.Add(Me.TELEPULES)
        Me.P1.Controls.Add(Me.IRSZAM)
        Me.P1.Controls.Add(Me.Label5)
        Me.P1.Controls.Add(Me.ANYJA_NEVE)
        Me.P1.Controls.Add(Me.Label4)
        Me.P1.Controls.Add(Me.TAJ_SZAMA)
        Me.P1.Controls.Add(Me.Label6)
        Me.P1.Controls.Add(Me.SZUL_EVE)
        Me.P1.Controls.Add(Me.NEVE)
        Me.P1.Controls.Add(Me.Label2)
        Me.P1.Controls.Add(Me.Label1)
        Me.P1.Location = New System.Drawing.Point(12, 82)
        Me.P1.Name = "P1"
        Me.P1.Size = New System.Drawing.Size(302, 123)
        Me.P1.TabIndex = 1
        '
        'MUNKOR
        '
        Me.MUNKOR.AutoSize = True
        Me.MUNKOR.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.MUNKOR.Location = New System.Drawing.Point(84, 79)
        Me.MUNKOR.Name = "MUNKOR"
        Me.MUNKOR.Size = New System.Drawing.Size(77, 13)
        Me.MUNKOR.TabIndex = 15
        Me.MUNKOR.Text = "MUNKAKÖR"
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(4, 79)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(58, 13)
        Me.Label41.TabIndex = 14
        Me.Label41.Text = "Munkakör:"
        '
        'TP_JELL
        '
        Me.TP_JELL.AutoSize = True
        Me.TP_JELL.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TP_JELL.Location = New System.Drawing.Point(177, 92)
        Me.TP_JELL.Name = "TP_JELL"
        Me.TP_JELL.Size = New System.Drawing.Size(27, 29)
        Me.TP_JELL.TabIndex = 13
        Me.TP_JELL.Text = "8"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(4, 101)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(167, 13)
        Me.Label15.TabIndex = 12
        Me.Label15.Text = "A keresőképtelenséget jelölő kód:"
        '
        'CIMSOR
        '
        Me.CIMSOR.AutoSize = True
        Me.CIMSOR.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.CIMSOR.Location = New System.Drawing.Point(84, 64)
        Me.CIMSOR.Name = "CIMSOR"
        Me.CIMSOR.Size = New System.Drawing.Size(55, 13)
        Me.CIMSOR.TabIndex = 11
        Me.CIMSOR.Text = "CÍMSOR"
        '
        'TELEPULES
        '
        Me.TELEPULES.AutoSize = True
        Me.TELEPULES.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TELEPULES.Location = New System.Drawing.Point(140, 49)
        Me.TELEPULES.Name = "TELEPULES"
        Me.TELEPULES.Size = New System.Drawing.Size(78, 13)
        Me.TELEPULES.TabIndex = 10
        Me.TELEPULES.Text = "TELEPÜLÉS"
        '
        'IRSZAM
        '
        Me.IRSZAM.AutoSize = True
        Me.IRSZAM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.IRSZAM.Location = New System.Drawing.Point(84, 49)
        Me.IRSZAM.Name = "IRSZAM"
        Me.IRSZAM.Size = New System.Drawing.Size(35, 13)
        Me.IRSZAM.TabIndex = 9
        Me.IRSZAM.Text = "9999"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(4, 49)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Lakcíme:"
        '
        'ANYJA_NEVE
        '
        Me.ANYJA_NEVE.AutoSize = True
        Me.ANYJA_NEVE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ANYJA_NEVE.Location = New System.Drawing.Point(84, 34)
        Me.ANYJA_NEVE.Name = "ANYJA_NEVE"
        Me.ANYJA_NEVE.Size = New System.Drawing.Size(69, 13)
        Me.ANYJA_NEVE.TabIndex = 7
        Me.ANYJA_NEVE.Text = "ANYA NÉV"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(4, 34)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(63, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Anyja neve:"
        '
        'TAJ_SZAMA
        '
        Me.TAJ_SZAMA.AutoSize = True
        Me.TAJ_SZAMA.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TAJ_SZAMA.Location = New System.Drawing.Point(208, 19)
        Me.TAJ_SZAMA.Name = "TAJ_SZAMA"
        Me.TAJ_SZAMA.Size = New System.Drawing.Size(78, 13)
        Me.TAJ_SZAMA.TabIndex = 5
        Me.TAJ_SZAMA.Text = "000 000 000"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(140, 19)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(62, 13)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "TAJ száma:"
        '
        'SZUL_EVE
        '
        Me.SZUL_EVE.AutoSize = True
        Me.SZUL_EVE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.SZUL_EVE.Location = New System.Drawing.Point(84, 19)
        Me.SZUL_EVE.Name = "SZUL_EVE"
        Me.SZUL_EVE.Size = New System.Drawing.Size(35, 13)
        Me.SZUL_EVE.TabIndex = 3
        Me.SZUL_EVE.Text = "9999"
        '
        'NEVE
        '
        Me.NEVE.AutoSize = True
        Me.NEVE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.NEVE.Location = New System.Drawing.Point(84, 4)
        Me.NEVE.Name = "NEVE"
        Me.NEVE.Size = New System.Drawing.Size(32, 13)
        Me.NEVE.TabIndex = 2
        Me.NEVE.Text = "NÉV"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Születési éve:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "A beteg neve:"
        '
        'P_GY
        '
        Me.P_GY.Controls.Add(Me.KOV_VIZSG_MEGJ)
        Me.P_GY.Controls.Add(Me.Label9)
        Me.P_GY.Controls.Add(Me.KOV_VIZSG)
        Me.P_GY.Controls.Add(Me.Label8)
        Me.P_GY.Controls.Add(Me.GY_SZULNAP)
        Me.P_GY.Controls.Add(Me.Label3)
        Me.P_GY.Controls.Add(Me.GY_SZUL_HO)
        Me.P_GY.Controls.Add(Me.Label14)
        Me.P_GY.Controls.Add(Me.GY_ANYJANEVE)
        Me.P_GY.Controls.Add(Me.Label11)
        Me.P_GY.Controls.Add(Me.GY_TAJ)
        Me.P_GY.Controls.Add(Me.Label13)
        Me.P_GY.Controls.Add(Me.GY_SZUL_EV)
        Me.P_GY.Controls.Add(Me.GYERMEK_NEVE)
        Me.P_GY.Controls.Add(Me.Label16)
        Me.P_GY.Controls.Add(Me.Label17)
        Me.P_GY.Location = New System.Drawing.Point(320, 82)
        Me.P_GY.Name = "P_GY"
        Me.P_GY.Size = New System.Drawing.Size(270, 123)
        Me.P_GY.TabIndex = 2
        Me.P_GY.Visible = False
        '
        'KOV_VIZSG_MEGJ
        '
        Me.KOV_VIZSG_MEGJ.Location = New System.Drawing.Point(76, 86)
        Me.KOV_VIZSG_MEGJ.Multiline = True
        Me.KOV_VIZSG_MEGJ.Name = "KOV_VIZSG_MEGJ"
        Me.KOV_VIZSG_MEGJ.Size = New System.Drawing.Size(191, 33)
        Me.KOV_VIZSG_MEGJ.TabIndex = 2
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(4, 89)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(66, 13)
        Me.Label9.TabIndex = 18
        Me.Label9.Text = "Megjegyzés:"
        '
        'KOV_VIZSG
        '
        Me.KOV_VIZSG.CustomFormat = "yyyy.MM.dd"
        Me.KOV_VIZSG.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.KOV_VIZSG.Location = New System.Drawing.Point(179, 64)
        Me.KOV_VIZSG.Name = "KOV_VIZSG"
        Me.KOV_VIZSG.Size = New System.Drawing.Size(88, 20)
        Me.KOV_VIZSG.TabIndex = 1
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(4, 67)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(169, 13)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "A legközelebbi vizsgálat időpontja:"
        '
        'GY_SZULNAP
        '
        Me.GY_SZULNAP.AutoSize = True
        Me.GY_SZULNAP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.GY_SZULNAP.Location = New System.Drawing.Point(241, 19)
        Me.GY_SZULNAP.Name = "GY_SZULNAP"
        Me.GY_SZULNAP.Size = New System.Drawing.Size(21, 13)
        Me.GY_SZULNAP.TabIndex = 15
        Me.GY_SZULNAP.Text = "29"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(210, 19)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(25, 13)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "nap"
        '
        'GY_SZUL_HO
        '
        Me.GY_SZUL_HO.AutoSize = True
        Me.GY_SZUL_HO.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.GY_SZUL_HO.Location = New System.Drawing.Point(118, 19)
        Me.GY_SZUL_HO.Name = "GY_SZUL_HO"
        Me.GY_SZUL_HO.Size = New System.Drawing.Size(86, 13)
        Me.GY_SZUL_HO.TabIndex = 13
        Me.GY_SZUL_HO.Text = "SZÜL.HÓNAP"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(96, 19)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(19, 13)
        Me.Label14.TabIndex = 12
        Me.Label14.Text = "hó"
        '
        'GY_ANYJANEVE
        '
        Me.GY_ANYJANEVE.AutoSize = True
        Me.GY_ANYJANEVE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.GY_ANYJANEVE.Location = New System.Drawing.Point(87, 49)
        Me.GY_ANYJANEVE.Name = "GY_ANYJANEVE"
        Me.GY_ANYJANEVE.Size = New System.Drawing.Size(69, 13)
        Me.GY_ANYJANEVE.TabIndex = 7
        Me.GY_ANYJANEVE.Text = "ANYA NÉV"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(4, 49)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(63, 13)
        Me.Label11.TabIndex = 6
        Me.Label11.Text = "Anyja neve:"
        '
        'GY_TAJ
        '
        Me.GY_TAJ.AutoSize = True
        Me.GY_TAJ.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.GY_TAJ.Location = New System.Drawing.Point(87, 34)
        Me.GY_TAJ.Name = "GY_TAJ"
        Me.GY_TAJ.Size = New System.Drawing.Size(78, 13)
        Me.GY_TAJ.TabIndex = 5
        Me.GY_TAJ.Text = "000 000 000"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(3, 34)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(62, 13)
        Me.Label13.TabIndex = 4
        Me.Label13.Text = "TAJ száma:"
        '
        'GY_SZUL_EV
        '
        Me.GY_SZUL_EV.AutoSize = True
        Me.GY_SZUL_EV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.GY_SZUL_EV.Location = New System.Drawing.Point(55, 19)
        Me.GY_SZUL_EV.Name = "GY_SZUL_EV"
        Me.GY_SZUL_EV.Size = New System.Drawing.Size(35, 13)
        Me.GY_SZUL_EV.TabIndex = 3
        Me.GY_SZUL_EV.Text = "9999"
        '
        'GYERMEK_NEVE
        '
        Me.GYERMEK_NEVE.AutoSize = True
        Me.GYERMEK_NEVE.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.GYERMEK_NEVE.Location = New System.Drawing.Point(87, 4)
        Me.GYERMEK_NEVE.Name = "GYERMEK_NEVE"
        Me.GYERMEK_NEVE.Size = New System.Drawing.Size(32, 13)
        Me.GYERMEK_NEVE.TabIndex = 2
        Me.GYERMEK_NEVE.Text = "NÉV"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(4, 19)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(45, 13)
        Me.Label16.TabIndex = 1
        Me.Label16.Text = "Szül. év"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(4, 4)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(87, 13)
        Me.Label17.TabIndex = 0
        Me.Label17.Text = "A gyermek neve:"
        '
        'P_TIP1
        '
        Me.P_TIP1.Controls.Add(Me.Label34)
        Me.P_TIP1.Controls.Add(Me.KIJARHAT_IG)
        Me.P_TIP1.Controls.Add(Me.Label37)
        Me.P_TIP1.Controls.Add(Me.KIJARHAT_TOL)
        Me.P_TIP1.Controls.Add(Me.Label38)
        Me.P_TIP1.Controls.Add(Me.SZTPSZ)
        Me.P_TIP1.Controls.Add(Me.Label18)
        Me.P_TIP1.Controls.Add(Me.TP_KEZD_NAP)
        Me.P_TIP1.Controls.Add(Me.GroupBox2)
        Me.P_TIP1.Controls.Add(Me.Label21)
        Me.P_TIP1.Controls.Add(Me.BAL_DATE)
        Me.P_TIP1.Controls.Add(Me.TP_KEZD_HO)
        Me.P_TIP1.Controls.Add(Me.L5)
        Me.P_TIP1.Controls.Add(Me.Label23)
        Me.P_TIP1.Controls.Add(Me.UB_UZEMBEN)
        Me.P_TIP1.Controls.Add(Me.TP_KEZD_EV)
        Me.P_TIP1.Controls.Add(Me.UZ_BAL)
        Me.P_TIP1.Controls.Add(Me.Label25)
        Me.P_TIP1.Location = New System.Drawing.Point(12, 207)
        Me.P_TIP1.Name = "P_TIP1"
        Me.P_TIP1.Size = New System.Drawing.Size(413, 120)
        Me.P_TIP1.TabIndex = 3
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(375, 76)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(21, 13)
        Me.Label34.TabIndex = 71
        Me.Label34.Text = "-ig."
        '
        'KIJARHAT_IG
        '
        Me.KIJARHAT_IG.Location = New System.Drawing.Point(354, 73)
        Me.KIJARHAT_IG.Mask = "00"
        Me.KIJARHAT_IG.Name = "KIJARHAT_IG"
        Me.KIJARHAT_IG.Size = New System.Drawing.Size(20, 20)
        Me.KIJARHAT_IG.TabIndex = 6
        Me.KIJARHAT_IG.Text = "12"
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(329, 76)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(27, 13)
        Me.Label37.TabIndex = 69
        Me.Label37.Text = "-tól -"
        '
        'KIJARHAT_TOL
        '
        Me.KIJARHAT_TOL.Location = New System.Drawing.Point(308, 73)
        Me.KIJARHAT_TOL.Mask = "00"
        Me.KIJARHAT_TOL.Name = "KIJARHAT_TOL"
        Me.KIJARHAT_TOL.Size = New System.Drawing.Size(20, 20)
        Me.KIJARHAT_TOL.TabIndex = 5
        Me.KIJARHAT_TOL.Text = "08"
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Location = New System.Drawing.Point(262, 76)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(45, 13)
        Me.Label38.TabIndex = 67
        Me.Label38.Text = "Kijárhat:"
        '
        'SZTPSZ
        '
        Me.SZTPSZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SZTPSZ.FormattingEnabled = True
        Me.SZTPSZ.Items.AddRange(New Object() {"3510-140/a", "3517-140/a"})
        Me.SZTPSZ.Location = New System.Drawing.Point(114, 88)
        Me.SZTPSZ.Name = "SZTPSZ"
        Me.SZTPSZ.Size = New System.Drawing.Size(88, 21)
        Me.SZTPSZ.TabIndex = 23
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(4, 91)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(108, 13)
        Me.Label18.TabIndex = 22
        Me.Label18.Text = "Nyomtatvány száma: "
        '
        'TP_KEZD_NAP
        '
        Me.TP_KEZD_NAP.AutoSize = True
        Me.TP_KEZD_NAP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TP_KEZD_NAP.Location = New System.Drawing.Point(381, 7)
        Me.TP_KEZD_NAP.Name = "TP_KEZD_NAP"
        Me.TP_KEZD_NAP.Size = New System.Drawing.Size(21, 13)
        Me.TP_KEZD_NAP.TabIndex = 21
        Me.TP_KEZD_NAP.Text = "29"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.JARO1)
        Me.GroupBox2.Controls.Add(Me.FEKVO1)
        Me.GroupBox2.Location = New System.Drawing.Point(238, 23)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(163, 76)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        '
        'JARO1
        '
        Me.JARO1.AutoSize = True
        Me.JARO1.Checked = True
        Me.JARO1.Location = New System.Drawing.Point(7, 26)
        Me.JARO1.Name = "JARO1"
        Me.JARO1.Size = New System.Drawing.Size(72, 17)
        Me.JARO1.TabIndex = 1
        Me.JARO1.TabStop = True
        Me.JARO1.Text = "Járóbeteg"
        Me.JARO1.UseVisualStyleBackColor = True
        '
        'FEKVO1
        '
        Me.FEKVO1.AutoSize = True
        Me.FEKVO1.Location = New System.Drawing.Point(7, 9)
        Me.FEKVO1.Name = "FEKVO1"
        Me.FEKVO1.Size = New System.Drawing.Size(82, 17)
        Me.FEKVO1.TabIndex = 0
        Me.FEKVO1.Text = "Fekvőbeteg"
        Me.FEKVO1.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(350, 7)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(25, 13)
        Me.Label21.TabIndex = 20
        Me.Label21.Text = "nap"
        '
        'BAL_DATE
        '
        Me.BAL_DATE.CustomFormat = "yyyy.MM.dd"
        Me.BAL_DATE.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.BAL_DATE.Location = New System.Drawing.Point(93, 57)
        Me.BAL_DATE.Name = "BAL_DATE"
        Me.BAL_DATE.Size = New System.Drawing.Size(88, 20)
        Me.BAL_DATE.TabIndex = 2
        Me.BAL_DATE.Visible = False
        '
        'TP_KEZD_HO
        '
        Me.TP_KEZD_HO.AutoSize = True
        Me.TP_KEZD_HO.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TP_KEZD_HO.Location = New System.Drawing.Point(258, 7)
        Me.TP_KEZD_HO.Name = "TP_KEZD_HO"
        Me.TP_KEZD_HO.Size = New System.Drawing.Size(70, 13)
        Me.TP_KEZD_HO.TabIndex = 19
        Me.TP_KEZD_HO.Text = "KK.HÓNAP"
        '
        'L5
        '
        Me.L5.AutoSize = True
        Me.L5.Location = New System.Drawing.Point(4, 60)
        Me.L5.Name = "L5"
        Me.L5.Size = New System.Drawing.Size(83, 13)
        Me.L5.TabIndex = 18
        Me.L5.Text = "A baleset napja:"
        Me.L5.Visible = False
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(236, 7)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(19, 13)
        Me.Label23.TabIndex = 18
        Me.Label23.Text = "hó"
        '
        'UB_UZEMBEN
        '
        Me.UB_UZEMBEN.AutoSize = True
        Me.UB_UZEMBEN.Location = New System.Drawing.Point(7, 40)
        Me.UB_UZEMBEN.Name = "UB_UZEMBEN"
        Me.UB_UZEMBEN.Size = New System.Drawing.Size(168, 17)
        Me.UB_UZEMBEN.TabIndex = 1
        Me.UB_UZEMBEN.TabStop = False
        Me.UB_UZEMBEN.Text = "A baleset üzemen belül történt"
        Me.UB_UZEMBEN.UseVisualStyleBackColor = True
        Me.UB_UZEMBEN.Visible = False
        '
        'TP_KEZD_EV
        '
        Me.TP_KEZD_EV.AutoSize = True
        Me.TP_KEZD_EV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TP_KEZD_EV.Location = New System.Drawing.Point(195, 7)
        Me.TP_KEZD_EV.Name = "TP_KEZD_EV"
        Me.TP_KEZD_EV.Size = New System.Drawing.Size(35, 13)
        Me.TP_KEZD_EV.TabIndex = 17
        Me.TP_KEZD_EV.Text = "9999"
        '
        'UZ_BAL
        '
        Me.UZ_BAL.AutoSize = True
        Me.UZ_BAL.Location = New System.Drawing.Point(7, 23)
        Me.UZ_BAL.Name = "UZ_BAL"
        Me.UZ_BAL.Size = New System.Drawing.Size(225, 17)
        Me.UZ_BAL.TabIndex = 0
        Me.UZ_BAL.TabStop = False
        Me.UZ_BAL.Text = "A betegség üzemi baleset következménye"
        Me.UZ_BAL.UseVisualStyleBackColor = True
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(4, 7)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(185, 13)
        Me.Label25.TabIndex = 16
        Me.Label25.Text = "Keresőképtelen állományba véve:  év"
        '
        'P_TIP2
        '
        Me.P_TIP2.Controls.Add(Me.CB_NODATE)
        Me.P_TIP2.Controls.Add(Me.P_ID2)
        Me.P_TIP2.Controls.Add(Me.P_ID1)
        Me.P_TIP2.Controls.Add(Me.Label28)
        Me.P_TIP2.Controls.Add(Me.IDVEG)
        Me.P_TIP2.Controls.Add(Me.Label27)
        Me.P_TIP2.Controls.Add(Me.IDKEZD)
        Me.P_TIP2.Controls.Add(Me.Label26)
        Me.P_TIP2.Location = New System.Drawing.Point(12, 207)
        Me.P_TIP2.Name = "P_TIP2"
        Me.P_TIP2.Size = New System.Drawing.Size(578, 177)
        Me.P_TIP2.TabIndex = 4
        Me.P_TIP2.Visible = False
        '
        'CB_NODATE
        '
        Me.CB_NODATE.AutoSize = True
        Me.CB_NODATE.Location = New System.Drawing.Point(329, 4)
        Me.CB_NODATE.Name = "CB_NODATE"
        Me.CB_NODATE.Size = New System.Drawing.Size(142, 17)
        Me.CB_NODATE.TabIndex = 62
        Me.CB_NODATE.Text = "Dátumok nélküli nyomtat"
        Me.CB_NODATE.UseVisualStyleBackColor = True
        '
        'P_ID2
        '
        Me.P_ID2.Controls.Add(Me.Label30)
        Me.P_ID2.Controls.Add(Me.ID2KIJARHAT_IG)
        Me.P_ID2.Controls.Add(Me.Label32)
        Me.P_ID2.Controls.Add(Me.ID2KIJARHAT_TOL)
        Me.P_ID2.Controls.Add(Me.Label20)
        Me.P_ID2.Controls.Add(Me.ID2KORHAZBA)
        Me.P_ID2.Controls.Add(Me.ID2GYHELYRE)
        Me.P_ID2.Controls.Add(Me.L4)
        Me.P_ID2.Controls.Add(Me.ID2KORHAZBA_DT)
        Me.P_ID2.Controls.Add(Me.L3)
        Me.P_ID2.Controls.Add(Me.ID2GYHELYRE_DT)
        Me.P_ID2.Controls.Add(Me.Label50)
        Me.P_ID2.Controls.Add(Me.Label51)
        Me.P_ID2.Controls.Add(Me.ID2KEZDEV)
        Me.P_ID2.Controls.Add(Me.Label53)
        Me.P_ID2.Controls.Add(Me.ID2KEZDHO)
        Me.P_ID2.Controls.Add(Me.Label61)
        Me.P_ID2.Controls.Add(Me.ID2KEZDNAP)
        Me.P_ID2.Controls.Add(Me.GroupBox4)
        Me.P_ID2.Controls.Add(Me.Label63)
        Me.P_ID2.Controls.Add(Me.ID2VEGEV)
        Me.P_ID2.Controls.Add(Me.Label65)
        Me.P_ID2.Controls.Add(Me.ID2VEGHO)
        Me.P_ID2.Controls.Add(Me.Label68)
        Me.P_ID2.Controls.Add(Me.ID2VEGNAP)
        Me.P_ID2.Location = New System.Drawing.Point(225, 25)
        Me.P_ID2.Name = "P_ID2"
        Me.P_ID2.Size = New System.Drawing.Size(213, 149)
        Me.P_ID2.TabIndex = 61
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(116, 126)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(21, 13)
        Me.Label30.TabIndex = 70
        Me.Label30.Text = "-ig."
        '
        'ID2KIJARHAT_IG
        '
        Me.ID2KIJARHAT_IG.Location = New System.Drawing.Point(95, 123)
        Me.ID2KIJARHAT_IG.Mask = "00"
        Me.ID2KIJARHAT_IG.Name = "ID2KIJARHAT_IG"
        Me.ID2KIJARHAT_IG.Size = New System.Drawing.Size(20, 20)
        Me.ID2KIJARHAT_IG.TabIndex = 9
        Me.ID2KIJARHAT_IG.Text = "12"
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(70, 126)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(27, 13)
        Me.Label32.TabIndex = 68
        Me.Label32.Text = "-tól -"
        '
        'ID2KIJARHAT_TOL
        '
        Me.ID2KIJARHAT_TOL.Location = New System.Drawing.Point(49, 123)
        Me.ID2KIJARHAT_TOL.Mask = "00"
        Me.ID2KIJARHAT_TOL.Name = "ID2KIJARHAT_TOL"
        Me.ID2KIJARHAT_TOL.Size = New System.Drawing.Size(20, 20)
        Me.ID2KIJARHAT_TOL.TabIndex = 8
        Me.ID2KIJARHAT_TOL.Text = "08"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(3, 125)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(45, 13)
        Me.Label20.TabIndex = 62
        Me.Label20.Text = "Kijárhat:"
        '
        'ID2KORHAZBA
        '
        Me.ID2KORHAZBA.AutoSize = True
        Me.ID2KORHAZBA.Location = New System.Drawing.Point(6, 102)
        Me.ID2KORHAZBA.Name = "ID2KORHAZBA"
        Me.ID2KORHAZBA.Size = New System.Drawing.Size(89, 17)
        Me.ID2KORHAZBA.TabIndex = 6
        Me.ID2KORHAZBA.Text = "Kórházba ut.:"
        Me.ID2KORHAZBA.UseVisualStyleBackColor = True
        '
        'ID2GYHELYRE
        '
        Me.ID2GYHELYRE.AutoSize = True
        Me.ID2GYHELYRE.Location = New System.Drawing.Point(6, 80)
        Me.ID2GYHELYRE.Name = "ID2GYHELYRE"
        Me.ID2GYHELYRE.Size = New System.Drawing.Size(102, 17)
        Me.ID2GYHELYRE.TabIndex = 4
        Me.ID2GYHELYRE.Text = "Gyógyhelyre ut.:"
        Me.ID2GYHELYRE.UseVisualStyleBackColor = True
        '
        'L4
        '
        Me.L4.AutoSize = True
        Me.L4.Location = New System.Drawing.Point(190, 104)
        Me.L4.Name = "L4"
        Me.L4.Size = New System.Drawing.Size(16, 13)
        Me.L4.TabIndex = 60
        Me.L4.Text = "-n"
        Me.L4.Visible = False
        '
        'ID2KORHAZBA_DT
        '
        Me.ID2KORHAZBA_DT.CustomFormat = "yyyy.MM.dd"
        Me.ID2KORHAZBA_DT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.ID2KORHAZBA_DT.Location = New System.Drawing.Point(108, 101)
        Me.ID2KORHAZBA_DT.Name = "ID2KORHAZBA_DT"
        Me.ID2KORHAZBA_DT.Size = New System.Drawing.Size(80, 20)
        Me.ID2KORHAZBA_DT.TabIndex = 7
        Me.ID2KORHAZBA_DT.Visible = False
        '
        'L3
        '
        Me.L3.AutoSize = True
        Me.L3.Location = New System.Drawing.Point(190, 82)
        Me.L3.Name = "L3"
        Me.L3.Size = New System.Drawing.Size(16, 13)
        Me.L3.TabIndex = 57
        Me.L3.Text = "-n"
        Me.L3.Visible = False
        '
        'ID2GYHELYRE_DT
        '
        Me.ID2GYHELYRE_DT.CustomFormat = "yyyy.MM.dd"
        Me.ID2GYHELYRE_DT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.ID2GYHELYRE_DT.Location = New System.Drawing.Point(108, 79)
        Me.ID2GYHELYRE_DT.Name = "ID2GYHELYRE_DT"
        Me.ID2GYHELYRE_DT.Size = New System.Drawing.Size(80, 20)
        Me.ID2GYHELYRE_DT.TabIndex = 5
        Me.ID2GYHELYRE_DT.Visible = False
        '
        'Label50
        '
        Me.Label50.AutoSize = True
        Me.Label50.Location = New System.Drawing.Point(3, 0)
        Me.Label50.Name = "Label50"
        Me.Label50.Size = New System.Drawing.Size(37, 13)
        Me.Label50.TabIndex = 22
        Me.Label50.Text = "2. hét:"
        '
        'Label51
        '
        Me.Label51.AutoSize = True
        Me.Label51.Location = New System.Drawing.Point(46, 17)
        Me.Label51.Name = "Label51"
        Me.Label51.Size = New System.Drawing.Size(19, 13)
        Me.Label51.TabIndex = 23
        Me.Label51.Text = "év"
        '
        'ID2KEZDEV
        '
        Me.ID2KEZDEV.AutoSize = True
        Me.ID2KEZDEV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID2KEZDEV.Location = New System.Drawing.Point(5, 17)
        Me.ID2KEZDEV.Name = "ID2KEZDEV"
        Me.ID2KEZDEV.Size = New System.Drawing.Size(35, 13)
        Me.ID2KEZDEV.TabIndex = 24
        Me.ID2KEZDEV.Text = "9999"
        '
        'Label53
        '
        Me.Label53.AutoSize = True
        Me.Label53.Location = New System.Drawing.Point(101, 17)
        Me.Label53.Name = "Label53"
        Me.Label53.Size = New System.Drawing.Size(19, 13)
        Me.Label53.TabIndex = 25
        Me.Label53.Text = "hó"
        '
        'ID2KEZDHO
        '
        Me.ID2KEZDHO.AutoSize = True
        Me.ID2KEZDHO.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID2KEZDHO.Location = New System.Drawing.Point(71, 17)
        Me.ID2KEZDHO.Name = "ID2KEZDHO"
        Me.ID2KEZDHO.Size = New System.Drawing.Size(21, 13)
        Me.ID2KEZDHO.TabIndex = 26
        Me.ID2KEZDHO.Text = "12"
        '
        'Label61
        '
        Me.Label61.AutoSize = True
        Me.Label61.Location = New System.Drawing.Point(155, 17)
        Me.Label61.Name = "Label61"
        Me.Label61.Size = New System.Drawing.Size(21, 13)
        Me.Label61.TabIndex = 27
        Me.Label61.Text = "-tól"
        '
        'ID2KEZDNAP
        '
        Me.ID2KEZDNAP.AutoSize = True
        Me.ID2KEZDNAP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID2KEZDNAP.Location = New System.Drawing.Point(128, 17)
        Me.ID2KEZDNAP.Name = "ID2KEZDNAP"
        Me.ID2KEZDNAP.Size = New System.Drawing.Size(21, 13)
        Me.ID2KEZDNAP.TabIndex = 28
        Me.ID2KEZDNAP.Text = "29"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.JARO3)
        Me.GroupBox4.Controls.Add(Me.FEKVO3)
        Me.GroupBox4.Location = New System.Drawing.Point(6, 48)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(200, 31)
        Me.GroupBox4.TabIndex = 3
        Me.GroupBox4.TabStop = False
        '
        'JARO3
        '
        Me.JARO3.AutoSize = True
        Me.JARO3.Checked = True
        Me.JARO3.Location = New System.Drawing.Point(107, 9)
        Me.JARO3.Name = "JARO3"
        Me.JARO3.Size = New System.Drawing.Size(72, 17)
        Me.JARO3.TabIndex = 1
        Me.JARO3.TabStop = True
        Me.JARO3.Text = "Járóbeteg"
        Me.JARO3.UseVisualStyleBackColor = True
        '
        'FEKVO3
        '
        Me.FEKVO3.AutoSize = True
        Me.FEKVO3.Location = New System.Drawing.Point(7, 9)
        Me.FEKVO3.Name = "FEKVO3"
        Me.FEKVO3.Size = New System.Drawing.Size(82, 17)
        Me.FEKVO3.TabIndex = 0
        Me.FEKVO3.TabStop = True
        Me.FEKVO3.Text = "Fekvőbeteg"
        Me.FEKVO3.UseVisualStyleBackColor = True
        '
        'Label63
        '
        Me.Label63.AutoSize = True
        Me.Label63.Location = New System.Drawing.Point(46, 32)
        Me.Label63.Name = "Label63"
        Me.Label63.Size = New System.Drawing.Size(19, 13)
        Me.Label63.TabIndex = 37
        Me.Label63.Text = "év"
        '
        'ID2VEGEV
        '
        Me.ID2VEGEV.AutoSize = True
        Me.ID2VEGEV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID2VEGEV.Location = New System.Drawing.Point(5, 32)
        Me.ID2VEGEV.Name = "ID2VEGEV"
        Me.ID2VEGEV.Size = New System.Drawing.Size(35, 13)
        Me.ID2VEGEV.TabIndex = 38
        Me.ID2VEGEV.Text = "9999"
        '
        'Label65
        '
        Me.Label65.AutoSize = True
        Me.Label65.Location = New System.Drawing.Point(101, 32)
        Me.Label65.Name = "Label65"
        Me.Label65.Size = New System.Drawing.Size(19, 13)
        Me.Label65.TabIndex = 39
        Me.Label65.Text = "hó"
        '
        'ID2VEGHO
        '
        Me.ID2VEGHO.AutoSize = True
        Me.ID2VEGHO.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID2VEGHO.Location = New System.Drawing.Point(71, 32)
        Me.ID2VEGHO.Name = "ID2VEGHO"
        Me.ID2VEGHO.Size = New System.Drawing.Size(21, 13)
        Me.ID2VEGHO.TabIndex = 40
        Me.ID2VEGHO.Text = "12"
        '
        'Label68
        '
        Me.Label68.AutoSize = True
        Me.Label68.Location = New System.Drawing.Point(155, 32)
        Me.Label68.Name = "Label68"
        Me.Label68.Size = New System.Drawing.Size(18, 13)
        Me.Label68.TabIndex = 41
        Me.Label68.Text = "-ig"
        '
        'ID2VEGNAP
        '
        Me.ID2VEGNAP.AutoSize = True
        Me.ID2VEGNAP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID2VEGNAP.Location = New System.Drawing.Point(128, 32)
        Me.ID2VEGNAP.Name = "ID2VEGNAP"
        Me.ID2VEGNAP.Size = New System.Drawing.Size(21, 13)
        Me.ID2VEGNAP.TabIndex = 42
        Me.ID2VEGNAP.Text = "29"
        '
        'P_ID1
        '
        Me.P_ID1.Controls.Add(Me.Label24)
        Me.P_ID1.Controls.Add(Me.ID1KIJARHAT_IG)
        Me.P_ID1.Controls.Add(Me.Label22)
        Me.P_ID1.Controls.Add(Me.ID1KIJARHAT_TOL)
        Me.P_ID1.Controls.Add(Me.Label19)
        Me.P_ID1.Controls.Add(Me.ID1KORHAZBA)
        Me.P_ID1.Controls.Add(Me.ID1GYHELYRE)
        Me.P_ID1.Controls.Add(Me.L2)
        Me.P_ID1.Controls.Add(Me.ID1KORHAZBA_DT)
        Me.P_ID1.Controls.Add(Me.Label39)
        Me.P_ID1.Controls.Add(Me.L1)
        Me.P_ID1.Controls.Add(Me.ID1GYHELYRE_DT)
        Me.P_ID1.Controls.Add(Me.Label36)
        Me.P_ID1.Controls.Add(Me.Label29)
        Me.P_ID1.Controls.Add(Me.Label35)
        Me.P_ID1.Controls.Add(Me.ID1KEZDEV)
        Me.P_ID1.Controls.Add(Me.Label33)
        Me.P_ID1.Controls.Add(Me.ID1KEZDHO)
        Me.P_ID1.Controls.Add(Me.Label31)
        Me.P_ID1.Controls.Add(Me.ID1KEZDNAP)
        Me.P_ID1.Controls.Add(Me.GroupBox3)
        Me.P_ID1.Controls.Add(Me.Label48)
        Me.P_ID1.Controls.Add(Me.ID1VEGEV)
        Me.P_ID1.Controls.Add(Me.Label46)
        Me.P_ID1.Controls.Add(Me.ID1VEGHO)
        Me.P_ID1.Controls.Add(Me.Label44)
        Me.P_ID1.Controls.Add(Me.ID1VEGNAP)
        Me.P_ID1.Location = New System.Drawing.Point(1, 25)
        Me.P_ID1.Name = "P_ID1"
        Me.P_ID1.Size = New System.Drawing.Size(213, 149)
        Me.P_ID1.TabIndex = 55
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(116, 126)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(21, 13)
        Me.Label24.TabIndex = 66
        Me.Label24.Text = "-ig."
        '
        'ID1KIJARHAT_IG
        '
        Me.ID1KIJARHAT_IG.Location = New System.Drawing.Point(95, 123)
        Me.ID1KIJARHAT_IG.Mask = "00"
        Me.ID1KIJARHAT_IG.Name = "ID1KIJARHAT_IG"
        Me.ID1KIJARHAT_IG.Size = New System.Drawing.Size(20, 20)
        Me.ID1KIJARHAT_IG.TabIndex = 9
        Me.ID1KIJARHAT_IG.Text = "12"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(70, 126)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(27, 13)
        Me.Label22.TabIndex = 64
        Me.Label22.Text = "-tól -"
        '
        'ID1KIJARHAT_TOL
        '
        Me.ID1KIJARHAT_TOL.Location = New System.Drawing.Point(49, 123)
        Me.ID1KIJARHAT_TOL.Mask = "00"
        Me.ID1KIJARHAT_TOL.Name = "ID1KIJARHAT_TOL"
        Me.ID1KIJARHAT_TOL.Size = New System.Drawing.Size(20, 20)
        Me.ID1KIJARHAT_TOL.TabIndex = 8
        Me.ID1KIJARHAT_TOL.Text = "08"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(3, 126)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(45, 13)
        Me.Label19.TabIndex = 61
        Me.Label19.Text = "Kijárhat:"
        '
        'ID1KORHAZBA
        '
        Me.ID1KORHAZBA.AutoSize = True
        Me.ID1KORHAZBA.Location = New System.Drawing.Point(6, 102)
        Me.ID1KORHAZBA.Name = "ID1KORHAZBA"
        Me.ID1KORHAZBA.Size = New System.Drawing.Size(89, 17)
        Me.ID1KORHAZBA.TabIndex = 6
        Me.ID1KORHAZBA.Text = "Kórházba ut.:"
        Me.ID1KORHAZBA.UseVisualStyleBackColor = True
        '
        'ID1GYHELYRE
        '
        Me.ID1GYHELYRE.AutoSize = True
        Me.ID1GYHELYRE.Location = New System.Drawing.Point(6, 80)
        Me.ID1GYHELYRE.Name = "ID1GYHELYRE"
        Me.ID1GYHELYRE.Size = New System.Drawing.Size(102, 17)
        Me.ID1GYHELYRE.TabIndex = 4
        Me.ID1GYHELYRE.Text = "Gyógyhelyre ut.:"
        Me.ID1GYHELYRE.UseVisualStyleBackColor = True
        '
        'L2
        '
        Me.L2.AutoSize = True
        Me.L2.Location = New System.Drawing.Point(190, 104)
        Me.L2.Name = "L2"
        Me.L2.Size = New System.Drawing.Size(16, 13)
        Me.L2.TabIndex = 60
        Me.L2.Text = "-n"
        Me.L2.Visible = False
        '
        'ID1KORHAZBA_DT
        '
        Me.ID1KORHAZBA_DT.CustomFormat = "yyyy.MM.dd"
        Me.ID1KORHAZBA_DT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.ID1KORHAZBA_DT.Location = New System.Drawing.Point(108, 101)
        Me.ID1KORHAZBA_DT.Name = "ID1KORHAZBA_DT"
        Me.ID1KORHAZBA_DT.Size = New System.Drawing.Size(80, 20)
        Me.ID1KORHAZBA_DT.TabIndex = 7
        Me.ID1KORHAZBA_DT.Visible = False
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(3, 104)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(0, 13)
        Me.Label39.TabIndex = 58
        '
        'L1
        '
        Me.L1.AutoSize = True
        Me.L1.Location = New System.Drawing.Point(190, 82)
        Me.L1.Name = "L1"
        Me.L1.Size = New System.Drawing.Size(16, 13)
        Me.L1.TabIndex = 57
        Me.L1.Text = "-n"
        Me.L1.Visible = False
        '
        'ID1GYHELYRE_DT
        '
        Me.ID1GYHELYRE_DT.CustomFormat = "yyyy.MM.dd"
        Me.ID1GYHELYRE_DT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.ID1GYHELYRE_DT.Location = New System.Drawing.Point(108, 79)
        Me.ID1GYHELYRE_DT.Name = "ID1GYHELYRE_DT"
        Me.ID1GYHELYRE_DT.Size = New System.Drawing.Size(80, 20)
        Me.ID1GYHELYRE_DT.TabIndex = 5
        Me.ID1GYHELYRE_DT.Visible = False
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(3, 82)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(0, 13)
        Me.Label36.TabIndex = 43
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(3, 0)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(37, 13)
        Me.Label29.TabIndex = 22
        Me.Label29.Text = "1. hét:"
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(46, 17)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(19, 13)
        Me.Label35.TabIndex = 23
        Me.Label35.Text = "év"
        '
        'ID1KEZDEV
        '
        Me.ID1KEZDEV.AutoSize = True
        Me.ID1KEZDEV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID1KEZDEV.Location = New System.Drawing.Point(5, 17)
        Me.ID1KEZDEV.Name = "ID1KEZDEV"
        Me.ID1KEZDEV.Size = New System.Drawing.Size(35, 13)
        Me.ID1KEZDEV.TabIndex = 24
        Me.ID1KEZDEV.Text = "9999"
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(101, 17)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(19, 13)
        Me.Label33.TabIndex = 25
        Me.Label33.Text = "hó"
        '
        'ID1KEZDHO
        '
        Me.ID1KEZDHO.AutoSize = True
        Me.ID1KEZDHO.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID1KEZDHO.Location = New System.Drawing.Point(71, 17)
        Me.ID1KEZDHO.Name = "ID1KEZDHO"
        Me.ID1KEZDHO.Size = New System.Drawing.Size(21, 13)
        Me.ID1KEZDHO.TabIndex = 26
        Me.ID1KEZDHO.Text = "12"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(155, 17)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(21, 13)
        Me.Label31.TabIndex = 27
        Me.Label31.Text = "-tól"
        '
        'ID1KEZDNAP
        '
        Me.ID1KEZDNAP.AutoSize = True
        Me.ID1KEZDNAP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID1KEZDNAP.Location = New System.Drawing.Point(128, 17)
        Me.ID1KEZDNAP.Name = "ID1KEZDNAP"
        Me.ID1KEZDNAP.Size = New System.Drawing.Size(21, 13)
        Me.ID1KEZDNAP.TabIndex = 28
        Me.ID1KEZDNAP.Text = "29"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.JARO2)
        Me.GroupBox3.Controls.Add(Me.FEKVO2)
        Me.GroupBox3.Location = New System.Drawing.Point(6, 48)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(200, 31)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        '
        'JARO2
        '
        Me.JARO2.AutoSize = True
        Me.JARO2.Checked = True
        Me.JARO2.Location = New System.Drawing.Point(107, 9)
        Me.JARO2.Name = "JARO2"
        Me.JARO2.Size = New System.Drawing.Size(72, 17)
        Me.JARO2.TabIndex = 1
        Me.JARO2.TabStop = True
        Me.JARO2.Text = "Járóbeteg"
        Me.JARO2.UseVisualStyleBackColor = True
        '
        'FEKVO2
        '
        Me.FEKVO2.AutoSize = True
        Me.FEKVO2.Location = New System.Drawing.Point(7, 9)
        Me.FEKVO2.Name = "FEKVO2"
        Me.FEKVO2.Size = New System.Drawing.Size(82, 17)
        Me.FEKVO2.TabIndex = 0
        Me.FEKVO2.TabStop = True
        Me.FEKVO2.Text = "Fekvőbeteg"
        Me.FEKVO2.UseVisualStyleBackColor = True
        '
        'Label48
        '
        Me.Label48.AutoSize = True
        Me.Label48.Location = New System.Drawing.Point(46, 32)
        Me.Label48.Name = "Label48"
        Me.Label48.Size = New System.Drawing.Size(19, 13)
        Me.Label48.TabIndex = 37
        Me.Label48.Text = "év"
        '
        'ID1VEGEV
        '
        Me.ID1VEGEV.AutoSize = True
        Me.ID1VEGEV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID1VEGEV.Location = New System.Drawing.Point(5, 32)
        Me.ID1VEGEV.Name = "ID1VEGEV"
        Me.ID1VEGEV.Size = New System.Drawing.Size(35, 13)
        Me.ID1VEGEV.TabIndex = 38
        Me.ID1VEGEV.Text = "9999"
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Location = New System.Drawing.Point(101, 32)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(19, 13)
        Me.Label46.TabIndex = 39
        Me.Label46.Text = "hó"
        '
        'ID1VEGHO
        '
        Me.ID1VEGHO.AutoSize = True
        Me.ID1VEGHO.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID1VEGHO.Location = New System.Drawing.Point(71, 32)
        Me.ID1VEGHO.Name = "ID1VEGHO"
        Me.ID1VEGHO.Size = New System.Drawing.Size(21, 13)
        Me.ID1VEGHO.TabIndex = 40
        Me.ID1VEGHO.Text = "12"
        '
        'Label44
        '
        Me.Label44.AutoSize = True
        Me.Label44.Location = New System.Drawing.Point(155, 32)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(18, 13)
        Me.Label44.TabIndex = 41
        Me.Label44.Text = "-ig"
        '
        'ID1VEGNAP
        '
        Me.ID1VEGNAP.AutoSize = True
        Me.ID1VEGNAP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ID1VEGNAP.Location = New System.Drawing.Point(128, 32)
        Me.ID1VEGNAP.Name = "ID1VEGNAP"
        Me.ID1VEGNAP.Size = New System.Drawing.Size(21, 13)
        Me.ID1VEGNAP.TabIndex = 42
        Me.ID1VEGNAP.Text = "29"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(280, 4)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(18, 13)
        Me.Label28.TabIndex = 21
        Me.Label28.Text = "-ig"
        '
        'IDVEG
        '
        Me.IDVEG.CustomFormat = "yyyy.MM.dd"
        Me.IDVEG.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.IDVEG.Location = New System.Drawing.Point(183, 1)
        Me.IDVEG.Name = "IDVEG"
        Me.IDVEG.Size = New System.Drawing.Size(88, 20)
        Me.IDVEG.TabIndex = 2
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(153, 4)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(27, 13)
        Me.Label27.TabIndex = 19
        Me.Label27.Text = "-tól -"
        '
        'IDKEZD
        '
        Me.IDKEZD.CustomFormat = "yyyy.MM.dd"
        Me.IDKEZD.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.IDKEZD.Location = New System.Drawing.Point(56, 1)
        Me.IDKEZD.Name = "IDKEZD"
        Me.IDKEZD.Size = New System.Drawing.Size(88, 20)
        Me.IDKEZD.TabIndex = 1
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(3, 4)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(47, 13)
        Me.Label26.TabIndex = 17
        Me.Label26.Text = "Időszak:"
        '
        'KKEPESHO
        '
        Me.KKEPESHO.AutoSize = True
        Me.KKEPESHO.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.KKEPESHO.Location = New System.Drawing.Point(174, 387)
        Me.KKEPESHO.Name = "KKEPESHO"
        Me.KKEPESHO.Size = New System.Drawing.Size(70, 13)
        Me.KKEPESHO.TabIndex = 25
        Me.KKEPESHO.Text = "KV.HÓNAP"
        '
        'Label58
        '
        Me.Label58.AutoSize = True
        Me.Label58.Location = New System.Drawing.Point(152, 387)
        Me.Label58.Name = "Label58"
        Me.Label58.Size = New System.Drawing.Size(19, 13)
        Me.Label58.TabIndex = 24
        Me.Label58.Text = "hó"
        '
        'KKEPESEV
        '
        Me.KKEPESEV.AutoSize = True
        Me.KKEPESEV.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.KKEPESEV.Location = New System.Drawing.Point(111, 387)
        Me.KKEPESEV.Name = "KKEPESEV"
        Me.KKEPESEV.Size = New System.Drawing.Size(35, 13)
        Me.KKEPESEV.TabIndex = 23
        Me.KKEPESEV.Text = "9999"
        '
        'Label60
        '
        Me.Label60.AutoSize = True
        Me.Label60.Location = New System.Drawing.Point(15, 387)
        Me.Label60.Name = "Label60"
        Me.Label60.Size = New System.Drawing.Size(90, 13)
        Me.Label60.TabIndex = 22
        Me.Label60.Text = "Keresőképes:  év"
        '
        'NYOMTATAS
        '
        Me.NYOMTATAS.Location = New System.Drawing.Point(396, 455)
        Me.NYOMTATAS.Name = "NYOMTATAS"
        Me.NYOMTATAS.Size = New System.Drawing.Size(204, 23)
        Me.NYOMTATAS.TabIndex = 6
        Me.NYOMTATAS.Text = "Táppénzes papír nyomtatása"
        Me.NYOMTATAS.UseVisualStyleBackColor = True
        '
        'Label77
        '
        Me.Label77.AutoSize = True
        Me.Label77.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label77.ForeColor = System.Drawing.Color.Maroon
        Me.Label77.Location = New System.Drawing.Point(6, 435)
        Me.Label77.Name = "Label77"
        Me.Label77.Size = New System.Drawing.Size(593, 15)
        Me.Label77.TabIndex = 6
        Me.Label77.Text = "Helyezze a nyomtató megfelelő papírtálcájába a nyomtatványt, majd indítsa el a ny" & _
    "omtatást!"
        '
        'KKEPESNAP
        '
        Me.KKEPESNAP.AutoSize = True
        Me.KKEPESNAP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.KKEPESNAP.Location = New System.Drawing.Point(277, 387)
        Me.KKEPESNAP.Name = "KKEPESNAP"
        Me.KKEPESNAP.Size = New System.Drawing.Size(21, 13)
        Me.KKEPESNAP.TabIndex = 27
        Me.KKEPESNAP.Text = "29"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(246, 387)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(25, 13)
        Me.Label10.TabIndex = 26
        Me.Label10.Text = "nap"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(514, 12)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(76, 13)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Naplósorszám:"
        '
        'TP_NAPLOSSZ
        '
        Me.TP_NAPLOSSZ.AutoSize = True
        Me.TP_NAPLOSSZ.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TP_NAPLOSSZ.Location = New System.Drawing.Point(521, 25)
        Me.TP_NAPLOSSZ.Name = "TP_NAPLOSSZ"
        Me.TP_NAPLOSSZ.Size = New System.Drawing.Size(69, 29)
        Me.TP_NAPLOSSZ.TabIndex = 28
        Me.TP_NAPLOSSZ.Text = "8888"
        Me.TP_NAPLOSSZ.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'DestPrinter
        '
        Me.DestPrinter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DestPrinter.FormattingEnabled = True
        Me.DestPrinter.Items.AddRange(New Object() {"Alapértelmezett iratnyomtató", "Másodlagos iratnyomtató", "Alapértelmezett vény nyomtató"})
        Me.DestPrinter.Location = New System.Drawing.Point(125, 409)
        Me.DestPrinter.Name = "DestPrinter"
        Me.DestPrinter.Size = New System.Drawing.Size(173, 21)
        Me.DestPrinter.TabIndex = 5
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(9, 412)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(110, 13)
        Me.Label12.TabIndex = 30
        Me.Label12.Text = "A nyomtatás eszköze:"
        '
        'CB_Center
        '
        Me.CB_Center.AutoSize = True
        Me.CB_Center.Checked = True
        Me.CB_Center.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB_Center.Location = New System.Drawing.Point(341, 411)
        Me.CB_Center.Name = "CB_Center"
        Me.CB_Center.Size = New System.Drawing.Size(154, 17)
        Me.CB_Center.TabIndex = 31
        Me.CB_Center.Text = "Középreigazított nyomtatás"
        Me.CB_Center.UseVisualStyleBackColor = True
        '
        'MEGJNYOMTATAS
        '
        Me.MEGJNYOMTATAS.Location = New System.Drawing.Point(9, 455)
        Me.MEGJNYOMTATAS.Name = "MEGJNYOMTATAS"
        Me.MEGJNYOMTATAS.Size = New System.Drawing.Size(289, 23)
        Me.MEGJNYOMTATAS.TabIndex = 32
        Me.MEGJNYOMTATAS.Text = "Táppénz ellenőrzések/megjegyzések nyomtatása"
        Me.MEGJNYOMTATAS.UseVisualStyleBackColor = True
        '
        'TPNyomtatas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(604, 486)
        Me.Controls.Add(Me.MEGJNYOMTATAS)
        Me.Controls.Add(Me.CB_Center)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.DestPrinter)
        Me.Controls.Add(Me.TP_NAPLOSSZ)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.KKEPESNAP)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label77)
        Me.Controls.Add(Me.NYOMTATAS)
        Me.Controls.Add(Me.KKEPESHO)
        Me.Controls.Add(Me.Label58)
        Me.Controls.Add(Me.P_GY)
        Me.Controls.Add(Me.KKEPESEV)
        Me.Controls.Add(Me.P1)
        Me.Controls.Add(Me.Label60)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.P_TIP1)
        Me.Controls.Add(Me.P_TIP2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TPNyomtatas"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Táppénzes igazolások nyomtatása"
        Me.TopMost = True
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.P1.ResumeLayout(False)
        Me.P1.PerformLayout()
        Me.P_GY.ResumeLayout(False)
        Me.P_GY.PerformLayout()
        Me.P_TIP1.ResumeLayout(False)
        Me.P_TIP1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.P_TIP2.ResumeLayout(False)
        Me.P_TIP2.PerformLayout()
        Me.P_ID2.ResumeLayout(False)
        Me.P_ID2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.P_ID1.ResumeLayout(False)
        Me.P_ID1.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents NYTIP_K As System.Windows.Forms.RadioButton
    Friend WithEvents NYTIP_SZ As System.Windows.Forms.RadioButton
    Friend WithEvents P1 As System.Windows.Forms.Panel
    Friend WithEvents TAJ_SZAMA As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents SZUL_EVE As System.Windows.Forms.Label
    Friend WithEvents NEVE As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CIMSOR As System.Windows.Forms.Label
    Friend WithEvents TELEPULES As System.Windows.Forms.Label
    Friend WithEvents IRSZAM As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ANYJA_NEVE As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents P_GY As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GY_SZUL_HO As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents GY_ANYJANEVE As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents GY_TAJ As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents GY_SZUL_EV As System.Windows.Forms.Label
    Friend WithEvents GYERMEK_NEVE As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents KOV_VIZSG As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GY_SZULNAP As System.Windows.Forms.Label
    Friend WithEvents KOV_VIZSG_MEGJ As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents TP_JELL As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents P_TIP1 As System.Windows.Forms.Panel
    Friend WithEvents UZ_BAL As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents JARO1 As System.Windows.Forms.RadioButton
    Friend WithEvents FEKVO1 As System.Windows.Forms.RadioButton
    Friend WithEvents BAL_DATE As System.Windows.Forms.DateTimePicker
    Friend WithEvents L5 As System.Windows.Forms.Label
    Friend WithEvents UB_UZEMBEN As System.Windows.Forms.CheckBox
    Friend WithEvents TP_KEZD_NAP As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents TP_KEZD_HO As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents TP_KEZD_EV As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents P_TIP2 As System.Windows.Forms.Panel
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents IDVEG As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents IDKEZD As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents JARO2 As System.Windows.Forms.RadioButton
    Friend WithEvents FEKVO2 As System.Windows.Forms.RadioButton
    Friend WithEvents ID1KEZDNAP As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents ID1KEZDHO As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents ID1KEZDEV As System.Windows.Forms.Label
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents ID1VEGNAP As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents ID1VEGHO As System.Windows.Forms.Label
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents ID1VEGEV As System.Windows.Forms.Label
    Friend WithEvents Label48 As System.Windows.Forms.Label
    Friend WithEvents KKEPESHO As System.Windows.Forms.Label
    Friend WithEvents Label58 As System.Windows.Forms.Label
    Friend WithEvents KKEPESEV As System.Windows.Forms.Label
    Friend WithEvents Label60 As System.Windows.Forms.Label
    Friend WithEvents P_ID1 As System.Windows.Forms.Panel
    Friend WithEvents L1 As System.Windows.Forms.Label
    Friend WithEvents ID1GYHELYRE_DT As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents P_ID2 As System.Windows.Forms.Panel
    Friend WithEvents L4 As System.Windows.Forms.Label
    Friend WithEvents ID2KORHAZBA_DT As System.Windows.Forms.DateTimePicker
    Friend WithEvents L3 As System.Windows.Forms.Label
    Friend WithEvents ID2GYHELYRE_DT As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents Label51 As System.Windows.Forms.Label
    Friend WithEvents ID2KEZDEV As System.Windows.Forms.Label
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents ID2KEZDHO As System.Windows.Forms.Label
    Friend WithEvents Label61 As System.Windows.Forms.Label
    Friend WithEvents ID2KEZDNAP As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents JARO3 As System.Windows.Forms.RadioButton
    Friend WithEvents FEKVO3 As System.Windows.Forms.RadioButton
    Friend WithEvents Label63 As System.Windows.Forms.Label
    Friend WithEvents ID2VEGEV As System.Windows.Forms.Label
    Friend WithEvents Label65 As System.Windows.Forms.Label
    Friend WithEvents ID2VEGHO As System.Windows.Forms.Label
    Friend WithEvents Label68 As System.Windows.Forms.Label
    Friend WithEvents ID2VEGNAP As System.Windows.Forms.Label
    Friend WithEvents L2 As System.Windows.Forms.Label
    Friend WithEvents ID1KORHAZBA_DT As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents NYOMTATAS As System.Windows.Forms.Button
    Friend WithEvents Label77 As System.Windows.Forms.Label
    Friend WithEvents KKEPESNAP As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TP_NAPLOSSZ As System.Windows.Forms.Label
    Friend WithEvents ID1GYHELYRE As System.Windows.Forms.CheckBox
    Friend WithEvents ID2KORHAZBA As System.Windows.Forms.CheckBox
    Friend WithEvents ID2GYHELYRE As System.Windows.Forms.CheckBox
    Friend WithEvents ID1KORHAZBA As System.Windows.Forms.CheckBox
    Friend WithEvents DestPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents CB_Center As System.Windows.Forms.CheckBox
    Friend WithEvents SZTPSZ As System.Windows.Forms.ComboBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents ID2KIJARHAT_IG As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents ID2KIJARHAT_TOL As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents ID1KIJARHAT_IG As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents ID1KIJARHAT_TOL As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents KIJARHAT_IG As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents KIJARHAT_TOL As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents CB_NODATE As System.Windows.Forms.CheckBox
    Friend WithEvents MEGJNYOMTATAS As System.Windows.Forms.Button
    Friend WithEvents MUNKOR As System.Windows.Forms.Label
    Friend WithEvents Label41 As System.Windows.Forms.Label
End Class
