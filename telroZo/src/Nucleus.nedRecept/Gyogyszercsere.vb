Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>The change of a permanent drug for another one on a sheet.</summary>
    Public Class Gyogyszercsere

        ''' <summary>Only derived (alias) classes are made.</summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Changes the permanent drug <paramref name="id"/> (its prescription record) on the sheet
        ''' of <paramref name="form"/>: the prescription window opens with its data for the new
        ''' drug (F2 in the drug field: the drug finder); on saving another drug, the new one is
        ''' put on the permanent list from this sheet and the old one's therapy ends here, and
        ''' the sheet's permanent list is reloaded. <paramref name="naplo"/> is the sheet's
        ''' journal number.
        ''' </summary>
        Public Shared Sub GyszCsere(form As nedForm, id As Long, naplo As String)
            Const Title = "Gyógyszercsere"
            Dim app = NucleusApplication.NucleusApp
            If form Is Nothing OrElse id <= 0 OrElse app.DBConn Is Nothing Then Return
            Dim xml = app.DBConn.GetDataXML(id)
            If xml Is Nothing Then Return
            Dim root = form.ExtraID, sheet = form.RecID
            Dim regi As New nedRecept(id, root, sheet, Nothing, xml, "", "", "")
            Dim uj As New nedRecept(0, root, sheet, Nothing, xml, Today.ToString("yyyyMMdd"), If(naplo, ""), app.PuphaDBDate) With {.RCPT_TYPE = "A"}
            uj.SetHeader(Person.GetPerson(root, True), "1")
            Using dlg As New nedReceptForm($"{Title}: {regi.GYOGYSZER_NEV}", app.GUI.DPIScale, True, uj, form, True)
                dlg.PopulateData()
                dlg.ShowWarnings()
                AddHandler dlg.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
                Dim res = dlg.ShowDialog(form)
                RemoveHandler dlg.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
                If res <> DialogResult.OK Then Return
            End Using
            If uj.CreateKey() = regi.CreateKey() Then
                NucleusApplication.ShowWarrning(Title, "Az új gyógyszer megegyezik a régivel, a csere nem történt meg.", form)
                Return
            End If
            uj.DataXML = uj.CreateXML()
            Dim newID = app.DBConn.RunSqlAddRecord("Recept", 1, uj.CreateKey(), root, sheet, uj.DataXML)
            If newID <= 0 Then Return
            Gyogyszereles.UjAllGyogyszer(newID, root, sheet, uj.ELLATOTT_NAPOK, Nothing)
            Gyogyszereles.SetTherapyEnd(id, sheet)
            ' The sheet (VizsgalatiLap) reloads its permanent list itself; late bound, as the content is typed Object.
            Dim lap As Object = form.Content
            If lap IsNot Nothing Then lap.LoadAllGyogyszerLista(Nothing, sheet)
        End Sub

    End Class

End Namespace
