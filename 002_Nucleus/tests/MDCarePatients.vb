' The tests share the one application object and its windows: they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the MD job tests share: a patient stored as MD's new-patient card stores one, the cards a
''' job opens, and the windows a test opened closed at its end.
''' </summary>
Friend Module MDCarePatients

    ''' <summary>
    ''' A patient of the practice as the new-patient card saves one: the registration (the root),
    ''' the master card under it (Kartonok 'Törzskarton_…'), the personal data and the TAJ row.
    ''' Returns the root.
    ''' </summary>
    Friend Function Patient(familyName As String, givenName As String, birth As String, sex As String, taj As String) As Long
        Dim db = App.DBConn
        Dim reg = db.GetNewSerieNum("REGISZTERSZAM").ToString("00000")
        Dim root = db.RunSqlAddRecord("Regiszter", 1, reg, 0, 0, $"<Record REGISZTERSZAM=""{reg}"" BEJELENT_IDO=""{Today:yyyy.MM.dd}"" />")
        Dim card = db.RunSqlAddRecord("Torzskart", 1, "", root, root, $"<Record TORZSKART_KITOLT=""{Today:yyyy.MM.dd}"" />")
        db.RunSqlAddRecord("SzemAdatok", 1, $"{familyName} {givenName} ({birth})", root, card,
                           $"<Record CSALADI_NEV=""{familyName}"" KERESZTNEV=""{givenName}"" SZUL_IDO=""{birth}"" NEM=""{sex}"" TAJSZAM=""{taj}"" />")
        db.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, ExtraID) VALUES ({card}, {root}, 'Törzskarton_{If(sex.StartsWith("1"), "FI", "NO")}', '{Today:yyyyMMdd}', 0)")
        db.RunSqlCmd($"INSERT INTO TAJ (Root, TAJ) VALUES ({root}, '{taj}')")
        Return root
    End Function

    ''' <summary>
    ''' Registers a patient on MD's new-patient card (Btn04) as a user does, with the permanent address (post code,
    ''' town, street); the master card it opens is closed. Returns the root.
    ''' </summary>
    Friend Function Register(md As Global.Nucleus.NucleusMD, familyName As String, givenName As String, birth As String, sex As String, taj As String, ParamArray address() As String) As Long
        Click(md.MainMenu, "Btn04")
        Dim card = MDCarePatients.Card("UjSajatBeteg")
        For Each v In {("CSALADI_NEV", familyName), ("KERESZTNEV", givenName), ("SZUL_IDO", birth), ("NEM", sex), ("TAJSZAM", taj)}
            card.FindPanel("SZEMADAT").SetControlValue(v.Item1, v.Item2)
        Next
        For Each v In {"IR_SZAM", "HELYSEG", "CIMSOR1"}.Zip(address, Function(n, a) (n, a))
            card.FindPanel("LAKCIM").SetControlValue(v.Item1, v.Item2)
        Next
        Press(card, "BtnSave")
        MDCarePatients.Card("Torzskarton").Close()
        Return CLng(App.DBConn.RunScalarQry($"SELECT Root FROM TAJ WHERE TAJ='{taj}'"))
    End Function

    ''' <summary>Opens the card of a menu item for a new patient, Minta Mária (chosen in the search), as a user does.</summary>
    Friend Function NewCard(md As Global.Nucleus.NucleusMD, item As String, resource As String, ByRef root As Long) As nedForm
        root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Return CardFor(md, item, resource)
    End Function

    ''' <summary>Opens the card (definition <paramref name="resource"/>) of a menu item for Minta Mária, chosen in the search, as a user does.</summary>
    Friend Function CardFor(md As Global.Nucleus.NucleusMD, item As String, resource As String) As nedForm
        Choose("Minta")
        Click(md.MainMenu, item)
        Return Card(resource)
    End Function

    ''' <summary>The open card whose definition is <paramref name="resource"/>.</summary>
    Friend Function Card(resource As String) As nedForm
        Dialogs.WaitFor(Function() Application.OpenForms.OfType(Of nedForm)().Any(Function(f) f.ResourceName = resource))
        Return Application.OpenForms.OfType(Of nedForm)().Single(Function(f) f.ResourceName = resource)
    End Function

    ''' <summary>Clicks a control that is no button (a label) as a user does.</summary>
    Friend Sub ClickOn(c As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>Closes the windows a test opened and hides the main menu (closing it ends the program).</summary>
    Friend Sub CloseAll(menu As Form)
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot menu AndAlso x.Visible).ToList()
            f.Close()
        Next
        menu.Hide()
        App.SzolgaltatoAdatok.Szakmakod = ""
    End Sub

End Module
