Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Expoziciok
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Expoziciok))
        Me.B_MKBE = New System.Windows.Forms.Button()
        Me.B_MHBE = New System.Windows.Forms.Button()
        Me.L_NEV = New System.Windows.Forms.Label()
        Me.L_BEOSZT = New System.Windows.Forms.Label()
        Me.L_MHELY = New System.Windows.Forms.Label()
        Me.P_MUNKAVEGZES = New System.Windows.Forms.Panel()
        Me.EXP5b_R = New System.Windows.Forms.CheckBox()
        Me.EXP5b_E = New System.Windows.Forms.CheckBox()
        Me.EXP5b = New System.Windows.Forms.Label()
        Me.EXP6_5 = New System.Windows.Forms.CheckBox()
        Me.EXP6_4 = New System.Windows.Forms.CheckBox()
        Me.EXP6_3 = New System.Windows.Forms.CheckBox()
        Me.EXP6_2 = New System.Windows.Forms.CheckBox()
        Me.EXP6_1 = New System.Windows.Forms.CheckBox()
        Me.EXP6_R = New System.Windows.Forms.CheckBox()
        Me.EXP6_E = New System.Windows.Forms.CheckBox()
        Me.EXP6 = New System.Windows.Forms.Label()
        Me.EXP5_R = New System.Windows.Forms.CheckBox()
        Me.EXP5_E = New System.Windows.Forms.CheckBox()
        Me.EXP5 = New System.Windows.Forms.Label()
        Me.EXP4_R = New System.Windows.Forms.CheckBox()
        Me.EXP4_E = New System.Windows.Forms.CheckBox()
        Me.EXP4 = New System.Windows.Forms.Label()
        Me.EXP2_6 = New System.Windows.Forms.CheckBox()
        Me.EXP3_4 = New System.Windows.Forms.CheckBox()
        Me.EXP3_3 = New System.Windows.Forms.CheckBox()
        Me.EXP3_2 = New System.Windows.Forms.CheckBox()
        Me.EXP3_1 = New System.Windows.Forms.CheckBox()
        Me.EXP2_5 = New System.Windows.Forms.CheckBox()
        Me.EXP2_4 = New System.Windows.Forms.CheckBox()
        Me.EXP2_3 = New System.Windows.Forms.CheckBox()
        Me.EXP2_2 = New System.Windows.Forms.CheckBox()
        Me.EXP2_1 = New System.Windows.Forms.CheckBox()
        Me.EXP1_3 = New System.Windows.Forms.CheckBox()
        Me.EXP1_2 = New System.Windows.Forms.CheckBox()
        Me.EXP1_1 = New System.Windows.Forms.CheckBox()
        Me.EXP3_R = New System.Windows.Forms.CheckBox()
        Me.EXP3_E = New System.Windows.Forms.CheckBox()
        Me.EXP3 = New System.Windows.Forms.Label()
        Me.EXP2_R = New System.Windows.Forms.CheckBox()
        Me.EXP2_E = New System.Windows.Forms.CheckBox()
        Me.EXP2 = New System.Windows.Forms.Label()
        Me.EXP1_R = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.EXP1_E = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.EXP1 = New System.Windows.Forms.Label()
        Me.P_FIZIKAI = New System.Windows.Forms.Panel()
        Me.EXP9_3 = New System.Windows.Forms.CheckBox()
        Me.EXP9_2 = New System.Windows.Forms.CheckBox()
        Me.EXP9_1 = New System.Windows.Forms.CheckBox()
        Me.EXP9_R = New System.Windows.Forms.CheckBox()
        Me.EXP9_E = New System.Windows.Forms.CheckBox()
        Me.EXP9 = New System.Windows.Forms.Label()
        Me.EXP8_2 = New System.Windows.Forms.CheckBox()
        Me.EXP8_1 = New System.Windows.Forms.CheckBox()
        Me.EXP8_R = New System.Windows.Forms.CheckBox()
        Me.EXP8_E = New System.Windows.Forms.CheckBox()
        Me.EXP8 = New System.Windows.Forms.Label()
        Me.EXP11_R = New System.Windows.Forms.CheckBox()
        Me.EXP11_E = New System.Windows.Forms.CheckBox()
        Me.EXP11 = New System.Windows.Forms.Label()
        Me.EXP10_4 = New System.Windows.Forms.CheckBox()
        Me.EXP10_3 = New System.Windows.Forms.CheckBox()
        Me.EXP10_2 = New System.Windows.Forms.CheckBox()
        Me.EXP10_1 = New System.Windows.Forms.CheckBox()
        Me.EXP7_2 = New System.Windows.Forms.CheckBox()
        Me.EXP7_1 = New System.Windows.Forms.CheckBox()
        Me.EXP10_R = New System.Windows.Forms.CheckBox()
        Me.EXP10_E = New System.Windows.Forms.CheckBox()
        Me.EXP10 = New System.Windows.Forms.Label()
        Me.EXP7_R = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.EXP7_E = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.EXP7 = New System.Windows.Forms.Label()
        Me.P_KEMIAI = New System.Windows.Forms.Panel()
        Me.CLB_KEMIAI = New System.Windows.Forms.CheckedListBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.P_BIOLOGIAI = New System.Windows.Forms.Panel()
        Me.CLB_BIOLOGIAI = New System.Windows.Forms.CheckedListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.B_OK = New System.Windows.Forms.Button()
        Me.P_MUNKAVEGZES.SuspendLayout()
        Me.P_FIZIKAI.SuspendLayout()
        Me.P_KEMIAI.SuspendLayout()
        Me.P_BIOLOGIAI.SuspendLayout()
        Me.SuspendLayout()
        '
        'B_MKBE
        '
        Me.B_MKBE.Enabled = False
        Me.B_MKBE.Location = New System.Drawing.Point(425, 7)
        Me.B_MKBE.Name = "B_MKBE"
        Me.B_MKBE.Size = New System.Drawing.Size(160, 42)
        Me.B_MKBE.TabIndex = 0
        Me.B_MKBE.Text = "Munkakörhöz kapcsolódó expozíciók beemelése"
        Me.B_MKBE.UseVisualStyleBackColor = True
        '
        'B_MHBE
        '
        Me.B_MHBE.Enabled = False
        Me.B_MHBE.Location = New System.Drawing.Point(590, 7)
        Me.B_MHBE.Name = "B_MHBE"
        Me.B_MHBE.Size = New System.Drawing.Size(165, 42)
        Me.B_MHBE.TabIndex = 1
        Me.B_MHBE.Text = "Munkahelyhez kapcsolódó expozíciók beemelése"
        Me.B_MHBE.UseVisualStyleBackColor = True
        '
        'L_NEV
        '
        Me.L_NEV.BackColor = System.Drawing.Color.LemonChiffon
        Me.L_NEV.Location = New System.Drawing.Point(12, 8)
        Me.L_NEV.Name = "L_NEV"
        Me.L_NEV.Size = New System.Drawing.Size(405, 18)
        Me.L_NEV.TabIndex = 2
        '
        'L_BEOSZT
        '
        Me.L_BEOSZT.BackColor = System.Drawing.Color.LemonChiffon
        Me.L_BEOSZT.Location = New System.Drawing.Point(12, 29)
        Me.L_BEOSZT.Name = "L_BEOSZT"
        Me.L_BEOSZT.Size = New System.Drawing.Size(200, 18)
        Me.L_BEOSZT.TabIndex = 3
        '
        'L_MHELY
        '
        Me.L_MHELY.BackColor = System.Drawing.Color.LemonChiffon
        Me.L_MHELY.Location = New System.Drawing.Point(217, 29)
        Me.L_MHELY.Name = "L_MHELY"
        Me.L_MHELY.Size = New System.Drawing.Size(200, 18)
        Me.L_MHELY.TabIndex = 4
        '
        'P_MUNKAVEGZES
        '
        Me.P_MUNKAVEGZES.AutoScroll = True
        Me.P_MUNKAVEGZES.BackColor = System.Drawing.Color.Azure
        Me.P_MUNKAVEGZES.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP5b_R)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP5b_E)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP5b)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP6_5)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP6_4)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP6_3)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP6_2)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP6_1)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP6_R)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP6_E)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP6)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP5_R)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP5_E)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP5)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP4_R)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP4_E)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP4)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2_6)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP3_4)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP3_3)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP3_2)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP3_1)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2_5)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2_4)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2_3)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2_2)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2_1)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP1_3)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP1_2)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP1_1)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP3_R)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP3_E)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP3)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2_R)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2_E)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP2)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP1_R)
        Me.P_MUNKAVEGZES.Controls.Add(Me.Label5)
        Me.P_MUNKAVEGZES.Controls.Add(Me.Label4)
        Me.P_MUNKAVEGZES.Controls.Add(Me.Label3)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP1_E)
        Me.P_MUNKAVEGZES.Controls.Add(Me.Label1)
        Me.P_MUNKAVEGZES.Controls.Add(Me.EXP1)
        Me.P_MUNKAVEGZES.Location = New System.Drawing.Point(12, 55)
        Me.P_MUNKAVEGZES.Name = "P_MUNKAVEGZES"
        Me.P_MUNKAVEGZES.Size = New System.Drawing.Size(740, 160)
        Me.P_MUNKAVEGZES.TabIndex = 5
        '
        'EXP5b_R
        '
        Me.EXP5b_R.AutoSize = True
        Me.EXP5b_R.Location = New System.Drawing.Point(670, 210)
        Me.EXP5b_R.Name = "EXP5b_R"
        Me.EXP5b_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP5b_R.TabIndex = 25
        Me.EXP5b_R.UseVisualStyleBackColor = True
        '
        'EXP5b_E
        '
        Me.EXP5b_E.AutoSize = True
        Me.EXP5b_E.Location = New System.Drawing.Point(588, 210)
        Me.EXP5b_E.Name = "EXP5b_E"
        Me.EXP5b_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP5b_E.TabIndex = 24
        Me.EXP5b_E.UseVisualStyleBackColor = True
        '
        'EXP5b
        '
        Me.EXP5b.BackColor = System.Drawing.Color.White
        Me.EXP5b.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP5b.Location = New System.Drawing.Point(14, 206)
        Me.EXP5b.Name = "EXP5b"
        Me.EXP5b.Size = New System.Drawing.Size(703, 22)
        Me.EXP5b.TabIndex = 38
        Me.EXP5b.Tag = "Munkavégzés"
        Me.EXP5b.Text = "Váltott műszakos munkavégzés"
        Me.EXP5b.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP6_5
        '
        Me.EXP6_5.AutoSize = True
        Me.EXP6_5.BackColor = System.Drawing.Color.White
        Me.EXP6_5.Location = New System.Drawing.Point(175, 265)
        Me.EXP6_5.Name = "EXP6_5"
        Me.EXP6_5.Size = New System.Drawing.Size(154, 19)
        Me.EXP6_5.TabIndex = 30
        Me.EXP6_5.Text = "Monoton munkavégzés"
        Me.EXP6_5.UseVisualStyleBackColor = False
        '
        'EXP6_4
        '
        Me.EXP6_4.AutoSize = True
        Me.EXP6_4.BackColor = System.Drawing.Color.White
        Me.EXP6_4.Location = New System.Drawing.Point(415, 248)
        Me.EXP6_4.Name = "EXP6_4"
        Me.EXP6_4.Size = New System.Drawing.Size(97, 19)
        Me.EXP6_4.TabIndex = 29
        Me.EXP6_4.Text = "Túlterheltség"
        Me.EXP6_4.UseVisualStyleBackColor = False
        '
        'EXP6_3
        '
        Me.EXP6_3.AutoSize = True
        Me.EXP6_3.BackColor = System.Drawing.Color.White
        Me.EXP6_3.Location = New System.Drawing.Point(175, 248)
        Me.EXP6_3.Name = "EXP6_3"
        Me.EXP6_3.Size = New System.Drawing.Size(199, 19)
        Me.EXP6_3.TabIndex = 28
        Me.EXP6_3.Text = "Időkényszer alatt végzett munka"
        Me.EXP6_3.UseVisualStyleBackColor = False
        '
        'EXP6_2
        '
        Me.EXP6_2.AutoSize = True
        Me.EXP6_2.BackColor = System.Drawing.Color.White
        Me.EXP6_2.Location = New System.Drawing.Point(415, 231)
        Me.EXP6_2.Name = "EXP6_2"
        Me.EXP6_2.Size = New System.Drawing.Size(131, 19)
        Me.EXP6_2.TabIndex = 27
        Me.EXP6_2.Text = "Tartós stresszhatás"
        Me.EXP6_2.UseVisualStyleBackColor = False
        '
        'EXP6_1
        '
        Me.EXP6_1.AutoSize = True
        Me.EXP6_1.BackColor = System.Drawing.Color.White
        Me.EXP6_1.Location = New System.Drawing.Point(175, 231)
        Me.EXP6_1.Name = "EXP6_1"
        Me.EXP6_1.Size = New System.Drawing.Size(207, 19)
        Me.EXP6_1.TabIndex = 26
        Me.EXP6_1.Text = "Fokozott figyelmet igénylő munka"
        Me.EXP6_1.UseVisualStyleBackColor = False
        '
        'EXP6_R
        '
        Me.EXP6_R.AutoSize = True
        Me.EXP6_R.Location = New System.Drawing.Point(670, 250)
        Me.EXP6_R.Name = "EXP6_R"
        Me.EXP6_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP6_R.TabIndex = 32
        Me.EXP6_R.UseVisualStyleBackColor = True
        '
        'EXP6_E
        '
        Me.EXP6_E.AutoSize = True
        Me.EXP6_E.Location = New System.Drawing.Point(588, 250)
        Me.EXP6_E.Name = "EXP6_E"
        Me.EXP6_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP6_E.TabIndex = 31
        Me.EXP6_E.UseVisualStyleBackColor = True
        '
        'EXP6
        '
        Me.EXP6.BackColor = System.Drawing.Color.White
        Me.EXP6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP6.Location = New System.Drawing.Point(14, 230)
        Me.EXP6.Name = "EXP6"
        Me.EXP6.Size = New System.Drawing.Size(703, 55)
        Me.EXP6.TabIndex = 35
        Me.EXP6.Tag = "Pszichoszociális"
        Me.EXP6.Text = "Pszichoszociális hatások"
        Me.EXP6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP5_R
        '
        Me.EXP5_R.AutoSize = True
        Me.EXP5_R.Location = New System.Drawing.Point(670, 186)
        Me.EXP5_R.Name = "EXP5_R"
        Me.EXP5_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP5_R.TabIndex = 23
        Me.EXP5_R.UseVisualStyleBackColor = True
        '
        'EXP5_E
        '
        Me.EXP5_E.AutoSize = True
        Me.EXP5_E.Location = New System.Drawing.Point(588, 186)
        Me.EXP5_E.Name = "EXP5_E"
        Me.EXP5_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP5_E.TabIndex = 22
        Me.EXP5_E.UseVisualStyleBackColor = True
        '
        'EXP5
        '
        Me.EXP5.BackColor = System.Drawing.Color.White
        Me.EXP5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP5.Location = New System.Drawing.Point(14, 182)
        Me.EXP5.Name = "EXP5"
        Me.EXP5.Size = New System.Drawing.Size(703, 22)
        Me.EXP5.TabIndex = 31
        Me.EXP5.Tag = "Munkavégzés"
        Me.EXP5.Text = "Éjszakai munkavégzés"
        Me.EXP5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP4_R
        '
        Me.EXP4_R.AutoSize = True
        Me.EXP4_R.Location = New System.Drawing.Point(670, 162)
        Me.EXP4_R.Name = "EXP4_R"
        Me.EXP4_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP4_R.TabIndex = 21
        Me.EXP4_R.Tag = ""
        Me.EXP4_R.UseVisualStyleBackColor = True
        '
        'EXP4_E
        '
        Me.EXP4_E.AutoSize = True
        Me.EXP4_E.Location = New System.Drawing.Point(588, 162)
        Me.EXP4_E.Name = "EXP4_E"
        Me.EXP4_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP4_E.TabIndex = 20
        Me.EXP4_E.Tag = ""
        Me.EXP4_E.UseVisualStyleBackColor = True
        '
        'EXP4
        '
        Me.EXP4.BackColor = System.Drawing.Color.White
        Me.EXP4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP4.Location = New System.Drawing.Point(14, 158)
        Me.EXP4.Name = "EXP4"
        Me.EXP4.Size = New System.Drawing.Size(703, 22)
        Me.EXP4.TabIndex = 28
        Me.EXP4.Tag = "Munkavégzés"
        Me.EXP4.Text = "Képernyős munkahely"
        Me.EXP4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP2_6
        '
        Me.EXP2_6.AutoSize = True
        Me.EXP2_6.BackColor = System.Drawing.Color.White
        Me.EXP2_6.Location = New System.Drawing.Point(415, 97)
        Me.EXP2_6.Name = "EXP2_6"
        Me.EXP2_6.Size = New System.Drawing.Size(95, 19)
        Me.EXP2_6.TabIndex = 11
        Me.EXP2_6.Text = "Búvármunka"
        Me.EXP2_6.UseVisualStyleBackColor = False
        '
        'EXP3_4
        '
        Me.EXP3_4.AutoSize = True
        Me.EXP3_4.BackColor = System.Drawing.Color.White
        Me.EXP3_4.Location = New System.Drawing.Point(175, 136)
        Me.EXP3_4.Name = "EXP3_4"
        Me.EXP3_4.Size = New System.Drawing.Size(258, 19)
        Me.EXP3_4.TabIndex = 17
        Me.EXP3_4.Tag = "Kényszertartás"
        Me.EXP3_4.Text = "Kényszertesthelyzet (görnyedés, guggolás)"
        Me.EXP3_4.UseVisualStyleBackColor = False
        '
        'EXP3_3
        '
        Me.EXP3_3.AutoSize = True
        Me.EXP3_3.BackColor = System.Drawing.Color.White
        Me.EXP3_3.Location = New System.Drawing.Point(415, 120)
        Me.EXP3_3.Name = "EXP3_3"
        Me.EXP3_3.Size = New System.Drawing.Size(56, 19)
        Me.EXP3_3.TabIndex = 16
        Me.EXP3_3.Text = "Járás"
        Me.EXP3_3.UseVisualStyleBackColor = False
        '
        'EXP3_2
        '
        Me.EXP3_2.AutoSize = True
        Me.EXP3_2.BackColor = System.Drawing.Color.White
        Me.EXP3_2.Location = New System.Drawing.Point(295, 120)
        Me.EXP3_2.Name = "EXP3_2"
        Me.EXP3_2.Size = New System.Drawing.Size(52, 19)
        Me.EXP3_2.TabIndex = 15
        Me.EXP3_2.Text = "Állás"
        Me.EXP3_2.UseVisualStyleBackColor = False
        '
        'EXP3_1
        '
        Me.EXP3_1.AutoSize = True
        Me.EXP3_1.BackColor = System.Drawing.Color.White
        Me.EXP3_1.Location = New System.Drawing.Point(175, 120)
        Me.EXP3_1.Name = "EXP3_1"
        Me.EXP3_1.Size = New System.Drawing.Size(51, 19)
        Me.EXP3_1.TabIndex = 14
        Me.EXP3_1.Text = "Ülés"
        Me.EXP3_1.UseVisualStyleBackColor = False
        '
        'EXP2_5
        '
        Me.EXP2_5.AutoSize = True
        Me.EXP2_5.BackColor = System.Drawing.Color.White
        Me.EXP2_5.Location = New System.Drawing.Point(175, 97)
        Me.EXP2_5.Name = "EXP2_5"
        Me.EXP2_5.Size = New System.Drawing.Size(165, 19)
        Me.EXP2_5.TabIndex = 10
        Me.EXP2_5.Text = "Villamosüzemi munkakör"
        Me.EXP2_5.UseVisualStyleBackColor = False
        '
        'EXP2_4
        '
        Me.EXP2_4.AutoSize = True
        Me.EXP2_4.BackColor = System.Drawing.Color.White
        Me.EXP2_4.Location = New System.Drawing.Point(415, 80)
        Me.EXP2_4.Name = "EXP2_4"
        Me.EXP2_4.Size = New System.Drawing.Size(168, 19)
        Me.EXP2_4.TabIndex = 9
        Me.EXP2_4.Text = "Mélybányászati munkakör"
        Me.EXP2_4.UseVisualStyleBackColor = False
        '
        'EXP2_3
        '
        Me.EXP2_3.AutoSize = True
        Me.EXP2_3.BackColor = System.Drawing.Color.White
        Me.EXP2_3.Location = New System.Drawing.Point(175, 80)
        Me.EXP2_3.Name = "EXP2_3"
        Me.EXP2_3.Size = New System.Drawing.Size(238, 19)
        Me.EXP2_3.TabIndex = 8
        Me.EXP2_3.Text = "Tűz- és robbanásveszéllyel járó munka"
        Me.EXP2_3.UseVisualStyleBackColor = False
        '
        'EXP2_2
        '
        Me.EXP2_2.AutoSize = True
        Me.EXP2_2.BackColor = System.Drawing.Color.White
        Me.EXP2_2.Location = New System.Drawing.Point(415, 63)
        Me.EXP2_2.Name = "EXP2_2"
        Me.EXP2_2.Size = New System.Drawing.Size(167, 19)
        Me.EXP2_2.TabIndex = 7
        Me.EXP2_2.Text = "Magasban végzett munka"
        Me.EXP2_2.UseVisualStyleBackColor = False
        '
        'EXP2_1
        '
        Me.EXP2_1.AutoSize = True
        Me.EXP2_1.BackColor = System.Drawing.Color.White
        Me.EXP2_1.Location = New System.Drawing.Point(175, 63)
        Me.EXP2_1.Name = "EXP2_1"
        Me.EXP2_1.Size = New System.Drawing.Size(230, 19)
        Me.EXP2_1.TabIndex = 6
        Me.EXP2_1.Tag = "Elektromos feszültség alatti munkavégzés"
        Me.EXP2_1.Text = "Elektromos feszültség alatti m.végzés"
        Me.EXP2_1.UseVisualStyleBackColor = False
        '
        'EXP1_3
        '
        Me.EXP1_3.AutoSize = True
        Me.EXP1_3.BackColor = System.Drawing.Color.White
        Me.EXP1_3.Location = New System.Drawing.Point(415, 40)
        Me.EXP1_3.Name = "EXP1_3"
        Me.EXP1_3.Size = New System.Drawing.Size(64, 19)
        Me.EXP1_3.TabIndex = 3
        Me.EXP1_3.Tag = "Kézi anyagmozgatás (>50 kP)"
        Me.EXP1_3.Text = ">50 kP"
        Me.EXP1_3.UseVisualStyleBackColor = False
        '
        'EXP1_2
        '
        Me.EXP1_2.AutoSize = True
        Me.EXP1_2.BackColor = System.Drawing.Color.White
        Me.EXP1_2.Location = New System.Drawing.Point(295, 40)
        Me.EXP1_2.Name = "EXP1_2"
        Me.EXP1_2.Size = New System.Drawing.Size(75, 19)
        Me.EXP1_2.TabIndex = 2
        Me.EXP1_2.Tag = "Kézi anyagmozgatás (20-50 kP)"
        Me.EXP1_2.Text = "20-50 kP"
        Me.EXP1_2.UseVisualStyleBackColor = False
        '
        'EXP1_1
        '
        Me.EXP1_1.AutoSize = True
        Me.EXP1_1.BackColor = System.Drawing.Color.White
        Me.EXP1_1.Location = New System.Drawing.Point(175, 40)
        Me.EXP1_1.Name = "EXP1_1"
        Me.EXP1_1.Size = New System.Drawing.Size(68, 19)
        Me.EXP1_1.TabIndex = 1
        Me.EXP1_1.Tag = "Kézi anyagmozgatás (5-20 kP)"
        Me.EXP1_1.Text = "5-20 kP"
        Me.EXP1_1.UseVisualStyleBackColor = False
        '
        'EXP3_R
        '
        Me.EXP3_R.AutoSize = True
        Me.EXP3_R.Location = New System.Drawing.Point(670, 130)
        Me.EXP3_R.Name = "EXP3_R"
        Me.EXP3_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP3_R.TabIndex = 19
        Me.EXP3_R.UseVisualStyleBackColor = True
        '
        'EXP3_E
        '
        Me.EXP3_E.AutoSize = True
        Me.EXP3_E.Location = New System.Drawing.Point(588, 130)
        Me.EXP3_E.Name = "EXP3_E"
        Me.EXP3_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP3_E.TabIndex = 18
        Me.EXP3_E.UseVisualStyleBackColor = True
        '
        'EXP3
        '
        Me.EXP3.BackColor = System.Drawing.Color.White
        Me.EXP3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP3.Location = New System.Drawing.Point(14, 119)
        Me.EXP3.Name = "EXP3"
        Me.EXP3.Size = New System.Drawing.Size(703, 37)
        Me.EXP3.TabIndex = 11
        Me.EXP3.Tag = "Munkavégzés"
        Me.EXP3.Text = "Testtartás / mozgás"
        Me.EXP3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP2_R
        '
        Me.EXP2_R.AutoSize = True
        Me.EXP2_R.Location = New System.Drawing.Point(670, 82)
        Me.EXP2_R.Name = "EXP2_R"
        Me.EXP2_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP2_R.TabIndex = 13
        Me.EXP2_R.UseVisualStyleBackColor = True
        '
        'EXP2_E
        '
        Me.EXP2_E.AutoSize = True
        Me.EXP2_E.Location = New System.Drawing.Point(588, 82)
        Me.EXP2_E.Name = "EXP2_E"
        Me.EXP2_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP2_E.TabIndex = 12
        Me.EXP2_E.UseVisualStyleBackColor = True
        '
        'EXP2
        '
        Me.EXP2.BackColor = System.Drawing.Color.White
        Me.EXP2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP2.Location = New System.Drawing.Point(14, 62)
        Me.EXP2.Name = "EXP2"
        Me.EXP2.Size = New System.Drawing.Size(703, 55)
        Me.EXP2.TabIndex = 8
        Me.EXP2.Tag = "Baleseti veszély"
        Me.EXP2.Text = "Fokozott baleseti veszély"
        Me.EXP2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP1_R
        '
        Me.EXP1_R.AutoSize = True
        Me.EXP1_R.Location = New System.Drawing.Point(670, 43)
        Me.EXP1_R.Name = "EXP1_R"
        Me.EXP1_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP1_R.TabIndex = 5
        Me.EXP1_R.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Wheat
        Me.Label5.Location = New System.Drawing.Point(637, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 17)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "egy részében"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Wheat
        Me.Label4.Location = New System.Drawing.Point(555, 20)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 17)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "egészében"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Wheat
        Me.Label3.Location = New System.Drawing.Point(555, 2)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(162, 16)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "A munkaidő"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'EXP1_E
        '
        Me.EXP1_E.AutoSize = True
        Me.EXP1_E.Location = New System.Drawing.Point(588, 43)
        Me.EXP1_E.Name = "EXP1_E"
        Me.EXP1_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP1_E.TabIndex = 4
        Me.EXP1_E.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.Location = New System.Drawing.Point(2, 2)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(495, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Munkavégzéssel, megterheléssel kapcsolatos egészségkárosító kockázatok:"
        '
        'EXP1
        '
        Me.EXP1.BackColor = System.Drawing.Color.White
        Me.EXP1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP1.Location = New System.Drawing.Point(14, 39)
        Me.EXP1.Name = "EXP1"
        Me.EXP1.Size = New System.Drawing.Size(703, 21)
        Me.EXP1.TabIndex = 2
        Me.EXP1.Tag = "Munkavégzés"
        Me.EXP1.Text = "Kézi anyagmozgatás"
        Me.EXP1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'P_FIZIKAI
        '
        Me.P_FIZIKAI.AutoScroll = True
        Me.P_FIZIKAI.BackColor = System.Drawing.Color.Azure
        Me.P_FIZIKAI.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_FIZIKAI.Controls.Add(Me.EXP9_3)
        Me.P_FIZIKAI.Controls.Add(Me.EXP9_2)
        Me.P_FIZIKAI.Controls.Add(Me.EXP9_1)
        Me.P_FIZIKAI.Controls.Add(Me.EXP9_R)
        Me.P_FIZIKAI.Controls.Add(Me.EXP9_E)
        Me.P_FIZIKAI.Controls.Add(Me.EXP9)
        Me.P_FIZIKAI.Controls.Add(Me.EXP8_2)
        Me.P_FIZIKAI.Controls.Add(Me.EXP8_1)
        Me.P_FIZIKAI.Controls.Add(Me.EXP8_R)
        Me.P_FIZIKAI.Controls.Add(Me.EXP8_E)
        Me.P_FIZIKAI.Controls.Add(Me.EXP8)
        Me.P_FIZIKAI.Controls.Add(Me.EXP11_R)
        Me.P_FIZIKAI.Controls.Add(Me.EXP11_E)
        Me.P_FIZIKAI.Controls.Add(Me.EXP11)
        Me.P_FIZIKAI.Controls.Add(Me.EXP10_4)
        Me.P_FIZIKAI.Controls.Add(Me.EXP10_3)
        Me.P_FIZIKAI.Controls.Add(Me.EXP10_2)
        Me.P_FIZIKAI.Controls.Add(Me.EXP10_1)
        Me.P_FIZIKAI.Controls.Add(Me.EXP7_2)
        Me.P_FIZIKAI.Controls.Add(Me.EXP7_1)
        Me.P_FIZIKAI.Controls.Add(Me.EXP10_R)
        Me.P_FIZIKAI.Controls.Add(Me.EXP10_E)
        Me.P_FIZIKAI.Controls.Add(Me.EXP10)
        Me.P_FIZIKAI.Controls.Add(Me.EXP7_R)
        Me.P_FIZIKAI.Controls.Add(Me.Label9)
        Me.P_FIZIKAI.Controls.Add(Me.Label10)
        Me.P_FIZIKAI.Controls.Add(Me.Label11)
        Me.P_FIZIKAI.Controls.Add(Me.EXP7_E)
        Me.P_FIZIKAI.Controls.Add(Me.Label12)
        Me.P_FIZIKAI.Controls.Add(Me.EXP7)
        Me.P_FIZIKAI.Location = New System.Drawing.Point(12, 221)
        Me.P_FIZIKAI.Name = "P_FIZIKAI"
        Me.P_FIZIKAI.Size = New System.Drawing.Size(740, 150)
        Me.P_FIZIKAI.TabIndex = 6
        '
        'EXP9_3
        '
        Me.EXP9_3.AutoSize = True
        Me.EXP9_3.BackColor = System.Drawing.Color.White
        Me.EXP9_3.Location = New System.Drawing.Point(415, 86)
        Me.EXP9_3.Name = "EXP9_3"
        Me.EXP9_3.Size = New System.Drawing.Size(102, 19)
        Me.EXP9_3.TabIndex = 42
        Me.EXP9_3.Tag = "Mikrohullámú sugárzás"
        Me.EXP9_3.Text = "Mikrohullámú"
        Me.EXP9_3.UseVisualStyleBackColor = False
        '
        'EXP9_2
        '
        Me.EXP9_2.AutoSize = True
        Me.EXP9_2.BackColor = System.Drawing.Color.White
        Me.EXP9_2.Location = New System.Drawing.Point(295, 86)
        Me.EXP9_2.Name = "EXP9_2"
        Me.EXP9_2.Size = New System.Drawing.Size(100, 19)
        Me.EXP9_2.TabIndex = 39
        Me.EXP9_2.Tag = "Egyéb, nem ionizáló sugárzás"
        Me.EXP9_2.Text = "Nem-ionizáló"
        Me.EXP9_2.UseVisualStyleBackColor = False
        '
        'EXP9_1
        '
        Me.EXP9_1.AutoSize = True
        Me.EXP9_1.BackColor = System.Drawing.Color.White
        Me.EXP9_1.Location = New System.Drawing.Point(175, 86)
        Me.EXP9_1.Name = "EXP9_1"
        Me.EXP9_1.Size = New System.Drawing.Size(69, 19)
        Me.EXP9_1.TabIndex = 37
        Me.EXP9_1.Tag = "Ionizáló sugárzás"
        Me.EXP9_1.Text = "Ionizáló"
        Me.EXP9_1.UseVisualStyleBackColor = False
        '
        'EXP9_R
        '
        Me.EXP9_R.AutoSize = True
        Me.EXP9_R.Location = New System.Drawing.Point(670, 89)
        Me.EXP9_R.Name = "EXP9_R"
        Me.EXP9_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP9_R.TabIndex = 41
        Me.EXP9_R.UseVisualStyleBackColor = True
        '
        'EXP9_E
        '
        Me.EXP9_E.AutoSize = True
        Me.EXP9_E.Location = New System.Drawing.Point(588, 89)
        Me.EXP9_E.Name = "EXP9_E"
        Me.EXP9_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP9_E.TabIndex = 40
        Me.EXP9_E.UseVisualStyleBackColor = True
        '
        'EXP9
        '
        Me.EXP9.BackColor = System.Drawing.Color.White
        Me.EXP9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP9.Location = New System.Drawing.Point(14, 85)
        Me.EXP9.Name = "EXP9"
        Me.EXP9.Size = New System.Drawing.Size(703, 21)
        Me.EXP9.TabIndex = 38
        Me.EXP9.Tag = "Fizikai"
        Me.EXP9.Text = "Sugárzás"
        Me.EXP9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP8_2
        '
        Me.EXP8_2.AutoSize = True
        Me.EXP8_2.BackColor = System.Drawing.Color.White
        Me.EXP8_2.Location = New System.Drawing.Point(415, 63)
        Me.EXP8_2.Name = "EXP8_2"
        Me.EXP8_2.Size = New System.Drawing.Size(97, 19)
        Me.EXP8_2.TabIndex = 34
        Me.EXP8_2.Tag = "Rezgés (kézre/karra ható)"
        Me.EXP8_2.Text = "Helyileg ható"
        Me.EXP8_2.UseVisualStyleBackColor = False
        '
        'EXP8_1
        '
        Me.EXP8_1.AutoSize = True
        Me.EXP8_1.BackColor = System.Drawing.Color.White
        Me.EXP8_1.Location = New System.Drawing.Point(175, 63)
        Me.EXP8_1.Name = "EXP8_1"
        Me.EXP8_1.Size = New System.Drawing.Size(120, 19)
        Me.EXP8_1.TabIndex = 32
        Me.EXP8_1.Tag = "Rezgés (egész testre ható)"
        Me.EXP8_1.Text = "Egész testre ható"
        Me.EXP8_1.UseVisualStyleBackColor = False
        '
        'EXP8_R
        '
        Me.EXP8_R.AutoSize = True
        Me.EXP8_R.Location = New System.Drawing.Point(670, 66)
        Me.EXP8_R.Name = "EXP8_R"
        Me.EXP8_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP8_R.TabIndex = 36
        Me.EXP8_R.UseVisualStyleBackColor = True
        '
        'EXP8_E
        '
        Me.EXP8_E.AutoSize = True
        Me.EXP8_E.Location = New System.Drawing.Point(588, 66)
        Me.EXP8_E.Name = "EXP8_E"
        Me.EXP8_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP8_E.TabIndex = 35
        Me.EXP8_E.UseVisualStyleBackColor = True
        '
        'EXP8
        '
        Me.EXP8.BackColor = System.Drawing.Color.White
        Me.EXP8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP8.Location = New System.Drawing.Point(14, 62)
        Me.EXP8.Name = "EXP8"
        Me.EXP8.Size = New System.Drawing.Size(703, 21)
        Me.EXP8.TabIndex = 33
        Me.EXP8.Tag = "Fizikai"
        Me.EXP8.Text = "Vibráció"
        Me.EXP8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP11_R
        '
        Me.EXP11_R.AutoSize = True
        Me.EXP11_R.Location = New System.Drawing.Point(670, 151)
        Me.EXP11_R.Name = "EXP11_R"
        Me.EXP11_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP11_R.TabIndex = 21
        Me.EXP11_R.UseVisualStyleBackColor = True
        '
        'EXP11_E
        '
        Me.EXP11_E.AutoSize = True
        Me.EXP11_E.Location = New System.Drawing.Point(588, 151)
        Me.EXP11_E.Name = "EXP11_E"
        Me.EXP11_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP11_E.TabIndex = 20
        Me.EXP11_E.UseVisualStyleBackColor = True
        '
        'EXP11
        '
        Me.EXP11.BackColor = System.Drawing.Color.White
        Me.EXP11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP11.Location = New System.Drawing.Point(14, 147)
        Me.EXP11.Name = "EXP11"
        Me.EXP11.Size = New System.Drawing.Size(703, 22)
        Me.EXP11.TabIndex = 28
        Me.EXP11.Tag = "Fizikai"
        Me.EXP11.Text = "Túlnyomás alatt végzett munka"
        Me.EXP11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP10_4
        '
        Me.EXP10_4.AutoSize = True
        Me.EXP10_4.BackColor = System.Drawing.Color.White
        Me.EXP10_4.Location = New System.Drawing.Point(175, 125)
        Me.EXP10_4.Name = "EXP10_4"
        Me.EXP10_4.Size = New System.Drawing.Size(114, 19)
        Me.EXP10_4.TabIndex = 17
        Me.EXP10_4.Tag = "Zajterhelés (100 dbAeq felett)"
        Me.EXP10_4.Text = "100 dbAeq felett"
        Me.EXP10_4.UseVisualStyleBackColor = False
        '
        'EXP10_3
        '
        Me.EXP10_3.AutoSize = True
        Me.EXP10_3.BackColor = System.Drawing.Color.White
        Me.EXP10_3.Location = New System.Drawing.Point(415, 109)
        Me.EXP10_3.Name = "EXP10_3"
        Me.EXP10_3.Size = New System.Drawing.Size(103, 19)
        Me.EXP10_3.TabIndex = 16
        Me.EXP10_3.Tag = "Zajterhelés (91-100 dbAeq)"
        Me.EXP10_3.Text = "91-100 dbAeq"
        Me.EXP10_3.UseVisualStyleBackColor = False
        '
        'EXP10_2
        '
        Me.EXP10_2.AutoSize = True
        Me.EXP10_2.BackColor = System.Drawing.Color.White
        Me.EXP10_2.Location = New System.Drawing.Point(295, 109)
        Me.EXP10_2.Name = "EXP10_2"
        Me.EXP10_2.Size = New System.Drawing.Size(96, 19)
        Me.EXP10_2.TabIndex = 15
        Me.EXP10_2.Tag = "Zajterhelés (86-90 dbAeq)"
        Me.EXP10_2.Text = "86-90 dbAeq"
        Me.EXP10_2.UseVisualStyleBackColor = False
        '
        'EXP10_1
        '
        Me.EXP10_1.AutoSize = True
        Me.EXP10_1.BackColor = System.Drawing.Color.White
        Me.EXP10_1.Location = New System.Drawing.Point(175, 109)
        Me.EXP10_1.Name = "EXP10_1"
        Me.EXP10_1.Size = New System.Drawing.Size(96, 19)
        Me.EXP10_1.TabIndex = 14
        Me.EXP10_1.Tag = "Zajterhelés (81-85 dbAeq)"
        Me.EXP10_1.Text = "81-85 dbAeq"
        Me.EXP10_1.UseVisualStyleBackColor = False
        '
        'EXP7_2
        '
        Me.EXP7_2.AutoSize = True
        Me.EXP7_2.BackColor = System.Drawing.Color.White
        Me.EXP7_2.Location = New System.Drawing.Point(415, 40)
        Me.EXP7_2.Name = "EXP7_2"
        Me.EXP7_2.Size = New System.Drawing.Size(86, 19)
        Me.EXP7_2.TabIndex = 3
        Me.EXP7_2.Text = "Hőterhelés"
        Me.EXP7_2.UseVisualStyleBackColor = False
        '
        'EXP7_1
        '
        Me.EXP7_1.AutoSize = True
        Me.EXP7_1.BackColor = System.Drawing.Color.White
        Me.EXP7_1.Location = New System.Drawing.Point(175, 40)
        Me.EXP7_1.Name = "EXP7_1"
        Me.EXP7_1.Size = New System.Drawing.Size(162, 19)
        Me.EXP7_1.TabIndex = 1
        Me.EXP7_1.Text = "Hidegben végzett munka"
        Me.EXP7_1.UseVisualStyleBackColor = False
        '
        'EXP10_R
        '
        Me.EXP10_R.AutoSize = True
        Me.EXP10_R.Location = New System.Drawing.Point(670, 119)
        Me.EXP10_R.Name = "EXP10_R"
        Me.EXP10_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP10_R.TabIndex = 19
        Me.EXP10_R.UseVisualStyleBackColor = True
        '
        'EXP10_E
        '
        Me.EXP10_E.AutoSize = True
        Me.EXP10_E.Location = New System.Drawing.Point(588, 119)
        Me.EXP10_E.Name = "EXP10_E"
        Me.EXP10_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP10_E.TabIndex = 18
        Me.EXP10_E.UseVisualStyleBackColor = True
        '
        'EXP10
        '
        Me.EXP10.BackColor = System.Drawing.Color.White
        Me.EXP10.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP10.Location = New System.Drawing.Point(14, 108)
        Me.EXP10.Name = "EXP10"
        Me.EXP10.Size = New System.Drawing.Size(703, 37)
        Me.EXP10.TabIndex = 11
        Me.EXP10.Tag = "Fizikai"
        Me.EXP10.Text = "Zaj"
        Me.EXP10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EXP7_R
        '
        Me.EXP7_R.AutoSize = True
        Me.EXP7_R.Location = New System.Drawing.Point(670, 43)
        Me.EXP7_R.Name = "EXP7_R"
        Me.EXP7_R.Size = New System.Drawing.Size(15, 14)
        Me.EXP7_R.TabIndex = 5
        Me.EXP7_R.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.Wheat
        Me.Label9.Location = New System.Drawing.Point(637, 20)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(80, 17)
        Me.Label9.TabIndex = 5
        Me.Label9.Text = "egy részében"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.Wheat
        Me.Label10.Location = New System.Drawing.Point(555, 20)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(80, 17)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "egészében"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.Wheat
        Me.Label11.Location = New System.Drawing.Point(555, 2)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(162, 16)
        Me.Label11.TabIndex = 3
        Me.Label11.Text = "A munkaidő"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'EXP7_E
        '
        Me.EXP7_E.AutoSize = True
        Me.EXP7_E.Location = New System.Drawing.Point(588, 43)
        Me.EXP7_E.Name = "EXP7_E"
        Me.EXP7_E.Size = New System.Drawing.Size(15, 14)
        Me.EXP7_E.TabIndex = 4
        Me.EXP7_E.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label12.Location = New System.Drawing.Point(2, 2)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(209, 15)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Fizikai hatások okozta terhelés:"
        '
        'EXP7
        '
        Me.EXP7.BackColor = System.Drawing.Color.White
        Me.EXP7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.EXP7.Location = New System.Drawing.Point(14, 39)
        Me.EXP7.Name = "EXP7"
        Me.EXP7.Size = New System.Drawing.Size(703, 21)
        Me.EXP7.TabIndex = 2
        Me.EXP7.Tag = "Fizikai"
        Me.EXP7.Text = "Hőmérséklet"
        Me.EXP7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'P_KEMIAI
        '
        Me.P_KEMIAI.AutoScroll = True
        Me.P_KEMIAI.BackColor = System.Drawing.Color.Azure
        Me.P_KEMIAI.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_KEMIAI.Controls.Add(Me.CLB_KEMIAI)
        Me.P_KEMIAI.Controls.Add(Me.Label16)
        Me.P_KEMIAI.Location = New System.Drawing.Point(12, 377)
        Me.P_KEMIAI.Name = "P_KEMIAI"
        Me.P_KEMIAI.Size = New System.Drawing.Size(365, 110)
        Me.P_KEMIAI.TabIndex = 7
        '
        'CLB_KEMIAI
        '
        Me.CLB_KEMIAI.ColumnWidth = 170
        Me.CLB_KEMIAI.FormattingEnabled = True
        Me.CLB_KEMIAI.Location = New System.Drawing.Point(3, 20)
        Me.CLB_KEMIAI.Name = "CLB_KEMIAI"
        Me.CLB_KEMIAI.Size = New System.Drawing.Size(357, 84)
        Me.CLB_KEMIAI.TabIndex = 1
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label16.Location = New System.Drawing.Point(2, 2)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(124, 15)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "Kémiai expoziciók"
        '
        'P_BIOLOGIAI
        '
        Me.P_BIOLOGIAI.AutoScroll = True
        Me.P_BIOLOGIAI.BackColor = System.Drawing.Color.Azure
        Me.P_BIOLOGIAI.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.P_BIOLOGIAI.Controls.Add(Me.CLB_BIOLOGIAI)
        Me.P_BIOLOGIAI.Controls.Add(Me.Label2)
        Me.P_BIOLOGIAI.Location = New System.Drawing.Point(387, 377)
        Me.P_BIOLOGIAI.Name = "P_BIOLOGIAI"
        Me.P_BIOLOGIAI.Size = New System.Drawing.Size(365, 110)
        Me.P_BIOLOGIAI.TabIndex = 8
        '
        'CLB_BIOLOGIAI
        '
        Me.CLB_BIOLOGIAI.ColumnWidth = 170
        Me.CLB_BIOLOGIAI.FormattingEnabled = True
        Me.CLB_BIOLOGIAI.Location = New System.Drawing.Point(3, 21)
        Me.CLB_BIOLOGIAI.Name = "CLB_BIOLOGIAI"
        Me.CLB_BIOLOGIAI.Size = New System.Drawing.Size(357, 84)
        Me.CLB_BIOLOGIAI.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label2.Location = New System.Drawing.Point(2, 2)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(136, 15)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Biológiai expoziciók"
        '
        'B_OK
        '
        Me.B_OK.Location = New System.Drawing.Point(590, 491)
        Me.B_OK.Name = "B_OK"
        Me.B_OK.Size = New System.Drawing.Size(162, 25)
        Me.B_OK.TabIndex = 9
        Me.B_OK.Text = "Expoziciók mentése"
        Me.B_OK.UseVisualStyleBackColor = True
        '
        'Expoziciok
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(764, 521)
        Me.Controls.Add(Me.B_OK)
        Me.Controls.Add(Me.P_BIOLOGIAI)
        Me.Controls.Add(Me.P_KEMIAI)
        Me.Controls.Add(Me.P_MUNKAVEGZES)
        Me.Controls.Add(Me.L_MHELY)
        Me.Controls.Add(Me.L_BEOSZT)
        Me.Controls.Add(Me.L_NEV)
        Me.Controls.Add(Me.B_MHBE)
        Me.Controls.Add(Me.B_MKBE)
        Me.Controls.Add(Me.P_FIZIKAI)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Expoziciok"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Expozició felmérés"
        Me.P_MUNKAVEGZES.ResumeLayout(False)
        Me.P_MUNKAVEGZES.PerformLayout()
        Me.P_FIZIKAI.ResumeLayout(False)
        Me.P_FIZIKAI.PerformLayout()
        Me.P_KEMIAI.ResumeLayout(False)
        Me.P_KEMIAI.PerformLayout()
        Me.P_BIOLOGIAI.ResumeLayout(False)
        Me.P_BIOLOGIAI.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents B_MKBE As System.Windows.Forms.Button
    Friend WithEvents B_MHBE As System.Windows.Forms.Button
    Friend WithEvents L_NEV As System.Windows.Forms.Label
    Friend WithEvents L_BEOSZT As System.Windows.Forms.Label
    Friend WithEvents L_MHELY As System.Windows.Forms.Label
    Friend WithEvents P_MUNKAVEGZES As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents EXP2_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP2_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP2 As System.Windows.Forms.Label
    Friend WithEvents EXP1_R As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents EXP1_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP1 As System.Windows.Forms.Label
    Friend WithEvents EXP3_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP3_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP3 As System.Windows.Forms.Label
    Friend WithEvents EXP1_3 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP1_2 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP1_1 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP2_5 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP2_4 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP2_3 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP2_2 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP2_1 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP3_4 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP3_3 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP3_2 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP3_1 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP2_6 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP4_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP4_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP4 As System.Windows.Forms.Label
    Friend WithEvents EXP5_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP5_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP5 As System.Windows.Forms.Label
    Friend WithEvents P_FIZIKAI As System.Windows.Forms.Panel
    Friend WithEvents EXP11_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP11_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP11 As System.Windows.Forms.Label
    Friend WithEvents EXP10_4 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP10_3 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP10_2 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP10_1 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP7_2 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP7_1 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP10_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP10_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP10 As System.Windows.Forms.Label
    Friend WithEvents EXP7_R As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents EXP7_E As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents EXP7 As System.Windows.Forms.Label
    Friend WithEvents EXP9_3 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP9_2 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP9_1 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP9_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP9_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP9 As System.Windows.Forms.Label
    Friend WithEvents EXP8_2 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP8_1 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP8_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP8_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP8 As System.Windows.Forms.Label
    Friend WithEvents EXP6_5 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP6_4 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP6_3 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP6_2 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP6_1 As System.Windows.Forms.CheckBox
    Friend WithEvents EXP6_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP6_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP6 As System.Windows.Forms.Label
    Friend WithEvents P_KEMIAI As System.Windows.Forms.Panel
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents CLB_KEMIAI As System.Windows.Forms.CheckedListBox
    Friend WithEvents P_BIOLOGIAI As System.Windows.Forms.Panel
    Friend WithEvents CLB_BIOLOGIAI As System.Windows.Forms.CheckedListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents B_OK As System.Windows.Forms.Button
    Friend WithEvents EXP5b_R As System.Windows.Forms.CheckBox
    Friend WithEvents EXP5b_E As System.Windows.Forms.CheckBox
    Friend WithEvents EXP5b As System.Windows.Forms.Label
End Class
