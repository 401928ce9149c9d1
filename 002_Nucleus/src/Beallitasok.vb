' Edits and saves the application's configuration in a tabbed settings dialog. On load, GetConfig
' copies values from NucleusApp.AppConfig and NucleusApp.GUI into private fields, and the Load
' handler puts them into the controls. On OK, the control values go back into the fields and
' UpdateAndSaveConfig writes them to the configuration. The dialog closes only when a database
' connection tests successfully. Printer offsets travel as a six-part comma-separated string
' shared by the printer list view, the edit boxes and NucleusApp.Printers. Most tabs stay disabled
' until a connection exists, and a licence file is checked against a hash before its provider data
' is kept.
Imports System.Drawing.Printing
Imports System.Security
Imports System.Text
Imports System.IO
Imports System.Math
Imports telroZo.Nucleus
Imports telroZo.Nucleus.NucleusApplication
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.nedRecept.ReceptPrintQueue
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Common
Imports System.Data.SqlClient
''' <summary>
''' The private fields hold a working copy of the settings between Load and OK. Controls are read
''' into them only in OK_Button_Click, so cancelling the dialog leaves the stored configuration
''' untouched.
''' </summary>
Public Class Beallitasok
    ''' <summary>
    ''' Every configuration read and write in the dialog goes through this one shared application
    ''' instance.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    Private ReadOnly installdir As String
    ''' <summary>
    ''' dbf is the database file path, dbver is "3.5" or "4.0" for the file database, and dbinst
    ''' holds "server|database" for the server option.
    ''' </summary>
    Private dbf As String
    Private dbver As String
    Private dbinst As String
    ''' <summary>
    ''' dprt is written to IPrinter and vprt to VPrinter, matching DefIPrinter and DefVPrinter.
    ''' </summary>
    Private dprt As String
    Private vprt As String
    Private lgo As String
    Private lic As String
    Private licfile As String
    Private licXML As String
    Private arch As String
    Private defRTBfont As String
    Private defRTFdocFont As String
    ''' <summary>
    ''' menustyle is kept within 0..1 and karttype within 0..3. askonsave mirrors the AskOnSave
    ''' boolean as 1 or 0.
    ''' </summary>
    Private menustyle As Integer
    Private scl As Integer
    Private askonsave As Integer
    Private karttype As Integer
    ''' <summary>
    ''' Set by IntLicInfoChanged and by a changed primary user. When set, OK_Button_Click saves the
    ''' practice data.
    ''' </summary>
    Private LicInfoChanged As Boolean
    ''' <summary>
    ''' Set by ShowDialogMsg so that the second showing skips Load's initialisation. Running it
    ''' again would add the printer columns and rows a second time.
    ''' </summary>
    Private Loaded As Boolean = False
    ''' <summary>
    ''' The first Show runs the Load handler and gives the warning an owner window. The form is then
    ''' hidden and reopened modally, with Loaded blocking a second initialisation.
    ''' </summary>
    Public Sub ShowDialogMsg(Msg As String)
        MyBase.Show()
        NucleusApplication.ShowWarrning("Beállítások", Msg, Me)
        Me.Hide()
        Loaded = True
        Me.ShowDialog()
    End Sub
    ''' <summary>
    ''' Copies every setting into the fields. It also applies the stored font strings to the two
    ''' preview boxes, so it must run before Load fills the controls.
    ''' </summary>
    Private Sub GetConfig()
        ' ==============================================================================================================
        ' Összes beállítás beolvasása
        '
        Dim dfntstyle As FontStyle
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
        ' Converts the boolean to 1 or 0. UpdateAndSaveConfig turns it back with CBool, where 0
        ' gives False.
        askonsave = If(NucleusApp.AppConfig.AskOnSave, 1, 0)
        scl = 8
        '
        Dim tmpMs() As String
        ' The font string has the form "family,size,style", as B_FontSelect_Click writes it. For
        ' example, "Arial,10,1" gives Arial 10pt Bold. The string needs at least three parts,
        ' because tmpMs(2) is read without a check.
        If defRTBfont <> "" Then
            tmpMs = defRTBfont.Split(","c)
            ' Only 0, 1, 2 and 4 are matched. A combined style such as 3 (Bold plus Italic)
            ' matches no case, so dfntstyle keeps its earlier value: Regular for the first font,
            ' or the style of the first font for the second.
            Select Case tmpMs(2)
                Case "0"
                    dfntstyle = FontStyle.Regular
                Case "1"
                    dfntstyle = FontStyle.Bold
                Case "2"
                    dfntstyle = FontStyle.Italic
                Case "4"
                    dfntstyle = FontStyle.Underline
            End Select
            ' Selecting all text makes SelectionFont apply to the whole preview. DeselectAll then
            ' clears the selection.
            RTB_DefaultFont.SelectAll()
            RTB_DefaultFont.SelectionFont = New Font(tmpMs(0), CSng(tmpMs(1)), dfntstyle)
            RTB_DefaultFont.DeselectAll()
        End If
        If defRTFdocFont <> "" Then
            tmpMs = defRTFdocFont.Split(","c)
            ' Same parsing as above, for the document editor's default font.
            Select Case tmpMs(2)
                Case "0"
                    dfntstyle = FontStyle.Regular
                Case "1"
                    dfntstyle = FontStyle.Bold
                Case "2"
                    dfntstyle = FontStyle.Italic
                Case "4"
                    dfntstyle = FontStyle.Underline
            End Select
            RTB_DOCDefaultFont.SelectAll()
            RTB_DOCDefaultFont.SelectionFont = New Font(tmpMs(0), CSng(tmpMs(1)), dfntstyle)
            RTB_DOCDefaultFont.DeselectAll()
        End If
        menustyle = NucleusApp.GUI.MenuStyle
        ' Out-of-range stored values fall back to 0, so that Load can assign them to
        ' SelectedIndex.
        If menustyle < 0 Or menustyle > 1 Then menustyle = 0
        karttype = NucleusApp.GUI.KartonType
        If karttype < 0 Or karttype > 3 Then karttype = 0
        scl = NucleusApp.GUI.KartScale
        '
    End Sub
    ''' <summary>
    ''' Writes the fields back to the configuration, then saves it and refreshes the printer setup.
    ''' DBType index 0 stores version "3.5" and index 1 stores "4.0", both for the file database.
    ''' Any other index clears DBFile and stores the server string.
    ''' </summary>
    Private Sub UpdateAndSaveConfig()
        ' ==============================================================================================================
        ' Beolvasott beállítások visszateszése
        '
        If DBType.SelectedIndex = 0 OrElse DBType.SelectedIndex = 1 Then
            NucleusApp.AppConfig.DBFile = dbf
            If DBType.SelectedIndex = 0 Then
                NucleusApp.AppConfig.DBCEVer = "3.5"
            Else
                NucleusApp.AppConfig.DBCEVer = "4.0"
            End If
        Else
            ' Load checks DBFile before DBInst. Clearing the file path here makes the server
            ' settings take effect on the next load.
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
        '
        NucleusApp.AppConfig.DefRTBFont = defRTBfont
        NucleusApp.AppConfig.DefRTFDocFont = defRTFdocFont
        ' Saving happens only after every field has been assigned. UpdatePrinterConfig then runs
        ' with the printer names already updated.
        NucleusApp.SaveConfig()
        NucleusApp.UpdatePrinterConfig()
    End Sub
    ''' <summary>
    ''' Fills the provider boxes from the in-memory provider data and loads the user list. Changing
    ''' the Text of the boxes handled by IntLicInfoChanged can already set LicInfoChanged during
    ''' Load.
    ''' </summary>
    Private Sub SetLicData()
        ' ==============================================================================================================
        '
        SzolgAzon.Text = NucleusApp.SzolgaltatoAdatok.Azonosito
        SzolgNyilvSz.Text = NucleusApp.SzolgaltatoAdatok.NyilvTartSzam
        OTHAzon.Text = NucleusApp.SzolgaltatoAdatok.OTHAzon
        SzolgNeve.Text = NucleusApp.SzolgaltatoAdatok.Nev
        SzolgEngSzam.Text = NucleusApp.SzolgaltatoAdatok.ANTSZEng
        SzolgIrSzam.Text = NucleusApp.SzolgaltatoAdatok.Irszam
        SzolgTelepules.Text = NucleusApp.SzolgaltatoAdatok.Telepules
        SzolgCimsor.Text = NucleusApp.SzolgaltatoAdatok.Cimsor
        SzolgTelefon.Text = NucleusApp.SzolgaltatoAdatok.Telefon
        UserMgt.LoadUsers(CO.OrvosAdatok, NucleusApp.LoggedInUser, NucleusApp.SzolgaltatoAdatok.Azonosito)
    End Sub
    ''' <summary>
    ''' Fills the dialog once: settings, database choice, provider data, printers. It then decides
    ''' which tabs are usable from the connection state, the licence key and the user level.
    ''' </summary>
    Private Sub Beallitasok_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tmpS As String = ""
        ' With a VB upper bound of 2, the array has three slots. Only the first two, name and
        ' parameter string, are filled.
        Dim tmpP(2) As String
        Dim li As ListViewItem
        ' Skips the whole setup when ShowDialogMsg has already run it.
        If Loaded = True Then Exit Sub
        '
        GetConfig()
        '
        If Not String.IsNullOrEmpty(dbf) Then
            ' A file path takes precedence over a server string. An empty version counts as "3.5",
            ' and any version other than "3.5" selects index 1.
            If dbver = "" Then dbver = "3.5"
            DBFileName.Text = dbf
            If dbver = "3.5" Then
                DBType.SelectedIndex = 0
            Else
                DBType.SelectedIndex = 1
            End If
        ElseIf Not String.IsNullOrEmpty(dbinst) Then
            ' The server string must split into exactly two parts, for example "srv|NucleusDB".
            ' Otherwise DBType is left unselected.
            Dim tmpMS() As String = dbinst.Split("|"c)
            If tmpMS.Length = 2 Then
                MSSQLDBServer.Text = tmpMS(0)
                MSSQLDBName.Text = tmpMS(1)
                DBType.SelectedIndex = 2
            End If
        End If
        SetLicData()
        DefVPrinter.Text = vprt
        DefIPrinter.Text = dprt
        LogoFileName.Text = lgo
        ArchiveFolder.Text = arch
        '
        MenuColorScheme.SelectedIndex = menustyle
        KartonScale.Value = scl
        KartonType.SelectedIndex = karttype
        ' The value "default" maps to the second item. Any other scheme name is shown as typed
        ' text.
        If NucleusApp.AppConfig.ColorScheme = "default" Then
            KartonColorScheme.SelectedIndex = 1
        Else
            KartonColorScheme.Text = NucleusApp.AppConfig.ColorScheme
        End If
        '
        If askonsave = 1 Then
            CB_AskOnSave.Checked = True
        Else
            CB_AskOnSave.Checked = False
        End If
        '
        ' Nyomtatók paraméterei
        '
        Nyomtatok.Columns.Add("Nyomtató neve", 170, HorizontalAlignment.Right)
        ' The first column holds the printer name and the second the six-part parameter string.
        Nyomtatok.Columns.Add("Paraméterek", 85, HorizontalAlignment.Right)
        Dim nyomtatoneve As String
        For Each nyomtatoneve In PrinterSettings.InstalledPrinters
            ' A telepített nyomtatók betöltése
            DefVPrinter.Items.Add(nyomtatoneve)
            ' A printer is selected only when its name exactly matches the saved name.
            If nyomtatoneve = vprt Then DefVPrinter.SelectedIndex = DefVPrinter.Items.IndexOf(nyomtatoneve)
            DefIPrinter.Items.Add(nyomtatoneve)
            If nyomtatoneve = dprt Then DefIPrinter.SelectedIndex = DefIPrinter.Items.IndexOf(nyomtatoneve)
            '
            ' a konfigurációból előkeressük a megfelelő paramétereket
            If Not NucleusApp.Printers.TryGetValue(nyomtatoneve, tmpS) Then tmpS = "Á,0,0,Á,0,0"
            '
            tmpP(0) = nyomtatoneve
            ' Printers with no saved entry get the default "Á,0,0,Á,0,0": a page letter, then X
            ' and Y offsets, first for V and then for I. Only the letter F is read as landscape.
            tmpP(1) = tmpS
            '
            li = New ListViewItem(tmpP)
            Nyomtatok.Items.Add(li)
        Next
        ' And binds tighter than OrElse, so the condition reads: (no file and no server) or no
        ' connection or a failed test. In that case only the database tab stays enabled until
        ' ConnectToDB succeeds, and the licence and user-level checks are skipped.
        If dbf = "" And dbinst = "" OrElse NucleusApp.DBConn Is Nothing OrElse Not NucleusApp.DBConn.TestConnection() Then
            TabControl1.SelectedIndex = 1
            TabPage1.Enabled = False
            TabPage2.Enabled = True
            TabPage3.Enabled = False
            TabPage4.Enabled = False
            TabPage5.Enabled = False
            TabPage6.Enabled = False
            Exit Sub
        End If
        ' Without a licence key, the dialog opens on the licence tab.
        If lic = "" Then
            TabControl1.SelectedIndex = 3
        End If
        ' Users above level 1 cannot change the settings on TabPage2 and TabPage4.
        If NucleusApp.LoggedInUser.UserLevel > 1 Then
            TabPage2.Enabled = False
            TabPage4.Enabled = False
        End If
    End Sub
    ' ==============================================================================================================
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        ' ==============================================================================================================
        ' Adatok mentése
        '
        If DBType.SelectedIndex = 0 OrElse DBType.SelectedIndex = 1 Then
            dbf = DBFileName.Text
            If DBType.SelectedIndex = 0 Then
                dbver = "3.5"
            Else
                dbver = "4.0"
            End If
        Else
            ' Builds the same "server|database" form that Load splits.
            dbinst = MSSQLDBServer.Text + "|" + MSSQLDBName.Text
        End If
        dprt = DefIPrinter.Text
        vprt = DefVPrinter.Text
        lgo = LogoFileName.Text
        arch = ArchiveFolder.Text
        '
        menustyle = MenuColorScheme.SelectedIndex
        scl = KartonScale.Value
        karttype = KartonType.SelectedIndex
        ' The colour scheme goes straight into AppConfig rather than through a field.
        NucleusApp.AppConfig.ColorScheme = KartonColorScheme.Text
        If CB_AskOnSave.Checked Then
            askonsave = 1
        Else
            askonsave = 0
        End If
        '
        ' Nyomtató paraméterek ürítése
        NucleusApp.Printers.Clear()
        '
        Dim li As ListViewItem
        ' The dictionary is emptied first, so these Add calls cannot collide. The list holds only
        ' installed printers, so saved entries for printers that are no longer installed are
        ' dropped.
        For Each li In Nyomtatok.Items
            NucleusApp.Printers.Add(li.SubItems(0).Text, li.SubItems(1).Text)
        Next
        ' Printer parameters are saved before UpdateAndSaveConfig writes the rest of the
        ' configuration.
        NucleusApp.SavePrinterParams(Nothing)
        '
        UpdateAndSaveConfig()
        '
        NucleusApp.SzolgaltatoAdatok.Azonosito = SzolgAzon.Text
        ' These in-memory values are updated even when the connection check below keeps the dialog
        ' open.
        NucleusApp.SzolgaltatoAdatok.NyilvTartSzam = SzolgNyilvSz.Text
        NucleusApp.SzolgaltatoAdatok.Nev = SzolgNeve.Text
        NucleusApp.SzolgaltatoAdatok.ANTSZEng = SzolgEngSzam.Text
        NucleusApp.SzolgaltatoAdatok.OTHAzon = OTHAzon.Text
        NucleusApp.SzolgaltatoAdatok.Irszam = SzolgIrSzam.Text
        NucleusApp.SzolgaltatoAdatok.Telepules = SzolgTelepules.Text
        NucleusApp.SzolgaltatoAdatok.Cimsor = SzolgCimsor.Text
        NucleusApp.SzolgaltatoAdatok.Telefon = SzolgTelefon.Text
        ' The configuration has already been saved by this point. The message only keeps the
        ' dialog open so that database access can be set.
        If dbf = "" And dbinst = "" Then
            MsgBox("Állítsa be az adatbázishozzáférés adatait!", MsgBoxStyle.Information, "Konfiguráció")
            Exit Sub
        End If
        ' If there is no connection yet or the test fails, the dialog stays open and nothing below runs.
        If NucleusApp.DBConn IsNot Nothing AndAlso NucleusApp.DBConn.TestConnection() Then
            ' The new primary user's data is fetched first, because both SavePraxisData and
            ' UpdatePrimaryUser use CO.OrvosAdatok.
            If UserMgt.PrimaryUserChanged Then
                ' Az elsődleges felhasználó módosult
                CO.OrvosAdatok = UserMgt.GetNewOrvos()
                LicInfoChanged = True
            End If
            If LicInfoChanged Then
                ' A szolgáltatói adatok módosultak, ezért a praxis adatokat is mentjük
                NucleusApp.SavePraxisData(lic, CO.OrvosAdatok)
            End If
            If UserMgt.PrimaryUserChanged Then
                UserMgt.UpdatePrimaryUser(CO.OrvosAdatok)
            End If
            ' Setting DialogResult before Close tells the caller that the settings were accepted.
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
        '
    End Sub
    ''' <summary>
    ''' Only fills DBFileName. dbf changes when OK is pressed, and ConnectToDB reads the box
    ''' directly.
    ''' </summary>
    Private Sub B_SQLCEFILEBROWSE_Click(sender As Object, e As EventArgs) Handles B_SQLCEFILEBROWSE.Click
        ' ==============================================================================================================
        ' Adatállomány tallózása
        '
        If DBFileName.Text = "" Then
            OpenFileDialog1.FileName = "Nucleus.sdf"
        Else
            OpenFileDialog1.FileName = DBFileName.Text
        End If
        OpenFileDialog1.Filter = "SQL Compact adatbázis fájlok|*.sdf"
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            DBFileName.Text = OpenFileDialog1.FileName
        End If
        '
    End Sub
    ''' <summary>
    ''' Sets only the logo path box. The path is copied into lgo when OK is pressed.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' ==============================================================================================================
        ' Logo fájl tallózása
        '
        If LogoFileName.Text = "" Then
            OpenFileDialog1.FileName = "Logo.png"
        Else
            OpenFileDialog1.FileName = LogoFileName.Text
        End If
        OpenFileDialog1.Filter = "Logó image fájlok|*.png"
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            LogoFileName.Text = OpenFileDialog1.FileName
        End If
    End Sub
    ''' <summary>
    ''' Asks for confirmation, then runs the reorganisation with a wait cursor and reports the
    ''' boolean result.
    ''' </summary>
    Private Sub B_DBReorg_Click(sender As Object, e As EventArgs) Handles B_DBReorg.Click
        ' ==============================================================================================================
        '
        If MsgBox("Biztos, hogy el akarja végezni az adatbázis újrarendezését?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Me.Cursor = Cursors.WaitCursor
            If NucleusApp.DBReorg() Then
                MsgBox("Az adatbázis újrarendezés befejeződött.", MsgBoxStyle.Information, "Adatbázis művelet")
            Else
                MsgBox("Az adatbázis újrarendezése közben hiba lépett fel!", MsgBoxStyle.Information, "Adatbázis művelet")
            End If
            Me.Cursor = Cursors.Arrow
        End If
        '
    End Sub
    ''' <summary>
    ''' Passing True to GetTotalMemory lets collection finish before the byte count is reported.
    ''' </summary>
    Private Sub B_RunGC_Click(sender As Object, e As EventArgs) Handles B_RunGC.Click
        GC.Collect()
        MsgBox(GC.GetTotalMemory(True).ToString)
    End Sub
    ''' <summary>
    ''' Reads the licence XML, fills the provider boxes, checks them against the key's hash and
    ''' against the database, then sets the primary user.
    ''' </summary>
    Private Sub B_LoadLicence_Click(sender As Object, e As EventArgs) Handles B_LoadLicence.Click
        ' ==============================================================================================================
        ' Licensz fájl betöltése
        '
        OpenFileDialog1.FileName = "NucleusCO.lic"
        OpenFileDialog1.InitialDirectory = installdir
        OpenFileDialog1.Filter = "Licensz fájlok|*.lic"
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' If the file dialog is cancelled, licfile keeps its earlier value. On a first call it
            ' is Nothing, so ReadAllText throws and the Catch shows the error.
            licfile = OpenFileDialog1.FileName
        End If
        '
        Try
            licXML = File.ReadAllText(licfile)
            ' The key is read from the NucleusCO element and the provider fields from the
            ' Szolgaltato element.
            lic = XmlFunctions.GetXMLAttribute(licXML, "NucleusCO", "LICENCE_KEY")
            Dim attribs As Hashtable
            attribs = XmlFunctions.GetXMLAttributes(licXML, "Szolgaltato")
            SzolgAzon.Text = CStr(attribs("AZON"))
            SzolgNyilvSz.Text = CStr(attribs("NYILVTSZAM"))
            SzolgEngSzam.Text = CStr(attribs("ANTSZ_ENG"))
            SzolgNeve.Text = CStr(attribs("NEV"))
            attribs.Clear()
            '
            If NucleusApplication.Security.GenerateHash(SzolgEngSzam.Text & "<LICENCE_SALT_1>" & SzolgAzon.Text & "<LICENCE_SALT_2>" & SzolgNeve.Text & SzolgNyilvSz.Text, New System.Text.UnicodeEncoding) <> lic Then
                lic = ""
                SzolgAzon.Text = ""
                SzolgNyilvSz.Text = ""
                SzolgEngSzam.Text = ""
                SzolgNeve.Text = ""
                MsgBox("A licenszfájl korrupt!", MsgBoxStyle.Critical, "Licenszfájl olvasása")
            End If
            ' The provider id is set before CheckLicence, so the check sees the id from the file,
            ' or an empty id after a hash mismatch.
            NucleusApp.SzolgaltatoAdatok.Azonosito = SzolgAzon.Text
            ' A key that passed the hash can still be rejected for the connected database. The
            ' same fields are then cleared.
            If Not NucleusApp.CheckLicence(lic) Then
                lic = ""
                SzolgAzon.Text = ""
                SzolgNyilvSz.Text = ""
                SzolgEngSzam.Text = ""
                SzolgNeve.Text = ""
                MsgBox("A megadott licenszfájl a kiválasztott adatbázishoz nem használható", MsgBoxStyle.Critical, "Licenszfájl hiba")
            End If
            ' The primary user from the Orvos element is set whatever the checks above decided.
            ' This marks the primary user as changed for OK.
            attribs = XmlFunctions.GetXMLAttributes(licXML, "Orvos")
            UserMgt.SetPrimaryUser(CStr(attribs("PECSET")), CStr(attribs("NEV")))
            attribs.Clear()
        Catch
            ' Any exception in the block ends here. Boxes that were already filled before the
            ' failure keep their values.
            NucleusApplication.ShowError("Licensz hiba", "Hiba a licenszfájl beolvasása közben!", Nothing)
        End Try
    End Sub
    Private Sub B_DBConn_Click(sender As Object, e As EventArgs) Handles B_DBConn.Click
        ConnectToDB(True)
    End Sub
    ''' <summary>
    ''' Connects using the current control values rather than the saved fields. On success, every
    ''' tab is re-enabled, undoing the lockout from Load.
    ''' </summary>
    Private Function ConnectToDB(ShowOKMsg As Boolean) As Boolean
        ' ==============================================================================================================
        ' Az adatbázis csatlakozás ellenőrzése
        Dim ConnOK As Boolean
        If DBType.SelectedIndex = 0 OrElse DBType.SelectedIndex = 1 Then
            ' dbver is kept in step with the DBType selection by DBType_SelectedIndexChanged.
            ConnOK = NucleusApp.DBConnect(dbver, DBFileName.Text, "<SQLCE_PASSWORD>")
        Else
            ' The server connection always uses the fixed user name NucleusCOUser with a built-in
            ' password.
            ConnOK = NucleusApp.DBConnect(MSSQLDBServer.Text, MSSQLDBName.Text, "NucleusCOUser", "<SQLSERVER_PASSWORD>")
        End If
        If ConnOK Then
            If ShowOKMsg Then MsgBox("Az adatbázis csatlakozás sikerült", MsgBoxStyle.Information, "Csatlakozás az adatbázishoz")
            TabPage1.Enabled = True
            TabPage2.Enabled = True
            TabPage3.Enabled = True
            TabPage4.Enabled = True
            TabPage5.Enabled = True
            TabPage6.Enabled = True
            Return True
        Else
            MsgBox("Az adatbázis csatlakozás nem sikerült", MsgBoxStyle.Critical, "Adatbázis hiba")
            Return False
        End If
        '
    End Function
    ''' <summary>
    ''' Using disposes the template dialog when it closes.
    ''' </summary>
    Private Sub B_Sablonok_Click(sender As Object, e As EventArgs) Handles B_Sablonok.Click
        ' ==============================================================================================================
        ' Szöveges sablonok definiálása
        '
        Using SZS As New Sablonok
            SZS.ShowDialog()
        End Using
        '
    End Sub
    ''' <summary>
    ''' A server database is backed up through DBBackup. A file database is copied to a chosen
    ''' folder instead.
    ''' </summary>
    Private Sub B_DBBackup_Click(sender As Object, e As EventArgs) Handles B_DBBackup.Click
        ' ==============================================================================================================
        ' Adatbázis mentés készítése
        '
        If MsgBox("Biztos, hogy el akarja végezni az adatbázis mentését?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            If NucleusApp.DBConn.GetConnectionType() = DBTypes.SqlServer Then
                Me.Cursor = Cursors.WaitCursor
                If NucleusApp.DBBackup() Then
                    MsgBox("Az adatbázis mentése befejeződött.", MsgBoxStyle.Information, "Adatbázis művelet")
                Else
                    MsgBox("Az adatbázis mentése közben hiba lépett fel!", MsgBoxStyle.Information, "Adatbázis művelet")
                End If
                Me.Cursor = Cursors.Arrow
            Else
                FolderBrowserDialog1.RootFolder = Environment.SpecialFolder.MyComputer
                FolderBrowserDialog1.Description = "Válassza ki a mentés célkönyvtárát:"
                If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Me.Cursor = Cursors.WaitCursor
                    ' The connection is closed before copying, and reopened afterwards even if the
                    ' copy fails.
                    NucleusApp.DBConn.Disconnect()
                    Try
                        ' The name gets ".backup" appended and an existing copy is overwritten.
                        ' For example, D:\data\Nucleus.sdf becomes <folder>\Nucleus.sdf.backup.
                        File.Copy(DBFileName.Text, FolderBrowserDialog1.SelectedPath & "\" & Path.GetFileName(DBFileName.Text) & ".backup", True)
                        MsgBox("Az adatbázis mentése befejeződött.", MsgBoxStyle.Information, "Adatbázis mentése")
                    Catch
                        MsgBox("Az adatbázis mentése közben hiba lépett fel!", MsgBoxStyle.Information, "Adatbázis mentése")
                    End Try
                    NucleusApp.DBConn.Connect(True, Nothing)
                    Me.Cursor = Cursors.Arrow
                End If
                ' FolderBrowserDialog1 is shared with the archive folder picker. Clearing the
                ' description keeps the backup prompt from appearing there.
                FolderBrowserDialog1.Description = Nothing
            End If
        End If
        '
    End Sub
    ''' <summary>
    ''' Starts from the current archive path when there is one.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' ==============================================================================================================
        ' Archívum könyvtár kiválasztása
        '
        FolderBrowserDialog1.RootFolder = Environment.SpecialFolder.MyComputer
        If ArchiveFolder.Text <> "" Then FolderBrowserDialog1.SelectedPath = ArchiveFolder.Text
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            ArchiveFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
        '
    End Sub
    ' ==============================================================================================================
    Private Sub Nyomtatok_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Nyomtatok.SelectedIndexChanged
        ' ==============================================================================================================
        ' nyomtató paraméterek kijelzése/mentése
        '
        Dim s() As String
        '
        If Nyomtatok.SelectedItems.Count > 0 Then
            ' Splits the six-part string into the edit controls. Each assignment that changes a
            ' value raises PrinterPar_Changed, which rewrites the string. Unchanged fields already
            ' hold the new item's values, so the final rewrite is consistent.
            s = Nyomtatok.SelectedItems(0).SubItems(1).Text.Split(","c)
            ' Only "F" means landscape. Any other letter shows portrait.
            If s(0) = "F" Then 'álló vagy fekvő
                VPage.Text = "Fekvő"
            Else
                VPage.Text = "Álló"
            End If
            VX.Text = s(1)
            VY.Text = s(2)
            '
            If s(3) = "F" Then
                IPage.Text = "Fekvő"
            Else
                IPage.Text = "Álló"
            End If
            IX.Text = s(4)
            IY.Text = s(5)
        End If
        '
    End Sub
    ' ==============================================================================================================
    Private Sub PrinterPar_Changed(sender As Object, e As EventArgs) Handles VY.TextChanged, VX.TextChanged, VPage.SelectedIndexChanged, IY.TextChanged, IX.TextChanged, IPage.SelectedIndexChanged
        ' ==============================================================================================================
        Dim tmp As String
        '
        If Not IsNumeric(VX.Text) Then VX.Text = "0"
        ' A non-numeric entry is reset to "0". That assignment raises TextChanged again, and the
        ' second pass finds a number and goes on.
        If Not IsNumeric(VY.Text) Then VY.Text = "0"
        If Not IsNumeric(IX.Text) Then IX.Text = "0"
        If Not IsNumeric(IY.Text) Then IY.Text = "0"
        '
        tmp = Mid(VPage.Text, 1, 1) & "," & VX.Text & "," & VY.Text & "," & Mid(IPage.Text, 1, 1) & "," & IX.Text & "," & IY.Text
        ' The string takes the first letter of each page text. For example, landscape with 5 and 3
        ' for V, and portrait with 0 and 0 for I, gives "F,5,3,Á,0,0".
        If Nyomtatok.SelectedItems.Count > 0 Then Nyomtatok.SelectedItems(0).SubItems(1).Text = tmp
    End Sub
    ''' <summary>
    ''' Starts the font dialog from the preview box's current font. On OK, the font is stored in the
    ''' "family,size,style" form that GetConfig parses.
    ''' </summary>
    Private Sub B_FontSelect_Click(sender As Object, e As EventArgs) Handles B_FontSelect.Click
        ' ==============================================================================================================
        ' Betűkészlet választó
        '
        RTB_DefaultFont.SelectAll()
        DefRTFFontDialog.Font = RTB_DefaultFont.SelectionFont
        RTB_DefaultFont.DeselectAll()
        DefRTFFontDialog.ShowApply = True
        If DefRTFFontDialog.ShowDialog() = DialogResult.OK Then
            RTB_DefaultFont.SelectAll()
            RTB_DefaultFont.SelectionFont = DefRTFFontDialog.Font
            ' CInt rounds half to even, so a size of 10.5 is stored as 10. A combined style such
            ' as Bold plus Italic is stored as 3.
            defRTBfont = RTB_DefaultFont.SelectionFont.FontFamily.Name & "," & CInt(RTB_DefaultFont.SelectionFont.Size) & "," & CInt(RTB_DefaultFont.SelectionFont.Style)
            ' Setting Font as well makes text typed later in the preview box use the chosen font.
            RTB_DefaultFont.Font = DefRTFFontDialog.Font
            RTB_DefaultFont.DeselectAll()
        End If
    End Sub
    Private Sub B_TesztRecept_Click(sender As Object, e As EventArgs) Handles B_TesztRecept.Click
        ' ==============================================================================================================
        ' Teszt recept sablon generálása
        '
        Dim s() As String
        Dim printer As String
        If Nyomtatok.SelectedItems.Count > 0 Then
            printer = Nyomtatok.SelectedItems(0).SubItems(0).Text
            s = Nyomtatok.SelectedItems(0).SubItems(1).Text.Split(","c)
            ' Only the first three fields are passed: the V orientation and the V X and Y offsets,
            ' as integers.
            RcptPrintQueue.TestPrint(printer, 2009, (s(0) = "F"), False, CInt(s(1)), CInt(s(2)), False)
        Else
            MsgBox("Válasszon ki egy nyomtatót a listából!", MsgBoxStyle.Information, "Teszt nyomtatás")
        End If
    End Sub
    ''' <summary>
    ''' Only these five boxes set the flag. Edits to SzolgNeve, SzolgNyilvSz, SzolgEngSzam or
    ''' OTHAzon alone do not trigger SavePraxisData.
    ''' </summary>
    Private Sub IntLicInfoChanged(sender As Object, e As EventArgs) Handles SzolgCimsor.TextChanged, SzolgTelefon.TextChanged, SzolgAzon.TextChanged, SzolgIrSzam.TextChanged, SzolgTelepules.TextChanged
        ' ==============================================================================================================
        ' Szolgáltatói adatok jelzése
        ' ==============================================================================================================
        LicInfoChanged = True
    End Sub
    Private Sub B_RTF_Sablonok_Click(sender As Object, e As EventArgs) Handles B_RTF_Sablonok.Click
        ' ==============================================================================================================
        ' Dokumentumsablonok definíálása
        '
        Using RTFS As New RTFSablon("A dokumentum sablon neve:", "Sablon", "sablon", "RTFSablonok")
            ' Code and Value pairs from the CtlField list become combo items, ordered by Value.
            Dim LI As New List(Of nedFormPanel.ComboItem)
            Dim tmpDT As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT Code, Value FROM Lists WHERE Name='CtlField' ORDER BY Value")
            If tmpDT IsNot Nothing Then
                For Each tmpR As DataRow In tmpDT.Rows
                    LI.Add(New nedFormPanel.ComboItem(CStr(tmpR(0)), CStr(tmpR(1))))
                Next
                tmpDT.Clear()
                tmpDT.Dispose()
            End If
            ' ToolList is assigned only when the query returned rows.
            If LI.Count > 0 Then RTFS.ToolList = LI
            RTFS.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' Shows the panel for the chosen database type. For the file options, it sets dbver so that
    ''' ConnectToDB uses the matching version. Index 2 leaves dbver unchanged.
    ''' </summary>
    Private Sub DBType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DBType.SelectedIndexChanged
        ' ==============================================================================================================
        ' Adatbázis megvlátoztatásának kezelése
        '
        If DBType.SelectedIndex = 0 OrElse DBType.SelectedIndex = 1 Then
            Panel_MSSQL.Visible = False
            Panel_SQLCE.Visible = True
            Panel_SQLCE.BringToFront()
            Panel_SQLCE.Refresh()
            If DBType.SelectedIndex = 0 Then
                dbver = "3.5"
            Else
                dbver = "4.0"
            End If
        Else   ' MSSQL
            Panel_SQLCE.Visible = False
            Panel_MSSQL.Visible = True
            Panel_MSSQL.BringToFront()
            Panel_MSSQL.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Opens the same RTFSablon editor with a different caption and key.
    ''' </summary>
    Private Sub B_MAGI_Sablonok_Click(sender As Object, e As EventArgs) Handles B_MAGI_Sablonok.Click
        ' ==============================================================================================================
        ' MAGISZTRÁLIS KÉSÍTMÉLYNY SABLON definiálása
        '
        Using RTFM As New RTFSablon("A magisztrális készítmény neve:", "Magisztrális készítmény", "magisztrális készítmény", "Magisztrális")
            RTFM.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' Passes NucleusApp.F2PopupCallback to the recipe template editor.
    ''' </summary>
    Private Sub B_Recept_Sablonok_Click(sender As Object, e As EventArgs) Handles B_Recept_Sablonok.Click
        ' ==============================================================================================================
        ' Recept sablonok definiálása
        '
        Using RCS As New ReceptSablon(AddressOf NucleusApp.F2PopupCallback)
            RCS.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' A full admin password enables all six admin buttons. Otherwise all six are disabled, and a
    ''' local admin password re-enables only B_IRAT. A password that matches neither gives a
    ''' warning.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles B_AdminLogin.Click
        ' ==============================================================================================================
        ' Admin engedélyt ellenőrzése
        '
        If NucleusApplication.Security.ValidateAdminPwd(AdminPWD.Text) Then
            RGTools.Enabled = True
            B_Config.Enabled = True
            B_CreateDocs.Enabled = True
            B_KorrAdmin.Enabled = True
            B_IRAT.Enabled = True
            B_FEOR.Enabled = True
        Else
            RGTools.Enabled = False
            B_Config.Enabled = False
            B_CreateDocs.Enabled = False
            B_IRAT.Enabled = False
            B_FEOR.Enabled = False
            B_KorrAdmin.Enabled = False
            If NucleusApplication.Security.ValidateLocalAdminPwd(AdminPWD.Text) Then
                B_IRAT.Enabled = True
            Else
                MsgBox("Hibás jelszó!", MsgBoxStyle.Exclamation, "Rendszergazda belépés")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the database command dialog. Using disposes it afterwards.
    ''' </summary>
    Private Sub B_RunSQLCMD_Click(sender As Object, e As EventArgs) Handles B_RunSQLCMD.Click
        ' ==============================================================================================================
        ' Az admin jelszó megadása után bejelentkezve
        '
        Using DBC As New DBCommandDlg
            DBC.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' ShowDlg returns the chosen employer's id. Zero or a negative value means nothing was chosen,
    ''' and no documents are created.
    ''' </summary>
    Private Sub B_CreateDocs_Click(sender As Object, e As EventArgs) Handles B_CreateDocs.Click
        ' ==============================================================================================================
        ' MUNKAHELYEKHEZ RENDELT alkalmassági dokumentumok létrehozása
        '
        Dim ML As Long
        ML = CType(NucleusApp.AppForms.MunkltKereso, Munkaltatok).ShowDlg(False)
        If ML > 0 Then
            CO.CreateAllAlkDocs(ML)
        End If
    End Sub
    ''' <summary>
    ''' Archive recovery runs without an owner window.
    ''' </summary>
    Private Sub B_ArchRec_Click(sender As Object, e As EventArgs) Handles B_ArchRec.Click
        ' ==============================================================================================================
        ' Arhív állomány visszatöltése
        '
        NucleusApp.RecoverArchive(Nothing)
    End Sub
    ''' <summary>
    ''' Same as B_FontSelect_Click, but for the document editor's preview box and defRTFdocFont.
    ''' </summary>
    Private Sub B_DocFontSelect_Click(sender As Object, e As EventArgs) Handles B_DocFontSelect.Click
        ' ==============================================================================================================
        ' Betűkészlet választó a szövegszerkesztőhöz
        '
        RTB_DOCDefaultFont.SelectAll()
        DefRTFFontDialog.Font = RTB_DOCDefaultFont.SelectionFont
        RTB_DOCDefaultFont.DeselectAll()
        DefRTFFontDialog.ShowApply = True
        If DefRTFFontDialog.ShowDialog() = DialogResult.OK Then
            RTB_DOCDefaultFont.SelectAll()
            RTB_DOCDefaultFont.SelectionFont = DefRTFFontDialog.Font
            defRTFdocFont = RTB_DOCDefaultFont.SelectionFont.FontFamily.Name & "," & CInt(RTB_DOCDefaultFont.SelectionFont.Size) & "," & CInt(RTB_DOCDefaultFont.SelectionFont.Style)
            RTB_DOCDefaultFont.Font = DefRTFFontDialog.Font
            RTB_DOCDefaultFont.DeselectAll()
        End If
    End Sub
    ''' <summary>
    ''' The first ResourceSelDlg argument is False here and True in B_IRAT_Click, which only the
    ''' admin login enables.
    ''' </summary>
    Private Sub B_Iratok_Click(sender As Object, e As EventArgs) Handles B_Iratok.Click
        ' ==============================================================================================================
        ' Lézerpapír iratsablon fájlok kezelése
        ' ==============================================================================================================
        Using RSD As New ResourceSelDlg(False, False)
            RSD.ShowDialog()
        End Using
    End Sub
    Private Sub B_IRAT_Click(sender As Object, e As EventArgs) Handles B_IRAT.Click
        ' ==============================================================================================================
        ' Lézerpapír iratsablon fájlok kezelése
        ' ==============================================================================================================
        Using RSD As New ResourceSelDlg(True, False)
            RSD.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' The macro editor receives CO.F1CallBack as its callback.
    ''' </summary>
    Private Sub B_Makrok_Click(sender As Object, e As EventArgs) Handles B_Makrok.Click
        ' ==============================================================================================================
        ' Makrók előállítása/javítása
        ' ==============================================================================================================
        Using NME As New MakroEdit(AddressOf CO.F1CallBack)
            NME.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' Opens the Korrekciók dialog and disposes it on close.
    ''' </summary>
    Private Sub B_KORR_Click(sender As Object, e As EventArgs) Handles B_KORR.Click
        ' ==============================================================================================================
        ' Adatkorrkciók javítása
        ' ==============================================================================================================
        Using KORR As New Korrekciók
            KORR.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' The conversion runs only after a Yes answer, with a wait cursor while it runs.
    ''' </summary>
    Private Sub B_FEOR_Click(sender As Object, e As EventArgs) Handles B_FEOR.Click
        ' ==============================================================================================================
        ' FEOR konverzió futtatása
        ' ==============================================================================================================
        If MsgBox("Biztos, hogy lefuttatja a FEOR 93->08 átkódolást?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Cursor.Current = Cursors.WaitCursor
            CO.FEORUpdate()
            Cursor.Current = Cursors.Arrow
        End If
    End Sub
    ''' <summary>
    ''' The dialog edits the ConfigPar parameter in the Config resource.
    ''' </summary>
    Private Sub B_Config_Click(sender As Object, e As EventArgs) Handles B_Config.Click
        ' ==============================================================================================================
        ' Konfigurációs paraméter beállítása
        ' ==============================================================================================================
        Using Config As New ConfigDlg("Config", New String() {"ConfigPar"})
            Config.ShowDialog()
        End Using
    End Sub
    ''' <summary>
    ''' Shown to admins through B_KorrAdmin.
    ''' </summary>
    Private Sub B_KorrAdmin_Click(sender As Object, e As EventArgs) Handles B_KorrAdmin.Click
        ' ==============================================================================================================
        ' Adat korrekciós tábla
        ' ==============================================================================================================
        CO.AdminKorrekciok()
    End Sub
    ''' <summary>
    ''' The local dbf hides the field of the same name, so choosing a file here does not change the
    ''' database setting.
    ''' </summary>
    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        ' ==============================================================================================================
        ' Gyógyszer törzs offline frissítés
        ' ==============================================================================================================
        Dim dbf As String = ""
        ' A cancelled dialog leaves the path empty and skips the update. Otherwise, the date
        ' returned by DBUpdater is stored in PuphaDBDate.
        OpenFileDialog1.FileName = "pupha.sdf"
        OpenFileDialog1.InitialDirectory = installdir
        OpenFileDialog1.Filter = "SQL Compact fájlok|*.sdf"
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            dbf = OpenFileDialog1.FileName
        End If
        If dbf <> "" Then
            Using DBU As New DBUpdater
                NucleusApp.PuphaDBDate = DBU.ShowDialog(dbf)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Lets the user switch the UserPar options on and off and writes each choice back to the
    ''' Config table.
    ''' </summary>
    Private Sub B_UserSettings_Click(sender As Object, e As EventArgs) Handles B_UserSettings.Click
        ' ==============================================================================================================
        ' Egyéb felhasználói beállítások közvetítése
        '
        Using DBO As New CheckBoxDlg
            ' Both queries are ordered by Version, so row i of SL and IDL(i) belong to the same
            ' option. A true value is shown with a leading "*".
            Dim SL As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT (CASE ConfigString WHEN 'true' THEN '*' ELSE '' END) + ConfigPar FROM Config WHERE ResourceName='UserPar' ORDER BY Version")
            Dim IDL As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Version FROM Config WHERE ResourceName='UserPar' ORDER BY Version")
            ' The result is a bit mask in which bit i, with value 2^i, stands for row i. For
            ' example, 5 (binary 101) with three rows sets rows 0 and 2 to true and row 1 to
            ' false.
            Dim taskopts As Integer = CInt(DBO.ShowDialog("Egyéb felhasználói beállítások", "Felhasználó által kiválasztható opciók:", NucleusApp.GUI.DPIScale, False, SL.ToArray))
            Dim mezo As Integer = 1
            ' A negative result leaves every option unchanged.
            If taskopts >= 0 Then
                For i As Integer = 0 To SL.Count - 1
                    ' mezo doubles on each pass (1, 2, 4 and so on), so each option is tested
                    ' against its own bit.
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Config SET ConfigString='" & If((taskopts And mezo) = mezo, "true", "false") & "' WHERE ResourceName='UserPar' AND Version=" & IDL(i))
                    mezo *= 2
                Next
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Opens the merge configuration dialog and disposes it on close.
    ''' </summary>
    Private Sub B_Merge_Click(sender As Object, e As EventArgs) Handles B_Merge.Click
        ' ==============================================================================================================
        ' Merge művelet konfigurációs oldala
        '
        Using MERG As New DBMerge
            MERG.ShowDialog()
        End Using
    End Sub
End Class
