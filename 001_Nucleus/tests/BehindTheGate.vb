Imports Nucleus
Imports telroZo.Nucleus.Common.DataModel

''' <summary>
''' Begins the GP and on-call front-ends behind the licence gate: does what Sub Main sets, creates
''' the controller as Program does, keeps MainMenu_FormLoaded (which holds the licence check) from
''' running and runs the steps that follow the check, in the same order, through the controller's
''' own members. The update site is not reached, so the steps the start skips then stay skipped
''' (<see cref="TakeOverUpdates"/> runs its database steps for a test that reaches the site).
''' The database is a new one with the practice's data as the settings dialog stores them.
''' Modal windows are answered by <see cref="Dialogs"/>.
''' </summary>
Friend Module BehindTheGate

    ''' <summary>The GP front-end behind the gate; <paramref name="settings"/>: the practice's settings (<see cref="StoreSettings"/>).</summary>
    Friend Function BeginGP(ParamArray settings() As String) As Global.Nucleus.NucleusGP
        Return BeginGP(Sub() StoreSettings(settings))
    End Function

    ''' <summary>The GP front-end behind the gate; <paramref name="settings"/> stores the practice's settings before the start.</summary>
    Friend Function BeginGP(settings As Action) As Global.Nucleus.NucleusGP
        NewPractice(NucleusApplication.FE.GP, "GP")
        App.ProgramOptions = ""
        settings()
        Program.GP = New Global.Nucleus.NucleusGP
        Dim gp = Program.GP
        ShowMenu(gp.MainMenu, Handler(gp, "CallBack"))
        App.LoadPraxisData(True, gp.OrvosAdatok, gp.Asszisztens, True)
        For i = 1 To 10
            Run(gp, $"Upgrade{i}")
        Next
        App.PuphaDBDate = App.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'")
        Run(gp, "CheckDBVer")
        Run(gp, "Maintenance1")
        Run(gp, "Maintenance2")
        Dim creds = NucleusApplication.Security.GetCredentials("OJOTE", App.LoggedInUser.Praxis)
        gp.OJOTEUser = creds.Item1 : gp.OJOTEPwd = creds.Item2
        creds = NucleusApplication.Security.GetCredentials("eJelentes", App.LoggedInUser.Praxis)
        gp.EJELUser = creds.Item1 : gp.EJELPwd = creds.Item2
        App.AppConfig.Workplacecode = CStr(App.DBConn.RunScalarQry("SELECT ConfigString FROM Config WHERE ConfigPar='WorkPlaceCode'"))(0)
        App.ResMgr.AddPanel("VLapHDR", 1, Global.Nucleus.My.Resources.Resources.VKartHDRFV, App.GUI.Colors)
        App.ResMgr.AddPanel("MLHDR", 1, Global.Nucleus.My.Resources.Resources.MLHDR, App.GUI.Colors)
        App.NetServerURL = App.DBConn.GetConfig("NucleusNetURL")
        App.SetArchiveFile()
        App.InitTAJCheck(App.LoggedInUser.Praxis, gp.OJOTEUser, gp.OJOTEPwd, False, AddressOf TAJCheckConsole.TAJCheckCallBack, Handler(gp, "EletutCallBack"))
        App.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()
        PraxisCalendar.ProcessCalendarStatus()
        Dim net = New NucleusApplication.ConfigPar("NucleusNETEnabled")
        If net.ConfigString = "true" AndAlso net.Version > 0 AndAlso SystemInformation.ComputerName = net.Resource Then
            App.InitNucleusNet(net.Version, App.DBConn.GetConfigTrue("NucleusNETUseSSL"), Handler(gp, "NucleusNetCallBack"))
            CType(Field(gp, "NUCNET"), DevComponents.DotNetBar.ButtonItem).Enabled = True
        End If
        For Each item In {("SYNC", "MainSystem"), ("NUCWEB", "WebRendeloNev")}
            CType(Field(gp, item.Item1), DevComponents.DotNetBar.ButtonItem).Enabled = App.DBConn.GetConfig(item.Item2) <> ""
        Next
        SetField(gp, "CommEnabled", App.DBConn.GetConfigTrue("NucleusCOMMEnabled"))
        CType(Field(gp, "NUCKOMM"), DevComponents.DotNetBar.ButtonItem).Enabled = CBool(Field(gp, "CommEnabled"))
        SetField(gp, "eMedWorkSEnabled", App.DBConn.GetConfigTrue("eMedWorkSEnabled"))
        If CBool(Field(gp, "eMedWorkSEnabled")) Then
            Dim emedw = CType(Field(gp, "EMEDW"), DevComponents.DotNetBar.ButtonItem)
            emedw.Enabled = True
            AddHandler emedw.Click, CType([Delegate].CreateDelegate(GetType(EventHandler), gp, "OpenEmedWorksDialog"), EventHandler)
        End If
        gp.UpdateBackupInfo()
        App.LoadUserPars(App.LoggedInUser.OrvosInfo.Nev, "GP")
        Run(gp, "EESZTInit")
        App.Kezipatika = App.DBConn.GetConfig("KezipatikaAzon")
        App.AppForms.BetegKereso = New Betegkereso
        App.EDOCEnabled = True
        App.EGYSEEnabled = True
        gp.CovidFunctionsEnabled = App.ProgramOptions.Contains("C")
        Return gp
    End Function

    ''' <summary>The on-call front-end behind the gate.</summary>
    Friend Function BeginUGY() As Global.Nucleus.NucleusUGY
        NewPractice(NucleusApplication.FE.UGY, "GP (Ügyelet)")
        Program.UGY = New Global.Nucleus.NucleusUGY
        Dim ugy = Program.UGY
        ShowMenu(ugy.MainMenu, Handler(ugy, "CallBack"))
        ' A licensed practice runs outside demo mode (the licence step's LoadAndSetLicence clears it for a real provider).
        App.DemoMode = False
        ugy.Ugyeletvezeto = New Orvos(App.DBConn.GetDataXML("RecordType='Orvos' And Version=1"))
        If App.LoggedInUser.UserLevel < 3 Then ugy.OrvosAdatok = App.LoggedInUser.OrvosInfo
        Run(ugy, "CheckDBVer")
        For i = 1 To 3
            Run(ugy, $"Upgrade{i}")
        Next
        App.PuphaDBDate = CStr(App.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='PUPHA_Dátum'"))
        App.SetArchiveFile()
        ugy.MainMenu.SetLayout(App.GUI.MBarX, App.GUI.MBarY, App.GUI.MBarLayout = 1)
        ugy.MainMenu.BarStyle = App.GUI.MenuStyle
        App.InitTAJCheck(0, ugy.OJOTEUser, ugy.OJOTEPwd, False, AddressOf TAJCheckConsole.TAJCheckCallBack, Nothing)
        App.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()
        PraxisCalendar.ProcessCalendarStatus()
        If App.DBConn.GetConfig("ReceptFormat") = "2005" Then ugy.ReceptFormat = 2005
        ugy.UpdateBackupInfo()
        App.LoadUserPars(ugy.OrvosAdatok.Nev, "UGY")
        Run(ugy, "EESZTInit")
        App.EGYSEEnabled = True
        App.AppForms.BetegKereso = New Betegkereso
        Return ugy
    End Function

    ''' <summary>
    ''' A patient of the practice registered through GP's own new-patient job (Btn0401): personal
    ''' data (sex "1 - Férfi"/"2 - Nő") and address filled, saved; returns the master card it opens.
    ''' </summary>
    Friend Function NewPatient(gp As Global.Nucleus.NucleusGP, family As String, given As String, birth As String, sex As String, taj As String, Optional email As String = "") As nedForm
        Click(gp.MainMenu, "Btn0401")
        Dim f = OpenCard("Új saját beteg")
        FillPatient(f, family, given, birth, sex, taj)
        f.SetControlValue("ELERHETOSEG", "EMAIL", email)
        Dim before = Application.OpenForms.Cast(Of Form)().ToList()
        Press(f, "BtnSave")
        Return Application.OpenForms.OfType(Of nedForm)().Single(Function(c) Not before.Contains(c) AndAlso TypeOf c.Content Is Kartonok.Torzskarton)
    End Function

    ''' <summary>The sheet that the menu item opens for the patient the search offers (answered OK), as a user opens it.</summary>
    Friend Function SheetFor(gp As Global.Nucleus.NucleusGP, item As String, Optional rootPanel As String = "BETEGFORGNAPLO") As nedForm
        Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
        Click(gp.MainMenu, item)
        Return Application.OpenForms.OfType(Of nedForm)().Last(Function(f) f.RootPanel = rootPanel)
    End Function

    ''' <summary>Fills the personal data and the address of a new-patient form.</summary>
    Friend Sub FillPatient(f As nedForm, family As String, given As String, birth As String, sex As String, taj As String)
        With f.FindPanel("SZEMADAT")
            .SetControlValue("CSALADI_NEV", family)
            .SetControlValue("KERESZTNEV", given)
            .SetControlValue("SZUL_IDO", birth)
            .SetComboValue("NEM", sex.Substring(0, 1))
            .SetControlValue("TAJSZAM", taj)
        End With
        f.SetControlValue("ALL_CIM", "IR_SZAM", "1011")
        f.SetControlValue("ALL_CIM", "HELYSEG", "Budapest")
    End Sub

    ''' <summary>
    ''' A nurse (a 'Nover' user, as the settings store one) logs in to GP instead of the doctor, and
    ''' the start's steps for a level-3 user run: the cooperating-doctor item and the nurse's line.
    ''' </summary>
    Friend Sub LoginNurse(gp As Global.Nucleus.NucleusGP, name As String)
        App.DBConn.RunSqlAddRecord("Nover", 1, name, 0, 0, "<Record />")
        App.LoggedInUser = New UserInfo(name)
        CType(Field(gp, "DCTRSEL"), DevComponents.DotNetBar.ButtonItem).Enabled = App.LoggedInUser.UserLevel = 3
        gp.MainMenu.SetNoverInfo(App.LoggedInUser.Nev, "-")
    End Sub

    ''' <summary>The plain text of an RTF body.</summary>
    Friend Function PlainText(rtf As String) As String
        Using rtb As New RichTextBox With {.Rtf = rtf}
            Return rtb.Text
        End Using
    End Function

End Module
