' Fills report form fields for one record and colours input controls by their numeric content.
' CollectFormData takes the code before the first comma of each field entry and builds a string
' array in the same order. Its values come from the person loaded by RootID, the record under
' ParentID, provider and doctor settings, database lookups or the report panel's own controls.
' LazChanged, VernyomasChanged and PulzusChanged each reset a control to white, then set yellow or
' red from fixed limits on the leading characters of its text. FormatOltasokRtf turns a table into
' RTF text for the OLTASOK field.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

Partial Public Class NucleusCO

    ''' <summary>
    ''' Returns a String array with one entry per FormFields item at the same index, or Nothing when
    ''' the list is empty, so callers must handle both results.
    ''' </summary>
    Friend Function CollectFormData(ByVal ReportPanel As nedFormPanel, ByVal FormFields As List(Of String), ByVal Title As String, ByVal RecordID As Long, RootID As Long, ParentID As Long) As Object
        If FormFields.Count > 0 Then
            Dim R(FormFields.Count - 1) As String
            Dim Field As String
            ' Person is loaded once, before the loop, from RootID, whether or not any field code
            ' uses it.
            Dim Person = Common.DataModel.Person.GetPerson(RootID, True)

            For i = 0 To FormFields.Count - 1
                ' Only the text before the first comma selects the value; the rest of the entry
                ' matters only for the padding step at the end of the loop.
                Field = Split(FormFields(i), ",")(0)
                Select Case Field
                    Case "TITLE"
                        R(i) = Title
                    Case "NAPLOSSZ"
                        R(i) = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & Str(ParentID))
                    Case "MAI_DATUM"
                        R(i) = Date.Today.ToString("yyyy.MM.dd")
                    Case "ERV90N"
                        R(i) = "Érvényes: " & Date.Today.AddDays(90).ToString("yyyy.MM.dd") & " -ig."
                    Case "KELT_TELEP"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Telepules
                    Case "KELTEZES"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Date.Today.ToString("yyyy.MM.dd")
                    Case "MAI_DATUM_IDO"
                        R(i) = Date.Now.ToString("yyyy.MM.dd HH:mm")
                    Case "BETEG_NEVE", "NEVE"
                        R(i) = Person.Nev
                    Case "CSAL_NEV"
                        R(i) = Person.CsaladiNev
                    Case "KER_NEV"
                        R(i) = Person.KeresztNev
                    Case "TORZSSZ"
                        R(i) = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" + RootID.ToString + " AND RecordType='DolgMunkh'")
                    Case "FOGLALKOZASA", "BEOSZTAS"
                        R(i) = Person.Foglalkozas
                    Case "MUNKAHELY_NEVCIM"
                        Dim Data = NucleusApp.DBConn.RunSqlToRow("SELECT D1.RecordKey, D2.XML FROM Kartonok K INNER JOIN Data D1 ON K.ExtraID=D1.ID ANd K.Root=" + RootID.ToString + " AND K.Type LIKE 'Törzskarton%' INNER JOIN Data D2 ON D1.ID=D2.Root AND D2.RecordType='Cim' AND D2.RecordKey='Székhely'")
                        ' The row needs at least two columns and a non-empty XML column; otherwise
                        ' R(i) stays Nothing, which the padding step's concatenation treats as
                        ' empty.
                        If Data IsNot Nothing AndAlso Data.Length > 1 AndAlso Not String.IsNullOrEmpty(Data(1)) Then
                            R(i) = Data(0) & ", " & Common.XmlFunctions.GetXMLAttributesFormatted(Data(1), "Record", "({0} {1}, {2} {3})", "IR_SZAM", "HELYSEG", "CIMSOR1", "CIMSOR2")
                        End If
                    Case "MUNKALTATO"
                        R(i) = NucleusApp.DBConn.RunScalarQry("SELECT D1.RecordKey FROM Kartonok K INNER JOIN Data D1 ON K.ExtraID=D1.ID ANd K.Root=" + RootID.ToString + " AND K.Type LIKE 'Törzskarton%'")
                    Case "NEME"
                        ' Only the exact text "1" gives "Férfi"; any other value, empty included,
                        ' gives "Nő".
                        If Person.Nem = "1" Then
                            R(i) = "Férfi"
                        Else
                            R(i) = "Nő"
                        End If
                    Case "SZUL_NEVE"
                        R(i) = Person.SzulNev
                    Case "SZUL_HELY"
                        R(i) = Person.SzulHely
                    Case "SZUL_IDO"
                        R(i) = Person.SzulIdo
                    Case "SZ_EV"
                        ' SZ_EV, SZ_HONAP and SZ_NAP cut Person.SzulIdo by fixed positions
                        ' (characters 1–4, 6–7 and 9–10). SZ_HONAP converts its two characters to
                        ' a number used as an index into Lists.Honapok, and SZ_NAP appends a dot.
                        R(i) = Mid(Person.SzulIdo, 1, 4)
                    Case "SZ_HONAP"
                        R(i) = Common.DataModel.Lists.Honapok(Convert.ToInt16(Mid(Person.SzulIdo, 6, 2)))
                    Case "SZ_NAP"
                        R(i) = Mid(Person.SzulIdo, 9, 2) + "."
                    Case "NEMZETISEG"
                        Dim SzemAdatok = NucleusApp.DBConn.GetDataXML("Root=" & RootID & " And RecordType='SzemAdatok'")
                        R(i) = XmlFunctions.GetXMLAttribute(SzemAdatok, "ALLAMPOLGARSAG")
                    Case "ELETKOR"
                        R(i) = Person.Eletkor(DataModel.DateIntervals.Year)
                    Case "TAJ_SZAM"
                        R(i) = DataModel.Base.TAJ.ToTaj11(Person.TAJ)
                    Case "LAKCIM"
                        ' CRLF pairs become spaces so a multi-line address prints on one line;
                        ' lone CR or LF characters remain.
                        R(i) = Replace(Person.Lakcim, Chr(13) + Chr(10), " ")
                    Case "LAKCIM_L1"
                        ' Addresses of three characters or fewer give an empty value; otherwise
                        ' the first CRLF-separated line is used, which is the whole text when
                        ' there is no CRLF.
                        If Person.Lakcim.Length > 3 Then R(i) = Split(Person.Lakcim, Chr(13) + Chr(10))(0) Else R(i) = ""
                    Case "LAKCIM_L2"
                        ' The second line is taken only when a CRLF is present; any third line is
                        ' dropped.
                        If Person.Lakcim.Length > 3 AndAlso Person.Lakcim.Contains(Chr(13) + Chr(10)) Then R(i) = Split(Person.Lakcim, Chr(13) + Chr(10))(1) Else R(i) = ""
                    Case "ALL_LAKCIM"
                        R(i) = Replace(Person.AllLakcim, Chr(13) + Chr(10), " ")
                    Case "IDG_LAKCIM"
                        R(i) = Replace(Person.TartozkHely, Chr(13) + Chr(10), " ")
                    Case "ANYJA_NEVE"
                        R(i) = Person.AnyjaNeve
                    Case "DBNO1", "DIAG1"
                        R(i) = GetAktualisFirstDiag(ParentID)
                    Case "VIZSG_DIAGLIST"
                        R(i) = FormatDiagList(GetAktualisDiagList(ParentID))
                    Case "KRONIKUS_DIAGLIST"
                        R(i) = FormatKronbetegsList(GetKronbetegsList(RootID))
                    Case "PANASZ"
                        R(i) = GetPanaszokRTF(ParentID)
                    Case "VELEMENY"
                        R(i) = GetOrvosiVelemenyRTF(ParentID)
                    Case "KORELOZMENYEK"
                        R(i) = GetKorelozmenyRTF(RootID)
                    Case "ALAPSTATUSZ"
                        R(i) = GetAlapstatuszRTF(RootID)
                    Case "AKT_GYSZEREK"
                        R(i) = NucleusApp.FormatGyszerList("Aktuálisan rendelt gyógyszerek, készítmények", DataModel.Kartonok.VizsgalatiLap.FelirtGyogyszerList(ParentID), True)
                    Case "AKT_TERAPIA"
                        R(i) = DataModel.Kartonok.VizsgalatiLap.GetTerapia(ParentID, False)
                    Case "ALLERGIAK"
                        R(i) = FormatAllergiakList(GetAllergiakList(RootID))
                    Case "OLTASOK"
                        R(i) = FormatOltasokRtf(NucleusApplication.CreateOltasokList(RootID))
                    Case "ORV_NEVE"
                        ' A logged-in user with UserLevel 2 supplies the doctor data from its own
                        ' OrvosInfo; every other level falls back to OrvosAdatok.
                        R(i) = If(NucleusApp.LoggedInUser.UserLevel = 2, NucleusApp.LoggedInUser.OrvosInfo.Nev, OrvosAdatok.Nev)
                    Case "ORV_BELYEG", "VIZSG_ORV"
                        R(i) = If(NucleusApp.LoggedInUser.UserLevel = 2, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam, OrvosAdatok.PecsetSzam)
                    Case "INT_AGAZATI_AZON"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Azonosito
                    Case "INT_ANTSZ_ENG"
                        R(i) = NucleusApp.SzolgaltatoAdatok.ANTSZEng
                    Case "INT_NEVE"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Nev
                    Case "INT_NYILVTSZAM"
                        R(i) = NucleusApp.SzolgaltatoAdatok.NyilvTartSzam
                    Case "INT_CIME"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Irszam & " " & NucleusApp.SzolgaltatoAdatok.Telepules & ", " & NucleusApp.SzolgaltatoAdatok.Cimsor
                    Case "INT_IRSZAM"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Irszam
                    Case "INT_CIM_TELEPULES"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Telepules
                    Case "INT_CIME_L1"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Irszam & " " & NucleusApp.SzolgaltatoAdatok.Telepules
                    Case "INT_CIME_L2"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Cimsor
                    Case "INT_TELEFON"
                        R(i) = NucleusApp.SzolgaltatoAdatok.Telefon
                    Case Else
                        ' An unrecognised code containing "<-" addresses the report panel.
                        ' "<-Name" reads control Name's value into the result, while "Name<-Value"
                        ' writes Value into control Name (through SetComboValue for a ComboBox)
                        ' and leaves the result empty. Because Field stops at the first comma,
                        ' Value cannot contain one.
                        Dim Pos As Integer = Field.IndexOf("<-")
                        If Pos > -1 Then
                            Dim Param1 As String = Field.Substring(0, Pos)
                            Dim Param2 As String = Field.Substring(Pos + 2)
                            If Param1 = "" Then
                                R(i) = ReportPanel.GetControlValue(Param2)
                            Else
                                If TypeOf ReportPanel.GetControl(Param1, False) Is ComboBox Then
                                    ReportPanel.SetComboValue(Param1, Param2)
                                Else
                                    ReportPanel.SetControlValue(Param1, Param2)
                                End If
                                R(i) = ""
                            End If
                        Else
                            R(i) = ""
                        End If
                End Select
                ' An entry that had a comma is padded with spaces or cut to its full length plus
                ' three. For "NEME,xxxxx" (10 characters) with value "Férfi", the result is
                ' "Férfi" plus eight spaces, 13 characters in all.
                If Field.Length < FormFields(i).Length Then
                    R(i) = (R(i) & New String(" "c, FormFields(i).Length + 3)).Substring(0, FormFields(i).Length + 3)
                End If
            Next
            Return R
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' At most the first four characters are compared as a whole number after CLng.
    ''' </summary>
    Friend Sub LazChanged(ByVal Ctl As Control)
        ' Text shorter than four characters is used whole. CLng rounds a fraction to the nearest
        ' whole number before comparing, so a value just under a limit can round across it. Text
        ' "39" passes both checks, so yellow is set and then replaced by red, while "38" stays
        ' yellow.
        Ctl.BackColor = Color.White
        If IsNumeric(Mid(Ctl.Text, 1, 4)) Then
            If CLng(Mid(Ctl.Text, 1, 4)) > 37 Then Ctl.BackColor = Color.Yellow
            If CLng(Mid(Ctl.Text, 1, 4)) > 38 Then Ctl.BackColor = Color.Red
        End If
    End Sub

    Friend Sub VernyomasChanged(ByVal Ctl As Control)
        ' The text needs at least seven characters, with numbers at positions 0–2 and 4–6; the
        ' character between them is not checked. "145/095" turns yellow because 145 exceeds 140,
        ' while "150/85" has only six characters and stays white. Only yellow is ever set here.
        Ctl.BackColor = Color.White
        If Ctl.Text.Length >= 7 AndAlso (IsNumeric(Ctl.Text.Substring(0, 3)) And IsNumeric(Ctl.Text.Substring(4, 3))) Then
            If CLng(Ctl.Text.Substring(0, 3)) > 140 Or CLng(Ctl.Text.Substring(4, 3)) > 90 Then Ctl.BackColor = Color.Yellow
        End If
    End Sub

    Friend Sub PulzusChanged(ByVal Ctl As Control)
        ' At most the first three characters are read. Empty text stays white because an empty
        ' string is not numeric; "58" and "120" both turn red, and "1205" is read as 120.
        Ctl.BackColor = Color.White
        If IsNumeric(Ctl.Text.Substring(0, Math.Min(3, Ctl.Text.Length))) Then
            If CLng(Ctl.Text.Substring(0, Math.Min(3, Ctl.Text.Length))) < 60 Or CLng(Ctl.Text.Substring(0, Math.Min(3, Ctl.Text.Length))) > 90 Then Ctl.BackColor = Color.Red
        End If
    End Sub

    Private Function FormatOltasokRtf(ByVal DTS As DataTable) As String
        ' A missing table gives an empty string rather than an empty RTF table.
        If DTS Is Nothing Then Return String.Empty

        Dim T As New RTFTable(DTS.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1)
        ' Four column headers are set on a Courier New, size 8 table built with the A4P1 default.
        ' The text returned is whatever GenerateNextPage produces when passed Nothing.
        T.SetColumns("Dátum", "Oltóanyag", "Olt.a. száma", "Megjegyzés")
        T.SetColumnsWidths(0, 11, 31, 17, 34)
        Return T.GenerateNextPage(Nothing)
    End Function

End Class
