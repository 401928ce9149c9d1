Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports telroZo.Nucleus
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' What the front-ends' test helpers share (GP and on-call here, MD and CO in 002): a new database
''' with the practice's data as the settings dialog stores them, the main window shown without its
''' start (MainMenu_FormLoaded holds the licence check), the doctor logged in as the login form
''' logs a user in, calls of the controllers' own members, and clicks on the menu.
''' </summary>
Friend Module Gate

    Friend ReadOnly App As NucleusApplication = NucleusApplication.NucleusApp
    Friend Const Doctor As String = "12345 - Dr. Teszt Elek"

    ''' <summary>A new database with the practice: provider and doctor (the user).</summary>
    Friend Sub NewPractice(frontEnd As NucleusApplication.FE, name As String)
        ' Each test is a new start of the program: the earlier test's windows go (its main window
        ' without ending this run), so do its single-window slots and the panel definitions read from its database.
        For Each old In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf old Is NucleusMenubar Then GetType(NucleusMenubar).GetField("AppCloseEvent", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(old, Nothing)
            old.Dispose()
        Next
        For Each cache In {GetType(ResourceMgr).GetField("_panels", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(App.ResMgr),
                           GetType(FormManager).GetField("_forms", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(App.FormMgr)}
            cache.Clear()
        Next
        For Each slot In App.AppForms.GetType().GetProperties().Where(Function(p) p.CanWrite)
            slot.SetValue(App.AppForms, Nothing)
        Next
        ' The configuration, screen settings and options start as a new program's (no configuration file yet).
        For Each part In {"AppConfig", "GUI", "GlobalOptions"}
            Dim f = GetType(NucleusApplication).GetField($"_{part}", BindingFlags.Instance Or BindingFlags.NonPublic)
            f.SetValue(App, Activator.CreateInstance(f.FieldType))
        Next
        App.FrontEnd = frontEnd
        App.Ver = "1.0"
        App.SWInfo = $"Nucleus {name} {App.Ver}"
        App.Banner = $"Készült a {App.SWInfo} szoftverrel"
        App.AppDataFolder = Path.Combine(Path.GetTempPath(), $"nucleus-{name}-{Guid.NewGuid():N}")
        Directory.CreateDirectory(App.AppDataFolder)
        App.ConnectionOK = False
        App.AppConfig.DBFile = Path.Combine(App.AppDataFolder, "praxis.sdf") : App.AppConfig.DBCEVer = "4.0" : App.AppConfig.DBInst = ""
        Assert.True(App.DBConnect(App.AppConfig.DBCEVer, App.AppConfig.DBFile, ""), App.DBConnectError)
        App.ConnectionOK = True
        Assert.True(App.ValidateDB(frontEnd))
        With App.SzolgaltatoAdatok
            .Azonosito = "E12345" : .Nev = "Teszt Háziorvosi Praxis" : .Telepules = "Budapest" : .Irszam = "1011"
            .Cimsor = "Fő utca 1." : .NyilvTartSzam = "R12345" : .ANTSZEng = "123/2020" : .OTHAzon = "123456"
        End With
        App.SavePraxisData("", New Orvos("12345", "Dr. Teszt Elek"))
    End Sub

    Private Function Member(target As Object, name As String) As MemberInfo
        Return target.GetType().GetMember(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).First()
    End Function

    ''' <summary>Calls a controller's own (private) member.</summary>
    Friend Function Run(target As Object, name As String, ParamArray args() As Object) As Object
        Return CType(Member(target, name), MethodInfo).Invoke(target, args)
    End Function

    ''' <summary>Reads a controller's own (private) field.</summary>
    Friend Function Field(target As Object, name As String) As Object
        Return CType(Member(target, name), FieldInfo).GetValue(target)
    End Function

    Friend Sub SetField(target As Object, name As String, value As Object)
        CType(Member(target, name), FieldInfo).SetValue(target, value)
    End Sub

    Friend Function Handler(target As Object, name As String) As EventHandler
        Return CType([Delegate].CreateDelegate(GetType(EventHandler), target, name), EventHandler)
    End Function

    ''' <summary>Shows the main window without its start (the licence check) and logs the doctor in.</summary>
    Friend Sub ShowMenu(menu As NucleusMenubar, callBack As EventHandler)
        GetType(NucleusMenubar).GetField("FormLoadedEvent", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(menu, Nothing)
        menu.Show()
        App.ExtCallBackHandler = callBack
        App.Restricted = App.DBConn.GetConfigTrue("Restricted")
        menu.CheckEszigApp()
        Assert.True(App.DBConn.TestConnection)
        App.LoggedInUser = New UserInfo(Doctor)
    End Sub

    ''' <summary>Clicks the main window's menu entry of that name, as a user does.</summary>
    Friend Sub Click(menu As Form, name As String)
        Dim item = menu.Controls.OfType(Of ToolStrip)().SelectMany(Function(s) Items(s.Items)).First(Function(i) i.Name = name)
        Assert.True(item.Enabled, $"{name} is disabled")
        item.PerformClick()
    End Sub

    Private Iterator Function Items(list As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
        For Each i As ToolStripItem In list
            Yield i
            Dim dd = TryCast(i, ToolStripDropDownItem)
            If dd IsNot Nothing Then
                For Each s In Items(dd.DropDownItems)
                    Yield s
                Next
            End If
        Next
    End Function

End Module
