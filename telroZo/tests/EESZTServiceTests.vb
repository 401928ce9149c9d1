Imports System.IO
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.IF
Imports telroZo.Nucleus.EESZT
Imports Xunit

''' <summary>
''' The NET service's EESZT technical user against the EESZT stand-in: login and refused login,
''' the outpatient interface's new events taken into the task queue (Jaroka) and the queue's
''' processing.
''' </summary>
<Collection("NucleusApp")>
Public Class EESZTServiceTests

    <Fact>
    Public Sub TechnicalUserLogsInAndProcessesTheQueue()
        Dim app = NewTestDatabase()
        Using server As New EESZTStandIn.EESZTServer(0, "T123456", "Technikai Felhasználó")
            app.DBConn.SetConfig("EESZTURL", server.URL)
            Dim eeszt As New EESZTService("", New UserInfo("T123456"), False, "MD", "E200087", "U1", 0, "", False)
            Dim err As String = Nothing

            ' A user the stand-in does not know is refused with its message.
            Assert.False(eeszt.Login("X999", err))
            Assert.Contains("X999", err)
            Assert.False(eeszt.HasValidSAML)

            Assert.True(eeszt.Login("T123456", err), err)
            Assert.Equal("T123456", eeszt.SAMLUserID)
            Assert.Equal("Technikai Felhasználó", eeszt.SAMLUserName)
            Assert.True(eeszt.HasValidSAML)
            Assert.False(eeszt.SAMLExpirationWarrning)

            ' A new care event of the interface becomes a KS task once ("True = new data").
            app.DBConn.RunSqlCmd("CREATE TABLE Esemenyek (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, RefID BIGINT NOT NULL, Praxis INT NULL, Szinkronizalva DATETIME NULL)")
            app.DBConn.RunSqlCmd("INSERT INTO Esemenyek (RefID, Praxis) VALUES (4711, 1)")
            Assert.True(Jaroka.SyncEsemenyek(""))
            Assert.False(Jaroka.SyncEsemenyek(""))
            Assert.True(EESZTService.EESZTTask("KS", 4711, False))
            Assert.False(EESZTService.EESZTTask("KS", 4711, True))

            ' The background run sends it and marks it done.
            Dim reports As New List(Of EESZTTaskEventArgs)
            AddHandler eeszt.ProgressChanged, Sub(s, e)
                                                  SyncLock reports
                                                      reports.Add(e)
                                                  End SyncLock
                                              End Sub
            eeszt.ProcessTasks()
            Dim until = Date.Now.AddSeconds(20)
            While (eeszt.WorkerIsBusy OrElse reports.Count = 0) AndAlso Date.Now < until
                Threading.Thread.Sleep(50)
            End While
            Assert.True(EESZTService.EESZTTask("KS", 4711, True))
            Dim rep = reports.Single()
            Assert.Equal(1, rep.Result)
            Assert.Equal(4711L, rep.RefId)
            Dim sent = server.Submissions.Single()
            Assert.Equal("KS", sent.@Type)
            Assert.Equal("4711", sent.@RefID)
            Assert.Equal("E200087", sent.@Institution)
            Assert.False(EESZTService.QueueTask("KS", 4711, 1))
        End Using
    End Sub

End Class
