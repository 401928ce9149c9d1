Imports System.IO
Imports System.Net
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.OEP
Imports Xunit

''' <summary>
''' The TAJ entitlement check (OJOTE) against the NEAK stand-in, at the address of the Config row
''' OjoteURL: a known TAJ, an unknown one, a wrong login and an unreachable service.
''' </summary>
<Collection("NucleusApp")>
Public Class TAJInfoTests

    <Fact>
    Public Sub TajCheckAnswersEntitlementAndMapsFailures()
        Dim app = NewTestDatabase()
        Dim usr = "OBVN-12345USER", pwd = "titok"
        Using neak As New NEAKService.NEAKService(0, usr, pwd, {"# TAJ;Jogviszony;Sorkiv", "111 111 110;Z;1"})
            app.DBConn.SetConfig("OjoteURL", neak.Url)
            Dim client As New TAJInfo(False)

            ' A known TAJ: answered with its entitlement and a transaction code that the
            ' out-of-turn referral check accepts.
            Dim res = client.getTajInfo(New TAJCheckTask("111 111 110", 3, usr, pwd))
            Assert.Equal({"111 111 110", "0", "Z"}, {res.TAJ, res.HibaKod, res.Jogviszony})
            Assert.Equal(3, res.Prx)
            Assert.NotEqual("", res.TranKod)
            Assert.Equal({"0", "1"}, TAJInfo.SorkivCheck(New UsernameToken(usr, pwd), res.TranKod).Where(Function(x, i) i <> 1))

            ' An unknown TAJ is answered plainly, without entitlement.
            res = client.getTajInfo(New TAJCheckTask("123 456 788", 0, usr, pwd))
            Assert.Equal({"0", "0"}, {res.HibaKod, res.Jogviszony})

            ' A wrong password is refused: the call failed (-1) with the service's message.
            res = client.getTajInfo(New TAJCheckTask("111 111 110", 0, usr, "rossz"))
            Assert.Equal({"-1", "Hiba", ""}, {res.HibaKod, res.TranKod, res.Jogviszony})
            Assert.Contains("jelszó", res.Kozlemeny)
            Assert.Equal("-1", TAJInfo.SorkivCheck(New UsernameToken(usr, "rossz"), "x")(0))
        End Using

        ' The service is gone: the call throws, which the service records as -1.
        Assert.ThrowsAny(Of WebException)(Function() New TAJInfo(False).getTajInfo(New TAJCheckTask("111 111 110", 0, usr, pwd)))
        app.DBConn.Disconnect()
    End Sub

End Class
