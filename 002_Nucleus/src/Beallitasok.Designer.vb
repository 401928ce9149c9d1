<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Beallitasok
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            FolderBrowserDialog1.Dispose()
            OpenFileDialog1.Dispose()
            DefRTFFontDialog.Dispose()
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Beallitasok))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.DBFileName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.B_SQLCEFILEBROWSE = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DefVPrinter = New System.Windows.Forms.ComboBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LogoFileName = New System.Windows.Forms.TextBox()
        Me.DefIPrinter = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.MenuColorScheme = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.KartonColorScheme = New System.Windows.Forms.ComboBox()
        Me.Label61 = New System.Windows.Forms.Label()
        Me.KartonType = New System.Windows.Forms.ComboBox()
        Me.Label58 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.KartonScale = New System.Windows.Forms.TrackBar()
        Me.CB_AskOnSave = New System.Windows.Forms.CheckBox()
        Me.B_DocFontSelect = New System.Windows.Forms.Button()
        Me.B_FontSelect = New System.Windows.Forms.Button()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.RTB_DOCDefaultFont = New System.Windows.Forms.RichTextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.RTB_DefaultFont = New System.Windows.Forms.RichTextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Panel_MSSQL = New System.Windows.Forms.Panel()
        Me.MSSQLDBName = New System.Windows.Forms.TextBox()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.MSSQLDBServer = New System.Windows.Forms.TextBox()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.Panel_SQLCE = New System.Windows.Forms.Panel()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.B_Makrok = New System.Windows.Forms.Button()
        Me.B_Iratok = New System.Windows.Forms.Button()
        Me.B_Recept_Sablonok = New System.Windows.Forms.Button()
        Me.B_MAGI_Sablonok = New System.Windows.Forms.Button()
        Me.B_Sablonok = New System.Windows.Forms.Button()
        Me.B_RTF_Sablonok = New System.Windows.Forms.Button()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.B_DBConn = New System.Windows.Forms.Button()
        Me.B_DBReorg = New System.Windows.Forms.Button()
        Me.B_DBBackup = New System.Windows.Forms.Button()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.ArchiveFolder = New System.Windows.Forms.TextBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.DBType = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.B_TesztRecept = New System.Windows.Forms.Button()
        Me.IY = New System.Windows.Forms.TextBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.IX = New System.Windows.Forms.TextBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.VY = New System.Windows.Forms.TextBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.VX = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.IPage = New System.Windows.Forms.ComboBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.VPage = New System.Windows.Forms.ComboBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Nyomtatok = New System.Windows.Forms.ListView()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.OTHAzon = New System.Windows.Forms.MaskedTextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.SzolgNyilvSz = New System.Windows.Forms.MaskedTextBox()
        Me.SzolgTelefon = New System.Windows.Forms.TextBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.B_LoadLicence = New System.Windows.Forms.Button()
        Me.SzolgEngSzam = New System.Windows.Forms.MaskedTextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.SzolgCimsor = New System.Windows.Forms.TextBox()
        Me.SzolgTelepules = New System.Windows.Forms.TextBox()
        Me.SzolgIrSzam = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.SzolgNeve = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.SzolgAzon = New System.Windows.Forms.MaskedTextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.UserMgt = New telroZo.Nucleus.Common.Custom_Controls.UserManagement()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.B_IRAT = New System.Windows.Forms.Button()
        Me.B_CreateDocs = New System.Windows.Forms.Button()
        Me.B_Merge = New System.Windows.Forms.Button()
        Me.B_UserSettings = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.B_KorrAdmin = New System.Windows.Forms.Button()
        Me.B_Config = New System.Windows.Forms.Button()
        Me.B_FEOR = New System.Windows.Forms.Button()
        Me.B_KORR = New System.Windows.Forms.Button()
        Me.B_ArchRec = New System.Windows.Forms.Button()
        Me.B_AdminLogin = New System.Windows.Forms.Button()
        Me.RGTools = New System.Windows.Forms.Panel()
        Me.B_RunSQLCMD = New System.Windows.Forms.Button()
        Me.B_RunGC = New System.Windows.Forms.Button()
        Me.AdminPWD = New System.Windows.Forms.TextBox()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.DefRTFFontDialog = New System.Windows.Forms.FontDialog()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.KartonScale, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        Me.Panel_MSSQL.SuspendLayout()
        Me.Panel_SQLCE.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.RGTools.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(316, 402)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 5
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 6
        Me.Cancel_Button.Text = "Mégsem"
        '
        'DBFileName
        '
        Me.DBFileName.BackColor = System.Drawing.SystemColors.Window
        Me.DBFileName.Location = New System.Drawing.Point(91, 8)
        Me.DBFileName.Name = "DBFileName"
        Me.DBFileName.ReadOnly = True
        Me.DBFileName.Size = New System.Drawing.Size(272, 20)
        Me.DBFileName.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(2, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(84, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Adatbázis helye:"
        '
        'B_SQLCEFILEBROWSE
        '
        Me.B_SQLCEFILEBROWSE.BackColor = System.Drawing.SystemColors.Control
        Me.B_SQLCEFILEBROWSE.Location = New System.Drawing.Point(369, 3)
        Me.B_SQLCEFILEBROWSE.Name = "B_SQLCEFILEBROWSE"
        Me.B_SQLCEFILEBROWSE.Size = New System.Drawing.Size(67, 28)
        Me.B_SQLCEFILEBROWSE.TabIndex = 4
        Me.B_SQLCEFILEBROWSE.Text = "Tallóz"
        Me.B_SQLCEFILEBROWSE.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(154, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Alapértelmezett vény nyomtató:"
        '
        'DefVPrinter
        '
        Me.DefVPrinter.FormattingEnabled = True
        Me.DefVPrinter.Location = New System.Drawing.Point(166, 9)
        Me.DefVPrinter.Name = "DefVPrinter"
        Me.DefVPrinter.Size = New System.Drawing.Size(203, 21)
        Me.DefVPrinter.TabIndex = 2
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(375, 62)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(67, 28)
        Me.Button2.TabIndex = 10
        Me.Button2.Text = "Tallóz"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 70)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Céglogó fájl:"
        '
        'LogoFileName
        '
        Me.LogoFileName.BackColor = System.Drawing.SystemColors.Window
        Me.LogoFileName.Location = New System.Drawing.Point(98, 67)
        Me.LogoFileName.Name = "LogoFileName"
        Me.LogoFileName.ReadOnly = True
        Me.LogoFileName.Size = New System.Drawing.Size(271, 20)
        Me.LogoFileName.TabIndex = 4
        '
        'DefIPrinter
        '
        Me.DefIPrinter.FormattingEnabled = True
        Me.DefIPrinter.Location = New System.Drawing.Point(166, 36)
        Me.DefIPrinter.Name = "DefIPrinter"
        Me.DefIPrinter.Size = New System.Drawing.Size(203, 21)
        Me.DefIPrinter.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 39)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(145, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Alapértelmezett irat nyomtató:"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(464, 399)
        Me.TabControl1.TabIndex = 17
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.MenuColorScheme)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.KartonColorScheme)
        Me.TabPage1.Controls.Add(Me.Label61)
        Me.TabPage1.Controls.Add(Me.KartonType)
        Me.TabPage1.Controls.Add(Me.Label58)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.KartonScale)
        Me.TabPage1.Controls.Add(Me.CB_AskOnSave)
        Me.TabPage1.Controls.Add(Me.B_DocFontSelect)
        Me.TabPage1.Controls.Add(Me.B_FontSelect)
        Me.TabPage1.Controls.Add(Me.Label47)
        Me.TabPage1.Controls.Add(Me.RTB_DOCDefaultFont)
        Me.TabPage1.Controls.Add(Me.Label28)
        Me.TabPage1.Controls.Add(Me.RTB_DefaultFont)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(456, 373)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Felhasználói felület"
        '
        'MenuColorScheme
        '
        Me.MenuColorScheme.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.MenuColorScheme.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.MenuColorScheme.FormattingEnabled = True
        Me.MenuColorScheme.Items.AddRange(New Object() {"Szolid", "Színes"})
        Me.MenuColorScheme.Location = New System.Drawing.Point(146, 7)
        Me.MenuColorScheme.Name = "MenuColorScheme"
        Me.MenuColorScheme.Size = New System.Drawing.Size(107, 21)
        Me.MenuColorScheme.TabIndex = 47
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 10)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(96, 13)
        Me.Label5.TabIndex = 48
        Me.Label5.Text = "Főmenü színséma:"
        '
        'KartonColorScheme
        '
        Me.KartonColorScheme.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.KartonColorScheme.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.KartonColorScheme.FormattingEnabled = True
        Me.KartonColorScheme.Items.AddRange(New Object() {"Nucleus kék", "Nucleus pasztel", "Nucleus pink", "Nucleus zöld", "Sötét", "Világos", "Windows 3D", "Windows egyszerű"})
        Me.KartonColorScheme.Location = New System.Drawing.Point(146, 61)
        Me.KartonColorScheme.Name = "KartonColorScheme"
        Me.KartonColorScheme.Size = New System.Drawing.Size(175, 21)
        Me.KartonColorScheme.TabIndex = 45
        '
        'Label61
        '
        Me.Label61.AutoSize = True
        Me.Label61.Location = New System.Drawing.Point(11, 64)
        Me.Label61.Name = "Label61"
        Me.Label61.Size = New System.Drawing.Size(89, 13)
        Me.Label61.TabIndex = 46
        Me.Label61.Text = "Karton színséma:"
        '
        'KartonType
        '
        Me.KartonType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.KartonType.FormattingEnabled = True
        Me.KartonType.Items.AddRange(New Object() {"Normál", "Szélesebb", "Vastagított", "Szélesebb + vastagított"})
        Me.KartonType.Location = New System.Drawing.Point(146, 34)
        Me.KartonType.Name = "KartonType"
        Me.KartonType.Size = New System.Drawing.Size(175, 21)
        Me.KartonType.TabIndex = 37
        '
        'Label58
        '
        Me.Label58.AutoSize = True
        Me.Label58.Location = New System.Drawing.Point(11, 37)
        Me.Label58.Name = "Label58"
        Me.Label58.Size = New System.Drawing.Size(131, 13)
        Me.Label58.TabIndex = 40
        Me.Label58.Text = "Karton betűkészlet típusa:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(408, 47)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(36, 13)
        Me.Label9.TabIndex = 39
        Me.Label9.Text = "150 %"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(353, 47)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(36, 13)
        Me.Label10.TabIndex = 38
        Me.Label10.Text = "100 %"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(263, 10)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(88, 13)
        Me.Label8.TabIndex = 36
        Me.Label8.Text = "Kartonok mérete:"
        '
        'KartonScale
        '
        Me.KartonScale.BackColor = System.Drawing.SystemColors.Control
        Me.KartonScale.LargeChange = 10
        Me.KartonScale.Location = New System.Drawing.Point(353, 8)
        Me.KartonScale.Maximum = 12
        Me.KartonScale.Minimum = 8
        Me.KartonScale.Name = "KartonScale"
        Me.KartonScale.Size = New System.Drawing.Size(85, 45)
        Me.KartonScale.TabIndex = 35
        Me.KartonScale.Value = 8
        '
        'CB_AskOnSave
        '
        Me.CB_AskOnSave.AutoSize = True
        Me.CB_AskOnSave.Location = New System.Drawing.Point(8, 288)
        Me.CB_AskOnSave.Name = "CB_AskOnSave"
        Me.CB_AskOnSave.Size = New System.Drawing.Size(227, 17)
        Me.CB_AskOnSave.TabIndex = 30
        Me.CB_AskOnSave.Text = "Mindig kérdezzen rá a kartonok mentésére"
        Me.CB_AskOnSave.UseVisualStyleBackColor = True
        '
        'B_DocFontSelect
        '
        Me.B_DocFontSelect.Location = New System.Drawing.Point(8, 250)
        Me.B_DocFontSelect.Name = "B_DocFontSelect"
        Me.B_DocFontSelect.Size = New System.Drawing.Size(132, 23)
        Me.B_DocFontSelect.TabIndex = 29
        Me.B_DocFontSelect.Text = "Betűtípus beállítása"
        Me.B_DocFontSelect.UseVisualStyleBackColor = True
        '
        'B_FontSelect
        '
        Me.B_FontSelect.Location = New System.Drawing.Point(8, 168)
        Me.B_FontSelect.Name = "B_FontSelect"
        Me.B_FontSelect.Size = New System.Drawing.Size(132, 23)
        Me.B_FontSelect.TabIndex = 23
        Me.B_FontSelect.Text = "Betűtípus beállítása"
        Me.B_FontSelect.UseVisualStyleBackColor = True
        '
        'Label47
        '
        Me.Label47.Location = New System.Drawing.Point(11, 203)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(133, 44)
        Me.Label47.TabIndex = 28
        Me.Label47.Text = "Alapértelmezet betűtípus a" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "dokumentumok szövege-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "lemeinek beill" & _
            "esztésekor:"
        '
        'RTB_DOCDefaultFont
        '
        Me.RTB_DOCDefaultFont.BackColor = System.Drawing.Color.White
        Me.RTB_DOCDefaultFont.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RTB_DOCDefaultFont.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.RTB_DOCDefaultFont.Location = New System.Drawing.Point(146, 203)
        Me.RTB_DOCDefaultFont.Name = "RTB_DOCDefaultFont"
        Me.RTB_DOCDefaultFont.ReadOnly = True
        Me.RTB_DOCDefaultFont.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.RTB_DOCDefaultFont.Size = New System.Drawing.Size(296, 70)
        Me.RTB_DOCDefaultFont.TabIndex = 27
        Me.RTB_DOCDefaultFont.Text = resources.GetString("RTB_DOCDefaultFont.Text")
        '
        'Label28
        '
        Me.Label28.Location = New System.Drawing.Point(11, 121)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(133, 44)
        Me.Label28.TabIndex = 22
        Me.Label28.Text = "Alapértelmezet betűtípus" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "a szövegszerkesztő me-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "zőkben:"
        '
        'RTB_DefaultFont
        '
        Me.RTB_DefaultFont.BackColor = System.Drawing.Color.White
        Me.RTB_DefaultFont.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RTB_DefaultFont.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.RTB_DefaultFont.Location = New System.Drawing.Point(146, 121)
        Me.RTB_DefaultFont.Name = "RTB_DefaultFont"
        Me.RTB_DefaultFont.ReadOnly = True
        Me.RTB_DefaultFont.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.RTB_DefaultFont.Size = New System.Drawing.Size(296, 70)
        Me.RTB_DefaultFont.TabIndex = 21
        Me.RTB_DefaultFont.Text = resources.GetString("RTB_DefaultFont.Text")
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.Panel_MSSQL)
        Me.TabPage2.Controls.Add(Me.Panel_SQLCE)
        Me.TabPage2.Controls.Add(Me.GroupBox6)
        Me.TabPage2.Controls.Add(Me.GroupBox5)
        Me.TabPage2.Controls.Add(Me.Label19)
        Me.TabPage2.Controls.Add(Me.ArchiveFolder)
        Me.TabPage2.Controls.Add(Me.Button3)
        Me.TabPage2.Controls.Add(Me.DBType)
        Me.TabPage2.Controls.Add(Me.Label11)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(456, 373)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Adatbázis"
        '
        'Panel_MSSQL
        '
        Me.Panel_MSSQL.Controls.Add(Me.MSSQLDBName)
        Me.Panel_MSSQL.Controls.Add(Me.Label43)
        Me.Panel_MSSQL.Controls.Add(Me.MSSQLDBServer)
        Me.Panel_MSSQL.Controls.Add(Me.Label41)
        Me.Panel_MSSQL.Location = New System.Drawing.Point(7, 38)
        Me.Panel_MSSQL.Name = "Panel_MSSQL"
        Me.Panel_MSSQL.Size = New System.Drawing.Size(440, 64)
        Me.Panel_MSSQL.TabIndex = 14
        '
        'MSSQLDBName
        '
        Me.MSSQLDBName.BackColor = System.Drawing.SystemColors.Window
        Me.MSSQLDBName.Location = New System.Drawing.Point(145, 34)
        Me.MSSQLDBName.Name = "MSSQLDBName"
        Me.MSSQLDBName.Size = New System.Drawing.Size(218, 20)
        Me.MSSQLDBName.TabIndex = 2
        '
        'Label43
        '
        Me.Label43.AutoSize = True
        Me.Label43.Location = New System.Drawing.Point(2, 37)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(137, 13)
        Me.Label43.TabIndex = 3
        Me.Label43.Text = "A Nucleus adatbázis  neve:"
        '
        'MSSQLDBServer
        '
        Me.MSSQLDBServer.BackColor = System.Drawing.SystemColors.Window
        Me.MSSQLDBServer.Location = New System.Drawing.Point(128, 8)
        Me.MSSQLDBServer.Name = "MSSQLDBServer"
        Me.MSSQLDBServer.Size = New System.Drawing.Size(235, 20)
        Me.MSSQLDBServer.TabIndex = 1
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(2, 11)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(120, 13)
        Me.Label41.TabIndex = 2
        Me.Label41.Text = "Adatbázis szerver neve:"
        '
        'Panel_SQLCE
        '
        Me.Panel_SQLCE.Controls.Add(Me.DBFileName)
        Me.Panel_SQLCE.Controls.Add(Me.B_SQLCEFILEBROWSE)
        Me.Panel_SQLCE.Controls.Add(Me.Label1)
        Me.Panel_SQLCE.Location = New System.Drawing.Point(6, 37)
        Me.Panel_SQLCE.Name = "Panel_SQLCE"
        Me.Panel_SQLCE.Size = New System.Drawing.Size(440, 64)
        Me.Panel_SQLCE.TabIndex = 2
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.B_Makrok)
        Me.GroupBox6.Controls.Add(Me.B_Iratok)
        Me.GroupBox6.Controls.Add(Me.B_Recept_Sablonok)
        Me.GroupBox6.Controls.Add(Me.B_MAGI_Sablonok)
        Me.GroupBox6.Controls.Add(Me.B_Sablonok)
        Me.GroupBox6.Controls.Add(Me.B_RTF_Sablonok)
        Me.GroupBox6.Location = New System.Drawing.Point(170, 110)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(276, 115)
        Me.GroupBox6.TabIndex = 6
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Sablonok karbantartása"
        '
        'B_Makrok
        '
        Me.B_Makrok.Location = New System.Drawing.Point(136, 63)
        Me.B_Makrok.Name = "B_Makrok"
        Me.B_Makrok.Size = New System.Drawing.Size(133, 23)
        Me.B_Makrok.TabIndex = 7
        Me.B_Makrok.Text = "Makrók kezelése"
        Me.B_Makrok.UseVisualStyleBackColor = True
        '
        'B_Iratok
        '
        Me.B_Iratok.Location = New System.Drawing.Point(136, 87)
        Me.B_Iratok.Name = "B_Iratok"
        Me.B_Iratok.Size = New System.Drawing.Size(133, 23)
        Me.B_Iratok.TabIndex = 8
        Me.B_Iratok.Text = "Iratminták rendezése"
        Me.B_Iratok.UseVisualStyleBackColor = True
        '
        'B_Recept_Sablonok
        '
        Me.B_Recept_Sablonok.Location = New System.Drawing.Point(137, 15)
        Me.B_Recept_Sablonok.Name = "B_Recept_Sablonok"
        Me.B_Recept_Sablonok.Size = New System.Drawing.Size(133, 23)
        Me.B_Recept_Sablonok.TabIndex = 3
        Me.B_Recept_Sablonok.Text = "Recept sablonok"
        Me.B_Recept_Sablonok.UseVisualStyleBackColor = True
        '
        'B_MAGI_Sablonok
        '
        Me.B_MAGI_Sablonok.Location = New System.Drawing.Point(5, 63)
        Me.B_MAGI_Sablonok.Name = "B_MAGI_Sablonok"
        Me.B_MAGI_Sablonok.Size = New System.Drawing.Size(126, 46)
        Me.B_MAGI_Sablonok.TabIndex = 2
        Me.B_MAGI_Sablonok.Text = "Magisztrális készítmények"
        Me.B_MAGI_Sablonok.UseVisualStyleBackColor = True
        '
        'B_Sablonok
        '
        Me.B_Sablonok.Location = New System.Drawing.Point(5, 15)
        Me.B_Sablonok.Name = "B_Sablonok"
        Me.B_Sablonok.Size = New System.Drawing.Size(126, 23)
        Me.B_Sablonok.TabIndex = 0
        Me.B_Sablonok.Text = "Szöveg sablonok"
        Me.B_Sablonok.UseVisualStyleBackColor = True
        '
        'B_RTF_Sablonok
        '
        Me.B_RTF_Sablonok.Location = New System.Drawing.Point(5, 39)
        Me.B_RTF_Sablonok.Name = "B_RTF_Sablonok"
        Me.B_RTF_Sablonok.Size = New System.Drawing.Size(126, 23)
        Me.B_RTF_Sablonok.TabIndex = 1
        Me.B_RTF_Sablonok.Text = "Dokumentum sablonok"
        Me.B_RTF_Sablonok.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.B_DBConn)
        Me.GroupBox5.Controls.Add(Me.B_DBReorg)
        Me.GroupBox5.Controls.Add(Me.B_DBBackup)
        Me.GroupBox5.Location = New System.Drawing.Point(11, 110)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(155, 115)
        Me.GroupBox5.TabIndex = 5
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Adatbázis műveletek"
        '
        'B_DBConn
        '
        Me.B_DBConn.ForeColor = System.Drawing.Color.DarkRed
        Me.B_DBConn.Location = New System.Drawing.Point(5, 15)
        Me.B_DBConn.Name = "B_DBConn"
        Me.B_DBConn.Size = New System.Drawing.Size(145, 47)
        Me.B_DBConn.TabIndex = 0
        Me.B_DBConn.Text = "Csatlakozás az adatbázishoz"
        Me.B_DBConn.UseVisualStyleBackColor = True
        '
        'B_DBReorg
        '
        Me.B_DBReorg.Location = New System.Drawing.Point(5, 63)
        Me.B_DBReorg.Name = "B_DBReorg"
        Me.B_DBReorg.Size = New System.Drawing.Size(145, 23)
        Me.B_DBReorg.TabIndex = 1
        Me.B_DBReorg.Text = "Adatbázis újrarendezése"
        Me.B_DBReorg.UseVisualStyleBackColor = True
        '
        'B_DBBackup
        '
        Me.B_DBBackup.Location = New System.Drawing.Point(5, 87)
        Me.B_DBBackup.Name = "B_DBBackup"
        Me.B_DBBackup.Size = New System.Drawing.Size(145, 23)
        Me.B_DBBackup.TabIndex = 2
        Me.B_DBBackup.Text = "Adatbázis helyi mentése"
        Me.B_DBBackup.UseVisualStyleBackColor = True
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(8, 233)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(143, 13)
        Me.Label19.TabIndex = 10
        Me.Label19.Text = "Dokumentum arhívum helye:"
        '
        'ArchiveFolder
        '
        Me.ArchiveFolder.BackColor = System.Drawing.SystemColors.Window
        Me.ArchiveFolder.Location = New System.Drawing.Point(11, 249)
        Me.ArchiveFolder.Name = "ArchiveFolder"
        Me.ArchiveFolder.ReadOnly = True
        Me.ArchiveFolder.Size = New System.Drawing.Size(358, 20)
        Me.ArchiveFolder.TabIndex = 9
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(375, 244)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(67, 28)
        Me.Button3.TabIndex = 11
        Me.Button3.Text = "Tallóz"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'DBType
        '
        Me.DBType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DBType.FormattingEnabled = True
        Me.DBType.Items.AddRange(New Object() {"Microsoft SQL Compact 3.5", "Microsoft SQL Compact 4.0", "Microsoft SQL Server 2008/12 Express/LocalDB"})
        Me.DBType.Location = New System.Drawing.Point(97, 10)
        Me.DBType.Name = "DBType"
        Me.DBType.Size = New System.Drawing.Size(272, 21)
        Me.DBType.TabIndex = 1
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(8, 12)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(89, 13)
        Me.Label11.TabIndex = 7
        Me.Label11.Text = "Adatbázis típusa:"
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.GroupBox1)
        Me.TabPage3.Controls.Add(Me.Label2)
        Me.TabPage3.Controls.Add(Me.DefIPrinter)
        Me.TabPage3.Controls.Add(Me.DefVPrinter)
        Me.TabPage3.Controls.Add(Me.Label3)
        Me.TabPage3.Controls.Add(Me.LogoFileName)
        Me.TabPage3.Controls.Add(Me.Button2)
        Me.TabPage3.Controls.Add(Me.Label4)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(456, 373)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Nyomtatók"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.B_TesztRecept)
        Me.GroupBox1.Controls.Add(Me.IY)
        Me.GroupBox1.Controls.Add(Me.Label25)
        Me.GroupBox1.Controls.Add(Me.IX)
        Me.GroupBox1.Controls.Add(Me.Label26)
        Me.GroupBox1.Controls.Add(Me.Label27)
        Me.GroupBox1.Controls.Add(Me.VY)
        Me.GroupBox1.Controls.Add(Me.Label24)
        Me.GroupBox1.Controls.Add(Me.VX)
        Me.GroupBox1.Controls.Add(Me.Label23)
        Me.GroupBox1.Controls.Add(Me.Label22)
        Me.GroupBox1.Controls.Add(Me.IPage)
        Me.GroupBox1.Controls.Add(Me.Label21)
        Me.GroupBox1.Controls.Add(Me.VPage)
        Me.GroupBox1.Controls.Add(Me.Label20)
        Me.GroupBox1.Controls.Add(Me.Nyomtatok)
        Me.GroupBox1.Location = New System.Drawing.Point(2, 102)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(447, 209)
        Me.GroupBox1.TabIndex = 25
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Nyomtatók paraméterei"
        '
        'B_TesztRecept
        '
        Me.B_TesztRecept.Location = New System.Drawing.Point(6, 187)
        Me.B_TesztRecept.Name = "B_TesztRecept"
        Me.B_TesztRecept.Size = New System.Drawing.Size(127, 20)
        Me.B_TesztRecept.TabIndex = 26
        Me.B_TesztRecept.Text = "Recept tesztnyomtatás"
        Me.B_TesztRecept.UseVisualStyleBackColor = True
        '
        'IY
        '
        Me.IY.BackColor = System.Drawing.SystemColors.Window
        Me.IY.Location = New System.Drawing.Point(387, 174)
        Me.IY.Name = "IY"
        Me.IY.Size = New System.Drawing.Size(39, 20)
        Me.IY.TabIndex = 36
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(370, 177)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(17, 13)
        Me.Label25.TabIndex = 37
        Me.Label25.Text = "Y:"
        '
        'IX
        '
        Me.IX.BackColor = System.Drawing.SystemColors.Window
        Me.IX.Location = New System.Drawing.Point(318, 174)
        Me.IX.Name = "IX"
        Me.IX.Size = New System.Drawing.Size(39, 20)
        Me.IX.TabIndex = 33
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(301, 177)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(17, 13)
        Me.Label26.TabIndex = 35
        Me.Label26.Text = "X:"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(288, 158)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(130, 13)
        Me.Label27.TabIndex = 34
        Me.Label27.Text = "Eltolás irat nyomtatásakor:"
        '
        'VY
        '
        Me.VY.BackColor = System.Drawing.SystemColors.Window
        Me.VY.Location = New System.Drawing.Point(387, 78)
        Me.VY.Name = "VY"
        Me.VY.Size = New System.Drawing.Size(39, 20)
        Me.VY.TabIndex = 28
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(370, 81)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(17, 13)
        Me.Label24.TabIndex = 32
        Me.Label24.Text = "Y:"
        '
        'VX
        '
        Me.VX.BackColor = System.Drawing.SystemColors.Window
        Me.VX.Location = New System.Drawing.Point(318, 78)
        Me.VX.Name = "VX"
        Me.VX.Size = New System.Drawing.Size(39, 20)
        Me.VX.TabIndex = 27
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(301, 81)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(17, 13)
        Me.Label23.TabIndex = 30
        Me.Label23.Text = "X:"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(288, 62)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(139, 13)
        Me.Label22.TabIndex = 29
        Me.Label22.Text = "Eltolás vény nyomtatásakor:"
        '
        'IPage
        '
        Me.IPage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.IPage.FormattingEnabled = True
        Me.IPage.Items.AddRange(New Object() {"Álló", "Fekvő"})
        Me.IPage.Location = New System.Drawing.Point(291, 131)
        Me.IPage.Name = "IPage"
        Me.IPage.Size = New System.Drawing.Size(153, 21)
        Me.IPage.TabIndex = 29
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(288, 115)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(150, 13)
        Me.Label21.TabIndex = 27
        Me.Label21.Text = "Laphelyzet irat nyomtatásakor:"
        '
        'VPage
        '
        Me.VPage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.VPage.FormattingEnabled = True
        Me.VPage.Items.AddRange(New Object() {"Álló", "Fekvő"})
        Me.VPage.Location = New System.Drawing.Point(291, 32)
        Me.VPage.Name = "VPage"
        Me.VPage.Size = New System.Drawing.Size(153, 21)
        Me.VPage.TabIndex = 26
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(288, 16)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(159, 13)
        Me.Label20.TabIndex = 26
        Me.Label20.Text = "Laphelyzet vény nyomtatásakor:"
        '
        'Nyomtatok
        '
        Me.Nyomtatok.FullRowSelect = True
        Me.Nyomtatok.GridLines = True
        Me.Nyomtatok.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.Nyomtatok.HideSelection = False
        Me.Nyomtatok.Location = New System.Drawing.Point(6, 19)
        Me.Nyomtatok.MultiSelect = False
        Me.Nyomtatok.Name = "Nyomtatok"
        Me.Nyomtatok.ShowItemToolTips = True
        Me.Nyomtatok.Size = New System.Drawing.Size(281, 165)
        Me.Nyomtatok.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.Nyomtatok.TabIndex = 23
        Me.Nyomtatok.UseCompatibleStateImageBehavior = False
        Me.Nyomtatok.View = System.Windows.Forms.View.Details
        '
        'TabPage4
        '
        Me.TabPage4.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage4.Controls.Add(Me.OTHAzon)
        Me.TabPage4.Controls.Add(Me.Label7)
        Me.TabPage4.Controls.Add(Me.Label31)
        Me.TabPage4.Controls.Add(Me.SzolgNyilvSz)
        Me.TabPage4.Controls.Add(Me.SzolgTelefon)
        Me.TabPage4.Controls.Add(Me.Label30)
        Me.TabPage4.Controls.Add(Me.B_LoadLicence)
        Me.TabPage4.Controls.Add(Me.SzolgEngSzam)
        Me.TabPage4.Controls.Add(Me.Label15)
        Me.TabPage4.Controls.Add(Me.SzolgCimsor)
        Me.TabPage4.Controls.Add(Me.SzolgTelepules)
        Me.TabPage4.Controls.Add(Me.SzolgIrSzam)
        Me.TabPage4.Controls.Add(Me.Label14)
        Me.TabPage4.Controls.Add(Me.SzolgNeve)
        Me.TabPage4.Controls.Add(Me.Label13)
        Me.TabPage4.Controls.Add(Me.SzolgAzon)
        Me.TabPage4.Controls.Add(Me.Label12)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(456, 373)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Szolgáltató"
        '
        'OTHAzon
        '
        Me.OTHAzon.Location = New System.Drawing.Point(330, 62)
        Me.OTHAzon.Mask = "AAAAAA"
        Me.OTHAzon.Name = "OTHAzon"
        Me.OTHAzon.Size = New System.Drawing.Size(49, 20)
        Me.OTHAzon.TabIndex = 5
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(244, 65)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(83, 13)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = "OTH azonosító:"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(5, 65)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(143, 13)
        Me.Label31.TabIndex = 21
        Me.Label31.Text = "ÁNTSZ nyilvántartási száma:"
        '
        'SzolgNyilvSz
        '
        Me.SzolgNyilvSz.Enabled = False
        Me.SzolgNyilvSz.Location = New System.Drawing.Point(150, 62)
        Me.SzolgNyilvSz.Mask = "AAAAAAAAA"
        Me.SzolgNyilvSz.Name = "SzolgNyilvSz"
        Me.SzolgNyilvSz.Size = New System.Drawing.Size(67, 20)
        Me.SzolgNyilvSz.TabIndex = 4
        '
        'SzolgTelefon
        '
        Me.SzolgTelefon.Location = New System.Drawing.Point(109, 141)
        Me.SzolgTelefon.Name = "SzolgTelefon"
        Me.SzolgTelefon.Size = New System.Drawing.Size(333, 20)
        Me.SzolgTelefon.TabIndex = 9
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(5, 144)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(76, 13)
        Me.Label30.TabIndex = 10
        Me.Label30.Text = "Telefonszáma:"
        '
        'B_LoadLicence
        '
        Me.B_LoadLicence.Location = New System.Drawing.Point(11, 344)
        Me.B_LoadLicence.Name = "B_LoadLicence"
        Me.B_LoadLicence.Size = New System.Drawing.Size(136, 23)
        Me.B_LoadLicence.TabIndex = 10
        Me.B_LoadLicence.Text = "Licensz fájl betöltése"
        Me.B_LoadLicence.UseVisualStyleBackColor = True
        '
        'SzolgEngSzam
        '
        Me.SzolgEngSzam.Enabled = False
        Me.SzolgEngSzam.Location = New System.Drawing.Point(331, 9)
        Me.SzolgEngSzam.Name = "SzolgEngSzam"
        Me.SzolgEngSzam.Size = New System.Drawing.Size(111, 20)
        Me.SzolgEngSzam.TabIndex = 2
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(196, 12)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(129, 13)
        Me.Label15.TabIndex = 8
        Me.Label15.Text = "ÁNTSZ. Engedély száma:"
        '
        'SzolgCimsor
        '
        Me.SzolgCimsor.Location = New System.Drawing.Point(109, 115)
        Me.SzolgCimsor.Name = "SzolgCimsor"
        Me.SzolgCimsor.Size = New System.Drawing.Size(333, 20)
        Me.SzolgCimsor.TabIndex = 8
        '
        'SzolgTelepules
        '
        Me.SzolgTelepules.Location = New System.Drawing.Point(182, 92)
        Me.SzolgTelepules.Name = "SzolgTelepules"
        Me.SzolgTelepules.Size = New System.Drawing.Size(260, 20)
        Me.SzolgTelepules.TabIndex = 7
        '
        'SzolgIrSzam
        '
        Me.SzolgIrSzam.Location = New System.Drawing.Point(109, 92)
        Me.SzolgIrSzam.Name = "SzolgIrSzam"
        Me.SzolgIrSzam.Size = New System.Drawing.Size(67, 20)
        Me.SzolgIrSzam.TabIndex = 6
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(5, 95)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(97, 13)
        Me.Label14.TabIndex = 4
        Me.Label14.Text = "A szolgáltató címe:"
        '
        'SzolgNeve
        '
        Me.SzolgNeve.Enabled = False
        Me.SzolgNeve.Location = New System.Drawing.Point(109, 36)
        Me.SzolgNeve.Name = "SzolgNeve"
        Me.SzolgNeve.Size = New System.Drawing.Size(333, 20)
        Me.SzolgNeve.TabIndex = 3
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(5, 39)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(97, 13)
        Me.Label13.TabIndex = 2
        Me.Label13.Text = "A szolgáltató neve:"
        '
        'SzolgAzon
        '
        Me.SzolgAzon.Enabled = False
        Me.SzolgAzon.Location = New System.Drawing.Point(109, 9)
        Me.SzolgAzon.Mask = "0000AAAAA"
        Me.SzolgAzon.Name = "SzolgAzon"
        Me.SzolgAzon.Size = New System.Drawing.Size(67, 20)
        Me.SzolgAzon.TabIndex = 1
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(5, 12)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(95, 13)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "Ágazati azonosító:"
        '
        'TabPage5
        '
        Me.TabPage5.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage5.Controls.Add(Me.UserMgt)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(456, 373)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Felhasználók"
        '
        'UserMgt
        '
        Me.UserMgt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UserMgt.Location = New System.Drawing.Point(3, 3)
        Me.UserMgt.Name = "UserMgt"
        Me.UserMgt.Size = New System.Drawing.Size(450, 367)
        Me.UserMgt.TabIndex = 1
        '
        'TabPage6
        '
        Me.TabPage6.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage6.Controls.Add(Me.B_IRAT)
        Me.TabPage6.Controls.Add(Me.B_CreateDocs)
        Me.TabPage6.Controls.Add(Me.B_Merge)
        Me.TabPage6.Controls.Add(Me.B_UserSettings)
        Me.TabPage6.Controls.Add(Me.Button1)
        Me.TabPage6.Controls.Add(Me.B_KorrAdmin)
        Me.TabPage6.Controls.Add(Me.B_Config)
        Me.TabPage6.Controls.Add(Me.B_FEOR)
        Me.TabPage6.Controls.Add(Me.B_KORR)
        Me.TabPage6.Controls.Add(Me.B_ArchRec)
        Me.TabPage6.Controls.Add(Me.B_AdminLogin)
        Me.TabPage6.Controls.Add(Me.RGTools)
        Me.TabPage6.Controls.Add(Me.AdminPWD)
        Me.TabPage6.Controls.Add(Me.Label46)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(456, 373)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "Rendszergazda"
        '
        'B_IRAT
        '
        Me.B_IRAT.Enabled = False
        Me.B_IRAT.Location = New System.Drawing.Point(227, 203)
        Me.B_IRAT.Name = "B_IRAT"
        Me.B_IRAT.Size = New System.Drawing.Size(219, 23)
        Me.B_IRAT.TabIndex = 20
        Me.B_IRAT.Text = "Saját iratsablonok"
        Me.B_IRAT.UseVisualStyleBackColor = True
        '
        'B_CreateDocs
        '
        Me.B_CreateDocs.Enabled = False
        Me.B_CreateDocs.Location = New System.Drawing.Point(227, 175)
        Me.B_CreateDocs.Name = "B_CreateDocs"
        Me.B_CreateDocs.Size = New System.Drawing.Size(219, 23)
        Me.B_CreateDocs.TabIndex = 19
        Me.B_CreateDocs.Text = "Alkalmassági dokumentumok kezelése"
        Me.B_CreateDocs.UseVisualStyleBackColor = True
        '
        'B_Merge
        '
        Me.B_Merge.Location = New System.Drawing.Point(3, 147)
        Me.B_Merge.Name = "B_Merge"
        Me.B_Merge.Size = New System.Drawing.Size(205, 23)
        Me.B_Merge.TabIndex = 18
        Me.B_Merge.Text = "Adatmigráció"
        Me.B_Merge.UseVisualStyleBackColor = True
        '
        'B_UserSettings
        '
        Me.B_UserSettings.Location = New System.Drawing.Point(227, 147)
        Me.B_UserSettings.Name = "B_UserSettings"
        Me.B_UserSettings.Size = New System.Drawing.Size(219, 23)
        Me.B_UserSettings.TabIndex = 17
        Me.B_UserSettings.Text = "Egyéb felhasználói beállítások"
        Me.B_UserSettings.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(3, 119)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(205, 23)
        Me.Button1.TabIndex = 16
        Me.Button1.Text = "Gyógyszertörzs off-line frissítése"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'B_KorrAdmin
        '
        Me.B_KorrAdmin.Enabled = False
        Me.B_KorrAdmin.Location = New System.Drawing.Point(227, 91)
        Me.B_KorrAdmin.Name = "B_KorrAdmin"
        Me.B_KorrAdmin.Size = New System.Drawing.Size(219, 23)
        Me.B_KorrAdmin.TabIndex = 13
        Me.B_KorrAdmin.Text = "Adat korrekciók (védett)"
        Me.B_KorrAdmin.UseVisualStyleBackColor = True
        '
        'B_Config
        '
        Me.B_Config.Enabled = False
        Me.B_Config.Location = New System.Drawing.Point(227, 119)
        Me.B_Config.Name = "B_Config"
        Me.B_Config.Size = New System.Drawing.Size(219, 23)
        Me.B_Config.TabIndex = 15
        Me.B_Config.Text = "Rendszerszintű beállítások módosítása"
        Me.B_Config.UseVisualStyleBackColor = True
        '
        'B_FEOR
        '
        Me.B_FEOR.Enabled = False
        Me.B_FEOR.Location = New System.Drawing.Point(227, 63)
        Me.B_FEOR.Name = "B_FEOR"
        Me.B_FEOR.Size = New System.Drawing.Size(219, 23)
        Me.B_FEOR.TabIndex = 10
        Me.B_FEOR.Text = "FEOR '93 -> FEOR '08"
        Me.B_FEOR.UseVisualStyleBackColor = True
        '
        'B_KORR
        '
        Me.B_KORR.Location = New System.Drawing.Point(3, 91)
        Me.B_KORR.Name = "B_KORR"
        Me.B_KORR.Size = New System.Drawing.Size(205, 23)
        Me.B_KORR.TabIndex = 11
        Me.B_KORR.Text = "Adatkorrekciók (felhasználói)"
        Me.B_KORR.UseVisualStyleBackColor = True
        '
        'B_ArchRec
        '
        Me.B_ArchRec.Location = New System.Drawing.Point(3, 63)
        Me.B_ArchRec.Name = "B_ArchRec"
        Me.B_ArchRec.Size = New System.Drawing.Size(205, 23)
        Me.B_ArchRec.TabIndex = 8
        Me.B_ArchRec.Text = "Arhív állomány helyreállítása"
        Me.B_ArchRec.UseVisualStyleBackColor = True
        '
        'B_AdminLogin
        '
        Me.B_AdminLogin.Location = New System.Drawing.Point(272, 3)
        Me.B_AdminLogin.Name = "B_AdminLogin"
        Me.B_AdminLogin.Size = New System.Drawing.Size(94, 23)
        Me.B_AdminLogin.TabIndex = 2
        Me.B_AdminLogin.Text = "Engedélyezés"
        Me.B_AdminLogin.UseVisualStyleBackColor = True
        '
        'RGTools
        '
        Me.RGTools.Controls.Add(Me.B_RunSQLCMD)
        Me.RGTools.Controls.Add(Me.B_RunGC)
        Me.RGTools.Enabled = False
        Me.RGTools.Location = New System.Drawing.Point(0, 31)
        Me.RGTools.Name = "RGTools"
        Me.RGTools.Size = New System.Drawing.Size(452, 30)
        Me.RGTools.TabIndex = 3
        '
        'B_RunSQLCMD
        '
        Me.B_RunSQLCMD.Location = New System.Drawing.Point(104, 3)
        Me.B_RunSQLCMD.Name = "B_RunSQLCMD"
        Me.B_RunSQLCMD.Size = New System.Drawing.Size(162, 23)
        Me.B_RunSQLCMD.TabIndex = 5
        Me.B_RunSQLCMD.Text = "Adatbázis paracs futtatása"
        Me.B_RunSQLCMD.UseVisualStyleBackColor = True
        '
        'B_RunGC
        '
        Me.B_RunGC.Location = New System.Drawing.Point(3, 3)
        Me.B_RunGC.Name = "B_RunGC"
        Me.B_RunGC.Size = New System.Drawing.Size(95, 23)
        Me.B_RunGC.TabIndex = 4
        Me.B_RunGC.Text = "GC futtatása"
        Me.B_RunGC.UseVisualStyleBackColor = True
        '
        'AdminPWD
        '
        Me.AdminPWD.Location = New System.Drawing.Point(127, 5)
        Me.AdminPWD.Name = "AdminPWD"
        Me.AdminPWD.PasswordChar = Global.Microsoft.VisualBasic.ChrW(88)
        Me.AdminPWD.Size = New System.Drawing.Size(139, 20)
        Me.AdminPWD.TabIndex = 1
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Location = New System.Drawing.Point(8, 8)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(113, 13)
        Me.Label46.TabIndex = 2
        Me.Label46.Text = "Rendszergazda jelszó:"
        '
        'Beallitasok
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(464, 431)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Beallitasok"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Beállítások"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.KartonScale, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.Panel_MSSQL.ResumeLayout(False)
        Me.Panel_MSSQL.PerformLayout()
        Me.Panel_SQLCE.ResumeLayout(False)
        Me.Panel_SQLCE.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage6.ResumeLayout(False)
        Me.TabPage6.PerformLayout()
        Me.RGTools.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents DBFileName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents B_SQLCEFILEBROWSE As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents DefVPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LogoFileName As System.Windows.Forms.TextBox
    Friend WithEvents DefIPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents B_DBReorg As System.Windows.Forms.Button
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents DBType As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents B_RunGC As System.Windows.Forms.Button
    Friend WithEvents SzolgNeve As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents SzolgAzon As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents SzolgCimsor As System.Windows.Forms.TextBox
    Friend WithEvents SzolgTelepules As System.Windows.Forms.TextBox
    Friend WithEvents SzolgIrSzam As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents SzolgEngSzam As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents B_LoadLicence As System.Windows.Forms.Button
    Friend WithEvents B_DBConn As System.Windows.Forms.Button
    Friend WithEvents B_Sablonok As System.Windows.Forms.Button
    Friend WithEvents B_DBBackup As System.Windows.Forms.Button
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents ArchiveFolder As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Nyomtatok As System.Windows.Forms.ListView
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents VPage As System.Windows.Forms.ComboBox
    Friend WithEvents VY As System.Windows.Forms.TextBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents VX As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents IPage As System.Windows.Forms.ComboBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents IY As System.Windows.Forms.TextBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents IX As System.Windows.Forms.TextBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents RTB_DefaultFont As System.Windows.Forms.RichTextBox
    Friend WithEvents B_FontSelect As System.Windows.Forms.Button
    Friend WithEvents DefRTFFontDialog As System.Windows.Forms.FontDialog
    Friend WithEvents SzolgTelefon As System.Windows.Forms.TextBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents B_TesztRecept As System.Windows.Forms.Button
    Friend WithEvents SzolgNyilvSz As System.Windows.Forms.MaskedTextBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents B_RTF_Sablonok As System.Windows.Forms.Button
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents Panel_SQLCE As System.Windows.Forms.Panel
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents B_AdminLogin As System.Windows.Forms.Button
    Friend WithEvents RGTools As System.Windows.Forms.Panel
    Friend WithEvents AdminPWD As System.Windows.Forms.TextBox
    Friend WithEvents B_RunSQLCMD As System.Windows.Forms.Button
    Friend WithEvents B_Recept_Sablonok As System.Windows.Forms.Button
    Friend WithEvents B_MAGI_Sablonok As System.Windows.Forms.Button
    Friend WithEvents B_ArchRec As System.Windows.Forms.Button
    Friend WithEvents B_DocFontSelect As System.Windows.Forms.Button
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents RTB_DOCDefaultFont As System.Windows.Forms.RichTextBox
    Friend WithEvents B_Makrok As System.Windows.Forms.Button
    Friend WithEvents B_Iratok As System.Windows.Forms.Button
    Friend WithEvents CB_AskOnSave As System.Windows.Forms.CheckBox
    Friend WithEvents B_KORR As System.Windows.Forms.Button
    Friend WithEvents KartonType As System.Windows.Forms.ComboBox
    Friend WithEvents Label58 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents KartonScale As System.Windows.Forms.TrackBar
    Friend WithEvents B_FEOR As System.Windows.Forms.Button
    Friend WithEvents B_Config As System.Windows.Forms.Button
    Friend WithEvents B_KorrAdmin As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents KartonColorScheme As System.Windows.Forms.ComboBox
    Friend WithEvents Label61 As System.Windows.Forms.Label
    Friend WithEvents B_UserSettings As System.Windows.Forms.Button
    Friend WithEvents Panel_MSSQL As System.Windows.Forms.Panel
    Friend WithEvents MSSQLDBName As System.Windows.Forms.TextBox
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents MSSQLDBServer As System.Windows.Forms.TextBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents B_Merge As System.Windows.Forms.Button
    Friend WithEvents B_CreateDocs As System.Windows.Forms.Button
    Friend WithEvents MenuColorScheme As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents UserMgt As telroZo.Nucleus.Common.Custom_Controls.UserManagement
    Friend WithEvents OTHAzon As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents B_IRAT As System.Windows.Forms.Button
End Class
