Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' Begins the GP and on-call front-ends behind the licence gate: does what Sub Main sets, creates
''' the controller as Program does, keeps MainMenu_FormLoaded (which holds the licence check) from
''' running and runs the steps that follow the check, in the same order, through the controller's
''' own members. The update site is not reached, so the steps the start skips then stay skipped.
''' The database is a new one with the practice's data as the settings dialog stores them.
''' Modal windows are answered by <see cref="Dialogs"/>.
''' </summary>
Friend Module BehindTheGate

    ''' <summary>The GP front-end behind the gate.</summary>
    Friend Function BeginGP() As Global.Nucleus.NucleusGP
        NewPractice(NucleusApplication.FE.GP, "GP")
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
        App.AppConfig.Workplacecode = CStr(App.DBConn.RunScalarQry("SELECT ConfigString FROM Config WHERE ConfigPar='WorkPlaceCode'"))(0)
        App.ResMgr.AddPanel("VLapHDR", 1, Global.Nucleus.My.Resources.Resources.VKartHDRFV, App.GUI.Colors)
        App.ResMgr.AddPanel("MLHDR", 1, Global.Nucleus.My.Resources.Resources.MLHDR, App.GUI.Colors)
        App.NetServerURL = App.DBConn.GetConfig("NucleusNetURL")
        App.SetArchiveFile()
        App.InitTAJCheck(App.LoggedInUser.Praxis, gp.OJOTEUser, gp.OJOTEPwd, False, AddressOf TAJCheckConsole.TAJCheckCallBack, Handler(gp, "EletutCallBack"))
        App.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()
        PraxisCalendar.ProcessCalendarStatus()
        For Each item In {("SYNC", "MainSystem"), ("NUCWEB", "WebRendeloNev")}
            CType(Field(gp, item.Item1), DevComponents.DotNetBar.ButtonItem).Enabled = App.DBConn.GetConfig(item.Item2) <> ""
        Next
        SetField(gp, "CommEnabled", App.DBConn.GetConfigTrue("NucleusCOMMEnabled"))
        CType(Field(gp, "NUCKOMM"), DevComponents.DotNetBar.ButtonItem).Enabled = CBool(Field(gp, "CommEnabled"))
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

End Module
