' Routes every UI callback of the application to its handler. Events that arrive as nedEventArgs
' go first to the application-wide NucleusApp.CallBackHandler, and then to this class's own
' CallBackHandler. All other events are read as oEventArgs and dispatched twice: first on the
' runtime type of the sender (form panel, RTF document, report form, list view or form), then on
' the event's Message string. Most panel handlers climb to the hosting nedForm and use its RecID
' (the open record) and its ExtraID (the root record that person and list lookups receive). Many
' dialogs and popups opened here are given AddressOf CallBack, so the events they raise come back
' into this same method.
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Base
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.Common.Sablonok
Imports telroZo.Nucleus.EESZT.Validators
Imports telroZo.Common.nedReports
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus.nedRecept.Riports

Partial Public Class NucleusMD

  ''' <summary>
  ''' Sender is the control that raised the event. The event argument carries a Message plus
  ''' optional Source, Target and Key values, and each case reads these differently. Because the
  ''' outer Select Case True tests the sender's type in order, only the first matching arm runs. A
  ''' sender that matches none of the arms is ignored without any feedback.
  ''' </summary>
  Friend Sub CallBack(ByVal sender As Object, ByVal e As EventArgs)

    ' The application-level handler gets the first chance. Only when it returns False, meaning it
    ' did not take the event, does the class's own CallBackHandler see it.
    If TypeOf e Is telroZo.Common.nedEventArgs Then
      'Itt került bele a callback a különböző modulokból a Nucleusba
      If NucleusApp.CallBackHandler(sender, e) = False Then CallBackHandler(sender, e)
    Else

      Dim PopupForm As nedForm
      Dim fp As nedFormPanel

      Dim nevent As telroZo.Common.oEventArgs
      ' This is a late-bound narrowing assignment, so every argument that is not a nedEventArgs
      ' must actually be an oEventArgs at runtime, or the conversion throws InvalidCastException.
      nevent = e

      Select Case True

        ' Form panel events. The panel's FindForm gives the nedForm that owns the RecID and
        ' ExtraID values used throughout these cases.
        Case TypeOf (sender) Is nedFormPanel = True

          fp = sender
          Select Case nevent.Message
            ' The form content is cast to VizsgalatiLap, and the status sheet popup is shown in
            ' the panel's parent container. Its callbacks return to this method.
            Case "AddStat"
              PopupForm = fp.FindForm
              Dim vl As VizsgalatiLap
              vl = PopupForm.Content
              vl.ShowStatusLap(fp.Parent, AddressOf CallBack)
            ' Both messages share one dialog. AddSzur always starts an empty record, while
            ' SzurOpen preloads the row selected in the _SZURV list. If the panel has no such
            ' list, neither message does anything.
            Case "AddSzur", "SzurOpen"
              Dim lv As nedListView
              lv = fp.GetControl("_SZURV")
              If lv IsNot Nothing Then
                PopupForm = fp.FindForm

                ' Tulajdonságablak megnyitása
                Dim li As ListViewItem = Nothing
                ' Only SzurOpen picks up a selection. For AddSzur, li stays Nothing, which forces
                ' the insert path further down.
                If nevent.Message = "SzurOpen" Then
                  If lv.SelectedItems.Count > 0 Then li = lv.SelectedItems(0)
                End If
                ' Using disposes the dialog even if loading or saving throws. Passing CallBack
                ' lets controls inside the dialog raise events into this method.
                Using panelForm As New PanelDialog("Szűrővizsgálat eredmény", "NgySzurPanel", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
                  Dim AdatID As Long = 0
                  ' Ha volt megnyitva egy pont, betölteni az adatokat
                  If li IsNot Nothing AndAlso Long.TryParse(li.SubItems(0).Text, AdatID) Then
                    ' The first column holds the record ID. TryParse writes 0 when the text is not
                    ' numeric, so for example "123" loads record 123, while "abc" leaves AdatID at
                    ' 0 and the dialog opens empty.
                    Dim XML As String = NucleusApp.DBConn.GetDataXML($"ID={AdatID}")
                    If XML IsNot Nothing Then
                      panelForm.GetDialogPanel.PopulatePanel(XML)
                    Else
                      ' When no XML exists for the parsed ID, the ID is cleared, so the save below
                      ' becomes an insert instead of an update of a missing row.
                      AdatID = 0
                    End If
                  End If
                  ' The record is written only when the dialog closes with OK. Cancel discards
                  ' everything typed into it.
                  If panelForm.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' Szűrés elmentése
                    If AdatID > 0 Then
                      ' An existing row is updated in place under the same record type and key.
                      ' Otherwise a new row is added with ExtraID as the root and RecID as the
                      ' parent, so it appears in this form's list.
                      Call NucleusApp.DBConn.RunSqlUpdtRecord(AdatID, "NGySzur", 1, "HPV/STD", PopupForm.ExtraID, PopupForm.RecID, panelForm.GetDialogPanel.CreateXML)
                    Else
                      Call NucleusApp.DBConn.RunSqlAddRecord("NGySzur", 1, "HPV/STD", PopupForm.ExtraID, PopupForm.RecID, panelForm.GetDialogPanel.CreateXML)
                    End If
                    ' The list is refilled after either save path, sorted by the date column in
                    ' descending order, so the newest screening shows first.
                    fp.PopulateListview("_SZURV", NucleusApp.CreateNGySzurList(PopupForm.ExtraID), "[Dátum] Desc")
                  End If
                End Using
              End If
            ' Only key presses on the TAJSZAM field of an already saved form (RecID greater than
            ' 0) start the TAJ change. New, unsaved records are skipped.
            Case "SpecialKey"
              PopupForm = fp.FindForm
              If nevent.Source = "TAJSZAM" AndAlso PopupForm.RecID > 0 Then
                Call Me.TAJChange(PopupForm, nevent.Target)
              End If
            ' Steps through status sheet entries relative to the one currently shown. This applies
            ' only when the form content is a Torzskarton.
            Case "PrevRec", "NextRec"
              PopupForm = fp.FindForm
              If TypeOf PopupForm.Content Is Torzskarton Then
                Dim kar As Torzskarton = PopupForm.Content

                ' Jelenlegi előjegyzés ideje
                Dim LastEllTime As String = kar.StatuszLap.GetControlValue("ALAPSTATUS_IDO")?.Replace("'", "''")
                ' LastEllTime has its single quotes doubled so it can sit inside the SQL literal
                ' below. If the control is missing, the null-conditional yields Nothing, which
                ' interpolates as an empty string.
                Dim srt As String

                ' Sorrendiség meghatározása
                If nevent.Message = "PrevRec" Then
                  ' PrevRec keeps keys strictly lower and sorts them in descending order, so the
                  ' nearest earlier entry comes first. NextRec mirrors this with strictly greater
                  ' keys in ascending order.
                  srt = $" AND [KEY]<'{LastEllTime}' ORDER BY [KEY] DESC"
                Else
                  ' The suffix begins with AND and ends with ORDER BY, so it is built to be
                  ' appended after an existing filter condition. It is passed as the last argument
                  ' of SetStatuszLap, together with an empty string before it.
                  srt = $" AND [KEY]>'{LastEllTime}' ORDER BY [KEY] ASC"
                End If

                ' Betöltés és lista feltöltése
                kar.SetStatuszLap(kar.StatuszLap, , , "", srt)
              End If

            ' The register dialog runs only when the Behivo base address is non-empty. That value
            ' is prefixed to every caller URL in this and the next case.
            Case "CallerReg" 'Behívó regisztráció
              If Behivo.Length > 0 Then
                PopupForm = fp.FindForm
                Using panelForm As New PanelDialog("Behívó regisztráció", "CallerReg", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
                  If panelForm.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' Adatok lekérése
                    Dim orv As String = Strings.Left(panelForm.GetDialogPanel.GetControlValue("ORVOS"), 5)
                    ' The ORVOS value has been cut to its first five characters. The IDOPONT value
                    ' is used as typed.
                    Dim ido As String = panelForm.GetDialogPanel.GetControlValue("IDOPONT")
                    ' Both values must be exactly five characters long. For example, ido "09:30"
                    ' becomes "0930", appended to today's yyyyMMdd for the time parameter. The
                    ' doubled braces leave literal {0}, {1} and {2} placeholders in the URL,
                    ' matching the three values in the array passed alongside.
                    If orv.Length = 5 AndAlso ido.Length = 5 Then
                      ' Behívó kérés
                      Call WebFunctions.AsyncGet("Beteghívó", $"{Behivo}registerpatient?stamp={{0}}&patientid={{1}}&time={{2}}", True,
                                                 {orv, PopupForm.GetControlValue("REGISZTER", "REGISZTERSZAM"), Today.ToString("yyyyMMdd") & ido.Replace(":", "")})
                    End If
                  End If
                End Using
              End If
            ' Calls the next patient only after a yes/no confirmation. It sends the logged-in
            ' doctor's stamp number, the register number from the examination sheet, and a fixed
            ' "0" for the next patient ID.
            Case "CallPaci"  'Beteg behívása
              PopupForm = fp.FindForm
              If NucleusApp.ShowYesNoQuestion("Beteghívó", "Biztos, hogy behívja a következő beteget?", PopupForm) Then
                Dim vl As VizsgalatiLap = NucleusApp.GetVizsgalatiLap(PopupForm)
                Call WebFunctions.AsyncGet("Új paciens hívása", $"{Behivo}callnext?stamp={{0}}&patientid={{1}}&nextpatientid={{2}}", True,
                                           {NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam, vl.PersonalData.Regiszter, "0"})
              End If
            ' Invoicing is allowed when ACLs are off, or when the program options contain "I".
            ' Otherwise only an information message is shown on the form.
            Case "CreateSzla"
              PopupForm = fp.FindForm
              If NucleusApp.UseACLs = False OrElse NucleusApp.ProgramOptions.Contains("I") Then
                Dim NucleusSngltn As Integer = 0
                NucleusApp.NewSzla(CType(PopupForm.Content, IKarton).PersonalData, NucleusSngltn, Kartonok.VizsgalatiLap.GetVizsgDate(PopupForm.RecID), AddressOf CallBack)
              Else
                NucleusApp.ShowInfo("Számlázás", "A szolgáltatónál központi számlázás működik.", PopupForm)
              End If
            Case "SzlaVevo"
              NucleusApp.SzlaVevok(fp)
            ' The label's Tag works as a one-shot flag. A check starts only when Tag is exactly
            ' False (Nothing does nothing), and Tag is then set to True so repeated clicks do not
            ' queue another check. Nothing happens at all when the TAJ console form is not open.
            Case "DoTAJELL"
              If NucleusApp.AppForms.TAJKonzol IsNot Nothing Then
                Dim labl As Label = nevent.Target
                If labl.Tag IsNot Nothing AndAlso labl.Tag = False Then
                  labl.Text = "TAJ ellenőrzés elindítva"
                  labl.Tag = True
                  Dim vl As VizsgalatiLap = NucleusApp.GetVizsgalatiLap(fp.FindForm)
                  ' The TAJ is normalised with ToTaj11 before queuing. Both the user tag and the
                  ' configuration key are built from the logged-in doctor's stamp number.
                  NucleusApp.AppForms.TAJKonzol.AddTAJCheck(TAJ.ToTaj11(vl.PersonalData.TAJ), 0, $"OBVN-{NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam}USER", NucleusApp.DBConn.GetConfig($"OJOTE_{NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam}"))
                End If
              End If
            ' Recomputes derived pregnancy dates whenever one of the source text inputs changes,
            ' using the case date of the form's record as the base date.
            Case "MBIOChg"
              PopupForm = fp.FindForm
              Dim ctl As nedTextInput = nevent.Target
              Dim lmp As Date = NucleusApp.GetCaseDate(PopupForm.RecID)
              If ctl.Name = "UTMENS" Then
                ' CalcTerhHetNap returns weeks and days. For example (7, 3) is shown as "07 hét 3
                ' nap", because the week count is padded to two digits. The same pair drives the
                ' SZSZIDEJE date.
                Dim terh As Tuple(Of Integer, Integer) = telroZo.Nucleus.NucleusApplication.CalcTerhHetNap(ctl.Text, lmp)
                fp.SetControlValue("SZTERH", $"{terh.Item1:00} hét {terh.Item2} nap")
                fp.SetControlValue("SZSZIDEJE", NucleusApp.CalcSzulIdo(lmp, terh.Item1, terh.Item2))
              Else
                ' Any other source control feeds its raw text straight into CalcSzulIdo for the
                ' UHSZIDEJE field.
                fp.SetControlValue("UHSZIDEJE", NucleusApp.CalcSzulIdo(lmp, ctl.Text))
              End If
            Case "UpdtMens"
              Dim ctl As nedTextInput = nevent.Target
              Dim dt As DateTime
              ' Only complete ten-character dates that DateTime.TryParse accepts are processed.
              ' Partial input while typing is ignored.
              If ctl.Text.Length = 10 AndAlso DateTime.TryParse(ctl.Text, dt) Then
                PopupForm = fp.FindForm
                ' The date is normalised to yyyy.MM.dd before it is stored or copied, so every
                ' target receives the same format whatever the user typed.
                Dim utve As String = dt.ToString("yyyy.MM.dd")
                ' The stored key is updated only after the form has finished initialising. This
                ' avoids writes while the form is still being populated.
                If PopupForm.IsInitialized Then telroZo.Nucleus.Common.DataModel.Data.UpdateKey(PopupForm.ExtraID, "NgyStat", utve)
                ' The date is mirrored into the ONKOCYT panel's UTMENS field, but only when that
                ' panel exists and the field is enabled.
                Dim oct As nedFormPanel = PopupForm.FindPanel("ONKOCYT")
                If oct IsNot Nothing Then
                  ctl = oct.GetControl("UTMENS")
                  If ctl IsNot Nothing AndAlso ctl.Enabled Then ctl.Text = utve
                End If
                ' Only dates later than 280 days before today are copied, and future dates also
                ' pass. For example, 100 days ago qualifies and 300 days ago does not. The
                ' TERHGOND panel is filled only while its own record is still unsaved (RecordID
                ' 0).
                If dt > Today.AddDays(-280) Then
                  Dim terh As nedFormPanel = PopupForm.FindPanel("TERHGOND")
                  If terh.RecordID = 0 Then
                    terh.SetControlValue("UTMENS", utve)
                  End If
                End If
              End If
            Case "THSablon"
              'Terhgond sablon betöltése
              If NucleusApp.ShowYesNoQuestion("Gondozás sablon", "Biztos, hogy betölti a terhességi héthez hozzárendelt sablont?") Then
                ' The week count shown in SZTERHH selects the template. For example, "12 hét"
                ' becomes "12" and loads list item "W12" from TERHGOND.
                Dim val As String = fp.GetControlValue("SZTERHH").ToString.Replace(" hét", "")
                fp.PopulatePanel(GetListItem("TERHGOND", $"W{val}", True))
              End If
            Case "RefCytList"
              PopupForm = fp.FindForm
              ' Refills the _ONKOCYT list for the form's root record, newest date first.
              fp.PopulateListview("_ONKOCYT", NucleusApp.CreateOnkocytList(PopupForm.ExtraID), "[Dátum] Desc")
            Case "SendLelet"
              ' Lelet kiküldése emailben
              PopupForm = fp.FindForm
              ' The package goes to the e-mail address stored for the root record. The password
              ' comes from Person.CreatePersPwd with a second argument of 0.
              NucleusApp.SendLeletPackage(PopupForm.RecID, Person.GeteMail(PopupForm.ExtraID), Person.CreatePersPwd(PopupForm.ExtraID, 0))
            Case "OpnCyto"
              ' Cito megnyitása
              Dim lv As nedListView = fp.GetControl("_ONKOCYT")
              If lv IsNot Nothing AndAlso lv.SelectedItems.Count > 0 Then
                PopupForm = fp.FindForm
                ' The first column of the selected row is the document ID. Convert.ToInt64 throws
                ' if that text is not numeric.
                Call OpenDocument(fp, Convert.ToInt64(lv.SelectedItems(0).SubItems(0).Text), 0)
              End If
            Case "OnkCytReq"
              ' Onkocitológiai kérőlap kitöltve a nyomtatás gombra kattintva
              PopupForm = fp.FindForm
              ' Handles the print button of the request sheet, but only for a saved form.
              If PopupForm.RecID > 0 Then
                ' Sorszámadás
                Dim mint As DateTime

                ' A dátum megadása
                If Date.TryParse(fp.GetControlValue("MINTA"), mint) = False Then
                  ' A missing or unparsable sample date defaults to today and is written back, so
                  ' the serial number and the saved panel use the same date.
                  mint = Today
                  fp.SetControlValue("MINTA", mint.ToString("yyyy.MM.dd"))
                End If

                ' A serial number is issued only once, while AZON is empty. The counter name is
                ' the sample year, followed by the doctor's stamp number when ACLs are on (nothing
                ' otherwise), followed by CYTO. The doctor's stamp is stored with it.
                If fp.GetControlValue("AZON") = "" Then
                  fp.SetControlValue("AZON", NucleusApp.DBConn.GetNewSerieNum($"{mint.Year}{IIf(NucleusApp.UseACLs, OrvosAdatok.PecsetSzam, "")}CYTO"))
                  fp.SetControlValue("ORVOS", OrvosAdatok.PecsetSzam)
                End If
                ' Root and parent are both set to the form's record before saving, so the panel's
                ' data is attached under this record.
                fp.RecordRoot = PopupForm.RecID
                fp.RecordParent = PopupForm.RecID
                ' The panel is saved before the document is created, so the issued serial number
                ' and date are already persisted when the rtf_cyto14 document is built.
                fp.SavePanel()

                ' Dokumentum beillesztése
                Call OpenFemina(PopupForm, PopupForm.ExtraID, Person.Terhes(PopupForm.ExtraID))
                Call NewRtfDoc(fp.FindForm, "rtf_cyto14", 1, True)
              End If
            Case "MBiometr"
              ' Biometriához szükséges XML betöltése
              PopupForm = fp.FindForm
              ' A fixed XML seed with a BIOMETRY list (parameter rows, some with a MET attribute)
              ' and a CALC list of ratio rows. It is passed as the initial content of the MBIOMETR
              ' popup panel.
              Dim xml As String = "<Record><List Name=""BIOMETRY"">"
              xml = xml & "<ListItem Paraméter=""CRL"" MET=""HADLOCK""/>"
              xml = xml & "<ListItem Paraméter=""BPD"" MET=""HADLOCK""/>"
              xml = xml & "<ListItem Paraméter=""AC"" MET=""HADLOCK""/>"
              xml = xml & "<ListItem Paraméter=""FL"" MET=""HADLOCK""/>"
              xml = xml & "<ListItem Paraméter=""HL"" MET=""JEANTY""/>"
              xml = xml & "<ListItem Paraméter=""NT""/>"
              xml = xml & "</List>"
              xml = xml & "<List Name=""CALC"">"
              xml = xml & "<ListItem Paraméter=""FL/AC""/>"
              xml = xml & "<ListItem Paraméter=""FL/BPD""/>"
              xml = xml & "</List>"
              xml = xml & "</Record>"
              Dim vl As VizsgalatiLap = PopupForm.Content
              ' The popup opens in the panel's parent with CallBack attached, so its list changes
              ' return here as MBIOMChanged on the list view branch.
              vl.ShowPopupPanel(fp.Parent, "MBIOMETR", xml, AddressOf CallBack)
            Case "OnkCytReq2"
              ' Cyto beszúrás alaphelyzetben
              PopupForm = fp.FindForm
              ' xml stays Nothing when no source is found, and the popup then opens without
              ' preloaded data.
              Dim xml As String = Nothing
              ' An empty KENETSZ means no request is loaded yet, so the last in-house request is
              ' offered. Otherwise the text kept in the panel's Tag is converted.
              If fp.GetControlValue("KENETSZ") = "" Then
                ' Nincs bent a kérőlap nyomtatva, háziorvosi kérőlap keresése
                Dim orw() As Object = NucleusApp.GetLastCytoRequest(PopupForm.ExtraID)
                ' orw(0) carries the request data loaded into the popup. orw(1) is an XML whose
                ' Record attributes ORVOS, MINTA and AZON are shown in the question and copied
                ' into the panel.
                If orw IsNot Nothing Then
                  ' Kérőlap adatok feldolgozása
                  Dim Atts As Hashtable = XmlFunctions.GetXMLAttributes(CType(orw(1), String), "Record")
                  Dim user As Object = NucleusApp.GetUser(CType(Atts.Item("ORVOS"), String))
                  If NucleusApp.ShowYesNoQuestion("Kerőlap betöltése", $"A beteghez tartozik házon belüli kérőlap<br/>(Orvos: {user}, dátum: {Atts.Item("MINTA")}, mintaazonosító: {Atts.Item("AZON")})<br/>Betölti a kérőlap adatait?") Then
                    xml = orw(0)
                    fp.SetControlValue("BEKINT", "Intézményen belüli")
                    fp.SetControlValue("BEKORV", user)
                    ' The sample reference is composed as ORVOS, the first four characters of
                    ' MINTA, and AZON, joined by slashes. For example, doctor A, a MINTA starting
                    ' with year Y and AZON N give "A/Y/N".
                    fp.SetControlValue("KENETSZ", $"{Atts.Item("ORVOS")}/{Strings.Left(CType(Atts.Item("MINTA"), String), 4)}/{Atts.Item("AZON")}")
                    fp.SetControlValue("MINTADAT", Atts.Item("MINTA"))
                  End If
                End If
              Else
                ' Kérőlap már betöltve csak a szöveget kell beszúrni
                If TypeOf fp.Tag Is String Then
                  ' Only a String Tag is converted. Any other Tag leaves xml as Nothing.
                  xml = NucleusApp.CreateCytoXmlFromTxt(fp.Tag)
                End If
              End If
              ' The popup is shown only for a saved form. Tag is cleared afterwards so the same
              ' text is not inserted twice. On an unsaved form, Tag is kept for a later attempt.
              If PopupForm.RecID > 0 Then
                ' Lekérő panel megjelenítése (sorban legutóbbi vizsg. lap)
                Dim vl As VizsgalatiLap = PopupForm.Content
                ' The popup opens in the panel's parent with CallBack attached, so its events come
                ' back to this method.
                vl.ShowPopupPanel(fp.Parent, "CYTOBEST", xml, AddressOf CallBack)
                fp.Tag = Nothing
              End If
            Case "OnkCytRes"
              ' Results can be opened only once the request has an AZON serial.
              If fp.GetControlValue("AZON") <> "" Then
                PopupForm = fp.FindForm
                ' The name is a LIKE pattern matching any cyto RTF document of this record. A
                ' negative result means none exists, so a new rtf_cyto14 is created. Otherwise the
                ' existing one is opened.
                Dim did As Long = NucleusApp.FindDocument("rtf_cyto%", PopupForm.ExtraID, PopupForm.RecID, True)
                If did < 0 Then
                  Call NewRtfDoc(fp.FindForm, "rtf_cyto14", 1, True)
                Else
                  Call OpenDocument(fp, did, PopupForm.RecID)
                End If
              End If
            Case "BrkglChk"
              Dim cbx As CheckBox = fp.GetControl("BREAKGL")
              ' Only checking the box starts the override. Unchecking needs no action.
              If cbx.Checked Then
                PopupForm = fp.FindForm
                ' TempRef is set to the root record before OverrideDOR runs. If the override is
                ' refused, the box is reset so its state matches the outcome.
                NucleusApp.TempRef = PopupForm.ExtraID
                If Not EESZTService.OverrideDOR(New DevComponents.DotNetBar.Command() {MainMenu.TDBtn2}, PopupForm) Then
                  cbx.Checked = False
                End If
              End If
            Case "AddeProfil"
              PopupForm = fp.FindForm
              ' eProfil entries require an active EESZT session. The editor gets a new empty
              ' EESZTID and is disposed as soon as it closes.
              If IsEESZTOK() Then
                Dim ep As New eProRecord(EESZT, PopupForm.ExtraID, New EESZTID)
                ep.ShowDialog()
                ep.Dispose()
              Else
                NucleusApp.ShowWarrning("eProfil", "Az eProfil bejegyzések rögzítéséhez be kell jelentkezni az EESZT rendszerbe.", PopupForm)
              End If
            Case "GeteProfil"
              ' Eprofil lekérése
              PopupForm = fp.FindForm
              ' An unsaved form (RecID 0) cannot fetch the profile, because the fetch is keyed on
              ' RecID.
              If PopupForm.RecID = 0 Then
                NucleusApp.ShowWarrning("eProfil", "Az eProfil megtekintése előtt a kartont el kell menteni.", PopupForm)
              Else
                If IsEESZTOK() Then
                  Dim wb As WebBrowser = fp.GetControl("EPROFIL")
                  Dim cl As Color = fp.BackColor
                  ' A placeholder page is written first, with the panel's background colour as
                  ' hex. For example, RGB (240, 240, 240) becomes "#F0F0F0". The page stays
                  ' visible while the fetch runs.
                  wb.Document.Write("<!DOCTYPE html><html><body style=""background-color: #" & cl.R.ToString("X2") &
                                    cl.G.ToString("X2") & cl.B.ToString("X2") & "; font-family: Segoe UI; height: 100%"">" &
                                    "<div style=""height: 100%; width: 100%;"">" &
                                    "<p style=""height:100%; display:block; text-align:center; vertical-align:middle"">Az eProfil lekérése folyamatban van.</p>" &
                                    "</div></body></html>")
                  wb.Refresh()
                  ' The break-glass flag is true only when BREAKGL reads exactly "True". The
                  ' download control is disabled right after the fetch starts.
                  EESZTStartGetProfil(PopupForm.RecID, wb, fp.GetControlValue("BREAKGL") = Boolean.TrueString)
                  fp.GetControl("_DLNDEPROFIL").Enabled = False
                Else
                  NucleusApp.ShowWarrning("eProfil", "Az eProfil megtekintéséhez be kell jelentkezni az EESZT rendszerbe.", PopupForm)
                End If
              End If
            Case "SendToEPRO"
              ' Eprofilba küldés ellenőrzése
              If EESZTFunctions.EESZTEnabled(True) AndAlso IsEESZTOK(True) Then
                PopupForm = fp.FindForm
                Call EESZTQueueProUpdate(PopupForm)
              End If
            Case "WVNavigating"
              ' Navigálás az eprofil böngészőben
              Dim ar() As String = nevent.Source.Split("_")
              If ar.Length = 2 AndAlso ar(0) = "about:get" Then
                ' Tábla letöltése
                Call EESZTStartGetProfilAdat(ar(1), sender)
              ElseIf ar.Length = 3 AndAlso ar(0) = "about:del" Then
                ' Tábla törlése
                EESZTStartDelProfilAdat(ar(1), ar(2), sender)
              ElseIf ar.Length = 3 AndAlso ar(0) = "about:edt" Then
                ' Tábla megnyitása
                PopupForm = fp.FindForm
                ' The third part is converted to Long. For example, "about:edt_ABC_42" opens the
                ' editor with EESZTID("ABC", 42).
                Dim ep As New eProRecord(EESZT, PopupForm.ExtraID, New EESZTID(ar(1), CType(ar(2), Long)))
                ep.ShowDialog()
                ep.Dispose()
              End If
            Case "LeletSabl", "VizsgSabl", "DecursSabl", "F1Pressed"
              ' Lelet sablon popup
              F1Lists(fp, fp.FindForm, nevent)
            Case "RendelesValt"
              RendelesValtas(fp)
            Case "OsszfgIras"
              ' Összefoglaló megnyitása
              PopupForm = fp.FindForm
              If PopupForm.RecID > 0 Then
                ' The summary is the record whose root is this form and whose type is SUMMARY. It
                ' opens only for a saved form.
                PanelForm.OpenPanelForm($"{PopupForm.Text} - összefoglaló", "Summary", NucleusApp.DBConn.GetRecordID($"Root={PopupForm.RecID} And RecordType='SUMMARY'"), PopupForm.RecID)
              End If
            Case "EllTipChanged"
              PopupForm = fp.FindForm
              ' The whole case applies only when IsFemina is set. By default TERHGOND is hidden
              ' and button _BT1 is enabled again. The type "F3" reverses both and shows the panel.
              If NucleusApp.IsFemina Then
                PopupForm.HideControl("TERHGOND", True)
                Dim btn As Control = PopupForm.FindPanel("VIZSGALATOK")?.GetControl("_BT1")
                If btn IsNot Nothing Then btn.Enabled = True
                Dim tip As String = fp.GetComboValue("ELL_TIP")
                If tip = "F3" Then
                  If btn IsNot Nothing Then btn.Enabled = False
                  Dim terh As nedFormPanel = PopupForm.FindPanel("TERHGOND")
                  If terh IsNot Nothing Then
                    terh.Enabled = True
                    terh.Visible = True
                    ' Legutóbbi terhesgondozás adatainak átvétele
                    Dim dt As DateTime
                    ' Takes the TerhGond data of the root record's most recently opened
                    ' VizsgalatiLap, so values carry over from the previous examination.
                    Dim terhxml As String = NucleusApp.DBConn.RunScalarQry($"SELECT Top(1) [XML] FROM DATA D INNER JOIN Kartonok K ON D.Root=K.RecordID AND K.Type='VizsgalatiLap' AND D.RecordType='TerhGond' AND K.Root={PopupForm.ExtraID} ORDER BY K.DateOpen DESC")
                    ' Earlier values are copied only when the stored VARHSZUL parses and falls
                    ' later than one month before now. UTMENS and UHMEG are copied only in that
                    ' same case.
                    If DateTime.TryParse(XmlFunctions.GetXMLAttribute(terhxml, "VARHSZUL"), dt) AndAlso dt > DateTime.Now.AddMonths(-1) Then
                      terh.SetControlValue("VARHSZUL", dt.ToString("yyyy.MM.dd"))
                      If DateTime.TryParse(XmlFunctions.GetXMLAttribute(terhxml, "UTMENS"), dt) Then terh.SetControlValue("UTMENS", dt.ToString("yyyy.MM.dd"))
                      If XmlFunctions.GetXMLAttribute(terhxml, "UHMEG") = "True" Then terh.SetControlValue("UHMEG", True)
                    End If
                  End If
                End If
              End If
            Case "14NChanged"
              ' The three controls are shown or hidden together, following the C14SZAB checkbox.
              If fp.GetControlValue("C14SZAB") = "True" Then
                fp.HideControl("_CT3", False)
                fp.HideControl("BEUTDAT", False)
                fp.HideControl("brdBEUTDAT", False)
              Else
                fp.HideControl("_CT3", True)
                fp.HideControl("BEUTDAT", True)
                fp.HideControl("brdBEUTDAT", True)
              End If
            Case "OEPFinChanged"
              PopupForm = fp.FindForm
              ' The OEPFINA panel is visible exactly while OEPFIN reads "True".
              If fp.GetControlValue("OEPFIN") = "True" Then
                PopupForm.HideControl("OEPFINA", False)
              Else
                PopupForm.HideControl("OEPFINA", True)
              End If
            Case "IGAChanged"
              NucleusApp.IGAEvents(sender, nevent)
            Case "AltF1Pressed"
              Dim CurrText As String = ""
              ' The selected text is taken from whichever of the three control kinds raised the
              ' event. With no selection, or with another kind of control, ExpandF1Lists is not
              ' called.
              If TypeOf nevent.Target Is nedTextInput Then
                CurrText = TryCast(nevent.Target, nedTextInput).SelectedText
              ElseIf TypeOf nevent.Target Is TextBox Then
                CurrText = TryCast(nevent.Target, TextBox).SelectedText
              ElseIf TypeOf nevent.Target Is RichTextBox Then
                CurrText = TryCast(nevent.Target, RichTextBox).SelectedText
              End If
              If CurrText <> "" Then NucleusApp.ExpandF1Lists(nevent.Target.Name, CurrText)
            Case "SzemAdMod"
              PopupForm = fp.FindForm
              ' KartonMegujitas receives the message text itself, so SzemAdMod and TKMegujitas
              ' reach the same method but remain distinguishable there.
              KartonMegujitas(nevent.Message, PopupForm)
            Case "F2Pressed"
              ' Vissza rendelési idő lekérdezése
              If nevent.Source = "VISSZA_DATUM" Then
                SelectVisszRendTime(fp, nevent.Target)
              Else
                F2Lists(fp, fp.FindForm, nevent)
              End If
            Case "F3Pressed"
              PopupForm = fp.FindForm
              Dim nm As Object = nevent.Target.Name
              ' These named measurement fields open a chart of their history. Any other field
              ' opens the examination history popup instead.
              If nm = "MAGASSAG" OrElse nm = "TESTSULY" OrElse nm = "BMI" OrElse nm = "PULZUS" OrElse nm = "VERNYOMAS" OrElse nm = "TSULY" OrElse nm = "THOSSZ" OrElse nm = "HASKORF" Then
                ShowChart(PopupForm.ExtraID, fp, nevent.Target)
              Else
                VizsgalatiLap.ShowHistoryPopup(PopupForm.ExtraID, fp, nevent.Target)
              End If
            Case "SaveMagiRcpt"
              ' The form is cast directly to RTFSablon, so this message is valid only from panels
              ' hosted in such a form.
              CType(fp.FindForm, RTFSablon).SaveMagiRcpt()

            Case "AddAfelh"
              Dim lv As nedListView = fp.GetControl("AFELH")
              PopupForm = fp.FindForm
              ' The shared event object is rewritten so F2Lists treats the button as an F2 press
              ' on the AFELH list view.
              nevent.Source = "AFELH"
              nevent.Target = lv
              F2Lists(fp, PopupForm, nevent)
            Case "UjIrat"
              Dim tv As telroZo.Nucleus.Common.TreeViewDlg
              PopupForm = fp.FindForm
              If nevent.Message = "UjIrat" Then
                tv = New telroZo.Nucleus.Common.TreeViewDlg("Iratminták", "<b>Válasszon az iratminták közül:</b>", New Size(540, 540), "nedReport','RTFDoc", False, True)
              Else
                tv = New telroZo.Nucleus.Common.TreeViewDlg("Iratminták", "<b>Válasszon az iratminták közül:</b>", New Size(540, 540), "nedReport','RTFDoc", True, False)
              End If
              ' The dialog returns a template name and a number. A Nothing result or an empty name
              ' means nothing was chosen. The dialog is disposed before the choice is acted on.
              Dim dret As Tuple(Of String, Integer) = tv.ShowDlg
              tv.Dispose()
              If dret IsNot Nothing AndAlso dret.Item1 <> "" Then
                ' Two names map to fixed print routines. Any other name starting with "rtf_"
                ' becomes a new RTF document, and everything else a report, with the returned
                ' number passed on.
                If dret.Item1 = "GyKivIg" Then
                  ' Gyógyszer kivonat igazolás
                  PrintGyKivEng(PopupForm.ExtraID)
                ElseIf dret.Item1 = "BiankoRcpt" Then
                  PrintBiankoRecept(PopupForm.ExtraID)
                Else
                  If dret.Item1.StartsWith("rtf_") Then
                    Call NewRtfDoc(PopupForm, dret.Item1, dret.Item2, True)
                  Else
                    Call NewReport(PopupForm, dret.Item1, dret.Item2)
                  End If
                End If
              End If

            Case "PrintRptNyil"
              ' Riportok nyilatkozatainak kinyomtatása
              PopupForm = fp.FindForm
              ' Prints the declaration reports for the root record and the current record.
              PrintReceptNyilatkozat(PopupForm.ExtraID, PopupForm.RecID)

            Case "PrintERcptIg"
              ' eRcpt nyilatkozat kinyomtatása (rögzített eReceptek alapján)
              PopupForm = fp.FindForm
              ' The dialog offers this record's e-prescriptions. A non-empty IDsToPrint prints
              ' those IDs. Otherwise the drug lists are refreshed only when AnyPrinted is set.
              Dim rcptig As New ERcptIgazolas(PopupForm.RecID)
              rcptig.ShowDialog()
              If rcptig.IDsToPrint <> "" Then
                Dim rcig As New eReceptIgDoc(PopupForm.ExtraID, OrvosAdatok, NucleusApp.AppConfig.IPrinter, rcptig.IDsToPrint)
                Application.UseWaitCursor = True
                rcig.ShowDialog()
                rcig.Dispose()
              ElseIf rcptig.AnyPrinted Then
                UpdateAllGyogyszerList(PopupForm.Content, PopupForm.RecID)
                UpdateAkutGyogyszerList(PopupForm.Content)
              End If
              rcptig.Dispose()
            Case "VLapVisszaD"
              ' Vizsgálati lap visszadátumozása
              VisszaMenolegesVizsgalat(fp, True)
            Case "eRadLelet"
              Dim webs As Object = NucleusApp.DBConn.GetConfig("eRad WS")
              ' The web service setting takes priority. The interface setting is read only when
              ' the first is empty, and when both are empty nothing happens.
              If webs.Length > 0 Then
                GetLeletFromeRADWS(fp, webs)
              Else
                webs = NucleusApp.DBConn.GetConfig("eRad IFACE")
                If webs.Length > 0 Then
                  GetLeletFromeRad(fp, webs)
                End If
              End If
            Case "EsetLezaras"
              ' Eset lezárása
              PopupForm = fp.FindForm
              ' Closing needs a saved case and a yes answer.
              If PopupForm.RecID = 0 Then
                NucleusApp.ShowWarrning("Az eset nincs még elmentve!")
              Else
                If NucleusApp.ShowYesNoQuestion("Eset lezárása", "Biztos, hogy lezárja ezt az esetet?") Then
                  Dim panel As nedFormPanel = PopupForm.FindPanel(PopupForm.RootPanel)
                  ' The end date and time are taken from the moment of closing. The database
                  ' status is set to 2 before the form is saved, and the EESZT end message is
                  ' queued last.
                  panel.SetControlValue("TAVDAT", Now.ToString("yyyy.MM.dd"))
                  panel.SetControlValue("TAVTIME", Now.ToString("HH:mm"))
                  NucleusApp.DBConn.RunSqlCmd($"UPDATE Kartonok SET Status=2 WHERE RecordID={PopupForm.RecID}")
                  PopupForm.SaveForm()
                  EESZTQueueKatEndSend(PopupForm.RecID)
                End If
              End If
            Case "Etikett"
              ' Címke nyomtatása
              PopupForm = fp.FindForm
              ' Printer name and label template both come from configuration. When no template is
              ' found, nothing is printed.
              Dim lbl As New Etikett(NucleusApp.DBConn.GetConfig("LabelPrinter"), NucleusApp.DBConn.GetDataXML("RecordType='Label' AND RecordKey='CTMR'"))
              If lbl.Template IsNot Nothing Then
                Dim Pers As Object = Person.GetPerson(PopupForm.ExtraID, True)
                Dim viz As Object = PopupForm.FindPanel("VIZSGADATOK")
                Dim lmp As Object = viz.GetControl("OENOList", False)
                Dim nlv As nedListView
                ' OENOList may be a table view that wraps a list view, so the inner list is
                ' unwrapped before reading. The second column of the first row becomes doz, or an
                ' empty string when the list is empty.
                If TypeOf lmp Is nedTableView Then
                  nlv = CType(lmp, nedTableView).TableControl
                Else
                  nlv = lmp
                End If
                Dim doz As String
                If nlv.Items.Count > 0 Then
                  doz = nlv.Items(0).SubItems(1).Text
                Else
                  doz = ""
                End If
                Using pq As New PrintQty
                  If pq.ShowDialog = DialogResult.OK Then
                    ' Values are passed in this fixed order to Etikett.Print. Only the first
                    ' character of Nem is used, and the requester's code and name share one field.
                    lbl.Print(Convert.ToInt32(pq.Quantity.Value), {Pers.Nev, Pers.SzulIdo, Pers.TAJ, Pers.AnyjaNeve, Pers.Nem.Substring(0, 1), doz,
                                                                   $"{viz.GetControlValue("VIZSGDAT")} {viz.GetControlValue("VIZSGTIME")}",
                                                                   $"{PopupForm.GetControlValue("OEPFINA", "KEROORV")} {PopupForm.GetControlValue("OEPFINA", "KEROORV_NEV")}", PopupForm.GetControlValue("OEPFINA", "KGY_NEV")})
                  End If
                End Using
              End If
            Case "RegiVizsglapok"
              ' Régi vizsgálati lapok lekérdezése
              PopupForm = fp.FindForm
              ' Same history popup as F3 on a non-measurement field, here driven by a button.
              VizsgalatiLap.ShowHistoryPopup(PopupForm.ExtraID, fp, nevent.Target)
            Case "ComboBoxPopulate"
              Dim selxpr As Object = nevent.Source
              ' Source carries the SQL text. For ELL_TIP with ACLs on and a dictionary table other
              ' than Lists, the trailing ORDER BY CODE is swapped for a UNION with that table's
              ' ELL_TIP rows, so both sources appear in code order. The Replace changes nothing if
              ' the query lacks that exact text.
              If NucleusApp.UseACLs AndAlso NucleusApp.SzotarTable <> "Lists" AndAlso CObj(nevent.Target.Name) = "ELL_TIP" Then
                selxpr = selxpr.Replace("ORDER BY CODE", $"UNION SELECT Code,Value FROM {NucleusApp.SzotarTable} WHERE Name='ELL_TIP' ORDER BY CODE")
              End If
              Dim lmp As DataTable = NucleusApp.DBConn.RunSqlToTable(selxpr)
              If lmp IsNot Nothing Then
                ' The table is named after the target control before it is handed to the combo,
                ' together with nevent.Key.
                lmp.TableName = TryCast(nevent.Target, Control).Name
                fp.AddComboSource(nevent.Target, lmp, nevent.Key)
              End If
            Case "VisszRendTime"
              SelectVisszRendTime(fp, nevent.Target)
            Case "TKFelnotre"
              Dim cont As nedForm = fp.FindForm
              GyerekToFelnot(cont)
            Case "EUCardClicked"
              ShowEUCard(fp, nevent.Target)
            Case "EESZTSend"
              ' Receptbeküldés elinditása
              If EESZTFunctions.EESZTEnabled(True) AndAlso IsEESZTOK(True) Then
                ' The toast is shown before sending starts. PrintRecept is then called with True
                ' and False.
                NucleusApp.ShowToast(fp, "<b>EESZT receptbeküldés elindítva...</b><br/>A receptek nyomtatása előtt várja meg amíg a beküldés befejeződik (státusz jelzés).")
                PrintRecept(sender, True, False)
              End If
            Case "EESZTRevk"
              ' eRecept visszavonása
              If EESZTFunctions.EESZTEnabled(True) AndAlso IsEESZTOK(True) Then
                PopupForm = fp.FindForm
                Dim rr As New RevokeERcpt(PopupForm.RecID)
                ' The revoke handler is attached only while the dialog is open, and is removed
                ' before disposal. Both drug lists are refreshed afterwards whatever was revoked.
                AddHandler rr.RcptRevoking, AddressOf EEESZTRevokeERecept
                rr.ShowDialog()
                RemoveHandler rr.RcptRevoking, AddressOf EEESZTRevokeERecept
                rr.Dispose()
                UpdateAllGyogyszerList(PopupForm.Content, PopupForm.RecID)
                UpdateAkutGyogyszerList(PopupForm.Content)
              End If
            Case "PrintRecept"
              PrintRecept(sender)
            Case "UpdateRecept"
              ' Állandó gyógyszerek cseréje
              PopupForm = fp.FindForm
              Dim naplo As Object = PopupForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
              ' A journal number that begins with "_" marks a record that is not saved yet. The
              ' same test guards CopyRecept, GyszerCsere and permanent-drug deletion.
              If Mid(naplo, 1, 1) = "_" Then
                MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
              ElseIf MsgBox("Ezzel a funkcióval a beteg törzsadataiban bekövetkezett változásokat (lakcím, közgyógy igazolvány, EU kártya) érvényesítheti az állandó terápiához tartozó recepteken." & vbCrLf &
                          "Az érintett receptekből új példány készül a friss adatokkal és a régi eltávolításra kerül az állandó gyógyszerek közül, de a régebbi vizsgálati lapokon még a korábbi recept verzió fog megjelenni." & vbCrLf & vbCrLf & vbCrLf &
                          "Folytatja?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                ' The wait cursor is shown while UpdateRecept runs and reset to the arrow
                ' afterwards.
                Cursor.Current = Cursors.WaitCursor
                UpdateRecept(PopupForm, naplo)
                Cursor.Current = Cursors.Arrow
              End If
            Case "PrintRecept2"
              ' Nyomtatottnak jelölés recept kinyomtatása nélkül
              If MsgBox("Biztos, hogy a kijelölt recepteket tényleges kinyomtatás nélkül nyomtatottnak akarja jelöltni?" & vbCrLf &
                        "Ezt csak akkor használja, ha kézzel kiadott receptet akar dokumentálni!", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                ' Unlike PrintRecept, this passes False and False, only after an explicit yes.
                PrintRecept(sender, False, False)
              End If
            Case "PrintReceptHist"
              ' Nyomtatási lista újranyomtatása
              ReceptHist(fp)
            Case "FixUpTests"
              ' Elírási hiba javítása
              Dim tstsuly As String = fp.GetControlValue("TESTSULY")
              Dim modf As Boolean = False
              ' Moves a space found at position 1 or 2 to the front while keeping the length. For
              ' example, "7 5" becomes " 75", and "72 5" becomes " 725". The text must have at
              ' least three characters for these Substring calls.
              If tstsuly.Substring(1, 1) = " " Then
                tstsuly = " " & tstsuly.Substring(0, 1) & tstsuly.Substring(2)
                modf = True
              End If
              If tstsuly.Substring(2, 1) = " " Then
                tstsuly = " " & tstsuly.Substring(0, 2) & tstsuly.Substring(3)
                modf = True
              End If
              ' The field is written back only when a shift happened, so untouched values do not
              ' raise a further change.
              If modf Then fp.SetControlValue("TESTSULY", tstsuly)
            Case "CalcTerh", "CalcSzul"
              PopupForm = fp.FindForm
              ' Szülési terv számítása. Vagy a terhesség kezdő dátumának számítása (ha az U.H.-ból van meghatátozva az idő, de a módosított utolsó mensnek nincs kitöltve)
              Dim kiirs As Boolean = (nevent.Source = "VARHSZUL") ' kiíratás esetén
              ' ujuh is true on a form that has not finished initialising, or when UHMEG is
              ' checked.
              Dim ujuh As Object = Not PopupForm.IsInitialized OrElse fp.CBStat("UHMEG")
              ' The calculation runs unless the event is not from VARHSZUL and ujuh holds. When
              ' kiirs is set, an empty UTMENS is passed. The record's creation time comes from the
              ' Data row.
              If kiirs OrElse Not ujuh Then
                Calc.TerhIdo(fp, NucleusApp.DBConn.RunScalarQry($"SELECT Created FROM Data WHERE ID={PopupForm.RecID}"), IIf(kiirs, "", fp.GetControlValue("UTMENS")), fp.GetControlValue("VARHSZUL"), Not ujuh)
              End If
              Dim uts As String = fp.GetControlValue("UTMENS")
              ' The ten-character UTMENS is copied to NGYINFO unless both kiirs and ujuh hold.
              ' Overall: only kiirs gives calculation without copy, only ujuh gives copy without
              ' calculation, and neither or kiirs without ujuh gives both.
              If uts.Length = 10 AndAlso (Not kiirs OrElse Not ujuh) Then
                PopupForm.SetControlValue("NGYINFO", "UTMENS", uts)
              End If
            Case "CalcBMI"
              ' BMI kiszámítása
              Calc.BMI(fp.GetControl("BMI"), fp.GetControlValue("MAGASSAG"), fp.GetControlValue("TESTSULY"))
              Dim zsir As nedTextInput = fp.GetControl("TESTZS")
              If zsir IsNot Nothing Then
                PopupForm = fp.FindForm
                ' Sex and age are looked up once and cached in the field's Tag, so later
                ' recalculations skip the lookup.
                If zsir.Tag Is Nothing Then zsir.Tag = Person.GetSexAndAge(PopupForm.ExtraID)
                Calc.Testzsir(zsir, fp.GetControlValue("DEREKKORF"), fp.GetControlValue("TESTSULY"), zsir.Tag)
              End If
            Case "TAJVALID"
              ' The duplicate search runs only for a number that passes the check-digit test. A
              ' failing number just returns focus to TAJSZAM.
              If Person.TAJCheckCDV(fp.GetControlValue("TAJSZAM"), True) Then
                ' The query returns "!" when the same TAJ exists under a different root. The
                ' current record's own row is excluded by ROOT<>.
                If CObj(NucleusApp.DBConn.RunScalarQry("SELECT '!' FROM TAJ WHERE TAJ='" & fp.GetControlValue("TAJSZAM").Replace("'", "''") & "' AND ROOT<>" & fp.RecordRoot.ToString)) = "!" Then
                  MsgBox("A megadott TAJ szám már létezik az adatbázisban!", MsgBoxStyle.Critical, "TAJ Hiba")
                End If
              Else
                fp.SetFocus("TAJSZAM")
              End If
            Case "EKatSendRes"
              ' Ellátási esetkatalógus beküldés OEP-nek
              PopupForm = fp.FindForm
              ' Takes the error text of the most recent log entry for the KS item that refers to
              ' this record. Nothing is shown when that text is empty.
              Dim eerrs As String = NucleusApp.DBConn.RunScalarQry($"SELECT TOP(1) ERR From EETD E INNER JOIN EETL L ON L.EED=E.EED AND E.ETY='KS' AND E.REF={PopupForm.RecID.ToString} ORDER BY L.DTM DESC")
              If Not String.IsNullOrEmpty(eerrs) Then
                NucleusApp.ShowInfo("A beküldés eredménye", eerrs.ToString, PopupForm)
              End If
            Case "DokDelete"
              Dim tv As nedTableView = fp.GetControl("_DOKUMENTUMOK")
              NucleusApp.DokDelete(tv, tv.SelectedID)
            Case "DokScanIn"
              NucleusApp.ScanDocument(fp)
            Case "DokOpen"
              Dim frm As nedForm = fp.FindForm
              Dim tv As nedTableView = fp.GetControl("_DOKUMENTUMOK")
              ' On a BETEGFORGNAPLO form, the record ID is passed as well, so the document opens
              ' in the context of this entry.
              If frm.RootPanel = "BETEGFORGNAPLO" Then
                ' Elküldött dokumentum megtekintése
                Call OpenDocument(tv, tv.SelectedID, frm.RecID)
              Else
                Call OpenDocument(tv, tv.SelectedID)
              End If
            Case "DokSend"
              ' Sending needs an e-mail address on the root record and a document with an archived
              ' file. GetDocument fills the file path by reference before the mail is sent.
              Dim mai As String = Person.GeteMail(fp.RecordRoot)
              If mai IsNot Nothing Then
                Dim tv As nedTableView = fp.GetControl("_DOKUMENTUMOK")
                If NucleusApp.DBConn.RunSqlToRow($"SELECT Top(1) 1 FROM Dokumentumok WHERE ID={tv.SelectedID} AND ArchiveFile is not null") IsNot Nothing Then
                  Dim file As String = Nothing
                  If NucleusApp.GetDocument(tv.SelectedID, False, file) Then
                    NucleusApp.SendDocument(file, mai)
                  End If
                Else
                  NucleusApp.ShowInfo("Továbbítás eMail-ben", "Csak a saját arhívumban tárolt dokumentumok küldhetők el emailben.", fp.FindForm)
                End If
              Else
                NucleusApp.ShowInfo("Továbbítás eMail-ben", "A beteg email címe nincs beállítva.", fp.FindForm)
              End If
            Case "UjOltas"
              UjOltas(fp)
            Case "TorlOltas"
              TorlOltas(fp)
            Case "TKMegujitas"
              PopupForm = fp.FindForm
              KartonMegujitas(nevent.Message, PopupForm)
            Case "TKStatusChange"
              ChangeStatus(fp)
            Case "TorzsLapMakrok", "VizsLapMakrok"
              PopupForm = fp.FindForm
              F2Lists(fp, PopupForm, nevent)
            Case "OpenLaborForm"
              LaborForm.OpenLaborForm(fp.FindForm)
            Case "OpenTorzsk"
              PopupForm = fp.FindForm
              OpenTorzsKartonByRoot(PopupForm.ExtraID)
            Case "BetegNaptar"
              PopupForm = fp.FindForm
              BetegNaptar(PopupForm.ExtraID)

            ' fp is replaced by the ELLATASNAPLO panel, whose Tag records the chosen modality. CT
            ' gives 1 and MR gives 2, and any other text leaves the Tag unchanged.
            Case "MODLTChanged"
              PopupForm = fp.FindForm
              fp = PopupForm.FindPanel("ELLATASNAPLO")
              If fp IsNot Nothing Then
                Dim ato As String = CType(nevent.Target, Control).Text
                Select Case ato
                  Case "CT"
                    fp.Tag = 1
                  Case "MR"
                    fp.Tag = 2
                End Select
              End If

            Case "BNOChanged"
              ' Each of the following field pairs calls the same processor: False on a text
              ' change, True on an explicit verify.
              ProcessTextBoxBNO(fp, nevent.Target, False)
            Case "VerifyBNO"
              ProcessTextBoxBNO(fp, nevent.Target, True)
            Case "PecsetChanged"
              ProcessTextBoxOrv(fp, nevent.Target, False)
            Case "VerifyOrv"
              ProcessTextBoxOrv(fp, nevent.Target, True)
            Case "OENOChanged"
              ProcessTextBoxOENO(fp, nevent.Target, False)
            Case "VerifyOENO"
              ProcessTextBoxOENO(fp, nevent.Target, True)
            Case "GyogyAllerg"
              ShowGyallergPopup(fp, nevent.Target)
            Case "IntKodChanged"
              NucleusApp.ProcessTextBoxINT(fp, nevent.Target, False)
            Case "VerifyIntKod"
              NucleusApp.ProcessTextBoxINT(fp, nevent.Target, True)
            Case "PulzChanged"
              PulzusChanged(nevent.Target)
            Case "VernyChanged"
              VernyomasChanged(nevent.Target)
            Case "LazChanged"
              LazChanged(nevent.Target)
            Case "IrszamChanged"
              ' AndAlso binds tighter than OrElse. The case exits when the form is a nedForm that
              ' has not finished initialising, or when the postal code is not four characters. For
              ' example, "1234" on a ready form is looked up.
              If TypeOf fp.FindForm Is nedForm AndAlso Not CType(fp.FindForm, nedForm).IsInitialized OrElse Len(fp.GetControlValue("IR_SZAM")) <> 4 Then Exit Select
              Dim hely As String = NucleusApp.DBConn.RunScalarQry($"SELECT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM='{fp.GetControlValue("IR_SZAM").Replace("'", "''")}'")
              ' The town is filled only when the lookup finds a row. Otherwise the current value
              ' stays.
              If hely IsNot Nothing Then fp.SetControlValue("HELYSEG", hely)
            Case "KozgyogyChanged"
              ' With the checkbox cleared, every control is hidden except the checkbox itself, so
              ' it can be turned on again.
              If fp.GetControlValue("KOZGYOGYELL") = "True" Then
                fp.ShowAll()
              Else
                fp.HideAll()
                fp.HideControl("KOZGYOGYELL", False)
              End If
            Case "GondTAJChanged"
              GondTAJChanged(fp, nevent.Target, False)
            Case "KronikusFelv"
              KronikusListabaVetel(fp)
            Case "KorelozmFelv"
              KorabbiListabaVetel(fp)
            Case "SZULIDOChanged"
              PopupForm = fp.FindForm
              ' fp is switched to the TORZSKARTON panel. The birth date is read from the sending
              ' panel through late binding.
              fp = PopupForm.FindPanel("TORZSKARTON")
              If fp IsNot Nothing Then
                Dim yer As String = NucleusApp.CalcTorzskartErv(fp.GetControlValue("TORZSKART_KITOLT"), sender.GetControlValue("SZUL_IDO"))
                ' The expiry date is written only when CalcTorzskartErv returns a value.
                If yer IsNot Nothing Then fp.SetControlValue("TORZSKART_LEJAR", yer)
              End If
            Case "UjAllGyszer"
              ' Új állandó gyógyszer felvétele
              UjGyszer(fp, "A")
            Case "CopyRecept"
              ' Recept másolása
              PopupForm = fp.FindForm
              Dim naplo As Object = PopupForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
              If Mid(naplo, 1, 1) = "_" Then
                MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
              Else
                Dim rec As nedTableView = fp.GetControl("_ALL_GYOGYSZEREK")
                If rec IsNot Nothing AndAlso rec.SelectedRecord IsNot Nothing Then
                  ' A prescription that was never printed or sent can be edited directly, so only
                  ' a note is shown. Otherwise a modifiable copy opens in a new prescription
                  ' window.
                  If Not Gyogyszereles.HasPrintedOrSent(rec.SelectedRecord.ID) Then
                    MsgBox("A recept még nem volt nyomtatva, így szabadon módosítható!", MsgBoxStyle.Information, "Recept másolása")
                  Else
                    MsgBox("A recept másolat egy új recept ablakban fog megnyílni. A másolati példány adatai módosíthatóak. A régi receptet a listából törölni kell, amennyiben a jövőben nem lesz része a beteg állandó terápiájának.", MsgBoxStyle.Information, "Recept másolása")
                    OpenRecept(fp, rec.SelectedRecord.ID, "A", True)
                  End If
                End If
              End If
            Case "GyszerCsere"
              ' Gyógyszercsere menete
              PopupForm = fp.FindForm
              Dim naplo As Object = PopupForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
              If Mid(naplo, 1, 1) = "_" Then
                MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
              Else
                Dim rec As nedTableView = fp.GetControl("_ALL_GYOGYSZEREK")
                If rec IsNot Nothing AndAlso rec.SelectedRecord IsNot Nothing Then
                  ' GyszCsere receives the form, the selected prescription ID and the journal
                  ' number checked above.
                  Call Gyogyszercsere.GyszCsere(PopupForm, rec.SelectedRecord.ID, naplo)
                End If
              End If

            Case "WrongRecept"
              ' Elkészült, de nem nyomtatott receptek meghagyása
              MarkWrongRecepts(fp)

            Case "UjAkutGyszer"
              ' Új akut gyógyszer felvétel
              UjGyszer(fp, "T")

            Case "MegjDblClicked"
              ' Kartonjegyzék
              Dim ID As Integer = CType(nevent.Target, ListView).SelectedItems(0).SubItems(0).Text
              OpenKarton(ID)

            Case "KorGyogysz"
              ' Korábban szedett gyógyszerek listája
              Dim panelForm As New PanelDialog("Korábban szedett gyógyszerek listája", "Korgyogyszerlist", 0, AddressOf CallBack, False, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
              Dim fpp As nedFormPanel = panelForm.GetDialogPanel
              Dim flv As nedListView = fpp.GetControl("_KOR_GYOGYSZEREK")
              PopupForm = fp.FindForm

              fpp.RecordRoot = PopupForm.ExtraID
              fpp.RecordParent = PopupForm.RecID
              ' From the permanent-drug panel, or on an unsaved record, the reissue and
              ' add-to-permanent buttons are disabled. Otherwise multiple rows can be selected for
              ' FelvAllando.
              If fp.Name = "ALL.GYOGYSZEREK" Or PopupForm.RecID = 0 Then
                fpp.GetControl("_UJRA_FELIRAS").Enabled = False
                fpp.GetControl("_ALLANDO_FELVETEL").Enabled = False
              Else
                flv.MultiSelect = True
              End If
              Cursor.Current = Cursors.WaitCursor
              fpp.PopulateListview("_KOR_GYOGYSZEREK", NucleusApp.CreateKorGyogyszerList(fpp.RecordRoot, fpp.RecordParent, False, False, False))
              Cursor.Current = Cursors.Arrow
              panelForm.ShowDialog()
              panelForm.Dispose()

            Case "KorGyShowAll"
              Dim chb As CheckBox
              chb = nevent.Target
              ' The list is refilled from the two checkboxes. The one that raised the event
              ' supplies its new state directly.
              fp.PopulateListview("_KOR_GYOGYSZEREK", NucleusApp.CreateKorGyogyszerList(fp.RecordRoot, fp.RecordParent, chb.Checked, fp.CBStat("_ANTIB"), False))
            Case "KorGyShowAnti"
              fp.PopulateListview("_KOR_GYOGYSZEREK", NucleusApp.CreateKorGyogyszerList(fp.RecordRoot, fp.RecordParent, fp.CBStat("_ALL"), CType(nevent.Target, CheckBox).Checked, False))
            Case "ShowCsalAnamn"
              PopupForm = fp.FindForm
              ShowCsalAnamn(PopupForm.ExtraID, nevent.Target)
            Case "ReceptUjra"
              Dim PopForm As nedForm
              Dim KorRcptLst As nedListView
              ' The owning card form is found by the dialog's RecordParent. Nothing happens if
              ' that form has closed or no row is selected.
              PopForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, fp.RecordParent)
              KorRcptLst = CType(fp.GetControl("_KOR_GYOGYSZEREK"), nedListView)
              If PopForm IsNot Nothing AndAlso KorRcptLst IsNot Nothing AndAlso KorRcptLst.SelectedItems.Count > 0 Then

                ' Korábbi gyógyszerelés panel feltöltése és a panel megjelenítése.
                Dim li As ListViewItem = KorRcptLst.SelectedItems(0)
                ' The first column is the prescription ID. The row's Tag is passed through as the
                ' prescription type.
                OpenRecept(PopForm.FindPanel("GYOGYSZERELES"), CType(li.SubItems(0).Text, Long), li.Tag, True)
              End If
            Case "FelvAllando"
              Dim PopForm As nedForm
              Dim KorRcptLst As nedListView
              Dim dat As telroZo.Nucleus.Common.DataModel.Data.Record
              PopForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, fp.RecordParent)
              KorRcptLst = CType(fp.GetControl("_KOR_GYOGYSZEREK"), nedListView)
              If PopForm IsNot Nothing AndAlso KorRcptLst IsNot Nothing AndAlso KorRcptLst.SelectedItems.Count > 0 Then
                For Each lvi As ListViewItem In KorRcptLst.SelectedItems
                  ' Each selected prescription is copied as a new record under the owning form's
                  ' record and registered as a permanent drug. The sixth column of its row
                  ' provides the last argument.
                  dat = telroZo.Nucleus.Common.DataModel.Data.Get("ID=" & lvi.SubItems(0).Text)
                  Gyogyszereles.UjAllGyogyszer(NucleusApp.DBConn.RunSqlAddRecord(dat.RecordType, 1, dat.RecordKey, dat.Root, PopForm.RecID, dat.Xml), dat.Root, PopForm.RecID, 0, lvi.SubItems(5).Text)
                Next
                UpdateAllGyogyszerList(PopForm.Content, PopForm.RecID)
              End If
              ' The dialog closes even when nothing was copied.
              fp.FindForm.Close()
            Case "DelRecept"
              Dim tip As String = ""
              PopupForm = fp.FindForm
              Dim rec As nedTableView = Nothing
              ' The _DEL_ALL_RCPT button targets the permanent list and requires a saved record.
              ' Any other source targets the acute list.
              If nevent.Source = "_DEL_ALL_RCPT" Then
                'Állandó recept törlése
                Dim naplo As Object = PopupForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
                If Mid(naplo, 1, 1) = "_" Then
                  MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
                  Exit Select
                End If
                rec = fp.GetControl("_ALL_GYOGYSZEREK")
                tip = "A"
              Else
                'Akut recept törlése
                rec = fp.GetControl("_AKT_GYOGYSZ")
                tip = "T"
              End If
              ' A missing list or an empty selection ends the case without a message.
              If rec Is Nothing Then Exit Select
              Dim SelectedGyogy As GyogyszerRec = rec.SelectedRecord
              If SelectedGyogy Is Nothing Then Exit Select
              DelRecept(sender, SelectedGyogy.ID, tip)
            Case "FINDRISC"
              ' Opens the FINDRISC2 report. Its option clicks return through the report form
              ' branch below.
              NewReport(fp.FindForm, "FINDRISC2", 1, True, "FINDRISC2")
            Case "UjVizsgalat"
              ' Új vizsgálati lap felvétele
              PopupForm = fp.FindForm
              ' Each of these buttons creates a new child entry for the form's root record. Only
              ' the kind differs.
              UjVizsgalatiLap(PopupForm.ExtraID)
            Case "UjKepalkoto"
              ' Új képalkotó vizsgálat felvétele
              PopupForm = fp.FindForm
              UjEllatas(PopupForm.ExtraID, "CTMR")
            Case "UjCytologia"
              PopupForm = fp.FindForm
              UjEset(PopupForm.ExtraID, "PATO1")
            Case "UjFizio"
              PopupForm = fp.FindForm
              UjEset(PopupForm.ExtraID, "FIZIO1")
            Case "UjNoverBejegyz"
              PopupForm = fp.FindForm
              UjNoverBejegyzes(PopupForm.ExtraID)
            Case "PrintGyogyszUt"
              ' Gyógyszerelés űrlap kinyomtatása
              NewReport(fp, "Gyogyszereles", 1, False)

            ' Runs the summary calculation for the period selected in IDOSZAK.
            Case "ASZFOK"
              ' Árazás a licencdöntéshez. Az összesítő számítás lefuttatása
              SetLicPricing(fp, fp.GetControlValue("IDOSZAK"))
          End Select

        ' RTF document events. Sender is the document itself.
        Case TypeOf (sender) Is RTFDocument

          Select Case nevent.Message

            Case "SaveReportToDB"
              Dim rtf As RTFDocument = CType(sender, RTFDocument)
              ' kell captures whether the document was new before SaveDoc runs, since the record
              ' ID is set during saving.
              Dim kell As Boolean = rtf.RecordID = 0
              ' The journal to reload is the document's own Naplo reference. For rtf_cyto14
              ' documents without one, it is the OnkocytNaplo form, and otherwise there is none.
              Dim nap As Naplo = IIf(TypeOf rtf.RefObject Is Naplo, CType(rtf.RefObject, Object), IIf(rtf.DocName = "rtf_cyto14", NucleusApp.AppForms.OnkocytNaplo, Nothing))
              SaveDoc(rtf)
              If nap IsNot Nothing Then nap.ReloadData()
              ' New rtf_EEILAB documents are added to LaborReqs when the HL7 resource is Thetis,
              ' each ID only once.
              If kell AndAlso NucleusApp.HL7.Resource = "Thetis" AndAlso rtf.DocName = "rtf_EEILAB" AndAlso Not NucleusApp.LaborReqs.Contains(rtf.RecordID) Then NucleusApp.LaborReqs.Add(rtf.RecordID)

              If EESZTFunctions.EESZTEnabled(False) Then
                ' Structured documents are queued only when changed, each with the XML builder
                ' matching its name. Unknown names set sent to False, so StructuredDocCreated is
                ' not called. Unstructured documents are set up for PDF export instead.
                If rtf.IsStructured Then
                  If rtf.HasChanged Then
                    Dim sent As Boolean = True
                    Select Case rtf.DocName
                      Case "rtf_LBeut"
                        EESZTQueueBeutSend(rtf.RecordID, StructuredDocs.CreateAltLabBeu(NucleusApp, rtf.RecordID), False)
                      Case "rtf_gyjav"
                        EESZTQueueStructDocSend(rtf.DocName, rtf.RecordID, StructuredDocs.CreateGyJavXml(NucleusApp, rtf.RecordID))
                      Case "rtf_gysejav"
                        EESZTQueueStructDocSend(rtf.DocName, rtf.RecordID, StructuredDocs.CreateGySEJavXml(NucleusApp, rtf.RecordID))
                      Case "rtf_TerhRiz"
                        EESZTQueueStructDocSend(rtf.DocName, rtf.RecordID, StructuredDocs.CreateTerhRizXml(NucleusApp, rtf.RecordID))
                      Case Else
                        sent = False
                    End Select
                    If sent Then
                      rtf.StructuredDocCreated()
                    End If
                  End If
                Else
                  ' PDF-be exportáló beállítása
                  rtf.CreatePDF(True)
                End If
              End If

            Case "SaveReportCopyToDB"
              Call Me.SaveReportCopy(sender)

            Case "F1Pressed"
              ' F1-re megjelenik a lista
              Dim rtf As RTFDocument = CType(sender, RTFDocument)
              Dim lst As List(Of String) = Nothing
              Dim cansel As Boolean = True
              If rtf.DocName IsNot Nothing Then
                ' Referral documents get the BEUT_SABLON values. Names ending in LAB get the
                ' LaborSablon2 list with two leading entries, "Kiválasztások mentése" and "--",
                ' and pass True as the second menu argument. Any other name shows a menu with a
                ' Nothing list.
                If rtf.DocName.StartsWith("rtf_Beut") Then
                  lst = Sablonok.GetValues("BEUT_SABLON")
                ElseIf rtf.DocName.EndsWith("LAB") Then
                  lst = Sablonok.GetList("LaborSablon2")
                  lst.Insert(0, "Kiválasztások mentése")
                  lst.Insert(1, "--")
                  cansel = False
                End If
                rtf.ShowContextMenu(lst, Not cansel)
              End If

            Case "RtfDocMenuItemClick"
              ' The clicked menu entry arrives in nevent.Source.
              RtfDocMenuItemClick(CType(sender, RTFDocument), nevent.Source)

            Case "SaveReport", "SaveReportCopy"
              ' A dokumentum fájl kiírása az archívumba. Ha a mentés sikerült, akkor a dokumentum bezárása az eredeti helyen történik.
              Dim doc As RTFDocument = CType(sender, RTFDocument)
              ' The default content type used when the document has no title.
              Dim rtips As New List(Of String) From {"Vizsgálati lap"}

              ' Lementett fájl esetén el kell távolításra kerülnie
              ' SaveReport removes the previously archived copy, but only after the new file has
              ' been archived, while SaveReportCopy keeps it.
              Dim oldID As Long = doc.RecordID

              ' An empty title means no content settings were made, so the default properties are
              ' applied before archiving.
              If doc.DocumentTitle = "" Then
                ' Ha nincs tartalmi beállítás akkor itt az alapértelmezett
                doc.SetDocProperties(rtips, "Vizsgálati lap", "Szakorvosi vizsgálati lelet")
              End If
              ' Source holds the path of the file to archive, stored with today's date. A positive
              ' ID means success, after which the previous copy may be removed and the temporary
              ' file deleted.
              doc.RecordID = NucleusApp.AddFileToArchive(doc.RootID, doc.ParentID, nevent.Source, doc.DocumentType, doc.DocumentTitle, Date.Today.ToString("yyyy.MM.dd"), 0)
              If doc.RecordID > 0 Then
                If nevent.Message = "SaveReport" AndAlso oldID > 0 Then NucleusApp.DokDelete(Nothing, oldID)
                System.IO.File.Delete(nevent.Source)
                NucleusApp.ShowInfo("A dokumentum elmentésre került.", sender)
              Else
                ' On failure the ID is set to 0, so the document no longer points at oldID even
                ' though that archived copy was kept.
                doc.RecordID = 0
              End If

          End Select

        ' Report form events. Only option clicks of FINDRISC2 are processed.
        Case TypeOf (sender) Is nedReportForm

          Select Case nevent.Message

            Case "ReportOptionClicked"
              'Kattintással kijelölhető adat(ok) lekérdezése
              Dim rrep As nedReportForm = sender
              If rrep.ReportName = "FINDRISC2" Then
                ProcessFindRiscClick(CType(sender, nedReportForm), nevent.Target)
              End If

            Case "SaveReport"
              SaveReport(CType(sender, nedReportForm))

            Case "SaveReportCopy"
              SaveReportCopy(CType(sender, nedReportForm))

            Case "F1Pressed"
              ' F1 on a report field reuses the panel F1 lists, with the target field in the panel
              ' argument's place.
              F1Lists(nevent.Target, sender, nevent)

            Case "F2Pressed"
              ReportF2(nevent.Target)

          End Select

        ' List view events. The sender is the changed list.
        Case TypeOf (sender) Is nedListView
          Select Case nevent.Message

            Case "BNOListChanged"
              ProcessListViewBNO(sender)

            Case "OENOListChanged"
              ' A new Click-type argument is built for the OENO processor instead of passing on
              ' the incoming event.
              ProcessListViewOENO(sender, New telroZo.Common.nedEventArgs(telroZo.Common.EventTypes.Click))

            Case "OENORowDeleted"
              UpdateOenoPontok(sender)

            ' The list's AssignedCtl must be an Audiogramm. DirectCast throws for any other type.
            Case "AUDListChanged"
              ' Audiogramm kirajzoltatása
              DirectCast(sender.AssignedCtl, Audiogramm).UpdateGraph(CType(sender, nedListView))

            ' The CALC list of the same panel receives the computed values from the BIOMETRY rows.
            Case "MBIOMChanged"
              ' Kiszámoltatni az értékeket
              Dim panel As nedFormPanel = sender.Parent
              telroZo.Nucleus.NucleusApplication.ProcessMBIOM(sender, panel.FindListView("CALC"))
          End Select

        ' Form-level events. UjReport creates a report named by Source, with Key as its number.
        Case TypeOf (sender) Is nedForm

          PopupForm = sender

          Select Case nevent.Message

            Case "UjReport"
              Call NewReport(PopupForm, nevent.Source, nevent.Key)

          End Select
      End Select
    End If
  End Sub

End Class
