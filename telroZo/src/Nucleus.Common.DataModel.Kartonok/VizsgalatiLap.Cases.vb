Imports System.IO
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        ''' <summary>
        ''' Opens a new screening card of the kind <paramref name="cardType"/> (e.g. "SZURES1";
        ''' its Config row names the form and version) for the patient, with this sheet as its
        ''' content: the screening log panel (SZURNAPLO) gets the register number, the patient's
        ''' data and the doctor (an assistant's: the doctor represented), the documents panel
        ''' (CSATOLMANYOK or DOKUMENTUMOK) the patient.
        ''' </summary>
        Public Sub UjKomplSzures(cardType As String)
            Dim app = NucleusApplication.NucleusApp
            Dim cp As New NucleusApplication.ConfigPar(cardType)
            If cp.Version <= 0 OrElse cp.Resource = "" Then
                NucleusApplication.ShowWarrning("Komplex szűrés", $"A(z) {cardType} űrlap nincs beállítva!", Nothing)
                Return
            End If
            Dim frm = app.LaunchForm(cp.Resource, cp.Version, Root)
            If frm Is Nothing Then Return
            frm.Content = Me
            Init(frm)
            Dim adatok = If(app.DBConn.GetRecordKey(Root, "SzemAdatok"), "")
            Dim kp = frm.FindPanel("SZURNAPLO")
            If kp IsNot Nothing Then
                EllInfoPanel = kp
                Dim user = app.LoggedInUser
                kp.SetControlValue("ORVKOD", If(user.UserLevel = AccessLevels.Assistant, user.RepresentedOrvos, user.OrvosInfo?.PecsetSzam))
                kp.SetControlValue("REGISZTERSZAM", app.DBConn.GetRecordKey(Root))
                kp.SetControlValue("_BETEG_ADATAI", adatok)
            End If
            Dim dp = If(frm.FindPanel("CSATOLMANYOK"), frm.FindPanel("DOKUMENTUMOK"))
            If dp IsNot Nothing Then
                dp.RecordRoot = Root
                LoadDokumentumok(TryCast(dp.GetControl("_DOKUMENTUMOK", False), nedTableView), "A vizs")
            End If
            frm.Text = adatok
            frm.Initialized()
        End Sub

        ''' <summary>
        ''' Tells the patient by e-mail (the 'Elerhet' EMAIL) that the case of the sheet is
        ''' closed, with the sheet's archived documents attached, through the practice's mail
        ''' account (<see cref="NucleusApplication.MailFiles"/>). Nothing is sent to a patient
        ''' without an e-mail address. True when the message was handed to the mail server.
        ''' </summary>
        Public Function SendCaseCloseEmail() As Boolean
            Const Caption = "Ellátás lezárása"
            Dim app = NucleusApplication.NucleusApp
            Dim email = Person.GeteMail(Root)
            If ID <= 0 OrElse String.IsNullOrEmpty(email) Then Return False
            If app.ArchiveFolder = "" Then app.SetArchiveFile()
            Dim files = KartonData.Db.RunSqlToList("SELECT ArchiveFile FROM Dokumentumok WHERE Parent=@Rec AND ArchiveFile IS NOT NULL AND ArchiveFile<>''", "@Rec", ID).
                Select(Function(f) $"{app.ArchiveFolder}\{f}").Where(Function(f) File.Exists(f)).ToList()
            Dim nev = app.SzolgaltatoAdatok?.Nev
            Dim body = $"Tisztelt Betegünk!{vbCrLf}{vbCrLf}A {GetVizsgDate(ID):yyyy.MM.dd} napon kezdett ellátását lezártuk." &
                       If(files.Count > 0, " Mellékelten küldjük az ellátás dokumentumait.", "") & $"{vbCrLf}{vbCrLf}{nev}"
            If Not NucleusApplication.MailFiles(Caption, email, $"{Caption} - {nev}", body, files) Then Return False
            app.AddLogEntry(0, $"Ellátás lezárása elküldve ({ID}): {email}")
            Return True
        End Function

    End Class

End Namespace
