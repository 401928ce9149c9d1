''' <summary>
''' GP job 47 behind the licence gate: the quick invoice of a visit, reported to the NAV online
''' invoice service (its stand-in) with the report's state in the status line, and the register
''' of invoice customers.
''' </summary>
Public Class GPCard3BillingTests

    <Fact>
    Public Sub GP47_Invoicing_TheDrivingLicenceExamIsInvoicedAndReportedToNAV()
        ' Cleared first, because the later check searches Dialogs.Messages for "NAV: DONE".
        Dialogs.Reset()
        ' BeginGP gets this NAVOnline object's Url and the same user and password it was built
        ' with. The object is disposed at End Using.
        Using nav As New Global.NAVOnline.NAVOnline(0, "nav", "titok")
            Dim gp = BeginGP($"NAVOnlineURL={nav.Url}", "NAVOnlineUser=nav", "NAVOnlinePwd=titok")
            Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Press(card, "UjVizsgalat")
            ' Last takes the newest BETEGFORGNAPLO form, which is the sheet UjVizsgalat opened.
            Dim sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(f) f.RootPanel = "BETEGFORGNAPLO")
            sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "6")
            ' The exam for a driving licence (BNO Z0240) is invoiced at its own price.
            sheet.FindPanel("ORVOSIVELEMENY").AddRowToListview("DIAGNOZIS", {"", "Gépjárművezetői alkalmassági vizsgálat", "Z0240", ""})
            ' The sheet is saved before CreateSzla, so the invoice is made from the stored visit
            ' and its diagnosis.
            Press(sheet, "BtnSave")
            Press(sheet, "CreateSzla")
            ' With no WHERE clause this reads the first row, here the run's only invoice. Field 0,
            ' the ID, keys the item query below.
            Dim szla = App.DBConn.RunSqlToRow("SELECT ID, SzamlaSzam, VevoNev, BruttoTotal FROM SzlaSzamlak")
            ' The number is the year plus a five-digit counter, e.g. "2025/00001".
            Assert.Equal({$"{Today:yyyy}/00001", "Minta Mária", "7200"}, {CStr(szla(1)), CStr(szla(2)), CStr(szla(3))})
            Assert.Equal("Vizsgálat, vezetői jogosítványhoz", App.DBConn.RunScalarQry($"SELECT Megnevezes FROM SzlaTetelsor WHERE SzamlaId={szla(0)}"))
            ' Single fails unless exactly one invoice reached NAVOnline.
            Dim reported = nav.Invoices().Single()
            Assert.Equal({$"{Today:yyyy}/00001", "Minta Mária"}, {reported.@Number, reported.@Customer})
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("NAV: DONE"))
            Dim status = gp.MainMenu.Controls.OfType(Of StatusStrip)().SelectMany(Function(s) s.Items.OfType(Of ToolStripItem)()).Single(Function(i) i.Name = "NAV")
            Assert.Equal("kapcsolat rendben", status.ToolTipText)
            sheet.Close()
            card.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP47_InvoiceCustomers_TheRegisterKeepsTheCustomersEntered()
        Dialogs.Reset()
        Dim gp = BeginGP()
        App.DBConn.RunSqlCmd("INSERT INTO SzlaVevok (VevoNev, Cimsor1) VALUES ('Alfa Kft.', '1011 Budapest')")
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Press(card, "UjVizsgalat")
        Dim sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(f) f.RootPanel = "BETEGFORGNAPLO")
        Dim listed As New List(Of String)
        ' Queued before SzlaVevo is pressed. The handler records the listed names, then adds a row
        ' and saves it.
        Dialogs.Answer(Sub(f)
                           Dim customers = CType(f.Controls.OfType(Of DataGridView)().Single().DataSource, DataTable)
                           listed.AddRange(customers.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("VevoNev"))))
                           customers.Rows.Add(Nothing, "Béta Bt.", "6720 Szeged", "Fő utca 1.", "12345678-1-06", "")
                           ButtonOf(f, "Mentés").PerformClick()
                       End Sub)
        Press(sheet, "SzlaVevo")
        ' listed was filled before the add, so it holds only the inserted customer.
        Assert.Equal({"Alfa Kft."}, listed)
        Assert.Equal({"Alfa Kft.", "Béta Bt."}, App.DBConn.RunSqlToList("SELECT VevoNev FROM SzlaVevok ORDER BY VevoNev"))
        sheet.Close()
        card.Close()
    End Sub

End Class
