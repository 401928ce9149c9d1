Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.nedRecept

    Partial Public Class Gyogyszereles

        ''' <summary>A date of the database (Date or text) as yyyy.MM.dd; "" when there is none.</summary>
        Private Shared Function DayText(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Dim d As Date
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy.MM.dd")
            Return If(Date.TryParse(CStr(v), d), d.ToString("yyyy.MM.dd"), "")
        End Function

        ''' <summary>The prescription record is written on sheet <paramref name="parent"/> (a Receptek row other than its therapy row, type "A" with Status 0).</summary>
        Private Shared Function WrittenOn(id As Long, parent As Long) As Boolean
            Return Count("SELECT COUNT(*) FROM Receptek WHERE RecordID=@ID AND Parent=@P AND (Type<>'A' OR Status<>0)", "@ID", id, "@P", parent) > 0
        End Function

        ''' <summary>
        ''' Sets the "Felírás" and "EESZT" cells of a drug row for sheet <paramref name="parent"/>:
        ''' Felírás is "+" while the drug is written on the sheet and not yet printed or sent, the
        ''' day it was printed or sent from the sheet, otherwise the day it was last prescribed
        ''' ("" when never); EESZT shows the eRecept send (RS task) from the sheet: "X" sent,
        ''' "!" failed, "?" waiting (left as it is when there is none).
        ''' </summary>
        Public Shared Sub SetFelirValue(rec As GyogyszerRec, parent As Long)
            Dim c = Db()
            If rec Is Nothing OrElse c Is Nothing Then Return
            Dim here = c.RunSqlToRow("SELECT COUNT(*), MAX(Printed) FROM Receptek WHERE RecordID=@ID AND Parent=@P AND (Type<>'A' OR Status<>0)", "@ID", rec.ID, "@P", parent)
            If here IsNot Nothing AndAlso CInt(here(0)) > 0 Then
                Dim d = DayText(here(1))
                rec.Feliras.Value = If(d = "", "+", d)
            Else
                rec.Feliras.Value = DayText(c.RunParametricScalar("SELECT MAX(Printed) FROM Receptek WHERE RecordID=@ID AND (Type<>'A' OR Status<>0)", "@ID", rec.ID))
            End If
            Dim st = c.RunParametricScalar("SELECT Status FROM EESZTTasks WHERE TaskType='RS' AND RefID IN (SELECT ID FROM Receptek WHERE RecordID=@ID AND Parent=@P) ORDER BY ID DESC",
                                           "@ID", rec.ID, "@P", parent)
            If st Is Nothing OrElse IsDBNull(st) Then Return
            rec.EESZT.Value = If(CInt(st) = 1, "X", If(CInt(st) < 0, "!", "?"))
        End Sub

        ''' <summary>
        ''' A click in the "Felírás" column of a drug list on a sheet. The plain click
        ''' (<paramref name="alt"/> False) toggles the drug: not written on the sheet → it is
        ''' written (a Receptek row "A" with Status 1 for a permanent, "T" for an acute drug, supply moved on),
        ''' after asking when the patient is still supplied with it; written and not printed →
        ''' taken off again (a prescription made on this sheet alone is removed by deleting it).
        ''' The other click (<paramref name="alt"/> True) only writes it, without the question.
        ''' A printed or sent prescription stays as it is. The row's cells are set anew.
        ''' </summary>
        Public Shared Sub ProcessGyogyszClick(table As nedTableView, alt As Boolean, rec As GyogyszerRec)
            Const Title = "Gyógyszer felírása"
            Dim app = NucleusApplication.NucleusApp
            If table Is Nothing OrElse rec Is Nothing OrElse rec.ID <= 0 OrElse app.DBConn Is Nothing Then Return
            Dim frm = TryCast(table.FindForm(), nedForm)
            If frm Is Nothing Then Return
            Dim sheet = frm.RecID, root = frm.ExtraID
            If sheet <= 0 OrElse If(frm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"), "").StartsWith("_") Then
                NucleusApplication.ShowWarrning(Title, "A gyógyszer felírása előtt a vizsgálati lapot el kell menteni!", frm)
                Return
            End If
            If HasPrintedOrSent(rec.ID, sheet) Then
                If Not alt Then NucleusApplication.ShowInfo(Title, "A recept erről a lapról már ki lett nyomtatva vagy be lett küldve eReceptként.", frm)
            ElseIf WrittenOn(rec.ID, sheet) Then
                If alt Then Return
                If Count("SELECT COUNT(*) FROM Receptek WHERE RecordID=@ID AND NOT (Parent=@P AND (Type<>'A' OR Status<>0))", "@ID", rec.ID, "@P", sheet) = 0 Then
                    NucleusApplication.ShowInfo(Title, "A recept ezen a lapon készült; a felírást a recept törlésével lehet visszavonni.", frm)
                    Return
                End If
                TorolGyogyszFelir(rec.ID, root, sheet)
            Else
                Dim r As New nedRecept(rec.ID, root, sheet, Nothing, app.DBConn.GetDataXML(rec.ID), Today.ToString("yyyyMMdd"), "", app.PuphaDBDate)
                Dim ell = GetEllatottsag(root, r.TTT)
                Dim nev = If(r.GYOGYSZER_NEV <> "", r.GYOGYSZER_NEV, r.MAGISZT_NEV)
                If Not alt AndAlso ell > Today AndAlso
                   Not NucleusApplication.ShowYesNoQuestion(Title, $"A beteg {ell:yyyy.MM.dd}-ig el van látva ezzel a gyógyszerrel ({nev}). Felírja mégis?", frm) Then Return
                UjGyogyszFelir(True, rec.ID, root, sheet, If(rec.Allando, "A", "T"), r.TTT, ell, r.ELLATOTT_NAPOK, r.AR50K)
            End If
            SetFelirValue(rec, sheet)
            table.RefreshTableRow(rec)
        End Sub

        ''' <summary>
        ''' Shows the patient's earlier medication (panel "Korgyogyszerlist", list
        ''' "_KOR_GYOGYSZEREK") for the sheet of <paramref name="panel"/>; its events go to the
        ''' front-end's callback (re-prescribing, taking over to the permanent list), which are
        ''' disabled from the permanent-drug card or an unsaved sheet.
        ''' </summary>
        Public Shared Sub KorabbiGyogyszerek(panel As nedFormPanel)
            Dim app = NucleusApplication.NucleusApp
            Dim frm = TryCast(panel?.FindForm(), nedForm)
            If frm Is Nothing OrElse app.DBConn Is Nothing Then Return
            Using dlg As New PanelDialog("Korábban szedett gyógyszerek listája", "Korgyogyszerlist", 0, app.ExtCallBackHandler, False, app.GUI.KartScale, app.GUI.DPIScale)
                Dim p = dlg.GetDialogPanel()
                p.RecordRoot = frm.ExtraID
                p.RecordParent = frm.RecID
                Dim csakLista = panel.Name = "ALL.GYOGYSZEREK" OrElse frm.RecID = 0
                If csakLista Then
                    For Each n In {"_UJRA_FELIRAS", "_ALLANDO_FELVETEL"}
                        Dim b = p.GetControl(n)
                        If b IsNot Nothing Then b.Enabled = False
                    Next
                Else
                    Dim lv = TryCast(p.GetControl("_KOR_GYOGYSZEREK"), ListView)
                    If lv IsNot Nothing Then lv.MultiSelect = True
                End If
                p.PopulateListview("_KOR_GYOGYSZEREK", app.CreateKorGyogyszerList(frm.ExtraID, frm.RecID, False, False, False))
                dlg.ShowDialog(frm)
            End Using
        End Sub

    End Class

End Namespace
