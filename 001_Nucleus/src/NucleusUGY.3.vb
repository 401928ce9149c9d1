' Fills report form fields with patient, doctor and provider data, and colours vital-sign inputs
' on the examination sheet. CollectFormData walks a list of field specifications and returns one
' string per entry, in the same order. It reads from the patient record (Person), from database
' queries keyed by the record's root and parent, and from the provider and doctor data held on
' NucleusApp and the class. Some field names write values into the report panel or its host form
' instead of returning text. The three Changed handlers each reset a control's background and then
' recolour it from the numeric prefix of its text.
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Serialization
Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Common.nedFile
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel.Base
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusUGY

#Region " Funkciók riporthoz "
	''' <summary>
	''' Returns Nothing for an empty field list. Field names that only act on the panel, and the
	''' doctor fields skipped for other user levels, leave their slot Nothing before the padding
	''' step.
	''' </summary>
	Friend Function CollectFormData(ReportPanel As nedFormPanel, FormFields As List(Of String), Title As String, RecordID As Long, RootID As Long, ParentID As Long) As String()
		If FormFields.Count > 0 Then
			Dim FormData(FormFields.Count - 1) As String

			Dim FieldName As String
			' The patient is looked up once, before the loop, from the root of RootID, whether or
			' not any field needs it.
			Dim aKartonId As Long = telroZo.Nucleus.Common.DataModel.Data.GetRoot(RootID)
			Dim aSzem As Person = Person.GetPerson(aKartonId, True)
			Dim TermControl As Control
			Dim PosPont As Integer = -1

			For ii = 0 To FormFields.Count - 1
				' Only the text before the first comma is matched, so "BETEG_NEVE,30" is handled
				' as BETEG_NEVE; the rest of the entry only matters for padding below.
				FieldName = Split(FormFields(ii), ",")(0)

				'ha nincs megadva vezérlő-változat, akkor
				'ha a fieldname tartalmaz <-, akkor a <- jel előtti részt vesszük névnek, és az utáni részt connection propertyként
				'hogy ha véletlenül Combobox, akkor feltöltésre kerül a megfelelőváltozatra

				Select Case FieldName
					Case "TITLE"
						FormData(ii) = Title
					Case "NAPLOSSZ"
						' Str gives a non-negative ID a leading space, e.g. " 42", which does not
						' change the numeric comparison in the query.
						FormData(ii) = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & Str(ParentID))
					Case "MAI_DATUM"
						FormData(ii) = Date.Today.ToString("yyyy.MM.dd")
					Case "ERV90N"
						FormData(ii) = "Érvényes: " & Date.Today.AddDays(90).ToString("yyyy.MM.dd") & " -ig."
					Case "KELTEZES"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Date.Today.ToString("yyyy.MM.dd")
					Case "MAI_DATUM_IDO"
						FormData(ii) = Date.Now.ToString("yyyy.MM.dd HH:mm")
					Case "BETEG_NEVE"
						FormData(ii) = aSzem.Nev
					Case "CSAL_NEV"
						FormData(ii) = aSzem.CsaladiNev
					Case "KER_NEV"
						FormData(ii) = aSzem.KeresztNev
					Case "NEME"
						' Only a value of "1" counts as male; any other value, including an empty
						' one, prints the female label.
						If aSzem.Nem = "1" Then
							FormData(ii) = "Férfi"
						Else
							FormData(ii) = "Nő"
						End If
					Case "NEME_E"
						If aSzem.Nem = "1" Then
							FormData(ii) = "Férfi / Male"

						Else
							FormData(ii) = "Nő / Female"

						End If
					Case "SZUL_NEVE"
						FormData(ii) = aSzem.SzulNev
					Case "FOGLALKOZASA"
						FormData(ii) = aSzem.Foglalkozas
					Case "MUNKHELY_NEVCIM"
						Dim xml As String
						xml = NucleusApp.DBConn.GetDataXML("Root=" & aKartonId & " And RecordType='Munkahely'")
						FormData(ii) = XmlFunctions.GetXMLAttributesFormatted(xml, "Record",
																													 "{0} ({1} {2}, {3})",
																													 New String() {"MUNKAHELY", "IR_SZAM", "HELYSEG", "CIMSOR1"})
					Case "SZUL_HELY"

						FormData(ii) = aSzem.SzulHely
					Case "SZUL_IDO"

						FormData(ii) = aSzem.SzulIdo
					Case "SZUL_EV"

						' Takes the first four characters of the birth date, which assumes the
						' year comes first.
						FormData(ii) = Mid(aSzem.SzulIdo, 1, 4)

					Case "NEMZETISEG"
						Dim xml As String
						xml = NucleusApp.DBConn.GetDataXML("Root=" & aKartonId & " And RecordType='SzemAdatok'")
						FormData(ii) = XmlFunctions.GetXMLAttribute(xml, "ALLAMPOLGARSAG")
					Case "ELETKOR"
						FormData(ii) = aSzem.Eletkor(DateIntervals.Year)

					Case "TAJ_SZAM"
						FormData(ii) = TAJ.ToTaj11(aSzem.TAJ)

					Case "LAKCIM"
						FormData(ii) = Replace(aSzem.Lakcim, Chr(13) + Chr(10), " ")
					Case "LAKCIM_L1"
						If aSzem.Lakcim.Length > 3 Then
							FormData(ii) = Split(aSzem.Lakcim, vbCrLf)(0)
						Else
							FormData(ii) = ""
						End If

					Case "LAKCIM_L2"
						' The CRLF check is needed because Split would otherwise return one
						' element and index 1 would throw.
						If (aSzem.Lakcim.Length > 3) AndAlso (aSzem.Lakcim.Contains(vbCrLf)) Then
							FormData(ii) = Split(aSzem.Lakcim, vbCrLf)(1)
						Else
							FormData(ii) = ""
						End If
					Case "ALL_LAKCIM"
						FormData(ii) = Replace(aSzem.AllLakcim, Chr(13) + Chr(10), " ")
					Case "IDG_LAKCIM"
						FormData(ii) = Replace(aSzem.TartozkHely, Chr(13) + Chr(10), " ")
					Case "ANYJA_NEVE"
						FormData(ii) = aSzem.AnyjaNeve
					Case "DBNO1"

						FormData(ii) = GetAktualisFirstBNO(ParentID)
					' Puts the first current diagnosis code into the panel's BNO control. Nothing
					' is returned for this slot, and the step is skipped when no panel is given.
					Case "BNO<-1"

						If ReportPanel IsNot Nothing Then
							ReportPanel.SetControlValue("BNO", GetAktualisFirstBNO(ParentID))

						End If

					' The host form's type decides the target: a nedReportForm gets the
					' TERULET_ELL element's text, and any other form is cast to RTFDocument and
					' its TEK field is set.
					Case "TER.ELL<-I"
						If TypeOf ReportPanel.FindForm Is nedReports.nedReportForm Then
							TermControl = CType(ReportPanel.FindForm, nedReports.nedReportForm).GetReportElement("TERULET_ELL")
							If TermControl IsNot Nothing Then
								TermControl.Text = "Területi ellátásra kötelezett"
							End If
						Else
							CType(ReportPanel.FindForm, RTFDocument).SetTextField("TEK", "Területi ellátásra kötelezett")
						End If
					Case "TER.ELL<-N"
						If TypeOf ReportPanel.FindForm Is nedReports.nedReportForm Then
							TermControl = CType(ReportPanel.FindForm, nedReports.nedReportForm).GetReportElement("TERULET_ELL")
							If TermControl IsNot Nothing Then
								TermControl.Text = "Területi ellátásra NEM kötelezett"
							End If
						Else
							CType(ReportPanel.FindForm, RTFDocument).SetTextField("TEK", "Területi ellátásra NEM kötelezett")
						End If
					Case "DIAG1"
						FormData(ii) = GetAktualisFirstDiag(ParentID)
					Case "VIZSG_DIAGLIST"
						FormData(ii) = FormatDiagList(GetAktualisDiagList(ParentID), True)
					Case "PANASZ"
						FormData(ii) = GetPanaszok(ParentID, True)
					Case "VELEMENY"
						FormData(ii) = GetOrvosiVelemeny(ParentID, True)

					Case "VIZSGALATILAP_OSSZ"
						FormData(ii) = GetVizsgLapRtf(RootID, ParentID, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))

					Case "AKT_GYSZEREK"
						FormData(ii) = NucleusApp.FormatGyszerList("Aktuálisan rendelt gyógyszerek, készítmények", VizsgalatiLap.FelirtGyogyszerList(ParentID), True)
					Case "AKT_TERAPIA"
						FormData(ii) = VizsgalatiLap.GetTerapia(ParentID, False)

					Case "ORV_NEVE"
						' The name is filled only for user level 1; other users get an empty slot.
						If NucleusApp.LoggedInUser.UserLevel = 1 Then
							FormData(ii) = OrvosAdatok.Nev
						End If

					Case "ORV_CSNEV", "ORV_KNEV"
						Dim kNev As String = ""
						Dim csNev As String = ""

						' The name is split at its last space, e.g. "A B C" gives family part "A
						' B" and given part "C". A name without a space, or an empty name, goes
						' wholly into the family part.
						PosPont = If(String.IsNullOrEmpty(OrvosAdatok.Nev), -1, OrvosAdatok.Nev.LastIndexOf(" "))
						If PosPont > -1 Then
							csNev = OrvosAdatok.Nev.Substring(0, PosPont)
							kNev = OrvosAdatok.Nev.Substring(PosPont + 1)
						Else
							csNev = OrvosAdatok.Nev
							kNev = ""
						End If

						If FieldName = "ORV_KNEV" Then
							FormData(ii) = kNev
						Else
							FormData(ii) = csNev
						End If
					Case "ORV_PECSET_NEV"
						If NucleusApp.LoggedInUser.UserLevel = 1 Then
							FormData(ii) = OrvosAdatok.PecsetSzam & ", " & OrvosAdatok.Nev
						End If
					Case "ORV_BELYEG", "VIZSG_ORV"

						If NucleusApp.LoggedInUser.UserLevel = 1 Then
							FormData(ii) = OrvosAdatok.PecsetSzam
						End If


					Case "INT_AGAZATI_AZON"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.Azonosito
					Case "INT_ANTSZ_ENG"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.ANTSZEng
					Case "INT_NEVE"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.Nev
					Case "INT_NYILVTSZAM"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.NyilvTartSzam
					Case "INT_CIME"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.Irszam & " " & NucleusApp.SzolgaltatoAdatok.Telepules & ", " & NucleusApp.SzolgaltatoAdatok.Cimsor
					Case "INT_CIM_TELEPULES"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.Telepules
					Case "INT_CIME_L1"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.Irszam & " " & NucleusApp.SzolgaltatoAdatok.Telepules
					Case "INT_CIME_L2"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.Cimsor
					Case "INT_TELEFON"
						FormData(ii) = NucleusApp.SzolgaltatoAdatok.Telefon

					Case Else

						' Handles generic "Control<-Value" fields. "<-Prop" with an empty control
						' part returns the panel's value for Prop. "Ctl<-Val" sets Ctl to Val,
						' using the combo setter for a ComboBox, and returns an empty string. The
						' specific "<-" names above are matched before this branch.
						PosPont = CType(FieldName, String).IndexOf("<-")

						If PosPont > -1 AndAlso ReportPanel IsNot Nothing Then  'Az properted nemüres connectiont kap

							Dim ControlName As String = FieldName.Substring(0, PosPont)
							Dim PropName As String = FieldName.Substring(PosPont + 2)

							If ControlName = "" Then  'Az actionben lévő control

								FormData(ii) = ReportPanel.GetControlValue(PropName)

							Else

								If TypeOf ReportPanel.GetControl(ControlName, False) Is ComboBox Then
									ReportPanel.SetComboValue(ControlName, PropName)
								Else
									ReportPanel.SetControlValue(ControlName, PropName)
								End If
								FormData(ii) = ""
							End If
						Else
							FormData(ii) = ""
						End If
				End Select

				' When the entry carries more than the name, e.g. "TITLE,10" (8 characters), the
				' value is padded with spaces or cut to 8 + 3 = 11 characters. A Nothing slot
				' becomes 11 spaces.
				If FieldName.Length < FormFields(ii).Length Then
					FormData(ii) = (FormData(ii) & Space(FormFields(ii).Length + 3)).Substring(0, FormFields(ii).Length + 3)
				End If
			Next

			Return FormData
		Else
			Return Nothing
		End If
	End Function

#End Region
#Region "VIZSGÁLATI LAP műveletek"
	Friend Sub LazChanged(Ctl As Control)


		' The reset comes first so that a corrected value clears an earlier highlight.
		Ctl.BackColor = Color.White

		' At most the first 4 characters are checked. CLng rounds half to even
		' before comparing, so a value rounding to 38 turns yellow and 39 or more turns red.
		If IsNumeric(Mid(Ctl.Text, 1, 4)) Then
			If CLng(Mid(Ctl.Text, 1, 4)) > 37 Then Ctl.BackColor = Color.Yellow
			' This test runs after the yellow one so that red overrides yellow for higher values.
			If CLng(Mid(Ctl.Text, 1, 4)) > 38 Then Ctl.BackColor = Color.Red
		End If

	End Sub

	Friend Sub VernyomasChanged(Ctl As Control)

		' As in the other handlers, the background goes back to white before the test, so
		' non-numeric text always ends up white.
		Ctl.BackColor = Color.White
		' Expects a "SSS/DDD" layout, e.g. "150/085"; up to 3 characters are read after the
		' separator, and text without both numeric parts stays white. Systolic above 140 or
		' diastolic above 90 turns yellow.
		If IsNumeric(Mid(Ctl.Text, 1, 3)) And IsNumeric(Mid(Ctl.Text, 5, 3)) Then
			' Either value alone is enough: "120/095" turns yellow because of the diastolic 95.
			If CLng(Mid(Ctl.Text, 1, 3)) > 140 Or CLng(Mid(Ctl.Text, 5, 3)) > 90 Then Ctl.BackColor = Color.Yellow
		End If
	End Sub

	Friend Sub PulzusChanged(Ctl As Control)
		Ctl.BackColor = Color.White
		' Up to the first three characters are read as the pulse, e.g. "055". Anything outside 60–90
		' turns red.
		If IsNumeric(Mid(Ctl.Text, 1, 3)) Then
			' With "55" the value is below 60 and turns red. With "72" the background stays white.
			If CLng(Mid(Ctl.Text, 1, 3)) < 60 Or CLng(Mid(Ctl.Text, 1, 3)) > 90 Then Ctl.BackColor = Color.Red
		End If
	End Sub
#End Region
End Class
