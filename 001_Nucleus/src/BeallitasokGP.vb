Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

''' <summary>
''' The settings dialog of the GP front-end (and, through BeallitasokMD, of the MD one). GetConfig reads the machine's configuration into the
''' fields, Load copies them into the controls, OK_Button_Click reads them back and
''' UpdateAndSaveConfig writes them (NucleusApp.AppConfig and the configuration file). Tabs: screen
''' (menu, cards, fonts, ask on save, the text templates and magistral preparations), database (SQL Server Compact file 3.5/4.0 or SQL Server
''' "server|database", archive folder, connection test), printers (default printers, offsets,
''' logo) and provider (provider data, licence file). Without a working database only the
''' database tab can be used. Cancel writes nothing back.
''' </summary>
Public Class BeallitasokGP
    Inherits Form

    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp

    ' The fields that GetConfig reads and UpdateAndSaveConfig writes.
    Private dbf As String
    Private dbver As String
    Private dbinst As String
    Private dprt As String
    Private vprt As String
    Private lgo As String
    Private lic As String
    Private licXML As String
    Private arch As String
    Private defRTBfont As String
    Private defRTFdocFont As String
    Private menustyle As Integer
    Private scl As Integer
    Private askonsave As Integer
    Private karttype As Integer
    Private LicInfoChanged As Boolean
    Private Loaded As Boolean = False
    ''' <summary>The practice's doctor named by the loaded licence file (Nothing until one is loaded).</summary>
    Private PrimaryUser As Orvos
    Private PrinterSync As Boolean
    ''' <summary>The warning that ShowDialogMsg shows over the dialog.</summary>
    Private PendingMsg As String

    Private ReadOnly TabControl1 As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly TabPage1 As New TabPage("Felhasználói felület")
    Private ReadOnly TabPage2 As New TabPage("Adatbázis")
    Private ReadOnly TabPage3 As New TabPage("Nyomtatók")
    Private ReadOnly TabPage4 As New TabPage("Szolgáltató")
    Private ReadOnly OK_Button As New Button With {.Name = "OK_Button", .Text = "OK"}
    Private ReadOnly Cancel_Button As New Button With {.Name = "Cancel_Button", .Text = "Mégsem", .DialogResult = DialogResult.Cancel}
    Private ReadOnly B_Exit As New Button With {.Name = "B_Exit", .Text = "Kilépés", .Visible = False}
    ' Screen
    Private ReadOnly MenuColorScheme As New ComboBox With {.Name = "MenuColorScheme", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly KartonType As New ComboBox With {.Name = "KartonType", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly KartonScale As New NumericUpDown With {.Name = "KartonScale", .Minimum = 8, .Maximum = 12}
    Private ReadOnly RTB_DefaultFont As New Label With {.Name = "RTB_DefaultFont", .Text = "AaBbÁáÉé 123", .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly RTB_DOCDefaultFont As New Label With {.Name = "RTB_DOCDefaultFont", .Text = "AaBbÁáÉé 123", .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly CB_AskOnSave As New CheckBox With {.Name = "CB_AskOnSave", .Text = "Mindig kérdezzen rá a kartonok mentésére", .AutoSize = True}
    ' Database
    Private ReadOnly DBType As New ComboBox With {.Name = "DBType", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly Panel_SQLCE As New Panel With {.Name = "Panel_SQLCE", .Location = New Point(0, 36), .Size = New Size(580, 34)}
    Private ReadOnly Panel_MSSQL As New Panel With {.Name = "Panel_MSSQL", .Location = New Point(0, 36), .Size = New Size(580, 62), .Visible = False}
    Private ReadOnly DBFileName As New TextBox With {.Name = "DBFileName"}
    Private ReadOnly MSSQLDBServer As New TextBox With {.Name = "MSSQLDBServer"}
    Private ReadOnly MSSQLDBName As New TextBox With {.Name = "MSSQLDBName"}
    Private ReadOnly ArchiveFolder As New TextBox With {.Name = "ArchiveFolder"}
    ' Printers
    Private ReadOnly DefVPrinter As New ComboBox With {.Name = "DefVPrinter"}
    Private ReadOnly DefIPrinter As New ComboBox With {.Name = "DefIPrinter"}
    Private ReadOnly LogoFileName As New TextBox With {.Name = "LogoFileName"}
    Private ReadOnly Nyomtatok As New ListView With {.Name = "Nyomtatok", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
    Private ReadOnly VPage As New ComboBox With {.Name = "VPage", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly VX As New TextBox With {.Name = "VX"}
    Private ReadOnly VY As New TextBox With {.Name = "VY"}
    Private ReadOnly IPage As New ComboBox With {.Name = "IPage", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly IX As New TextBox With {.Name = "IX"}
    Private ReadOnly IY As New TextBox With {.Name = "IY"}
    ' Provider
    Private ReadOnly SzolgAzon As New TextBox With {.Name = "SzolgAzon"}
    Private ReadOnly SzolgNyilvSz As New TextBox With {.Name = "SzolgNyilvSz", .MaxLength = 9}
    Private ReadOnly OTHAzon As New TextBox With {.Name = "OTHAzon", .MaxLength = 6}
    Private ReadOnly SzolgNeve As New TextBox With {.Name = "SzolgNeve"}
    Private ReadOnly SzolgEngSzam As New TextBox With {.Name = "SzolgEngSzam"}
    Private ReadOnly SzolgIrSzam As New TextBox With {.Name = "SzolgIrSzam"}
    Private ReadOnly SzolgTelepules As New TextBox With {.Name = "SzolgTelepules"}
    Private ReadOnly SzolgCimsor As New TextBox With {.Name = "SzolgCimsor"}
    Private ReadOnly SzolgTelefon As New TextBox With {.Name = "SzolgTelefon"}
    Private ReadOnly LicFileName As New TextBox With {.Name = "LicFileName"}

    ''' <summary>The element of the licence file that holds this front-end's key (LICENCE_KEY).</summary>
    Protected Overridable ReadOnly Property LicElement As String = "NucleusGP"
    ''' <summary>The SQL Server user that the front-end's start connects with.</summary>
    Protected Overridable ReadOnly Property DBUser As String = "NucleusUser"
    ''' <summary>The database password that the front-end's start connects with.</summary>
    Protected Overridable ReadOnly Property DBPassword As String = "<db-password>"

    ''' <summary>Builds the dialog's tabs and buttons.</summary>
    Public Sub New()
        Text = "Beállítások"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(600, 430)
        MenuColorScheme.Items.AddRange(New Object() {"Szolid", "Színes"})
        KartonType.Items.AddRange(New Object() {"Normál", "Szélesebb", "Vastagított", "Szélesebb + vastagított"})
        DBType.Items.AddRange(New Object() {"Microsoft SQL Compact 3.5", "Microsoft SQL Compact 4.0", "Microsoft SQL Server 2008/12 Express/LocalDB"})
        VPage.Items.AddRange(New Object() {"Álló", "Fekvő"})
        IPage.Items.AddRange(New Object() {"Álló", "Fekvő"})
        Nyomtatok.Columns.Add("Nyomtató neve", 300)
        Nyomtatok.Columns.Add("Paraméterek", 150)

        Row(TabPage1, 0, "Főmenü színséma:", MenuColorScheme, 140)
        Row(TabPage1, 1, "Karton betűkészlet típusa:", KartonType, 200)
        Row(TabPage1, 2, "Kartonok mérete:", KartonScale, 60)
        Row(TabPage1, 3, "Betűtípus a szövegmezőkben:", RTB_DefaultFont, 220)
        Side(TabPage1, 3, "Betűtípus...", AddressOf B_FontSelect_Click)
        Row(TabPage1, 4, "Betűtípus a dokumentumokban:", RTB_DOCDefaultFont, 220)
        Side(TabPage1, 4, "Betűtípus...", AddressOf B_DocFontSelect_Click)
        CB_AskOnSave.Location = New Point(10, 12 + 5 * 30)
        TabPage1.Controls.Add(CB_AskOnSave)
        Side(TabPage1, 7, "Dokumentumsablonok", Sub() EditTemplates("A dokumentum sablon neve:", "Sablon", "sablon", "RTFSablonok"), 10, 240).Name = "B_RTF_Sablonok"
        Side(TabPage1, 8, "Magisztrális készítmények", Sub() EditTemplates("A magisztrális készítmény neve:", "Magisztrális készítmény", "magisztrális készítmény", "Magisztrális"), 10, 240).Name = "B_MAGI_Sablonok"

        Row(TabPage2, 0, "Adatbázis típusa:", DBType, 300)
        Row(Panel_SQLCE, 0, "Adatbázis helye:", DBFileName)
        Side(Panel_SQLCE, 0, "Tallóz", AddressOf B_SQLCEFILEBROWSE_Click)
        Row(Panel_MSSQL, 0, "Adatbázis szerver neve:", MSSQLDBServer)
        Row(Panel_MSSQL, 1, "A Nucleus adatbázis neve:", MSSQLDBName)
        TabPage2.Controls.AddRange(New Control() {Panel_SQLCE, Panel_MSSQL})
        Row(TabPage2, 4, "Dokumentum archívum helye:", ArchiveFolder)
        Side(TabPage2, 4, "Tallóz", AddressOf B_ArchBrowse_Click)
        Side(TabPage2, 5, "Csatlakozás az adatbázishoz", AddressOf B_DBConn_Click, 10, 240)

        Row(TabPage3, 0, "Alapértelmezett vény nyomtató:", DefVPrinter)
        Row(TabPage3, 1, "Alapértelmezett irat nyomtató:", DefIPrinter)
        Row(TabPage3, 2, "Céglogó fájl:", LogoFileName)
        Side(TabPage3, 2, "Tallóz", AddressOf B_LogoBrowse_Click)
        Nyomtatok.Location = New Point(10, 102) : Nyomtatok.Size = New Size(570, 150)
        TabPage3.Controls.Add(Nyomtatok)
        Row(TabPage3, 9, "Laphelyzet / eltolás (X, Y) vény:", VPage, 80)
        Row(TabPage3, 10, "Laphelyzet / eltolás (X, Y) irat:", IPage, 80)
        Dim offsets As TextBox() = {VX, VY, IX, IY}
        For i = 0 To 3
            offsets(i).Location = New Point(290 + (i Mod 2) * 60, 9 + (9 + i \ 2) * 30)
            offsets(i).Width = 50
        Next
        TabPage3.Controls.AddRange(offsets)

        Row(TabPage4, 0, "Ágazati azonosító:", SzolgAzon, 120)
        Row(TabPage4, 1, "ÁNTSZ nyilvántartási száma:", SzolgNyilvSz, 120)
        Row(TabPage4, 2, "OTH azonosító:", OTHAzon, 120)
        Row(TabPage4, 3, "ÁNTSZ engedély száma:", SzolgEngSzam, 200)
        Row(TabPage4, 4, "A szolgáltató neve:", SzolgNeve, 370)
        Row(TabPage4, 5, "A szolgáltató címe:", SzolgIrSzam, 50)
        SzolgTelepules.Location = New Point(255, 9 + 5 * 30) : SzolgTelepules.Width = 315
        SzolgCimsor.Location = New Point(200, 9 + 6 * 30) : SzolgCimsor.Width = 370
        TabPage4.Controls.AddRange(New Control() {SzolgTelepules, SzolgCimsor})
        Row(TabPage4, 7, "Telefonszáma:", SzolgTelefon, 200)
        Row(TabPage4, 9, "Licensz fájl:", LicFileName)
        Side(TabPage4, 9, "Tallóz", AddressOf B_LicBrowse_Click)
        Side(TabPage4, 10, "Licensz fájl betöltése", AddressOf B_LoadLicence_Click, 200, 200).Name = "B_LoadLicence"

        TabControl1.TabPages.AddRange({TabPage1, TabPage2, TabPage3, TabPage4})
        AddCorrections()
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        buttons.Controls.AddRange(New Control() {Cancel_Button, OK_Button, B_Exit})
        Controls.AddRange(New Control() {TabControl1, buttons})
        AcceptButton = OK_Button
        CancelButton = Cancel_Button

        AddHandler Load, AddressOf Beallitasok_Load
        AddHandler Shown, AddressOf Beallitasok_Shown
        AddHandler OK_Button.Click, AddressOf OK_Button_Click
        AddHandler B_Exit.Click, AddressOf B_Exit_Click
        AddHandler DBType.SelectedIndexChanged, AddressOf DBType_SelectedIndexChanged
        AddHandler Nyomtatok.SelectedIndexChanged, AddressOf Nyomtatok_SelectedIndexChanged
        For Each c As Control In New Control() {VX, VY, IX, IY, VPage, IPage}
            AddHandler c.TextChanged, AddressOf PrinterPar_Changed
        Next
    End Sub

    ''' <summary>The front-end's corrections page, where the exe holds one (GP and on-call).</summary>
    Partial Private Sub AddCorrections()
    End Sub

    ''' <summary>Puts a labelled control on the page in the given row (30 pixels a row).</summary>
    Private Shared Sub Row(page As Control, index As Integer, caption As String, ctl As Control, Optional width As Integer = 260)
        page.Controls.Add(New Label With {.Text = caption, .Location = New Point(10, 12 + index * 30), .Size = New Size(188, 20)})
        ctl.Location = New Point(200, 9 + index * 30)
        ctl.Width = width
        page.Controls.Add(ctl)
    End Sub

    ''' <summary>Opens the editor of the text templates (RTFSablonok, offering the fields of Lists CtlField as CO's settings do) or of the magistral preparations (Magisztrális).</summary>
    Private Sub EditTemplates(prompt As String, title As String, noun As String, listName As String)
        Using RTFS As New RTFSablon(prompt, title, noun, listName)
            If listName = "RTFSablonok" Then RTFS.ToolList = NucleusApp.DBConn.RunSqlToTable("SELECT Code, Value FROM Lists WHERE Name='CtlField' ORDER BY Value")?.Rows.Cast(Of DataRow).Select(Function(r) New telroZo.Common.nedForms.nedFormPanel.ComboItem(CStr(r(0)), CStr(r(1)))).ToList()
            RTFS.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Puts a button in the given row (by default beside a field) and wires its click.</summary>
    Private Shared Function Side(page As Control, index As Integer, caption As String, click As EventHandler, Optional x As Integer = 470, Optional width As Integer = 100) As Button
        Dim b As New Button With {.Text = caption, .Location = New Point(x, 8 + index * 30), .Width = width}
        AddHandler b.Click, click
        page.Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Shows the dialog modally with a warning over it (first start, missing licence).
    ''' </summary>
    Public Sub ShowDialogMsg(Msg As String)
        ' The warning comes up once the dialog is on screen (Shown), so that the dialog is its
        ' owner.
        PendingMsg = Msg
        Me.ShowDialog()
    End Sub

    Private Sub Beallitasok_Shown(sender As Object, e As EventArgs)
        If PendingMsg Is Nothing Then Exit Sub
        Dim msg = PendingMsg
        PendingMsg = Nothing
        NucleusApplication.ShowWarrning("Beállítások", msg, Me)
    End Sub

    ''' <summary>
    ''' Shows the exit button: at start-up, when the database cannot be reached, the dialog offers
    ''' to end the program.
    ''' </summary>
    Public Sub EnableExit()
        B_Exit.Visible = True
        B_Exit.Enabled = True
    End Sub

    Private Sub B_Exit_Click(sender As Object, e As EventArgs)
        NucleusApplication.JumpOut(Nothing)
    End Sub

    Private Sub GetConfig()
        ' Összes beállítás beolvasása
        dbf = NucleusApp.AppConfig.DBFile
        dbver = NucleusApp.AppConfig.DBCEVer
        dbinst = NucleusApp.AppConfig.DBInst
        dprt = NucleusApp.AppConfig.IPrinter.PrinterName
        vprt = NucleusApp.AppConfig.VPrinter.PrinterName
        lgo = NucleusApp.AppConfig.Logo
        lic = NucleusApp.AppConfig.LicKey
        arch = NucleusApp.AppConfig.ArchFolder
        defRTBfont = NucleusApp.AppConfig.DefRTBFont
        defRTFdocFont = NucleusApp.AppConfig.DefRTFDocFont
        askonsave = If(NucleusApp.AppConfig.AskOnSave, 1, 0)
        menustyle = NucleusApp.GUI.MenuStyle
        If menustyle < 0 Or menustyle > 1 Then menustyle = 0
        karttype = NucleusApp.GUI.KartonType
        If karttype < 0 Or karttype > 3 Then karttype = 0
        scl = Math.Min(12, Math.Max(8, NucleusApp.GUI.KartScale))
    End Sub

    ''' <summary>The Compact version is taken from DBType, not from dbver.</summary>
    Private Sub UpdateAndSaveConfig()
        ' Beolvasott beállítások visszateszése
        If DBType.SelectedIndex = 0 OrElse DBType.SelectedIndex = 1 Then
            NucleusApp.AppConfig.DBFile = dbf
            NucleusApp.AppConfig.DBCEVer = If(DBType.SelectedIndex = 0, "3.5", "4.0")
            ' The start tries DBInst first, so a chosen file clears the server.
            NucleusApp.AppConfig.DBInst = ""
        ElseIf DBType.SelectedIndex = 2 Then
            ' DBFile is cleared: a leftover file would win over the server at the next Load.
            NucleusApp.AppConfig.DBFile = ""
            NucleusApp.AppConfig.DBInst = dbinst
        End If
        NucleusApp.AppConfig.IPrinter.PrinterName = dprt
        NucleusApp.AppConfig.VPrinter.PrinterName = vprt
        NucleusApp.AppConfig.Logo = lgo
        NucleusApp.AppConfig.LicKey = lic
        NucleusApp.AppConfig.ArchFolder = arch
        NucleusApp.AppConfig.DefRTBFont = defRTBfont
        NucleusApp.AppConfig.DefRTFDocFont = defRTFdocFont
        NucleusApp.AppConfig.AskOnSave = CBool(askonsave)
        NucleusApp.GUI.MenuStyle = menustyle
        NucleusApp.GUI.KartScale = scl
        NucleusApp.GUI.KartonType = karttype
        NucleusApp.SaveConfig()
        NucleusApp.UpdatePrinterConfig()
    End Sub

    Private Sub SetLicData()
        With NucleusApp.SzolgaltatoAdatok
            SzolgAzon.Text = .Azonosito
            SzolgNyilvSz.Text = .NyilvTartSzam
            OTHAzon.Text = .OTHAzon
            SzolgNeve.Text = .Nev
            SzolgEngSzam.Text = .ANTSZEng
            SzolgIrSzam.Text = .Irszam
            SzolgTelepules.Text = .Telepules
            SzolgCimsor.Text = .Cimsor
            SzolgTelefon.Text = .Telefon
        End With
    End Sub

    ''' <summary>"Family,Size,Style" of a font, sizes rounded to whole points.</summary>
    Private Shared Function FontSpec(f As Font) As String
        Return f.FontFamily.Name & "," & CInt(f.Size) & "," & CInt(f.Style)
    End Function

    ''' <summary>The font of a "Family,Size,Style" string; Nothing for an empty or broken one.</summary>
    Private Shared Function SpecFont(spec As String) As Font
        If String.IsNullOrEmpty(spec) Then Return Nothing
        Dim p = spec.Split(","c)
        Try
            Return New Font(p(0), CSng(p(1)), If(p.Length > 2, CType(CInt(p(2)), FontStyle), FontStyle.Regular))
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub Beallitasok_Load(sender As Object, e As EventArgs)
        ' The controls are filled only once.
        If Loaded Then Exit Sub
        Loaded = True
        GetConfig()
        If Not String.IsNullOrEmpty(dbf) Then
            ' A file with no stored version is treated as 3.5.
            If dbver = "" Then dbver = "3.5"
            DBFileName.Text = dbf
            DBType.SelectedIndex = If(dbver = "3.5", 0, 1)
        ElseIf Not String.IsNullOrEmpty(dbinst) Then
            ' The stored instance has the form "server|database".
            Dim tmpMS() As String = dbinst.Split("|"c)
            If tmpMS.Length = 2 Then
                MSSQLDBServer.Text = tmpMS(0)
                MSSQLDBName.Text = tmpMS(1)
                DBType.SelectedIndex = 2
            End If
        Else
            DBType.SelectedIndex = 1
        End If
        SetLicData()
        For Each c In {SzolgCimsor, SzolgTelefon, SzolgAzon, SzolgIrSzam, SzolgTelepules, SzolgNeve, SzolgNyilvSz, SzolgEngSzam, OTHAzon}
            AddHandler c.TextChanged, Sub() LicInfoChanged = True
        Next
        DefVPrinter.Text = vprt
        DefIPrinter.Text = dprt
        LogoFileName.Text = lgo
        ArchiveFolder.Text = arch
        MenuColorScheme.SelectedIndex = menustyle
        KartonScale.Value = scl
        KartonType.SelectedIndex = karttype
        CB_AskOnSave.Checked = askonsave = 1
        Dim f = SpecFont(defRTBfont)
        If f IsNot Nothing Then RTB_DefaultFont.Font = f
        f = SpecFont(defRTFdocFont)
        If f IsNot Nothing Then RTB_DOCDefaultFont.Font = f
        ' Nyomtatók paraméterei: the installed printers with their saved parameters.
        Dim installed As New List(Of String)
        Try
            For Each p As String In PrinterSettings.InstalledPrinters
                installed.Add(p)
            Next
        Catch
            ' No printing system: the lists stay empty.
        End Try
        For Each nyomtatoneve In installed
            DefVPrinter.Items.Add(nyomtatoneve)
            If nyomtatoneve = vprt Then DefVPrinter.SelectedIndex = DefVPrinter.Items.IndexOf(nyomtatoneve)
            DefIPrinter.Items.Add(nyomtatoneve)
            If nyomtatoneve = dprt Then DefIPrinter.SelectedIndex = DefIPrinter.Items.IndexOf(nyomtatoneve)
            Dim pars As String = Nothing
            If Not NucleusApp.Printers.TryGetValue(nyomtatoneve, pars) Then pars = "Á,0,0,Á,0,0"
            Nyomtatok.Items.Add(New ListViewItem(New String() {nyomtatoneve, pars}))
        Next
        ' Without a database that answers, only the database tab can be used.
        If dbf = "" And dbinst = "" OrElse NucleusApp.DBConn Is Nothing OrElse Not NucleusApp.DBConn.TestConnection() Then
            TabControl1.SelectedIndex = 1
            TabPage1.Enabled = False
            TabPage3.Enabled = False
            TabPage4.Enabled = False
            Exit Sub
        End If
        If lic = "" Then TabControl1.SelectedIndex = 3
        ' Users above level 1 cannot change the database or the provider data.
        If NucleusApp.LoggedInUser.UserLevel > 1 Then
            TabPage2.Enabled = False
            TabPage4.Enabled = False
        End If
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs)
        ' Adatok mentése
        If DBType.SelectedIndex = 0 OrElse DBType.SelectedIndex = 1 Then
            dbf = DBFileName.Text.Trim()
            dbver = If(DBType.SelectedIndex = 0, "3.5", "4.0")
            dbinst = ""
        ElseIf DBType.SelectedIndex = 2 Then
            dbinst = If(MSSQLDBServer.Text.Trim() = "" And MSSQLDBName.Text.Trim() = "", "", MSSQLDBServer.Text.Trim() & "|" & MSSQLDBName.Text.Trim())
            dbf = ""
        End If
        dprt = DefIPrinter.Text
        vprt = DefVPrinter.Text
        lgo = LogoFileName.Text
        arch = ArchiveFolder.Text
        menustyle = MenuColorScheme.SelectedIndex
        scl = CInt(KartonScale.Value)
        karttype = KartonType.SelectedIndex
        askonsave = If(CB_AskOnSave.Checked, 1, 0)
        NucleusApp.Printers.Clear()
        For Each li As ListViewItem In Nyomtatok.Items
            NucleusApp.Printers(li.SubItems(0).Text) = li.SubItems(1).Text
        Next
        UpdateAndSaveConfig()
        With NucleusApp.SzolgaltatoAdatok
            .Azonosito = SzolgAzon.Text
            .NyilvTartSzam = SzolgNyilvSz.Text
            .Nev = SzolgNeve.Text
            .ANTSZEng = SzolgEngSzam.Text
            .OTHAzon = OTHAzon.Text
            .Irszam = SzolgIrSzam.Text
            .Telepules = SzolgTelepules.Text
            .Cimsor = SzolgCimsor.Text
            .Telefon = SzolgTelefon.Text
        End With
        ' The configuration is already saved; the dialog stays open.
        If dbf = "" And dbinst = "" Then
            MsgBox("Állítsa be az adatbázishozzáférés adatait!", MsgBoxStyle.Information, "Konfiguráció")
            Exit Sub
        End If
        ' Not connected yet (first start, failed connection): the start connects with what was
        ' saved. Connected: the provider data go to the database once the database answers.
        If NucleusApp.DBConn IsNot Nothing Then
            If Not NucleusApp.DBConn.TestConnection() Then
                MsgBox("Az adatbázis csatlakozás nem sikerült", MsgBoxStyle.Critical, "Adatbázis hiba")
                Exit Sub
            End If
            If PrimaryUser IsNot Nothing Then LicInfoChanged = True
            ' A szolgáltatói adatok módosultak, ezért a praxis adatokat is mentjük
            If LicInfoChanged Then SavePraxisData(lic, PrimaryUser)
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>Stores the provider data with the licence key loaded and the licence file's doctor (Nothing when none was loaded).</summary>
    Protected Overridable Sub SavePraxisData(lic As String, doctor As Orvos)
        NucleusApp.SavePraxisData(lic, doctor)
    End Sub

    Private Sub B_SQLCEFILEBROWSE_Click(sender As Object, e As EventArgs)
        ' Adatállomány tallózása
        Using ofd As New OpenFileDialog With {.Filter = "SQL Compact adatbázis fájlok|*.sdf|Minden fájl|*.*"}
            ofd.FileName = If(DBFileName.Text = "", "Nucleus.sdf", DBFileName.Text)
            If ofd.ShowDialog(Me) = DialogResult.OK Then DBFileName.Text = ofd.FileName
        End Using
    End Sub

    Private Sub B_LogoBrowse_Click(sender As Object, e As EventArgs)
        ' Logo fájl tallózása
        Using ofd As New OpenFileDialog With {.Filter = "Logó image fájlok|*.png"}
            ofd.FileName = If(LogoFileName.Text = "", "Logo.png", LogoFileName.Text)
            If ofd.ShowDialog(Me) = DialogResult.OK Then LogoFileName.Text = ofd.FileName
        End Using
    End Sub

    Private Sub B_ArchBrowse_Click(sender As Object, e As EventArgs)
        ' Archívum könyvtár kiválasztása
        Using fbd As New FolderBrowserDialog
            If ArchiveFolder.Text <> "" Then fbd.SelectedPath = ArchiveFolder.Text
            If fbd.ShowDialog(Me) = DialogResult.OK Then ArchiveFolder.Text = fbd.SelectedPath
        End Using
    End Sub

    Private Sub B_LicBrowse_Click(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog With {.Filter = "Licensz fájlok|*.lic"}
            ofd.FileName = If(LicFileName.Text = "", LicElement & ".lic", LicFileName.Text)
            If ofd.ShowDialog(Me) = DialogResult.OK Then LicFileName.Text = ofd.FileName
        End Using
    End Sub

    Private Sub ClearLicence()
        lic = ""
        SzolgAzon.Text = ""
        SzolgNyilvSz.Text = ""
        SzolgEngSzam.Text = ""
        SzolgNeve.Text = ""
    End Sub

    Private Sub B_LoadLicence_Click(sender As Object, e As EventArgs)
        ' Licensz fájl betöltése: the key of the front-end's element, checked against the
        ' provider data of the file and then by the licence check.
        Try
            licXML = File.ReadAllText(LicFileName.Text)
            lic = XmlFunctions.GetXMLAttribute(licXML, LicElement, "LICENCE_KEY")
            Dim attribs As Hashtable = XmlFunctions.GetXMLAttributes(licXML, "Szolgaltato")
            SzolgAzon.Text = CStr(attribs("AZON"))
            SzolgNyilvSz.Text = CStr(attribs("NYILVTSZAM"))
            SzolgEngSzam.Text = CStr(attribs("ANTSZ_ENG"))
            SzolgNeve.Text = CStr(attribs("NEV"))
            If NucleusApplication.Security.GenerateHash(SzolgEngSzam.Text & "<LICENCE_SALT_1>" & SzolgAzon.Text & "<LICENCE_SALT_2>" & SzolgNeve.Text & SzolgNyilvSz.Text, New UnicodeEncoding) <> lic Then
                ClearLicence()
                MsgBox("A licenszfájl korrupt!", MsgBoxStyle.Critical, "Licenszfájl olvasása")
            End If
            ' This runs even after a failed hash check, so the azonosító is then set to empty.
            NucleusApp.SzolgaltatoAdatok.Azonosito = SzolgAzon.Text
            If Not NucleusApp.CheckLicence(lic) Then
                ClearLicence()
                MsgBox("A megadott licenszfájl a kiválasztott adatbázishoz nem használható", MsgBoxStyle.Critical, "Licenszfájl hiba")
            End If
            ' The practice's doctor is taken from the Orvos element even when a check above has
            ' blanked the licence.
            attribs = XmlFunctions.GetXMLAttributes(licXML, "Orvos")
            PrimaryUser = New Orvos(CStr(attribs("PECSET")), CStr(attribs("NEV")))
        Catch
            NucleusApplication.ShowError("Licensz hiba", "Hiba a licenszfájl beolvasása közben!", Nothing)
        End Try
    End Sub

    Private Sub B_DBConn_Click(sender As Object, e As EventArgs)
        ConnectToDB(True)
    End Sub

    ''' <summary>
    ''' Connects with the database of the fields (as the start does); on success it becomes
    ''' NucleusApp.DBConn and every tab opens. ShowOKMsg affects only the success message.
    ''' </summary>
    Private Function ConnectToDB(ShowOKMsg As Boolean) As Boolean
        ' Az adatbázis csatlakozás ellenőrzése
        Dim ConnOK As Boolean
        If DBType.SelectedIndex = 0 OrElse DBType.SelectedIndex = 1 Then
            ConnOK = NucleusApp.DBConnect(If(DBType.SelectedIndex = 0, "3.5", "4.0"), DBFileName.Text.Trim(), DBPassword)
        Else
            ConnOK = NucleusApp.DBConnect(MSSQLDBServer.Text.Trim(), MSSQLDBName.Text.Trim(), DBUser, DBPassword)
        End If
        If ConnOK Then
            If ShowOKMsg Then MsgBox("Az adatbázis csatlakozás sikerült", MsgBoxStyle.Information, "Csatlakozás az adatbázishoz")
            For Each page As TabPage In TabControl1.TabPages
                page.Enabled = True
            Next
            Return True
        End If
        MsgBox("Az adatbázis csatlakozás nem sikerült", MsgBoxStyle.Critical, "Adatbázis hiba")
        Return False
    End Function

    Private Sub DBType_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Adatbázis megváltoztatásának kezelése: both panels sit at the same place.
        Dim ce = DBType.SelectedIndex = 0 OrElse DBType.SelectedIndex = 1
        Panel_SQLCE.Visible = ce
        Panel_MSSQL.Visible = Not ce
    End Sub

    Private Sub Nyomtatok_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' nyomtató paraméterek kijelzése: "Á/F,X,Y" for prescriptions, then for documents
        If Nyomtatok.SelectedItems.Count = 0 Then Exit Sub
        Dim s() As String = (Nyomtatok.SelectedItems(0).SubItems(1).Text & ",,,,,").Split(","c)
        PrinterSync = True
        VPage.SelectedIndex = If(s(0) = "F", 1, 0)
        VX.Text = s(1)
        VY.Text = s(2)
        IPage.SelectedIndex = If(s(3) = "F", 1, 0)
        IX.Text = s(4)
        IY.Text = s(5)
        PrinterSync = False
        PrinterPar_Changed(Nothing, EventArgs.Empty)
    End Sub

    Private Sub PrinterPar_Changed(sender As Object, e As EventArgs)
        ' nyomtató paraméterek mentése a listába
        If PrinterSync Then Exit Sub
        For Each box In {VX, VY, IX, IY}
            If Not IsNumeric(box.Text) Then box.Text = "0"
        Next
        Dim tmp = Mid(VPage.Text, 1, 1) & "," & VX.Text & "," & VY.Text & "," & Mid(IPage.Text, 1, 1) & "," & IX.Text & "," & IY.Text
        If Nyomtatok.SelectedItems.Count > 0 Then Nyomtatok.SelectedItems(0).SubItems(1).Text = tmp
    End Sub

    Private Sub B_FontSelect_Click(sender As Object, e As EventArgs)
        ' Betűkészlet választó a szövegmezőkhöz
        Using fd As New FontDialog With {.Font = RTB_DefaultFont.Font}
            If fd.ShowDialog(Me) = DialogResult.OK Then
                RTB_DefaultFont.Font = fd.Font
                defRTBfont = FontSpec(fd.Font)
            End If
        End Using
    End Sub

    Private Sub B_DocFontSelect_Click(sender As Object, e As EventArgs)
        ' Betűkészlet választó a szövegszerkesztőhöz
        Using fd As New FontDialog With {.Font = RTB_DOCDefaultFont.Font}
            If fd.ShowDialog(Me) = DialogResult.OK Then
                RTB_DOCDefaultFont.Font = fd.Font
                defRTFdocFont = FontSpec(fd.Font)
            End If
        End Using
    End Sub

End Class
