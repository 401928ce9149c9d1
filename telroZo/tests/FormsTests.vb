' Three tests use a fresh test database. The first inserts one nedForm and two nedPanel resources,
' opens a card with LaunchForm, saves the root panel and then the child panel with SavePanelToDB,
' and reopens the card by its record ID. The second checks the values CollectFormData returns for
' field specs drawn from patient 21's SzemAdatok record and from a panel. The third walks the BNO
' popup through F2PopupCallback from a main group down to a single code.
Imports System.IO
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.DataModel
Imports Xunit

''' <summary>
''' Cards built from their definitions: saving the panels as Data records and reading them back,
''' the document fields collected from a card's panel, and the F2 lists' levels.
''' </summary>
<Collection("NucleusApp")>
Public Class FormsTests


    <Fact>
    Public Sub CardIsSavedAsRecordsAndReopened()
        Dim app = NewTestDatabase()
        Dim db = app.DBConn.DBClient
        ' RootPanel picks FEJ as the card's main record; each Panel entry ties a nedPanel resource
        ' to the Data record type it is saved as.
        db.RunParametricSql("INSERT INTO Resources (ResourceType, ResourceName, Version, XML) VALUES ('nedForm', 'Vizsg', 1, @X)", "@X",
            "<nedForm RootPanel=""FEJ""><Panel Name=""FEJ"" Panel=""FejPanel"" RecordType=""Vizsgalat"" /><Panel Name=""DIAG"" Panel=""DiagPanel"" RecordType=""Diagnozis"" /></nedForm>")
        ' RecordKey is built from the two control values, which gives the key "2024.05.02 Dr.
        ' Teszt" checked below.
        db.RunParametricSql("INSERT INTO Resources (ResourceType, ResourceName, Version, XML) VALUES ('nedPanel', 'FejPanel', 1, @X)", "@X",
            "<nedPanel RecordKey=""{DATUM} {ORVOS}""><Control Name=""DATUM"" /><Control Name=""ORVOS"" /><Control Name=""SURGOS"" Type=""CheckBox"" /></nedPanel>")
        db.RunParametricSql("INSERT INTO Resources (ResourceType, ResourceName, Version, XML) VALUES ('nedPanel', 'DiagPanel', 1, @X)", "@X",
            "<nedPanel><Control Name=""BNO"" /></nedPanel>")

        ' A new card of patient 7: the root panel's record goes under the patient, the others
        ' under the root record (the front-ends' SaveForm order).
        Dim card = app.LaunchForm("Vizsg", 1, 7, 0, False)
        Assert.NotNull(card)
        Dim fej = card.FindPanel("FEJ"), diag = card.FindPanel("DIAG")
        fej.SetControlValue("DATUM", "2024.05.02")
        fej.SetControlValue("ORVOS", "Dr. Teszt")
        fej.SetControlValue("SURGOS", "True")
        diag.SetControlValue("BNO", "J00")
        ' Zero arguments for the root panel still store it under patient 7 with Parent 0, as the
        ' row check shows; the child panel is then given the new record ID in both positions.
        Dim recID = app.SavePanelToDB(fej, 0, 0)
        Assert.True(recID > 0)
        Assert.True(app.SavePanelToDB(diag, recID, recID) > 0)
        card.Close()
        Dim row = db.RunSqlToRow("SELECT Root, Parent, RecordKey FROM Data WHERE ID=@ID", "@ID", recID)
        Assert.Equal({7L, 0L}, {CLng(row(0)), CLng(row(1))})
        Assert.Equal("2024.05.02 Dr. Teszt", CStr(row(2)))

        ' Reopened for viewing: the values are back and read-only; a change is saved in place.
        Dim shown = app.LaunchForm("Vizsg", 1, 7, recID, False)
        Assert.Equal("J00", shown.FindPanel("DIAG").GetControlValue("BNO"))
        Assert.Equal("True", shown.FindPanel("FEJ").GetControlValue("SURGOS"))
        Assert.True(shown.FindPanel("FEJ").ReadOnly)
        shown.FindPanel("DIAG").SetControlValue("BNO", "J01")
        ' A panel that already has a RecordID is saved in place and returns that ID, so the count
        ' of Diagnozis rows stays at one.
        Assert.Equal(shown.FindPanel("DIAG").RecordID, app.SavePanelToDB(shown.FindPanel("DIAG"), 0, 0))
        shown.Close()
        Assert.Equal(1L, Convert.ToInt64(db.RunScalarQry("SELECT COUNT(*) FROM Data WHERE RecordType='Diagnozis'")))
        Assert.Contains("J01", app.DBConn.GetDataXML(recID, "Diagnozis"))
    End Sub

    <Fact>
    Public Sub DocumentFieldsComeFromPatientAndPanel()
        Dim app = NewTestDatabase()
        app.DBConn.RunSqlAddRecord("SzemAdatok", 1, "Minta Anna", 21, 21, "<Record CSALADI_NEV=""Minta"" KERESZTNEV=""Anna"" SZUL_IDO=""1980.05.17"" TAJSZAM=""111111110"" />")
        Dim pnl As New nedFormPanel With {.Descriptor = New ResourceMgr.PanelDescriptor("P", 1, "<nedPanel><Control Name=""KGY_KOD"" /><Control Name=""MEGJ"" /></nedPanel>", "default")}
        pnl.Initialize(Nothing)
        pnl.SetControlValue("MEGJ", "sürgős")
        Dim p As Person = Nothing
        ' Each spec yields one result in order: BETEG_NEVE gives the full name, SZ_HONAP the month
        ' name of the birth date 1980.05.17, and TAJ_SZAM the number grouped in threes. "<-MEGJ"
        ' returns the panel control's value, "KGY_KOD<-123456789" writes the value into the panel
        ' and returns "", and an unknown name returns "". The person that was read comes back
        ' through p.
        Dim r = app.CollectFormData(pnl, New List(Of String) From {"BETEG_NEVE,30", "SZ_HONAP", "TAJ_SZAM", "<-MEGJ", "KGY_KOD<-123456789", "ISMERETLEN"}, "T", 0, 21, 0, p)
        Assert.Equal({"Minta Anna", "május", "111 111 110", "sürgős", "", ""}, r)
        Assert.Equal("123456789", pnl.GetControlValue("KGY_KOD"))
        Assert.Equal("Minta", p.CsaladiNev)
    End Sub

    <Fact>
    Public Sub BnoListGoesFromGroupToSubgroupToCodeAndFillsTheField()
        Dim app = NewTestDatabase()
        Dim db = app.DBConn
        Assert.True(db.RunSqlCmd("INSERT INTO BNO (BNO, NEV, JEL, FCS, ACS) VALUES ('A00-A09', 'Bélfertőző betegségek', 'FCS', NULL, NULL)"))
        Assert.True(db.RunSqlCmd("INSERT INTO BNO (BNO, NEV, JEL, FCS, ACS) VALUES ('A00', 'Kolera', 'ACS', 'A00-A09', NULL)"))
        Assert.True(db.RunSqlCmd("INSERT INTO BNO (BNO, NEV, JEL, FCS, ACS) VALUES ('A000', 'Klasszikus kolera', '', 'A00-A09', 'A00')"))
        Dim target As New Windows.Forms.TextBox With {.Name = "BNO"}
        ' The popup starts at the main-group level under the name BNO_P and uses F2PopupCallback
        ' as its own callback. pick simulates an ItemSelected event carrying the target, the
        ' popup's current name and the chosen text.
        Dim popup As New nedPopup(nedPopup.ListMode.Selection, {"A00-A09 - Bélfertőző betegségek"}, "BNO_P", target, nedPopup.SelectionAction.Replace, AddressOf app.F2PopupCallback)
        Dim pick = Sub(text As String) app.F2PopupCallback(popup, New telroZo.Common.nedEventArgs(telroZo.Common.EventTypes.ItemSelected) With {.Details = New Object() {target, popup.Name, text}})

        ' A main group opens its subgroups, a subgroup its codes (each level adds "_P"); a code fills the field.
        pick("A00-A09 - Bélfertőző betegségek")
        Assert.Equal("BNO_P_P", popup.Name)
        pick("A00 - Kolera")
        Assert.Equal("BNO_P_P_P", popup.Name)
        ' Picking a group or a subgroup only opens the next level and leaves the field empty.
        Assert.Equal("", target.Text)
        pick("A000 - Klasszikus kolera")
        Assert.Equal("A000 - Klasszikus kolera", target.Text)
    End Sub

End Class
