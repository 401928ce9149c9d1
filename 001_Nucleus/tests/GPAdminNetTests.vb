' Tests the GP program's network parts end to end: the Nucleus NET server started from
' configuration and its status window, and the web consulting room. In the consulting room a
' patient logs in and requests drugs, which then reach her visit sheet. Real HTTP requests go
' through WebClient to servers on the loopback address. The program's reactions are read from its
' windows, the database and printed PDFs. Each test disposes the server it starts: the NET server
' in a Finally block, the consulting room server by Using.
Imports System.Net
Imports System.Net.Sockets
Imports telroZo.Common.nedForms.Controls

''' <summary>
''' GP job 32 behind the licence gate: the Nucleus NET server's status window and the web consulting
''' room's logins and drug requests.
''' </summary>
Public Class GPAdminNetTests

    <Fact>
    Public Sub GP32_NetServerStatus_ListsTheRequestsServed()
        Dialogs.Reset()
        ' Port 0 lets the system pick a free port. The listener is stopped at once, and only the
        ' port number is kept for the server configured below.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ' The Config row is inserted through BeginGP's callback, before the program starts, so the
        ' NET server starts with this computer's name and this port.
        Dim gp = BeginGP(Sub() App.DBConn.RunParametricSql("INSERT INTO Config (ConfigPar, ConfigString, ResourceName, Version) VALUES ('NucleusNETEnabled', 'true', @PC, @Port)",
                                                           "@PC", SystemInformation.ComputerName, "@Port", port))
        Try
            Using wc As New WebClient
                Assert.Contains("Nucleus NET szerver fut", wc.DownloadString($"http://127.0.0.1:{port}/status"))
            End Using
            Click(gp.MainMenu, "NUCNET")
            Dim konzol = App.AppForms.NetKonzol
            Assert.True(konzol.Visible)
            Assert.Equal($"A szerver fut, port: {port}", konzol.Controls("NetState").Text)
            Dim log = CType(konzol.Controls("NetLog"), ListView)
            ' Log rows may arrive after the request has been answered, so WaitFor polls for the
            ' first row instead of reading the list at once.
            Assert.True(Dialogs.WaitFor(Function() log.Items.Count > 0))
            Assert.Equal({"GET /status (127.0.0.1)", "200 OK"}, {log.Items(0).SubItems(1).Text, log.Items(0).SubItems(2).Text})
            konzol.Hide()
        Finally
            ' Disposing in Finally releases the server even when an assertion fails.
            App.NetServer.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub GP32_WebConsultingRoom_NewLoginLetsThePatientIn()
        Dialogs.Reset()
        Dim gp = BeginGP("WebRendeloNev=Teszt Web Rendelő")
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        Dim users As String() = Nothing
        ' The click and the read are posted with BeginInvoke so they run once the users form is
        ' shown. The new user is made for the patient picked by the search answer queued below.
        Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                PressCaption(f, "Új felhasználó")
                                                users = f.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & ";" & i.SubItems(1).Text).ToArray()
                                                f.Close()
                                            End Sub))
        Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
        Click(gp.MainMenu, "NUCWEB")
        ' Each user is listed as name with birth date, followed by the TAJ without spaces as the
        ' login.
        Assert.Equal({"Minta Mária (1950.01.01);111111110"}, users)
        ' The password is the last space-separated word of the message that names the login.
        Dim jelszo = Dialogs.Messages.Single(Function(m) m.Contains("(111111110) jelszava: ")).Split(" "c).Last()   ' the login's own password, shown to hand on
        ' The consulting room server takes port 0 and the program's own database file, so it sees
        ' the user just created.
        Using room As New WebRendelo.WebRendeloServer(0, App.AppConfig.DBFile), wc As New WebClient
            wc.DownloadString(room.Url & "gyogyszerek?login=111111110&jelszo=" & jelszo)
            ' A wrong password must fail with HTTP 401, which WebClient raises as a WebException
            ' carrying the response.
            Dim refused = Assert.Throws(Of WebException)(Sub() wc.DownloadString(room.Url & "gyogyszerek?login=111111110&jelszo=1234"))
            Assert.Equal(HttpStatusCode.Unauthorized, CType(refused.Response, HttpWebResponse).StatusCode)
            ' The patient asks for her two permanent drugs: closing the newest exam sheet offers the request; taken, they are the
            ' sheet's prescriptions, listed and printed from it.
            Dim sheet = SheetFor(gp, "Btn03")
            sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
            Press(sheet, "BtnSave")
            For Each drug In {("200000011", "ALGOPYRIN 500 MG TABLETTA"), ("200000035", "NO-SPA 40 MG TABLETTA")}
                Prescribe(sheet, "UjAllGyszer", ("TTT", drug.Item1), ("GYOGYSZER_NEV", drug.Item2), ("MENNYISEG", "1 doboz"), ("DOZIS", "1x1"))
            Next
            ' Each returned line begins with a record id before ';'. Each id becomes a repeated
            ' recordid field, so two lines give "&recordid=x&recordid=y", and the server must
            ' answer "OK 2".
            Dim ids = wc.DownloadString(room.Url & "gyogyszerek?login=111111110&jelszo=" & jelszo).Split(ChrW(10)).Select(Function(l) "&recordid=" & l.Split(";"c)(0))
            Assert.Equal("OK 2", wc.UploadString(room.Url & "igeny", "login=111111110&jelszo=" & jelszo & String.Concat(ids)))
            ' The Yes takes the requested drugs when closing the sheet offers them.
            Dialogs.Answer(DialogResult.Yes)  ' take the patient's drugs?
            sheet.Close()
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("beállította gyógyszerigényét"))
            Dialogs.Answer(DialogResult.OK)   ' the patient search: the patient
            Dialogs.Answer(DialogResult.Yes)  ' today's sheet again
            Click(gp.MainMenu, "Btn03")
            ' Several nedForms can be open, so the reopened sheet is the last one whose root panel
            ' is BETEGFORGNAPLO.
            sheet = Application.OpenForms.OfType(Of nedForm)().Last(Function(f) f.RootPanel = "BETEGFORGNAPLO")
            Dim felirt = CType(sheet.FindPanel("GYOGYSZERELES").GetControl("_AKT_GYOGYSZ"), nedTableView).TableControl
            ' The names are sorted before comparing, so the table's own order is not asserted.
            Assert.Equal({"ALGOPYRIN 500 MG TABLETTA", "NO-SPA 40 MG TABLETTA"}, felirt.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(t) t))
            ' since is taken just before printing and passed with each drug name, so each
            ' prescription is checked in a PDF printed from this point on.
            Dim since = Date.Now
            Press(sheet, "PrintRcpt")
            PrintedPdf(since, "Minta Mária", "ALGOPYRIN 500 MG TABLETTA")
            PrintedPdf(since, "Minta Mária", "NO-SPA 40 MG TABLETTA")
            sheet.Close()
        End Using
    End Sub

End Class
