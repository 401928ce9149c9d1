Imports System.Windows.Forms
Imports telroZo.Nucleus.EESZT
Imports Xunit

''' <summary>
''' GP's EESZT jobs behind the licence gate, against the EESZT stand-in: the doctor's sign-in and
''' the look-ups (eKatalógus/eHR documents, eBeutaló, group eRecept send) and the NEAK social
''' declaration and contract search (GP jobs 19 and 21).
''' </summary>
Public Class GPCareEESZTTests

    ''' <summary>The EESZT stand-in knowing the doctor, the patient and what EESZT holds of them.</summary>
    Private Shared Function Server() As EESZTStandIn.EESZTServer
        Dim s As New EESZTStandIn.EESZTServer(0, "TECHUSER", "Technikai", {"USER;12345;Dr. Teszt Elek", "PATIENT;111 111 110;Minta Mária;1950.01.01",
            "EHR;111 111 110;EID=EHR-1;Cim=Zárójelentés", "EHR;111 111 110;EID=EHR-2;Cim=Ambuláns lap",
            "BEUTALO;111 111 110;EID=BEU-1;Szakma=Kardiológia", "BEUTALO;111 111 110;EID=BEU-2;Szakma=Szemészet",
            "NYILATKOZAT;111 111 110;EID=NY-1;Tipus=Szociális nyilatkozat", "SZERZODES;E12345;EID=SZ-1;Nev=Teszt Háziorvosi Praxis"})
        App.DBConn.SetConfig("EESZTURL", s.URL)
        Return s
    End Function

    ''' <summary>Signs in to EESZT from the menu (Btn12) as the doctor; returns the login window's texts.</summary>
    Private Shared Function SignIn(gp As Global.Nucleus.NucleusGP) As String
        Click(gp.MainMenu, "Btn12")
        Dim login = Application.OpenForms.OfType(Of AuthenticationForm)().Last()
        ButtonOf(login, "Bejelentkezés").PerformClick()
        Return String.Join(" ", Texts(login))
    End Function

    Private Shared Iterator Function Texts(c As Control) As IEnumerable(Of String)
        For Each x As Control In c.Controls
            If TypeOf x Is Label Then Yield x.Text
            For Each t In Texts(x)
                Yield t
            Next
        Next
    End Function

    ''' <summary>The rows of the answer list of a look-up panel (its item's attribute values).</summary>
    Private Shared Function Rows(panel As QueryPanel) As List(Of String)
        Return panel.List.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).ToList()
    End Function

    <Fact>
    Public Sub GP21_EESZTLogin_TheDoctorSignsIn()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = Server()
            Assert.Contains("Bejelentkezve: Dr. Teszt Elek (12345)", SignIn(gp))
        End Using
    End Sub

    <Fact>
    Public Sub GP21_EHRSearch_ListsThePatientsDocuments()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = Server()
            SignIn(gp)
            Click(gp.MainMenu, "EHRDLR")
            Dim f = CType(App.AppForms.EHRDldr, eHRComm)
            Dim panel = AllOf(Of QueryPanel)(f).ElementAt(1)
            panel.Term = "111 111 110"
            ButtonOf(panel, "Keresés").PerformClick()
            Assert.Equal(2, Rows(panel).Count)
            Assert.Contains(Rows(panel), Function(r) r.Contains("Zárójelentés"))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP21_EBeutaloSearch_ListsThePatientsReferrals()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = Server()
            SignIn(gp)
            Click(gp.MainMenu, "EBEUT")
            Dim f = CType(App.AppForms.EBEUSrc, eBeutSearch)
            Dim panel = AllOf(Of QueryPanel)(f).Single()
            panel.Term = "111 111 110"
            ButtonOf(panel, "Keresés").PerformClick()
            Assert.Equal(2, Rows(panel).Count)
            Assert.Contains(Rows(panel), Function(r) r.Contains("Szemészet"))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP19_SocialDeclarationSearch_ListsDeclarationsAndContracts()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Using s = Server()
            SignIn(gp)
            Dim found As New List(Of String)
            Dialogs.Answer(Sub(f)
                               Dim panel = AllOf(Of QueryPanel)(f).Single()
                               ButtonOf(panel, "Keresés").PerformClick()
                               found.AddRange(Rows(panel))
                               f.Close()
                           End Sub)
            Click(gp.MainMenu, "Btn0606")
            Assert.Equal(2, found.Count)
            Assert.Contains(found, Function(r) r.Contains("Szociális nyilatkozat"))
            Assert.Contains(found, Function(r) r.Contains("Teszt Háziorvosi Praxis"))
        End Using
    End Sub

    <Fact>
    Public Sub GP21_GroupERecept_SendsTheTickedPrescriptions()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").ExtraID
        For Each d In {("200000011", "ALGOPYRIN 500 MG TABLETTA"), ("200000022", "BERODUAL INHALÁCIÓS OLDAT")}
            Dim id = App.DBConn.RunSqlAddRecord("Recept", 1, d.Item1, root, 0, $"<Record GYOGYSZER_NEV=""{d.Item2}"" MENNYISEG=""1"" TTT=""{d.Item1}"" />")
            App.DBConn.RunSqlCmd($"INSERT INTO Receptek (RecordID, Root, Parent, Type, Status) VALUES ({id}, {root}, 0, 'T', 1)")
        Next
        Using s = Server()
            SignIn(gp)
            Dim listed As New List(Of String)
            Dialogs.Answer(Sub(f)
                               Dim list = f.Controls.OfType(Of ListView)().Single()
                               listed.AddRange(list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text))
                               list.Items(1).Checked = True
                               ButtonOf(f, "Beküldés").PerformClick()
                               f.Close()
                           End Sub)
            Click(gp.MainMenu, "ERCSND")
            Assert.Equal({"ALGOPYRIN 500 MG TABLETTA", "BERODUAL INHALÁCIÓS OLDAT"}, listed)
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "RS")))
            Dim sent = s.Submissions.Single(Function(x) x.@Type = "RS")
            Assert.Contains("BERODUAL INHALÁCIÓS OLDAT", sent.ToString())
            Assert.Contains("111 111 110", sent.ToString())
        End Using
    End Sub

    Private Shared Iterator Function AllOf(Of T As Control)(c As Control) As IEnumerable(Of T)
        For Each x As Control In c.Controls
            If TypeOf x Is T Then Yield CType(x, T)
            For Each y In AllOf(Of T)(x)
                Yield y
            Next
        Next
    End Function

End Class
