<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UgyeletTerv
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UgyeletTerv))
        Me.DateSel = New System.Windows.Forms.MonthCalendar()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.CB1 = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.CB2 = New System.Windows.Forms.CheckBox()
        Me.CB3 = New System.Windows.Forms.CheckBox()
        Me.CB4 = New System.Windows.Forms.CheckBox()
        Me.CB5 = New System.Windows.Forms.CheckBox()
        Me.CB6 = New System.Windows.Forms.CheckBox()
        Me.N11 = New System.Windows.Forms.Label()
        Me.O11 = New System.Windows.Forms.Label()
        Me.N12 = New System.Windows.Forms.Label()
        Me.O12 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.N22 = New System.Windows.Forms.Label()
        Me.O22 = New System.Windows.Forms.Label()
        Me.N21 = New System.Windows.Forms.Label()
        Me.O21 = New System.Windows.Forms.Label()
        Me.N20 = New System.Windows.Forms.Label()
        Me.O20 = New System.Windows.Forms.Label()
        Me.N32 = New System.Windows.Forms.Label()
        Me.O32 = New System.Windows.Forms.Label()
        Me.N31 = New System.Windows.Forms.Label()
        Me.O31 = New System.Windows.Forms.Label()
        Me.N30 = New System.Windows.Forms.Label()
        Me.O30 = New System.Windows.Forms.Label()
        Me.N42 = New System.Windows.Forms.Label()
        Me.O42 = New System.Windows.Forms.Label()
        Me.N41 = New System.Windows.Forms.Label()
        Me.O41 = New System.Windows.Forms.Label()
        Me.N40 = New System.Windows.Forms.Label()
        Me.O40 = New System.Windows.Forms.Label()
        Me.N52 = New System.Windows.Forms.Label()
        Me.O52 = New System.Windows.Forms.Label()
        Me.N51 = New System.Windows.Forms.Label()
        Me.O51 = New System.Windows.Forms.Label()
        Me.N50 = New System.Windows.Forms.Label()
        Me.O50 = New System.Windows.Forms.Label()
        Me.N62 = New System.Windows.Forms.Label()
        Me.O62 = New System.Windows.Forms.Label()
        Me.N61 = New System.Windows.Forms.Label()
        Me.O61 = New System.Windows.Forms.Label()
        Me.N60 = New System.Windows.Forms.Label()
        Me.O60 = New System.Windows.Forms.Label()
        Me.N72 = New System.Windows.Forms.Label()
        Me.O72 = New System.Windows.Forms.Label()
        Me.N71 = New System.Windows.Forms.Label()
        Me.O71 = New System.Windows.Forms.Label()
        Me.N70 = New System.Windows.Forms.Label()
        Me.O70 = New System.Windows.Forms.Label()
        Me.N73 = New System.Windows.Forms.Label()
        Me.O73 = New System.Windows.Forms.Label()
        Me.Label56 = New System.Windows.Forms.Label()
        Me.DateLine = New System.Windows.Forms.Label()
        Me.OrvosokList = New System.Windows.Forms.ListView()
        Me.Név = New System.Windows.Forms.ColumnHeader()
        Me.Óra = New System.Windows.Forms.ColumnHeader()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label57 = New System.Windows.Forms.Label()
        Me.B_SAVETERV = New System.Windows.Forms.Button()
        Me.B_PRINTTERV = New System.Windows.Forms.Button()
        Me.NoverekList = New System.Windows.Forms.ListView()
        Me.NNév = New System.Windows.Forms.ColumnHeader()
        Me.NÓra = New System.Windows.Forms.ColumnHeader()
        Me.B_PREVWEEK = New System.Windows.Forms.Button()
        Me.B_NEXTWEEK = New System.Windows.Forms.Button()
        Me.DragBox = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'DateSel
        '
        Me.DateSel.BackColor = System.Drawing.SystemColors.Info
        Me.DateSel.Location = New System.Drawing.Point(6, 3)
        Me.DateSel.Name = "DateSel"
        Me.DateSel.ShowWeekNumbers = True
        Me.DateSel.TabIndex = 0
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.MintCream
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label5.Location = New System.Drawing.Point(106, 189)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 23)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Hétfő"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.MintCream
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.Location = New System.Drawing.Point(212, 189)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 23)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Kedd"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.MintCream
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label2.Location = New System.Drawing.Point(318, 189)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 23)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Szerda"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.MintCream
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label3.Location = New System.Drawing.Point(424, 189)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 23)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Csütörtök"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.MintCream
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label4.Location = New System.Drawing.Point(530, 189)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 23)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Péntek"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.LavenderBlush
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label6.Location = New System.Drawing.Point(636, 189)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(100, 23)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Szombat"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.LavenderBlush
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label7.Location = New System.Drawing.Point(742, 189)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(100, 23)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Vasárnap"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'CB1
        '
        Me.CB1.AutoSize = True
        Me.CB1.Location = New System.Drawing.Point(149, 170)
        Me.CB1.Name = "CB1"
        Me.CB1.Size = New System.Drawing.Size(15, 14)
        Me.CB1.TabIndex = 15
        Me.CB1.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label8.Location = New System.Drawing.Point(10, 169)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(133, 13)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "Munkaszünet / ünnepnap:"
        '
        'CB2
        '
        Me.CB2.AutoSize = True
        Me.CB2.Location = New System.Drawing.Point(255, 170)
        Me.CB2.Name = "CB2"
        Me.CB2.Size = New System.Drawing.Size(15, 14)
        Me.CB2.TabIndex = 17
        Me.CB2.UseVisualStyleBackColor = True
        '
        'CB3
        '
        Me.CB3.AutoSize = True
        Me.CB3.Location = New System.Drawing.Point(361, 169)
        Me.CB3.Name = "CB3"
        Me.CB3.Size = New System.Drawing.Size(15, 14)
        Me.CB3.TabIndex = 18
        Me.CB3.UseVisualStyleBackColor = True
        '
        'CB4
        '
        Me.CB4.AutoSize = True
        Me.CB4.Location = New System.Drawing.Point(467, 170)
        Me.CB4.Name = "CB4"
        Me.CB4.Size = New System.Drawing.Size(15, 14)
        Me.CB4.TabIndex = 19
        Me.CB4.UseVisualStyleBackColor = True
        '
        'CB5
        '
        Me.CB5.AutoSize = True
        Me.CB5.Location = New System.Drawing.Point(573, 169)
        Me.CB5.Name = "CB5"
        Me.CB5.Size = New System.Drawing.Size(15, 14)
        Me.CB5.TabIndex = 20
        Me.CB5.UseVisualStyleBackColor = True
        '
        'CB6
        '
        Me.CB6.AutoSize = True
        Me.CB6.Checked = True
        Me.CB6.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB6.Location = New System.Drawing.Point(679, 169)
        Me.CB6.Name = "CB6"
        Me.CB6.Size = New System.Drawing.Size(15, 14)
        Me.CB6.TabIndex = 21
        Me.CB6.UseVisualStyleBackColor = True
        '
        'N11
        '
        Me.N11.BackColor = System.Drawing.Color.LightGray
        Me.N11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N11.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N11.Location = New System.Drawing.Point(106, 310)
        Me.N11.Name = "N11"
        Me.N11.Size = New System.Drawing.Size(100, 30)
        Me.N11.TabIndex = 26
        Me.N11.Text = "Nover"
        Me.N11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O11
        '
        Me.O11.BackColor = System.Drawing.Color.LightGray
        Me.O11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O11.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O11.Location = New System.Drawing.Point(106, 280)
        Me.O11.Name = "O11"
        Me.O11.Size = New System.Drawing.Size(100, 30)
        Me.O11.TabIndex = 25
        Me.O11.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N12
        '
        Me.N12.AllowDrop = True
        Me.N12.BackColor = System.Drawing.Color.White
        Me.N12.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N12.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N12.Location = New System.Drawing.Point(106, 375)
        Me.N12.Name = "N12"
        Me.N12.Size = New System.Drawing.Size(100, 30)
        Me.N12.TabIndex = 28
        Me.N12.Text = "Nover"
        Me.N12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O12
        '
        Me.O12.AllowDrop = True
        Me.O12.BackColor = System.Drawing.Color.White
        Me.O12.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O12.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O12.Location = New System.Drawing.Point(106, 345)
        Me.O12.Name = "O12"
        Me.O12.Size = New System.Drawing.Size(100, 30)
        Me.O12.TabIndex = 27
        Me.O12.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.ForeColor = System.Drawing.Color.Maroon
        Me.Label15.Location = New System.Drawing.Point(33, 216)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(70, 13)
        Me.Label15.TabIndex = 29
        Me.Label15.Text = "00:00 - 08:00"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.ForeColor = System.Drawing.Color.Maroon
        Me.Label16.Location = New System.Drawing.Point(33, 280)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(70, 13)
        Me.Label16.TabIndex = 30
        Me.Label16.Text = "08:00 - 16:00"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.ForeColor = System.Drawing.Color.Maroon
        Me.Label17.Location = New System.Drawing.Point(33, 345)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(70, 13)
        Me.Label17.TabIndex = 31
        Me.Label17.Text = "16:00 - 00:00"
        '
        'N22
        '
        Me.N22.AllowDrop = True
        Me.N22.BackColor = System.Drawing.Color.White
        Me.N22.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N22.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N22.Location = New System.Drawing.Point(212, 375)
        Me.N22.Name = "N22"
        Me.N22.Size = New System.Drawing.Size(100, 30)
        Me.N22.TabIndex = 37
        Me.N22.Text = "Nover"
        Me.N22.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O22
        '
        Me.O22.AllowDrop = True
        Me.O22.BackColor = System.Drawing.Color.White
        Me.O22.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O22.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O22.Location = New System.Drawing.Point(212, 345)
        Me.O22.Name = "O22"
        Me.O22.Size = New System.Drawing.Size(100, 30)
        Me.O22.TabIndex = 36
        Me.O22.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O22.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N21
        '
        Me.N21.BackColor = System.Drawing.Color.LightGray
        Me.N21.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N21.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N21.Location = New System.Drawing.Point(212, 310)
        Me.N21.Name = "N21"
        Me.N21.Size = New System.Drawing.Size(100, 30)
        Me.N21.TabIndex = 35
        Me.N21.Text = "Nover"
        Me.N21.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O21
        '
        Me.O21.BackColor = System.Drawing.Color.LightGray
        Me.O21.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O21.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O21.Location = New System.Drawing.Point(212, 280)
        Me.O21.Name = "O21"
        Me.O21.Size = New System.Drawing.Size(100, 30)
        Me.O21.TabIndex = 34
        Me.O21.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O21.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N20
        '
        Me.N20.AllowDrop = True
        Me.N20.BackColor = System.Drawing.Color.White
        Me.N20.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N20.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N20.Location = New System.Drawing.Point(212, 246)
        Me.N20.Name = "N20"
        Me.N20.Size = New System.Drawing.Size(100, 30)
        Me.N20.TabIndex = 33
        Me.N20.Text = "Nover"
        Me.N20.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O20
        '
        Me.O20.AllowDrop = True
        Me.O20.BackColor = System.Drawing.Color.White
        Me.O20.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O20.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O20.Location = New System.Drawing.Point(212, 216)
        Me.O20.Name = "O20"
        Me.O20.Size = New System.Drawing.Size(100, 30)
        Me.O20.TabIndex = 32
        Me.O20.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O20.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N32
        '
        Me.N32.AllowDrop = True
        Me.N32.BackColor = System.Drawing.Color.White
        Me.N32.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N32.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N32.Location = New System.Drawing.Point(318, 375)
        Me.N32.Name = "N32"
        Me.N32.Size = New System.Drawing.Size(100, 30)
        Me.N32.TabIndex = 43
        Me.N32.Text = "Nover"
        Me.N32.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O32
        '
        Me.O32.AllowDrop = True
        Me.O32.BackColor = System.Drawing.Color.White
        Me.O32.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O32.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O32.Location = New System.Drawing.Point(318, 345)
        Me.O32.Name = "O32"
        Me.O32.Size = New System.Drawing.Size(100, 30)
        Me.O32.TabIndex = 42
        Me.O32.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O32.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N31
        '
        Me.N31.BackColor = System.Drawing.Color.LightGray
        Me.N31.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N31.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N31.Location = New System.Drawing.Point(318, 310)
        Me.N31.Name = "N31"
        Me.N31.Size = New System.Drawing.Size(100, 30)
        Me.N31.TabIndex = 41
        Me.N31.Text = "Nover"
        Me.N31.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O31
        '
        Me.O31.BackColor = System.Drawing.Color.LightGray
        Me.O31.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O31.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O31.Location = New System.Drawing.Point(318, 280)
        Me.O31.Name = "O31"
        Me.O31.Size = New System.Drawing.Size(100, 30)
        Me.O31.TabIndex = 40
        Me.O31.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O31.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N30
        '
        Me.N30.AllowDrop = True
        Me.N30.BackColor = System.Drawing.Color.White
        Me.N30.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N30.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N30.Location = New System.Drawing.Point(318, 246)
        Me.N30.Name = "N30"
        Me.N30.Size = New System.Drawing.Size(100, 30)
        Me.N30.TabIndex = 39
        Me.N30.Text = "Nover"
        Me.N30.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O30
        '
        Me.O30.AllowDrop = True
        Me.O30.BackColor = System.Drawing.Color.White
        Me.O30.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O30.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O30.Location = New System.Drawing.Point(318, 216)
        Me.O30.Name = "O30"
        Me.O30.Size = New System.Drawing.Size(100, 30)
        Me.O30.TabIndex = 38
        Me.O30.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O30.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N42
        '
        Me.N42.AllowDrop = True
        Me.N42.BackColor = System.Drawing.Color.White
        Me.N42.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N42.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N42.Location = New System.Drawing.Point(424, 375)
        Me.N42.Name = "N42"
        Me.N42.Size = New System.Drawing.Size(100, 30)
        Me.N42.TabIndex = 49
        Me.N42.Text = "Nover"
        Me.N42.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O42
        '
        Me.O42.AllowDrop = True
        Me.O42.BackColor = System.Drawing.Color.White
        Me.O42.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O42.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O42.Location = New System.Drawing.Point(424, 345)
        Me.O42.Name = "O42"
        Me.O42.Size = New System.Drawing.Size(100, 30)
        Me.O42.TabIndex = 48
        Me.O42.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O42.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N41
        '
        Me.N41.BackColor = System.Drawing.Color.LightGray
        Me.N41.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N41.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N41.Location = New System.Drawing.Point(424, 310)
        Me.N41.Name = "N41"
        Me.N41.Size = New System.Drawing.Size(100, 30)
        Me.N41.TabIndex = 47
        Me.N41.Text = "Nover"
        Me.N41.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O41
        '
        Me.O41.BackColor = System.Drawing.Color.LightGray
        Me.O41.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O41.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O41.Location = New System.Drawing.Point(424, 280)
        Me.O41.Name = "O41"
        Me.O41.Size = New System.Drawing.Size(100, 30)
        Me.O41.TabIndex = 46
        Me.O41.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O41.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N40
        '
        Me.N40.AllowDrop = True
        Me.N40.BackColor = System.Drawing.Color.White
        Me.N40.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N40.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N40.Location = New System.Drawing.Point(424, 246)
        Me.N40.Name = "N40"
        Me.N40.Size = New System.Drawing.Size(100, 30)
        Me.N40.TabIndex = 45
        Me.N40.Text = "Nover"
        Me.N40.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O40
        '
        Me.O40.AllowDrop = True
        Me.O40.BackColor = System.Drawing.Color.White
        Me.O40.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O40.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O40.Location = New System.Drawing.Point(424, 216)
        Me.O40.Name = "O40"
        Me.O40.Size = New System.Drawing.Size(100, 30)
        Me.O40.TabIndex = 44
        Me.O40.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O40.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N52
        '
        Me.N52.AllowDrop = True
        Me.N52.BackColor = System.Drawing.Color.White
        Me.N52.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N52.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N52.Location = New System.Drawing.Point(530, 375)
        Me.N52.Name = "N52"
        Me.N52.Size = New System.Drawing.Size(100, 30)
        Me.N52.TabIndex = 55
        Me.N52.Text = "Nover"
        Me.N52.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O52
        '
        Me.O52.AllowDrop = True
        Me.O52.BackColor = System.Drawing.Color.White
        Me.O52.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O52.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O52.Location = New System.Drawing.Point(530, 345)
        Me.O52.Name = "O52"
        Me.O52.Size = New System.Drawing.Size(100, 30)
        Me.O52.TabIndex = 54
        Me.O52.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O52.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N51
        '
        Me.N51.BackColor = System.Drawing.Color.LightGray
        Me.N51.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N51.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N51.Location = New System.Drawing.Point(530, 310)
        Me.N51.Name = "N51"
        Me.N51.Size = New System.Drawing.Size(100, 30)
        Me.N51.TabIndex = 53
        Me.N51.Text = "Nover"
        Me.N51.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O51
        '
        Me.O51.BackColor = System.Drawing.Color.LightGray
        Me.O51.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O51.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O51.Location = New System.Drawing.Point(530, 280)
        Me.O51.Name = "O51"
        Me.O51.Size = New System.Drawing.Size(100, 30)
        Me.O51.TabIndex = 52
        Me.O51.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O51.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N50
        '
        Me.N50.AllowDrop = True
        Me.N50.BackColor = System.Drawing.Color.White
        Me.N50.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N50.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N50.Location = New System.Drawing.Point(530, 246)
        Me.N50.Name = "N50"
        Me.N50.Size = New System.Drawing.Size(100, 30)
        Me.N50.TabIndex = 51
        Me.N50.Text = "Nover"
        Me.N50.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O50
        '
        Me.O50.AllowDrop = True
        Me.O50.BackColor = System.Drawing.Color.White
        Me.O50.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O50.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O50.Location = New System.Drawing.Point(530, 216)
        Me.O50.Name = "O50"
        Me.O50.Size = New System.Drawing.Size(100, 30)
        Me.O50.TabIndex = 50
        Me.O50.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O50.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N62
        '
        Me.N62.AllowDrop = True
        Me.N62.BackColor = System.Drawing.Color.White
        Me.N62.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N62.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N62.Location = New System.Drawing.Point(636, 375)
        Me.N62.Name = "N62"
        Me.N62.Size = New System.Drawing.Size(100, 30)
        Me.N62.TabIndex = 61
        Me.N62.Text = "Nover"
        Me.N62.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O62
        '
        Me.O62.AllowDrop = True
        Me.O62.BackColor = System.Drawing.Color.White
        Me.O62.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O62.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O62.Location = New System.Drawing.Point(636, 345)
        Me.O62.Name = "O62"
        Me.O62.Size = New System.Drawing.Size(100, 30)
        Me.O62.TabIndex = 60
        Me.O62.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O62.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N61
        '
        Me.N61.AllowDrop = True
        Me.N61.BackColor = System.Drawing.Color.White
        Me.N61.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N61.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N61.Location = New System.Drawing.Point(636, 310)
        Me.N61.Name = "N61"
        Me.N61.Size = New System.Drawing.Size(100, 30)
        Me.N61.TabIndex = 59
        Me.N61.Text = "Nover"
        Me.N61.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O61
        '
        Me.O61.AllowDrop = True
        Me.O61.BackColor = System.Drawing.Color.White
        Me.O61.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O61.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O61.Location = New System.Drawing.Point(636, 280)
        Me.O61.Name = "O61"
        Me.O61.Size = New System.Drawing.Size(100, 30)
        Me.O61.TabIndex = 58
        Me.O61.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O61.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N60
        '
        Me.N60.AllowDrop = True
        Me.N60.BackColor = System.Drawing.Color.White
        Me.N60.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N60.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N60.Location = New System.Drawing.Point(636, 246)
        Me.N60.Name = "N60"
        Me.N60.Size = New System.Drawing.Size(100, 30)
        Me.N60.TabIndex = 57
        Me.N60.Text = "Nover"
        Me.N60.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O60
        '
        Me.O60.AllowDrop = True
        Me.O60.BackColor = System.Drawing.Color.White
        Me.O60.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O60.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O60.Location = New System.Drawing.Point(636, 216)
        Me.O60.Name = "O60"
        Me.O60.Size = New System.Drawing.Size(100, 30)
        Me.O60.TabIndex = 56
        Me.O60.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O60.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N72
        '
        Me.N72.AllowDrop = True
        Me.N72.BackColor = System.Drawing.Color.White
        Me.N72.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N72.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N72.Location = New System.Drawing.Point(742, 375)
        Me.N72.Name = "N72"
        Me.N72.Size = New System.Drawing.Size(100, 30)
        Me.N72.TabIndex = 67
        Me.N72.Text = "Nover"
        Me.N72.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O72
        '
        Me.O72.AllowDrop = True
        Me.O72.BackColor = System.Drawing.Color.White
        Me.O72.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O72.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O72.Location = New System.Drawing.Point(742, 345)
        Me.O72.Name = "O72"
        Me.O72.Size = New System.Drawing.Size(100, 30)
        Me.O72.TabIndex = 66
        Me.O72.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O72.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N71
        '
        Me.N71.AllowDrop = True
        Me.N71.BackColor = System.Drawing.Color.White
        Me.N71.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N71.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N71.Location = New System.Drawing.Point(742, 310)
        Me.N71.Name = "N71"
        Me.N71.Size = New System.Drawing.Size(100, 30)
        Me.N71.TabIndex = 65
        Me.N71.Text = "Nover"
        Me.N71.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O71
        '
        Me.O71.AllowDrop = True
        Me.O71.BackColor = System.Drawing.Color.White
        Me.O71.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O71.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O71.Location = New System.Drawing.Point(742, 280)
        Me.O71.Name = "O71"
        Me.O71.Size = New System.Drawing.Size(100, 30)
        Me.O71.TabIndex = 64
        Me.O71.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O71.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N70
        '
        Me.N70.AllowDrop = True
        Me.N70.BackColor = System.Drawing.Color.White
        Me.N70.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N70.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N70.Location = New System.Drawing.Point(742, 246)
        Me.N70.Name = "N70"
        Me.N70.Size = New System.Drawing.Size(100, 30)
        Me.N70.TabIndex = 63
        Me.N70.Text = "Nover"
        Me.N70.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O70
        '
        Me.O70.AllowDrop = True
        Me.O70.BackColor = System.Drawing.Color.White
        Me.O70.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O70.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O70.Location = New System.Drawing.Point(742, 216)
        Me.O70.Name = "O70"
        Me.O70.Size = New System.Drawing.Size(100, 30)
        Me.O70.TabIndex = 62
        Me.O70.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O70.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'N73
        '
        Me.N73.AllowDrop = True
        Me.N73.BackColor = System.Drawing.Color.White
        Me.N73.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.N73.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.N73.Location = New System.Drawing.Point(742, 440)
        Me.N73.Name = "N73"
        Me.N73.Size = New System.Drawing.Size(100, 30)
        Me.N73.TabIndex = 69
        Me.N73.Text = "Nover"
        Me.N73.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'O73
        '
        Me.O73.AllowDrop = True
        Me.O73.BackColor = System.Drawing.Color.White
        Me.O73.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.O73.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.O73.Location = New System.Drawing.Point(742, 410)
        Me.O73.Name = "O73"
        Me.O73.Size = New System.Drawing.Size(100, 30)
        Me.O73.TabIndex = 68
        Me.O73.Text = "Orv" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pecset"
        Me.O73.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label56
        '
        Me.Label56.AutoSize = True
        Me.Label56.ForeColor = System.Drawing.Color.Maroon
        Me.Label56.Location = New System.Drawing.Point(666, 414)
        Me.Label56.Name = "Label56"
        Me.Label56.Size = New System.Drawing.Size(70, 26)
        Me.Label56.TabIndex = 70
        Me.Label56.Text = "Hétfő" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "00:00 - 08:00"
        Me.Label56.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'DateLine
        '
        Me.DateLine.BackColor = System.Drawing.Color.NavajoWhite
        Me.DateLine.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.DateLine.Location = New System.Drawing.Point(209, 143)
        Me.DateLine.Name = "DateLine"
        Me.DateLine.Size = New System.Drawing.Size(633, 23)
        Me.DateLine.TabIndex = 71
        Me.DateLine.Text = "Év / Hó /Hét"
        Me.DateLine.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'OrvosokList
        '
        Me.OrvosokList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Név, Me.Óra})
        Me.OrvosokList.GridLines = True
        Me.OrvosokList.Location = New System.Drawing.Point(211, 25)
        Me.OrvosokList.MultiSelect = False
        Me.OrvosokList.Name = "OrvosokList"
        Me.OrvosokList.Size = New System.Drawing.Size(306, 113)
        Me.OrvosokList.TabIndex = 72
        Me.OrvosokList.UseCompatibleStateImageBehavior = False
        Me.OrvosokList.View = System.Windows.Forms.View.Details
        '
        'Név
        '
        Me.Név.Text = "Név, pecsétszám"
        Me.Név.Width = 185
        '
        'Óra
        '
        Me.Óra.Text = "Havi ügyeleti óra"
        Me.Óra.Width = 95
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label10.Location = New System.Drawing.Point(208, 9)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(54, 13)
        Me.Label10.TabIndex = 73
        Me.Label10.Text = "Orvosok"
        '
        'Label57
        '
        Me.Label57.AutoSize = True
        Me.Label57.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label57.Location = New System.Drawing.Point(520, 9)
        Me.Label57.Name = "Label57"
        Me.Label57.Size = New System.Drawing.Size(55, 13)
        Me.Label57.TabIndex = 75
        Me.Label57.Text = "Nővérek"
        '
        'B_SAVETERV
        '
        Me.B_SAVETERV.Location = New System.Drawing.Point(424, 447)
        Me.B_SAVETERV.Name = "B_SAVETERV"
        Me.B_SAVETERV.Size = New System.Drawing.Size(100, 23)
        Me.B_SAVETERV.TabIndex = 76
        Me.B_SAVETERV.Text = "Heti terv mentése"
        Me.B_SAVETERV.UseVisualStyleBackColor = True
        '
        'B_PRINTTERV
        '
        Me.B_PRINTTERV.Location = New System.Drawing.Point(740, 117)
        Me.B_PRINTTERV.Name = "B_PRINTTERV"
        Me.B_PRINTTERV.Size = New System.Drawing.Size(100, 23)
        Me.B_PRINTTERV.TabIndex = 77
        Me.B_PRINTTERV.Text = "Terv nyomtatása"
        Me.B_PRINTTERV.UseVisualStyleBackColor = True
        '
        'NoverekList
        '
        Me.NoverekList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NNév, Me.NÓra})
        Me.NoverekList.GridLines = True
        Me.NoverekList.Location = New System.Drawing.Point(523, 25)
        Me.NoverekList.MultiSelect = False
        Me.NoverekList.Name = "NoverekList"
        Me.NoverekList.Size = New System.Drawing.Size(317, 90)
        Me.NoverekList.TabIndex = 78
        Me.NoverekList.UseCompatibleStateImageBehavior = False
        Me.NoverekList.View = System.Windows.Forms.View.Details
        '
        'NNév
        '
        Me.NNév.Text = "Név"
        Me.NNév.Width = 185
        '
        'NÓra
        '
        Me.NÓra.Text = "Havi ügyeleti óra"
        Me.NÓra.Width = 95
        '
        'B_PREVWEEK
        '
        Me.B_PREVWEEK.BackColor = System.Drawing.Color.Orange
        Me.B_PREVWEEK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.B_PREVWEEK.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.B_PREVWEEK.ForeColor = System.Drawing.Color.White
        Me.B_PREVWEEK.Location = New System.Drawing.Point(211, 144)
        Me.B_PREVWEEK.Name = "B_PREVWEEK"
        Me.B_PREVWEEK.Size = New System.Drawing.Size(21, 21)
        Me.B_PREVWEEK.TabIndex = 79
        Me.B_PREVWEEK.Text = "<"
        Me.B_PREVWEEK.UseVisualStyleBackColor = False
        '
        'B_NEXTWEEK
        '
        Me.B_NEXTWEEK.BackColor = System.Drawing.Color.Orange
        Me.B_NEXTWEEK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.B_NEXTWEEK.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.B_NEXTWEEK.ForeColor = System.Drawing.Color.White
        Me.B_NEXTWEEK.Location = New System.Drawing.Point(819, 144)
        Me.B_NEXTWEEK.Name = "B_NEXTWEEK"
        Me.B_NEXTWEEK.Size = New System.Drawing.Size(21, 21)
        Me.B_NEXTWEEK.TabIndex = 80
        Me.B_NEXTWEEK.Text = ">"
        Me.B_NEXTWEEK.UseVisualStyleBackColor = False
        '
        'DragBox
        '
        Me.DragBox.AutoSize = True
        Me.DragBox.BackColor = System.Drawing.Color.Transparent
        Me.DragBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DragBox.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.DragBox.ForeColor = System.Drawing.Color.Maroon
        Me.DragBox.Location = New System.Drawing.Point(321, 3)
        Me.DragBox.Name = "DragBox"
        Me.DragBox.Size = New System.Drawing.Size(74, 20)
        Me.DragBox.TabIndex = 81
        Me.DragBox.Text = "DragBox"
        Me.DragBox.Visible = False
        '
        'UgyeletTerv
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(845, 473)
        Me.Controls.Add(Me.DragBox)
        Me.Controls.Add(Me.B_NEXTWEEK)
        Me.Controls.Add(Me.B_PREVWEEK)
        Me.Controls.Add(Me.NoverekList)
        Me.Controls.Add(Me.B_PRINTTERV)
        Me.Controls.Add(Me.B_SAVETERV)
        Me.Controls.Add(Me.Label57)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.OrvosokList)
        Me.Controls.Add(Me.DateLine)
        Me.Controls.Add(Me.Label56)
        Me.Controls.Add(Me.N73)
        Me.Controls.Add(Me.O73)
        Me.Controls.Add(Me.N72)
        Me.Controls.Add(Me.O72)
        Me.Controls.Add(Me.N71)
        Me.Controls.Add(Me.O71)
        Me.Controls.Add(Me.N70)
        Me.Controls.Add(Me.O70)
        Me.Controls.Add(Me.N62)
        Me.Controls.Add(Me.O62)
        Me.Controls.Add(Me.N61)
        Me.Controls.Add(Me.O61)
        Me.Controls.Add(Me.N60)
        Me.Controls.Add(Me.O60)
        Me.Controls.Add(Me.N52)
        Me.Controls.Add(Me.O52)
        Me.Controls.Add(Me.N51)
        Me.Controls.Add(Me.O51)
        Me.Controls.Add(Me.N50)
        Me.Controls.Add(Me.O50)
        Me.Controls.Add(Me.N42)
        Me.Controls.Add(Me.O42)
        Me.Controls.Add(Me.N41)
        Me.Controls.Add(Me.O41)
        Me.Controls.Add(Me.N40)
        Me.Controls.Add(Me.O40)
        Me.Controls.Add(Me.N32)
        Me.Controls.Add(Me.O32)
        Me.Controls.Add(Me.N31)
        Me.Controls.Add(Me.O31)
        Me.Controls.Add(Me.N30)
        Me.Controls.Add(Me.O30)
        Me.Controls.Add(Me.N22)
        Me.Controls.Add(Me.O22)
        Me.Controls.Add(Me.N21)
        Me.Controls.Add(Me.O21)
        Me.Controls.Add(Me.N20)
        Me.Controls.Add(Me.O20)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.N12)
        Me.Controls.Add(Me.O12)
        Me.Controls.Add(Me.N11)
        Me.Controls.Add(Me.O11)
        Me.Controls.Add(Me.CB6)
        Me.Controls.Add(Me.CB5)
        Me.Controls.Add(Me.CB4)
        Me.Controls.Add(Me.CB3)
        Me.Controls.Add(Me.CB2)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.CB1)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.DateSel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UgyeletTerv"
        Me.Text = "Ügyeleti beosztás tervezése"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DateSel As MonthCalendar
    Friend WithEvents Label5 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents CB1 As CheckBox
    Friend WithEvents Label8 As Label
    Friend WithEvents CB2 As CheckBox
    Friend WithEvents CB3 As CheckBox
    Friend WithEvents CB4 As CheckBox
    Friend WithEvents CB5 As CheckBox
    Friend WithEvents CB6 As CheckBox
    Friend WithEvents N11 As Label
    Friend WithEvents O11 As Label
    Friend WithEvents N12 As Label
    Friend WithEvents O12 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents N22 As Label
    Friend WithEvents O22 As Label
    Friend WithEvents N21 As Label
    Friend WithEvents O21 As Label
    Friend WithEvents N20 As Label
    Friend WithEvents O20 As Label
    Friend WithEvents N32 As Label
    Friend WithEvents O32 As Label
    Friend WithEvents N31 As Label
    Friend WithEvents O31 As Label
    Friend WithEvents N30 As Label
    Friend WithEvents O30 As Label
    Friend WithEvents N42 As Label
    Friend WithEvents O42 As Label
    Friend WithEvents N41 As Label
    Friend WithEvents O41 As Label
    Friend WithEvents N40 As Label
    Friend WithEvents O40 As Label
    Friend WithEvents N52 As Label
    Friend WithEvents O52 As Label
    Friend WithEvents N51 As Label
    Friend WithEvents O51 As Label
    Friend WithEvents N50 As Label
    Friend WithEvents O50 As Label
    Friend WithEvents N62 As Label
    Friend WithEvents O62 As Label
    Friend WithEvents N61 As Label
    Friend WithEvents O61 As Label
    Friend WithEvents N60 As Label
    Friend WithEvents O60 As Label
    Friend WithEvents N72 As Label
    Friend WithEvents O72 As Label
    Friend WithEvents N71 As Label
    Friend WithEvents O71 As Label
    Friend WithEvents N70 As Label
    Friend WithEvents O70 As Label
    Friend WithEvents N73 As Label
    Friend WithEvents O73 As Label
    Friend WithEvents Label56 As Label
    Friend WithEvents DateLine As Label
    Friend WithEvents OrvosokList As ListView
    Friend WithEvents Label10 As Label
    Friend WithEvents Label57 As Label
    Friend WithEvents B_SAVETERV As Button
    Friend WithEvents B_PRINTTERV As Button
    Friend WithEvents Név As ColumnHeader
    Friend WithEvents Óra As ColumnHeader
    Friend WithEvents NoverekList As ListView
    Friend WithEvents NNév As ColumnHeader
    Friend WithEvents NÓra As ColumnHeader
    Friend WithEvents B_PREVWEEK As Button
    Friend WithEvents B_NEXTWEEK As Button
    Friend WithEvents DragBox As Label
End Class
