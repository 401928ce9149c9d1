Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.EESZT
Imports Xunit
Imports Sheets = NucleusGP.Tests.UGYSheetTests

''' <summary>
''' The on-call jobs that talk to EESZT (UGY 7, 10, 11, 12, 17, 19), against the EESZT stand-in.
''' </summary>
Public Class UGYEESZTTests

    ''' <summary>The EESZT stand-in knowing the on-call doctor ("O" + stamp number) and the patient.</summary>
    Private Shared Function Server() As EESZTStandIn.EESZTServer
        Dim s As New EESZTStandIn.EESZTServer(0, "TECHUSER", "Technikai", {"USER;O12345;Dr. Teszt Elek", "PATIENT;111 111 110;Minta Mária;1950.01.01"})
        App.DBConn.SetConfig("EESZTURL", s.URL)
        Return s
    End Function

    ''' <summary>Signs in to EESZT from the menu (Btn12) as the on-call doctor; returns the login window's status line.</summary>
    Private Shared Function SignIn(ugy As NucleusUGY) As String
        Click(ugy.MainMenu, "Btn12")
        Dim login = Application.OpenForms.OfType(Of AuthenticationForm)().Single()
        AllButtons(login).First(Function(b) b.Text = "Bejelentkezés").PerformClick()
        Return String.Join(" ", AllLabels(login))
    End Function

    Private Shared Function AllButtons(c As Control) As IEnumerable(Of Button)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) If(TypeOf x Is Button, {CType(x, Button)}, AllButtons(x)))
    End Function

    Private Shared Function AllLabels(c As Control) As IEnumerable(Of String)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) If(TypeOf x Is Label, {x.Text}, AllLabels(x)))
    End Function

    <Fact>
    Public Sub UGY10_EESZTLogin_TheOnCallDoctorSignsIn()
        Dim ugy = Sheets.Begin()
        Using s = Server()
            Assert.Contains("Bejelentkezve: Dr. Teszt Elek (O12345)", SignIn(ugy))
        End Using
    End Sub

    <Fact>
    Public Sub UGY07_ERecept_ThePrescriptionIsSentToEESZT()
        Dim ugy = Sheets.Begin()
        Using s = Server()
            SignIn(ugy)
            Sheets.Drug("123456789", "Algopyrin 500 mg tabletta")
            Dim f = Sheets.SavedSheet(ugy)
            Sheets.Prescribe(f, "123456789")
            Sheets.Press(f, "_EESZTSEND")
            Assert.True(Dialogs.WaitFor(Function() s.Submissions.Any(Function(x) x.@Type = "RS")))
            Dim sent = s.Submissions.Single(Function(x) x.@Type = "RS")
            Assert.Contains("Algopyrin 500 mg tabletta", sent.ToString())
            Assert.Contains("111 111 110", sent.ToString())
        End Using
    End Sub

End Class
