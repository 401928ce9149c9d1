' Two tests run the EESZT client against an EESZTStandIn server, whose URL is written into the
' test database's EESZTURL setting so that every service built by NewService talks to it. The
' first test drives the AuthenticationForm's login button and then calls Login directly, following
' how the server's TicketLifetime changes HasValidSAML, SAMLExpirationWarrning and IsEESZTOK. The
' second queues an "RS" task for a prescription row, lets ProcessTasks send it in the background,
' and reads it back with a QueryPanel search by TAJ. The shared "NucleusApp" collection keeps
' these tests from running in parallel with the other members of that collection.
Imports System.Windows.Forms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.EESZT
Imports Xunit

''' <summary>
''' The EESZT client's own rules against the EESZT stand-in: the login window's refused
''' sign-in, the ticket's expiry, a queued prescription reaching EESZT with its patient, and
''' EESZT's refusal of an unknown patient shown by the search.
''' </summary>
<Collection("NucleusApp")>
Public Class EESZTClientTests

    ''' <summary>
    ''' Each test gets a fresh service for user D12345 and institution E200087; Login succeeds only
    ''' for an ID the server was given as a USER line, as the refused X999 shows.
    ''' </summary>
    Private Shared Function NewService() As EESZTService
        Return New EESZTService("", New UserInfo("D12345"), False, "GP", "E200087", "U1", 0, "", False)
    End Function

    ''' <summary>
    ''' Recursively collects the text of every Label under the control, so that messages can be
    ''' found without knowing the layout; a Label's own children are not searched.
    ''' </summary>
    Private Shared Function Labels(c As Control) As IEnumerable(Of String)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) If(TypeOf x Is Label, {x.Text}, Labels(x)))
    End Function

    <Fact>
    Public Sub SignInIsRefusedForUnknownUserAndTheTicketExpires()
        Dim app = NewTestDatabase()
        Using server As New EESZTStandIn.EESZTServer(0, "TECHUSER", "Technikai", {"USER;D12345;Dr. Teszt Elek"})
            app.DBConn.SetConfig("EESZTURL", server.URL)
            Dim eeszt = NewService()
            Using f As New AuthenticationForm(eeszt, Nothing, "X999")
                f.Show()
                ' The login button must be the only Button one level below the form's direct
                ' children; Single throws if that layout changes.
                Dim login = f.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.Cast(Of Control)()).OfType(Of Button)().Single()
                login.PerformClick()
                Assert.Contains("Sikertelen bejelentkezés: Ismeretlen felhasználó: X999", Labels(f))
                Assert.False(eeszt.HasValidSAML)

                ' A ticket that runs out within ten minutes asks for a new login.
                server.TicketLifetime = TimeSpan.FromMinutes(5)
                ' The user ID box is the only TextBox in the form's single FlowLayoutPanel; typing
                ' D12345 here replaces the X999 given to the constructor.
                f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of TextBox)().Single().Text = "D12345"
                login.PerformClick()
                Assert.Contains(Labels(f), Function(t) t.StartsWith("Bejelentkezve: Dr. Teszt Elek (D12345)"))
                ' A five-minute ticket is still valid but inside the ten-minute window, so the
                ' warning is set while IsEESZTOK still succeeds.
                Assert.True(eeszt.SAMLExpirationWarrning)
                Assert.True(EESZTFunctions.IsEESZTOK(eeszt, False, Nothing, False))
            End Using

            ' An expired ticket makes the connection unusable: nothing is asked.
            server.TicketLifetime = TimeSpan.FromMinutes(-1)
            Dim err As String = Nothing
            ' Login reports success even when the ticket it gets has already expired; only
            ' HasValidSAML shows that the ticket is unusable.
            Assert.True(eeszt.Login("D12345", err), err)
            Assert.False(eeszt.HasValidSAML)
            Assert.False(EESZTFunctions.IsEESZTOK(eeszt, False, Nothing, False))
            ' Query checks the ticket before it sends anything and throws with this exact message.
            Assert.Equal("Nincs érvényes EESZT bejelentkezés.", Assert.Throws(Of InvalidOperationException)(Function() eeszt.Query("RQ", "TAJ", "111111110")).Message)
        End Using
    End Sub

    <Fact>
    Public Sub QueuedPrescriptionReachesEESZTWithItsPatientAndUnknownPatientIsRefused()
        Dim app = NewTestDatabase()
        ' The server knows one patient, 222222220, who has no prescriptions; 333333330 is unknown
        ' to it.
        Using server As New EESZTStandIn.EESZTServer(0, "TECHUSER", "Technikai", {"USER;D12345;Dr. Teszt Elek", "PATIENT;222222220;Más Beteg;1960.02.02"})
            app.DBConn.SetConfig("EESZTURL", server.URL)
            Dim db = app.DBConn.DBClient
            ' The TAJ is stored with spaces; the refusal message below shows the number without
            ' spaces, so the spaced search term is normalised before it is sent.
            db.RunParametricSql("INSERT INTO TAJ (Root, TAJ) VALUES (7, '111 111 110')")
            Dim drug = app.DBConn.RunSqlAddRecord("Recept", 1, "", 7, 7, "<Record GYNEV=""Algopyrin 500 mg tabletta"" DB=""1""/>")
            Dim rid = db.RunSqlCmdID("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status) VALUES (@D, 7, 7, 'N', 0)", "@D", drug)
            Dim eeszt = NewService()
            Dim err As String = Nothing
            Assert.True(eeszt.Login("D12345", err), err)
            Dim done As New Threading.ManualResetEventSlim
            ' The event is raised from the background run; it only signals that a report came, and
            ' Wait caps the wait at 20 seconds.
            AddHandler eeszt.ProgressChanged, Sub(s, e) done.Set()
            Assert.True(EESZTService.QueueTask("RS", rid, 0))
            eeszt.ProcessTasks()
            Assert.True(done.Wait(20000))
            ' The True argument asks for a completed task, so this holds only after the run has
            ' marked the RS task done.
            Assert.True(EESZTService.EESZTTask("RS", rid, True))

            Using p As New QueryPanel(eeszt, "RQ", "TAJ:", False) With {.Term = "111 111 110"}
                Assert.True(p.Search())
                Assert.Equal(1, p.List.Items.Count)
                Dim it = DirectCast(p.List.Items(0).Tag, XElement)
                ' The listed item carries the same EID that the service stored for the sent task,
                ' which ties the search result to the submission.
                Assert.Equal(EESZTService.EESZTGetEID("RS", rid), it.@EID)
                Assert.Equal("Algopyrin 500 mg tabletta", it.@GYNEV)
                Assert.Equal("Felírt", it.@Allapot)

                ' A patient EESZT knows without prescriptions lists none; an unknown one is refused.
                p.Term = "222 222 220"
                Assert.True(p.Search())
                Assert.Equal(0, p.List.Items.Count)
                p.Term = "333 333 330"
                ' A refused patient makes Search return False and puts the server's message into a
                ' label.
                Assert.False(p.Search())
                Assert.Contains("Hiba: A páciens (TAJ 333333330) nem található az EESZT-ben.", Labels(p))
            End Using
        End Using
    End Sub

End Class
