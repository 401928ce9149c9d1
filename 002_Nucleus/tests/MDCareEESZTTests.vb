Imports System.Windows.Forms
Imports EESZTStandIn
Imports telroZo.Nucleus.EESZT
Imports Xunit

''' <summary>
''' MD's EESZT jobs behind the licence gate, against the EESZT stand-in: the login and its menu,
''' the CoVid rapid test and results, the social declarations, as a user works them.
''' </summary>
Public Class MDCareEESZTTests

    ''' <summary>The stand-in knowing the doctor and the patient (with the given entries); its address in EESZTURL.</summary>
    Private Shared Function StandIn(ParamArray entries() As String) As EESZTServer
        Dim s = New EESZTServer(0, "TECHUSER", "Technikai", {"USER;12345;Dr. Teszt Elek", "PATIENT;111 111 110;Minta Mária;1950.01.01"}.Concat(entries).ToArray())
        App.DBConn.SetConfig("EESZTURL", s.URL)
        Return s
    End Function

    ''' <summary>Logs the doctor in to EESZT from the menu (Btn12) as a user does; returns the login window.</summary>
    Private Shared Function LogIn(md As Global.Nucleus.NucleusMD) As AuthenticationForm
        Click(md.MainMenu, "Btn12")
        Dim f = CType(App.AppForms.EESZTLogin, AuthenticationForm)
        Controls(f).OfType(Of Button)().Single(Function(b) b.Text = "Bejelentkezés").PerformClick()
        Return f
    End Function

    Private Shared Iterator Function Controls(c As Control) As IEnumerable(Of Control)
        For Each x As Control In c.Controls
            Yield x
            For Each y In Controls(x)
                Yield y
            Next
        Next
    End Function

    <Fact>
    Public Sub MD27_EESZTLogin_SignsInAndOpensTheMenusSearch()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using server = StandIn()
                Dim f = LogIn(md)
                Assert.Contains(Controls(f).OfType(Of Label)(), Function(l) l.Text.StartsWith("Bejelentkezve: Dr. Teszt Elek (12345)"))
                f.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().Single().DropDownItems("EBEUQRY").PerformClick()
                Assert.IsType(Of eBeutSearch)(App.AppForms.EBEUSrc)
                Assert.True(CType(App.AppForms.EBEUSrc, Form).Visible)
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD21_CoVidRapidTest_IsRecordedAndSentToEESZT()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using server = StandIn()
                Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                LogIn(md)
                Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                        Choose("Minta")
                                                        Controls(f).OfType(Of Button)().Single(Function(b) b.Text = "Beteg...").PerformClick()
                                                        Controls(f).OfType(Of ComboBox)().Single().SelectedItem = "Pozitív"
                                                        Controls(f).OfType(Of Button)().Single(Function(b) b.Text = "Gyorsteszt rögzítése").PerformClick()
                                                        f.Close()
                                                    End Sub))
                Click(md.MainMenu, "Btn0311")
                Assert.Contains("EREDMENY=""Pozitív""", App.DBConn.GetDataXML(root, "RAT"))
                Assert.True(Dialogs.WaitFor(Function() server.Submissions.Any(Function(x) x.@Type = "RT" AndAlso x.ToString().Contains("Pozitív"))))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD22_CoVidResultsSearch_ListsThePatientsResults()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using server = StandIn("COVID;111 111 110;Vizsgalat=PCR;Eredmeny=Negatív", "COVID;111 111 110;Vizsgalat=Antigén;Eredmeny=Pozitív")
                Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                LogIn(md)
                Dim found As String() = Nothing
                Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                        Choose("Minta")
                                                        Controls(f).OfType(Of Button)().Single(Function(b) b.Text = "Beteg...").PerformClick()
                                                        found = Controls(f).OfType(Of QueryPanel)().Single().List.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, XElement).@Eredmeny).ToArray()
                                                        f.Close()
                                                    End Sub))
                Click(md.MainMenu, "Btn0399")
                Assert.Equal({"Negatív", "Pozitív"}, found.OrderBy(Function(x) x))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD25_SZNYSearch_ListsThePatientsDeclarations()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using server = StandIn("NYILATKOZAT;111 111 110;Tipus=Közgyógyellátás", "NYILATKOZAT;111 111 110;Tipus=Ápolási díj")
                LogIn(md)
                Dim found As String() = Nothing
                Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                        Dim q = Controls(f).OfType(Of QueryPanel)().Single()
                                                        q.Term = "111111110"
                                                        Controls(f).OfType(Of Button)().Single(Function(b) b.Text = "Keresés").PerformClick()
                                                        found = q.List.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, XElement).@Tipus).ToArray()
                                                        f.Close()
                                                    End Sub))
                Click(md.MainMenu, "Btn0606")
                Assert.Equal({"Ápolási díj", "Közgyógyellátás"}, found.OrderBy(Function(x) x))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD23_EDocumentManager_ListsTheCertificatesAndSendsOne()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using server = StandIn()
                Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                For Each d In {"Iskolai igazolás (torna)", "Iskolai igazolás (tábor)"}
                    App.DBConn.RunParametricSql("INSERT INTO Dokumentumok (Root, Parent, ReportName, DocType, Description, Status, Created, LastUpdated) VALUES (@R, 0, 'rtf_Iga', 'Igazolás', @D, 0, @T, @T)", "@R", root, "@D", d, "@T", Date.Now)
                Next
                LogIn(md)
                Click(md.MainMenu, "Btn0501")
                Dim docs = CType(App.AppForms.EDocuments, telroZo.Nucleus.Common.TreeNaplo)
                Assert.True(Dialogs.WaitFor(Function() docs.Tree.Items.Count = 2))
                Assert.All(docs.Tree.Items.Cast(Of ListViewItem)(), Sub(i) Assert.Equal("Minta Mária (1950.01.01)", i.SubItems(0).Text))
                docs.Tree.Items(0).Selected = True
                Dialogs.Answer(DialogResult.Yes)
                Controls(docs).OfType(Of Button)().Single(Function(b) b.Name = "BtnAdd").PerformClick()
                Assert.True(Dialogs.WaitFor(Function() server.Submissions.Any(Function(x) x.@Type = "DS")))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

End Class
