' Fills document form fields with patient, record, doctor and provider data. CollectFormData walks
' a list of field specifications and uses the name before the first comma to pick a value source:
' the patient loaded once by root ID, the record given by ParentID, the doctor and provider
' settings, or the open form panel. A few names write text into the panel or its host form instead
' of returning a value. Names containing "<-" read or set panel controls generically. The returned
' array is index-aligned with the input list, and entries that carry extra parameters are padded
' with spaces to a fixed width.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusGP

#Region "PDF form"

  ''' <summary>
  ''' Dokumentum mezők feltöltése a megadott adatok alapján
  ''' </summary>
  ''' <param name="ReportPanel">A dokumentum űrlap panel objektum</param>
  ''' <param name="FormFields">Kitöltendő űrlap mezők listája, elemenként vesszővel elválasztva: [mező neve],[további paraméterek].
  '''                          Ha a mező neve után további paraméter is áll, akkor az értéket szóközökkel kiegészítve adjuk vissza.</param>
  ''' <param name="RecordID">A törzskarton rekord azonosító</param>
  ''' <param name="ParentID">aktuális vagy törzskartonban tárolt vizsgálat rekord azonosító</param>
  Friend Function CollectFormData(ReportPanel As telroZo.Common.nedForms.nedFormPanel,
                                  FormFields As List(Of String), Title As String, RecordID As Long, RootID As Long, ParentID As Long) As String()
    ' An empty field list returns Nothing rather than an empty array, so callers must check for
    ' Nothing.
    If FormFields.Count > 0 Then
      ' VB array bounds are upper bounds, so this array has Count+1 elements; the last one is
      ' never assigned and stays Nothing.
      Dim Data(FormFields.Count) As String
      ' The patient is read once and reused by every patient-data case below, so each case avoids
      ' a separate database lookup.
      Dim p As Person = Person.GetPerson(RootID, True)
      ' The doctor-name split and the generic "<-" branch both use pos, and each sets it before
      ' reading it.
      Dim pos As Integer = -1

      ' Padding happens after the Select for each entry that has text after its name: the value is
      ' padded and cut to the entry's full length plus 3. For example, "NEME,x" has 6 characters,
      ' so "Férfi" becomes "Férfi" followed by four spaces, and an entry left as Nothing becomes
      ' nine spaces.
      For i As Integer = 0 To FormFields.Count - 1
        ' Only the text before the first comma selects the case; the rest of the entry affects
        ' nothing but the padding width.
        Dim Field As String = Split(FormFields(i), ",")(0)
        Select Case Field
          Case "TITLE"
            Data(i) = Title
          Case "NAPLOSSZ"
            ' The record key comes from the Data row whose ID is ParentID; Str adds a leading
            ' space for non-negative numbers, which SQL ignores.
            Data(i) = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & Str(ParentID))
          Case "MAI_DATUM"
            Data(i) = Date.Today.ToString("yyyy.MM.dd")
          Case "ERV90N"
            ' The validity end date is always ninety days after today, in the same yyyy.MM.dd
            ' format as MAI_DATUM.
            Data(i) = "Érvényes: " & Date.Today.AddDays(90).ToString("yyyy.MM.dd") & " -ig."
          Case "KELT_TELEP"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Telepules
          Case "KELTEZES"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Date.Today.ToString("yyyy.MM.dd")
          Case "MAI_DATUM_IDO"
            Data(i) = Date.Now().ToString("yyyy.MM.dd HH:mm")
          Case "TERKAT"
            ' TERKAT comes from the _TERKAT attribute of the Record element in the XML stored for
            ' ParentID.
            Data(i) = XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML(ParentID), "Record", "_TERKAT")

          Case "BETEG_NEVE"
            Data(i) = p.Nev
          Case "CSAL_NEV"
            Data(i) = p.CsaladiNev
          Case "KER_NEV"
            Data(i) = p.KeresztNev
          Case "NEME"
            ' Any sex code other than "1", including an empty one, yields the female text.
            Data(i) = If(p.Nem = "1", "Férfi", "Nő")
          Case "NEME_E"
            Data(i) = If(p.Nem = "1", "Férfi / Male", "Nő / Female")
          Case "SZUL_NEVE"
            Data(i) = p.SzulNev
          Case "FOGLALKOZASA"
            Data(i) = p.Foglalkozas
          Case "BELEP_DAT"
            ' The opening date of the patient's Törzskarton-type card is reformatted only when it
            ' has exactly 8 characters: characters 1–4, 5–6 and 7–8 are joined with dots.
            ' Otherwise the entry stays Nothing.
            Dim d As String = NucleusApp.DBConn.RunScalarQry("SELECT DateOpen FROM Kartonok WHERE Root=" & RootID & " AND Type like 'Törzskarton%'")
            If d IsNot Nothing AndAlso d.Length = 8 Then
              Data(i) = d.Substring(0, 4) & "." & d.Substring(4, 2) & "." & d.Substring(6, 2)
            End If
          Case "MUNKHELY_NEVCIM"
            ' Only the workplace XML row with type MH and key '1' is read, and its placeholders
            ' are filled in order from MUNKAHELY, IR_SZAM, HELYSEG and CIMSOR1.
            Dim x As String = NucleusApp.DBConn.RunScalarQry("SELECT [XML] FROM XMLSD WHERE PID=" & RootID & " And XTY='MH' AND [KEY]='1'")
            Data(i) = XmlFunctions.GetXMLAttributesFormatted(x, "Record", "{0} ({1} {2}, {3})", {"MUNKAHELY", "IR_SZAM", "HELYSEG", "CIMSOR1"})
          Case "SZUL_HELY"
            Data(i) = p.SzulHely
          Case "SZUL_IDO"
            Data(i) = p.SzulIdo
          Case "SZUL_EV"
            ' The birth year is taken as the first four characters of the birth date string.
            Data(i) = Mid(p.SzulIdo, 1, 4)
          Case "ALLAMP"
            Data(i) = p.Allampolg
          Case "NEMZETISEG"
            Dim x As String = NucleusApp.DBConn.GetDataXML(RootID, "SzemAdatok")
            Data(i) = XmlFunctions.GetXMLAttribute(x, "ALLAMPOLGARSAG")
          Case "ELETKOR"
            Data(i) = p.Eletkor(DateIntervals.Year)
          Case "TAJ_SZAM"
            Data(i) = DataModel.Base.TAJ.ToTaj11(p.TAJ)
          Case "IR_SZAM", "LC_IRSZ"
            Data(i) = p.Irszam
          Case "LC_TELEP"
            Data(i) = p.LcTelepules
          Case "LC_CIMSOR"
            Data(i) = p.LcCimsor
          Case "LAKCIM"
            Data(i) = Replace(p.Lakcim, vbNewLine, " ")
          Case "LAKCIM_L1"
            ' The address is split on line breaks. L1 is filled only when the address is longer
            ' than 3 characters. L2 also requires a line break, so that Split is sure to return a
            ' second element.
            If p.Lakcim.Length > 3 Then Data(i) = Split(p.Lakcim, vbNewLine)(0) Else Data(i) = ""
          Case "LAKCIM_L2"
            If p.Lakcim.Length > 3 AndAlso p.Lakcim.Contains(vbNewLine) Then Data(i) = Split(p.Lakcim, vbNewLine)(1) Else Data(i) = ""
          Case "ALL_LAKCIM"
            Data(i) = Replace(p.AllLakcim, vbNewLine, " ")

          Case "IDG_LAKCIM"
            Data(i) = Replace(p.TartozkHely, vbNewLine, " ")
          Case "TELEFON"
            Data(i) = p.Telefon
          Case "EMAIL"
            Data(i) = p.Email
          Case "ANYJA_NEVE"
            Data(i) = p.AnyjaNeve

          Case "DBNO1"
            Data(i) = GetAktualisFirstBNO(ParentID)

          Case "BNO<-1"
            ' This case returns no value: it puts the first current diagnosis code into the
            ' panel's BNO control and leaves the entry Nothing.
            If ReportPanel IsNot Nothing Then ReportPanel.SetControlValue("BNO", GetAktualisFirstBNO(ParentID))

          Case "TER.ELL<-I"
            ' A report form gets the text on its TERULET_ELL element, if that element exists. Any
            ' other host form is treated as an RTFDocument and gets the text in its TEK field. The
            ' entry itself stays Nothing.
            If TypeOf CType(ReportPanel, Control).FindForm Is telroZo.Common.nedReports.nedReportForm Then
              Dim e As Control = CType(CType(ReportPanel, Control).FindForm(), telroZo.Common.nedReports.nedReportForm).GetReportElement("TERULET_ELL")
              If e IsNot Nothing Then e.Text = "Területi ellátásra kötelezett"
            Else
              CType(CType(ReportPanel, Control).FindForm(), RTFDocument).SetTextField("TEK", "Területi ellátásra kötelezett")
            End If
          Case "TER.ELL<-N"
            If TypeOf CType(ReportPanel, Control).FindForm Is telroZo.Common.nedReports.nedReportForm Then
              Dim e As Control = CType(CType(ReportPanel, Control).FindForm(), telroZo.Common.nedReports.nedReportForm).GetReportElement("TERULET_ELL")
              If e IsNot Nothing Then e.Text = "Területi ellátásra NEM kötelezett"
            Else
              CType(CType(ReportPanel, Control).FindForm(), RTFDocument).SetTextField("TEK", "Területi ellátásra NEM kötelezett")
            End If

          Case "DIAG1"
            Data(i) = GetAktualisFirstDiag(ParentID)
          Case "VIZSG_DIAGLIST"
            Data(i) = NucleusApp.FormatDiagList(DataModel.Kartonok.VizsgalatiLap.GetAktualisDiagList(ParentID), True)
          Case "KRON_DIAGLIST"
            ' KRON_DIAGLIST and KRONIKUS_DIAGLIST format the same list and differ only in the flag
            ' passed to the formatter.
            Data(i) = FormatKronbetegsList(Person.GetKronbetegsList(RootID, 0), False)
          Case "KRONIKUS_DIAGLIST"
            Data(i) = FormatKronbetegsList(Person.GetKronbetegsList(RootID, 0), True)

          Case "ALL_GYOGYSZEREK"
            Data(i) = GyszerLists.CreateAllSimpleGyszList(NucleusApplication.CreateAllGyogyszerList(RootID, False))
          Case "ALL_GYOGYSZ_LIST"
            Data(i) = GyszerLists.CreateAllGyListRTF(Nothing, NucleusApplication.CreateAllGyogyszerList(RootID, False))

          Case "PANASZ"
            Data(i) = DataModel.Kartonok.VizsgalatiLap.GetPanaszok(ParentID, True)
          Case "VELEMENY"
            Data(i) = DataModel.Kartonok.VizsgalatiLap.GetOrvosiVelemeny(ParentID, True)
          Case "VIZSGALATILAP_OSSZ"
            ' The summary RTF uses the GUI's default RTF document font family, with the size
            ' rounded to a whole number by CInt.
            Data(i) = DataModel.Kartonok.VizsgalatiLap.GetVizsgLapRtf(RootID, ParentID, Nothing, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))

          Case "GONDOZASOK"
            Data(i) = FormatGondozasokList(NucleusApplication.CreateGondozasokList(RootID), True)
          Case "KORELOZMENYEK"
            Data(i) = GetKorelozmenyStr(RootID, True)
          Case "ALAPSTATUSZ"
            Data(i) = FormatAlapstatuszRTF(DataModel.Person.GetLastStatus(RootID), Nothing)

          Case "AKT_GYSZEREK"
            Data(i) = NucleusApp.FormatGyszerList("Aktuálisan rendelt gyógyszerek, készítmények", DataModel.Kartonok.VizsgalatiLap.FelirtGyogyszerList(ParentID), True)
          Case "AKT_TERAPIA"
            Data(i) = DataModel.Kartonok.VizsgalatiLap.GetTerapia(ParentID, False)

          Case "ALLERG"
            ' ALLERG gives a single line joined by "; ", while ALLERGIAK passes True and puts each
            ' item on its own line.
            Data(i) = FormatAllergiakList(Person.GetAllergiakList(RootID), False, "; ")
          Case "ALLERGIAK"
            Data(i) = FormatAllergiakList(Person.GetAllergiakList(RootID), True, vbNewLine)

          Case "ORV_NEVE"
            Data(i) = OrvosInfo.Nev
          Case "ORV_CSNEV", "ORV_KNEV"
            Dim knev As String
            Dim pos2 As String
            ' The doctor's name is split at the last space. For example, "A B C" gives "A B" for
            ' ORV_CSNEV and "C" for ORV_KNEV. A name with no space, or an empty name, goes wholly
            ' to ORV_CSNEV with an empty ORV_KNEV.
            If Not String.IsNullOrEmpty(OrvosAdatok.Nev) Then pos = OrvosAdatok.Nev.LastIndexOf(" ") Else pos = -1
            If pos > -1 Then
              pos2 = OrvosAdatok.Nev.Substring(0, pos)
              knev = OrvosAdatok.Nev.Substring(pos + 1)
            Else
              pos2 = OrvosAdatok.Nev
              knev = ""
            End If

            If Field = "ORV_KNEV" Then
              Data(i) = knev
            Else
              Data(i) = pos2
            End If

          Case "ORV_PECSET_NEV"
            Data(i) = OrvosInfo.ToString
          Case "ORV_BELYEG", "VIZSG_ORV"
            ' ORV_BELYEG and VIZSG_ORV both return the doctor's stamp number.
            Data(i) = OrvosInfo.PecsetSzam
          Case "TITULUS"
            Data(i) = OrvosInfo.Titulus

          Case "INT_AGAZATI_AZON"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Azonosito
          Case "INT_ANTSZ_ENG"
            Data(i) = NucleusApp.SzolgaltatoAdatok.ANTSZEng
          Case "INT_NEVE"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Nev
          Case "INT_NYILVTSZAM"
            Data(i) = NucleusApp.SzolgaltatoAdatok.NyilvTartSzam
          Case "INT_CIME"
            ' INT_CIME reads "postcode town, street line"; INT_CIME_L1 and INT_CIME_L2 give the
            ' same pieces split over two lines.
            Data(i) = NucleusApp.SzolgaltatoAdatok.Irszam & " " & NucleusApp.SzolgaltatoAdatok.Telepules & ", " & NucleusApp.SzolgaltatoAdatok.Cimsor
          Case "INT_IRSZAM"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Irszam
          Case "INT_CIM_TELEPULES"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Telepules
          Case "INT_CIME_L1"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Irszam & " " & NucleusApp.SzolgaltatoAdatok.Telepules
          Case "INT_CIME_L2"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Cimsor
          Case "INT_TELEFON"
            Data(i) = NucleusApp.SzolgaltatoAdatok.Telefon

          Case "NOVER_NEVE"
            Data(i) = Asszisztens


          Case "OLTASOK"
            ' The vaccination list is built from a newly loaded Törzskarton for the root record.
            Data(i) = FormatOltasokRtf(Nothing, New DataModel.Kartonok.Torzskarton(RootID, True))
          Case "ALL_SEGESZK_IG"
            Data(i) = GyszerLists.CreateAllSegEszkListRTF(Nothing, Person.AllSegedeszkList(RootID))
          Case "GYOGYSZERELES"
            Data(i) = GyszerLists.CreateGyogyszerelesListRTF(CreateGyogyszerelesList(RootID))

          Case Else
            ' Ha tartalmaz „<-” kifejezést: ha a bal oldal üres, akkor a jobb oldalon megadott nevű objektum értékét adjuk vissza,
            ' egyébként a bal oldali nevű objektumba írjuk a jobb oldalon álló értéket:
            pos = Field.IndexOf("<-")
            ' With "<-" and a panel present, an empty left side reads a control: "<-DATUM" returns
            ' the value of control DATUM. Otherwise the right side is written as a literal into
            ' the control named on the left: "MEGJ<-igen" stores "igen" in MEGJ, through
            ' SetComboValue when MEGJ is a ComboBox. In that case the entry becomes "".
            Dim FieldName, ObjectName As String
            If pos > -1 AndAlso ReportPanel IsNot Nothing Then
              FieldName = Field.Substring(0, pos)
              ObjectName = Field.Substring(pos + 2)
              If FieldName = "" Then
                Data(i) = ReportPanel.GetControlValue(ObjectName)
              Else
                If TypeOf ReportPanel.GetControl(FieldName, False) Is ComboBox Then
                  ReportPanel.SetComboValue(FieldName, ObjectName)
                Else
                  ReportPanel.SetControlValue(FieldName, ObjectName)
                End If
                Data(i) = ""
              End If
            Else
              ' An unknown name without "<-", or any field when no panel is given, yields an empty
              ' string.
              Data(i) = ""
            End If
        End Select

        ' Ha kell: szóközökkel kiegészítjük
        If Field.Length < FormFields(i).Length Then Data(i) = (Data(i) & New String(CChar(" "), FormFields(i).Length + 3)).Substring(0, FormFields(i).Length + 3)
      Next
      ' The array comes back one element longer than FormFields, and positions 0 to Count-1 match
      ' the input entries.
      Return Data
    Else
      Return Nothing
    End If
  End Function

#End Region

End Class
