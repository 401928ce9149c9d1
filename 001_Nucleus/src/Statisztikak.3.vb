' Builds practice statistics reports: counts of open BNO codes starting with C or D0, grouped by
' three-character code, sex and under-65 status; counts of patients with open care records per
' care code; and BNO-group tables by sex and age band in four layouts. Each report loads patient
' data from the database or from NucleusApp helpers, parses list items out of stored XML, and
' aggregates them into a DataTable or dictionary. The result is rendered as RTF and passed either
' to NucleusApp.ExtCallBackHandler as a Statisztika event or to ShowStat. DaganatosMegbet depends
' on AddRecToDaganatList to accumulate its rows, and each method disposes the tables it creates.
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports System.Xml
Imports telroZo.Nucleus.EESZT

Partial Public Class Statisztikak
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Counts open C and D0 diagnoses in two passes, first from each patient's own care and
    ''' chronic-disease lists, then from the care lists of the patient's examination sheets, and
    ''' emits one RTF table sorted by code.
    ''' </summary>
    Private Sub DaganatosMegbet()
        Cursor.Current = Cursors.WaitCursor
        Dim res As New DataTable
        ' Selects open (DateClose null) main cards with their personal data and optional care and
        ' chronic-disease XML; a logged-in Praxis of 0 adds no practice filter, any other value
        ' restricts to K.Prx. The LIKE on the raw XML is only a coarse text prefilter; the C / D0
        ' rule is applied again per list item below.
        Dim Betegek As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT K.Root, D1.XML AS Xml1, D2.XML AS Xml2, D3.XML As Xml3 FROM Kartonok K INNER JOIN Data D1 ON K.Root = D1.Root AND D1.RecordType='SzemAdatok' LEFT OUTER JOIN Data D2 ON K.ROOT = D2.Root AND D2.RecordType='Gondozasok' LEFT OUTER JOIN Data D3 ON K.ROOT = D3.Root AND D3.RecordType='KronBetegs' WHERE K.Type like 'Törzskarton%'{0} AND K.DateClose is null AND (D2.XML like '%BNO=""[CD]%' OR D3.XML like '%BNO=""[CD]%')", IIf(NucleusApp.LoggedInUser.Praxis = 0, "", $" AND K.Prx={NucleusApp.LoggedInUser.Praxis}")))
        ' Second source: care-list XML stored under a VizsgalatiLap card (joined via K2.RecordID)
        ' that shares the main card's Root, with the same open-card and practice filters as above.
        Dim Vizsgalatok As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT K1.Root, D1.XML AS Xml1, D2.XML AS Xml2 FROM Kartonok K1 INNER JOIN Kartonok K2 ON K1.Root = K2. Root AND K2.Type='VizsgalatiLap' INNER JOIN Data D1 ON K1.Root=D1.Root AND D1.RecordType='SzemAdatok' INNER JOIN Data D2 ON K2.RecordID = D2.Root AND D2.RecordType='Gondozasok' WHERE K1.Type like 'Törzskarton%'{0} AND K1.DateClose is null AND D2.XML like '%BNO=""[CD]%'", IIf(NucleusApp.LoggedInUser.Praxis = 0, "", $" AND K1.Prx={NucleusApp.LoggedInUser.Praxis}")))
        Dim ListItems As DataTable
        Dim SzulDate As String
        Dim Nem As String
        Dim _BNO As String
        Dim _K65 As Boolean
        Dim KronBetList As List(Of String)
        ' Per patient ID, a comma-joined string of the full BNO codes already counted; both passes
        ' share it, so a code found on the card and again on an examination sheet is counted once
        ' for that patient.
        Dim BetegList As New Dictionary(Of Long, String)

        res.Columns.Add("BNO", GetType(String))
        res.Columns.Add("Betegseg", GetType(String))
        res.Columns.Add("OSSZ", GetType(Integer))
        res.Columns.Add("FFI", GetType(Integer))
        res.Columns.Add("NO", GetType(Integer))
        res.Columns.Add("65ALATTI", GetType(Integer))
        ' Sorting the default view orders the RTF output by code, whatever order the rows were
        ' added in.
        res.DefaultView.Sort = "BNO"

        Dim ID As Long
        If Betegek IsNot Nothing Then
            For Each Beteg As DataRow In Betegek.Rows
                ID = CLng(Beteg(0))
                SzulDate = GetXMLAttribute(CStr(Beteg("Xml1")), "SZUL_IDO")
                ' Age is the number of whole years completed by today, so a patient counts as
                ' under 65 until the 65th birthday.
                _K65 = DataModel.Person.CalcEletkor(CDate(SzulDate), Today, DataModel.DateIntervals.Years) < 65
                ' Only the first character of NEM is kept; AddRecToDaganatList treats "1" as male
                ' and any other value as female.
                Nem = GetXMLAttribute(CStr(Beteg("Xml1")), "NEM")(0)

                If Not IsDBNull(Beteg("Xml2")) Then 'Gondozások lista elemei
                    ListItems = GetXMLAllListItems(CStr(Beteg("Xml2")), "Gondozások")
                    For Each BetegGond As DataRow In ListItems.Rows
                        ' Only care items with no GOND_VEGE value, i.e. still open, are counted.
                        If String.IsNullOrEmpty(CStr(BetegGond("GOND_VEGE"))) Then
                            _BNO = CStr(BetegGond("BNO"))
                            ' Accepts the whole C range but from D only codes beginning D0, so for
                            ' example D05 is counted and D10 is not.
                            If _BNO.StartsWith("C") OrElse _BNO.StartsWith("D0") Then
                                If BetegList.ContainsKey(ID) Then
                                    ' The test is a substring search on the joined string, so a
                                    ' code that appears inside an already recorded code is also
                                    ' treated as already counted.
                                    If Not BetegList(ID).Contains(_BNO) Then
                                        BetegList(ID) = $"{BetegList(ID)},{_BNO}"
                                        AddRecToDaganatList(res, _BNO, Nem, _K65)
                                    End If
                                Else
                                    BetegList.Add(ID, _BNO)
                                    AddRecToDaganatList(res, _BNO, Nem, _K65)
                                End If
                            End If
                        End If
                    Next

                    ListItems.Clear()
                    ListItems.Dispose()
                End If

                If Not IsDBNull(Beteg("Xml3")) Then 'Krón. lista elemei
                    ' Returns the BNO value of every chronic-disease list item; these items have
                    ' no end field, so all of them are treated as open.
                    KronBetList = GetXMLAllListItemsFormatted(CStr(Beteg("Xml3")), "KRON_BETEGSEGEK", "{0}", {"BNO"})
                    For Each _BNO In KronBetList
                        If _BNO.StartsWith("C") OrElse _BNO.StartsWith("D0") Then
                            If BetegList.ContainsKey(ID) Then
                                If Not BetegList(ID).Contains(_BNO) Then
                                    BetegList(ID) = $"{BetegList(ID)},{_BNO}"
                                    AddRecToDaganatList(res, _BNO, Nem, _K65)
                                End If
                            Else
                                BetegList.Add(ID, _BNO)
                                AddRecToDaganatList(res, _BNO, Nem, _K65)
                            End If
                        End If
                    Next
                End If
            Next

            Betegek.Clear()
            Betegek.Dispose()
        End If

        If Vizsgalatok IsNot Nothing Then
            ' The ID and per-patient values are recomputed for each row, because a patient appears
            ' once per matching examination sheet.
            For Each Beteg As DataRow In Vizsgalatok.Rows
                ID = CLng(Beteg(0))
                SzulDate = GetXMLAttribute(CStr(Beteg("Xml1")), "SZUL_IDO")
                _K65 = DataModel.Person.CalcEletkor(CDate(SzulDate), Today, DataModel.DateIntervals.Years) < 65
                Nem = GetXMLAttribute(CStr(Beteg("Xml1")), "NEM")(0)

                ' Xml2 comes from an inner join here, so unlike the first pass there is no DBNull
                ' check before parsing.
                ListItems = GetXMLAllListItems(CStr(Beteg("Xml2")), "Gondozások")
                For Each BetegGond As DataRow In ListItems.Rows
                    If String.IsNullOrEmpty(CStr(BetegGond("GOND_VEGE"))) Then
                        _BNO = CStr(BetegGond("BNO"))
                        If _BNO.StartsWith("C") OrElse _BNO.StartsWith("D0") Then
                            If BetegList.ContainsKey(ID) Then
                                If Not BetegList(ID).Contains(_BNO) Then
                                    BetegList(ID) = $"{BetegList(ID)},{_BNO}"

                                    AddRecToDaganatList(res, _BNO, Nem, _K65)
                                End If
                            Else
                                BetegList.Add(ID, _BNO)
                                AddRecToDaganatList(res, _BNO, Nem, _K65)
                            End If
                        End If
                    End If
                Next
                ListItems.Clear()
                ListItems.Dispose()
            Next

            Vizsgalatok.Clear()
            Vizsgalatok.Dispose()
        End If

        ' Columns map to BNO, name, total, male, female and under 65, in the order they were added
        ' to res.
        Dim Res1 As RTFTable = New RTFTable(res.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
        Res1.SetColumns({"BNO", "Betegség csoport neve", "Össz.", "Férfi", "Nő", "<65 év"})
        Res1.SetColumnsWidths({5, 61, -7, -7, -7, -7})
        Res1.PrintRowDividers = True
        NucleusApp.ExtCallBackHandler.Invoke(Me, New telroZo.Common.nedEventArgs(telroZo.Common.EventTypes.Statisztika, 0, Res1, "Daganatos betegségek előfordulása a praxishoz bejelentkezettek között"))
        res.Clear()
        res.Dispose()
    End Sub

    ''' <summary>
    ''' Adds one occurrence to the row of the code's three-character group, creating that row on
    ''' first use. Counts are per code, not per patient, so a patient with C501 and C509 adds 2 to
    ''' the C50 total.
    ''' </summary>
    Private Sub AddRecToDaganatList(Res As DataTable, BNO As String, Nem As String, K65 As Boolean)
        Dim Rec As DataRow()
        Dim nev As String
        Dim NewRec As DataRow

        ' Groups by the first three characters, so C509 becomes C50; a code shorter than three
        ' characters would make Substring throw.
        BNO = BNO.Substring(0, 3)
        ' At most one row per group can exist, because a row is only added when this lookup finds
        ' none.
        Rec = Res.Select($"BNO='{BNO}'")

        ' Indexes 2 to 5 are OSSZ, FFI, NO and 65ALATTI; the total always rises by one, and
        ' exactly one of the male and female columns rises with it.
        If Rec.Length > 0 Then
            Rec(0)(2) = CInt(Rec(0)(2)) + 1
            If Nem = "1" Then
                Rec(0)(3) = CInt(Rec(0)(3)) + 1
            Else
                Rec(0)(4) = CInt(Rec(0)(4)) + 1
            End If
            If K65 Then
                Rec(0)(5) = CInt(Rec(0)(5)) + 1
            End If
        Else
            ' Single quotes are doubled so the code can be embedded as an SQL string literal; the
            ' group name is fetched only once per new group.
            nev = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT NEV FROM BNO WHERE BNO='{BNO.Replace("'", "''")}'"))
            ' The new row starts with total 1 and zero sub-counts, then the same sex and age
            ' increments as above are applied, so a first male under-65 patient yields 1, 1, 0, 1.
            NewRec = Res.Rows.Add({BNO, nev, 1, 0, 0, 0})

            If Nem = "1" Then
                NewRec(3) = CInt(NewRec(3)) + 1
            Else
                NewRec(4) = CInt(NewRec(4)) + 1
            End If
            If K65 Then
                NewRec(5) = CInt(NewRec(5)) + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts care items that have not been closed, per care code (GOND_KOD), and counts the
    ''' distinct patients having at least one such item, then shows both as a plain RTF text
    ''' document.
    ''' </summary>
    Private Sub Gondozasok()
        Dim Betegek As DataTable = telroZo.Nucleus.NucleusApplication.CreateGondozasokListAll("0")
        Dim NemIgazoltGond As New List(Of String)
        Dim KronBetList As New Dictionary(Of String, Integer)
        Dim res As DataTable
        Dim ID As String, BNO As String, Gond_Vege As String
        Dim gn As Integer
        Dim NI As Boolean

        If Betegek IsNot Nothing Then
            For Each beteg As DataRow In Betegek.Rows
                res = GetXMLAllListItems(CStr(beteg("XML")), "Gondozások")
                If res IsNot Nothing Then
                    NI = False
                    ID = CStr(beteg(0))
                    For Each rec As DataRow In res.Rows
                        BNO = CStr(rec("GOND_KOD"))
                        Gond_Vege = CStr(rec("GOND_VEGE"))
                        ' An item counts as open when its GOND_VEGE does not begin with four
                        ' numeric characters: an empty value is open (length below 4), and so is
                        ' any value whose first four characters are not numeric.
                        If Gond_Vege.Length < 4 OrElse Not IsNumeric(Gond_Vege.Substring(0, 4)) Then
                            If KronBetList.ContainsKey(BNO) Then
                                gn = CInt(KronBetList.Item(BNO))
                                KronBetList.Item(BNO) = gn + 1
                            Else
                                KronBetList.Add(BNO, 1)
                            End If
                            ' NI records that this patient has at least one open item, so the
                            ' patient is added once however many open items they have.
                            NI = True
                        End If
                    Next

                    res.Clear()
                    res.Dispose()

                    If NI Then
                        ' A List is used as a set here; Contains keeps each patient ID in it at
                        ' most once.
                        If Not NemIgazoltGond.Contains(ID) Then
                            NemIgazoltGond.Add(ID)
                        End If
                    End If
                End If
            Next

            Betegek.Clear()
            Betegek.Dispose()
        End If
        Dim StatDoc As RtfWriter.RtfDocument = New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian, "Courier New", 10)
        Dim sd As RtfWriter.RtfParagraph = StatDoc.addParagraph()
        ' The first paragraph holds the distinct patient count; every open code with its item
        ' count goes into the second paragraph.
        sd.AddText("Összes gondozott beteg: " & NemIgazoltGond.Count & vbNewLine)
        sd = StatDoc.addParagraph()
        For Each De As KeyValuePair(Of String, Integer) In KronBetList
            sd.AddText($"{De.Key}: {De.Value}" & vbNewLine)
        Next
        KronBetList.Clear()
        NemIgazoltGond.Clear()
        ShowStat("A praxishoz bejelentkezett gondozott betegek száma", Nothing, StatDoc.render(), False)
    End Sub

    ''' <summary>
    ''' Renders BNO-group statistics from GetBNOStat in one of four layouts chosen by version. Each
    ''' source row holds a group name, a code range start and end, a sex flag (F or N), age-band
    ''' counts in columns 4 to 16, and under-65 and 65-plus counts in columns 17 and 18.
    ''' </summary>
    Private Sub BNOStat1(version As String)
        Dim BetCsop As Boolean
        Dim ds As New DataTable
        ' BetCsop starts False and is passed to GetBNOStat before it is read; version "0" uses the
        ' wide all-ages layout only when it is True after that call.
        Dim res As DataTable = NucleusApp.GetBNOStat(version, BetCsop)
        Dim Kategorianev As String = ""
        Dim R1 As RTFTable = Nothing
        Dim Caption As String = "Betegségek előfordulása a praxishoz bejelentkezettek között"

        ' Columns are added by position, and ds.Rows.Add fills them in that order, so the column
        ' names themselves have no effect on the output.
        ds.Columns.Add("0", GetType(String))

        If res IsNot Nothing Then
            If version = "0" Then
                If BetCsop Then
                    ds.Columns.Add("1", GetType(String))
                    ds.Columns.Add("2", GetType(Integer))
                    ds.Columns.Add("3", GetType(Integer))
                    ds.Columns.Add("4", GetType(Integer))
                    ds.Columns.Add("5", GetType(Integer))
                    ds.Columns.Add("6", GetType(Integer))
                    ds.Columns.Add("7", GetType(Integer))
                    ds.Columns.Add("8", GetType(Integer))
                    ds.Columns.Add("9", GetType(Integer))
                    ds.Columns.Add("10", GetType(Integer))
                    ds.Columns.Add("11", GetType(Integer))
                    ds.Columns.Add("12", GetType(Integer))
                    ds.Columns.Add("13", GetType(Integer))
                    ds.Columns.Add("14", GetType(Integer))

                    For Each be As DataRow In res.Rows
                        ' Label is name plus code range, for example "Group (C00-C14)"; when the
                        ' end code is empty the Replace below turns "(C00-)" into "(C00)".
                        Kategorianev = be(0).ToString & " (" & be(1).ToString & "-" & be(2).ToString & ")"
                        ' The N row of a group shows "-||-" instead of repeating the name, so each
                        ' group's label appears only on its F row.
                        If be(3).ToString = "N" Then
                            Kategorianev = "-||-"
                        End If

                        ' Copies the sex flag and all thirteen age-band columns, 4 to 16,
                        ' unchanged.
                        ds.Rows.Add({Kategorianev.Replace("-)", ")"), be(3), be(4), be(5), be(6), be(7), be(8), be(9), be(10), be(11), be(12), be(13), be(14), be(15), be(16)})
                    Next

                    R1 = New RTFTable(ds.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4L1 - 4)
                    With NucleusApp.DefaultValues
                        R1.SetColumns({"Betegség csoport neve", "N e m", "0 - 11 hó- napos", "1 - 4 éves", "5 - 14 éves", "15 - 18 éves", "0 - 18 éves össz.", "19 - 24 éves", "25 - 34 éves", "35 - 44 éves", "45 - 54 éves", "55 - 64 éves", "65 - 74 éves", "75 éves vagy több", "18 év felet- tiek"})
                        R1.SetColumnsWidths({35, 2, -7, -7, -7, -7, -7, -7, -7, -7, -7, -7, -7, -7, -7})
                    End With
                Else
                    ds.Columns.Add("1", GetType(Integer))
                    ds.Columns.Add("2", GetType(Integer))
                    ds.Columns.Add("3", GetType(Integer))
                    Dim NoiOssz As Integer
                    Dim FerfiOssz As Integer

                    ' Folds each F/N pair into one row, so each N row must directly follow its own
                    ' group's F row; the F row only stores the label and male total.
                    For Each be As DataRow In res.Rows
                        If be(3).ToString = "F" Then
                            Kategorianev = be(0).ToString & " (" & be(1).ToString & "-" & be(2).ToString & ")"
                            ' Columns 8 and 16 are the 0 to 18 total and the over-18 total, so
                            ' their sum is that sex's count over all ages.
                            FerfiOssz = CInt(be(8)) + CInt(be(16))
                        Else
                            NoiOssz = CInt(be(8)) + CInt(be(16))
                            ' Written only on the N row, for example male 3 and female 5 give 3,
                            ' 5, 8.
                            ds.Rows.Add({Kategorianev.Replace("-)", ")"), FerfiOssz, NoiOssz, NoiOssz + FerfiOssz})
                        End If
                    Next

                    R1 = New RTFTable(ds.DefaultView, "Courier New", 9, NucleusApp.DefaultValues.A4P1 - 4)
                    With NucleusApp.DefaultValues
                        R1.SetColumns({"Betegség csoport neve", "Férfi", "Nő", "Összesen"})
                        R1.SetColumnsWidths({35, -7, -7, -7})
                        R1.RightMargin = 28
                    End With
                End If
            ElseIf version = "1" Then
                ds.Columns.Add("1", GetType(String))
                ds.Columns.Add("2", GetType(Integer))
                ds.Columns.Add("3", GetType(Integer))
                ds.Columns.Add("4", GetType(Integer))
                ds.Columns.Add("5", GetType(Integer))
                ds.Columns.Add("6", GetType(Integer))

                For Each be As DataRow In res.Rows
                    Kategorianev = be(0).ToString & " (" & be(1).ToString & "-" & be(2).ToString & ")"
                    If be(3).ToString = "N" Then
                        Kategorianev = "-||-"
                    End If

                    ' Keeps only the child bands, columns 4 to 8, ending with the 0 to 18 total.
                    ds.Rows.Add({Kategorianev.Replace("-)", ")"), be(3), be(4), be(5), be(6), be(7), be(8)})
                Next

                R1 = New RTFTable(ds.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 4)
                With NucleusApp.DefaultValues
                    R1.SetColumns({"Betegség csoport neve", "N e m", "0 - 11 hó- napos", "1 - 4 éves", "5 - 14 éves", "15 - 18 éves", "0 - 18 éves össz."})
                    R1.SetColumnsWidths({45, 2, -7, -7, -7, -7, -7})
                    R1.RightMargin = 28
                End With
            ElseIf version = "2" Then
                ds.Columns.Add("1", GetType(String))
                ds.Columns.Add("7", GetType(Integer))
                ds.Columns.Add("8", GetType(Integer))
                ds.Columns.Add("9", GetType(Integer))
                ds.Columns.Add("10", GetType(Integer))
                ds.Columns.Add("11", GetType(Integer))
                ds.Columns.Add("12", GetType(Integer))
                ds.Columns.Add("13", GetType(Integer))
                ds.Columns.Add("14", GetType(Integer))

                For Each be As DataRow In res.Rows
                    Kategorianev = be(0).ToString & " (" & be(1).ToString & "-" & be(2).ToString & ")"
                    If be(3).ToString = "N" Then
                        Kategorianev = "-||-"
                    End If

                    ' Keeps the sex flag and the adult bands, columns 9 to 16, ending with the
                    ' over-18 total.
                    ds.Rows.Add({Kategorianev.Replace("-)", ")"), be(3), be(9), be(10), be(11), be(12), be(13), be(14), be(15), be(16)})
                Next

                R1 = New RTFTable(ds.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 4)
                With NucleusApp.DefaultValues
                    R1.SetColumns({"Betegség csoport neve", "N e m", "19 - 24 éves", "25 - 34 éves", "35 - 44 éves", "45 - 54 éves", "55 - 64 éves", "65 - 74 éves", "75 éves vagy több", "18 év felet- tiek"})
                    R1.SetColumnsWidths({35, 2, -7, -7, -7, -7, -7, -7, -7, -7})
                End With
            ElseIf version = "3" Then
                Dim N0_65 As Integer
                Dim F0_65 As Integer
                Dim N65 As Integer
                Dim F65 As Integer

                ds.Columns.Add("1", GetType(Integer))
                ds.Columns.Add("2", GetType(Integer))
                ds.Columns.Add("3", GetType(Integer))

                For Each be As DataRow In res.Rows
                    ' Same F-then-N pairing as the non-group layout of version "0", but it sums
                    ' the under-65 and 65-plus columns over both sexes.
                    If be(3).ToString = "F" Then
                        Kategorianev = be(0).ToString & " (" & be(1).ToString & "-" & be(2).ToString & ")"
                        F0_65 = CInt(be(17))
                        F65 = CInt(be(18))
                    Else
                        N0_65 = CInt(be(17))
                        N65 = CInt(be(18))
                        ds.Rows.Add({Kategorianev.Replace("-)", ")"), F0_65 + N0_65, F65 + N65, F0_65 + N0_65 + F65 + N65})
                    End If
                Next

                ' Only this layout replaces the default caption.
                Caption = "Betegség statisztika az influenza vonatkozásában fokozott kockázatnak kitett személyekről"
                R1 = New RTFTable(ds.DefaultView, "Courier New", 9, NucleusApp.DefaultValues.A4P1 - 4)
                With NucleusApp.DefaultValues
                    R1.SetColumns({"Betegség csoport neve", "<65 év", "65 éves vagy több", "Összesen"})
                    R1.SetColumnsWidths({35, -7, -7, -7})
                    R1.RightMargin = 28
                End With
            End If

            ' Only versions "0" to "3" assign R1, which these lines use.
            R1.TruncateData = False
            R1.PrintRowDividers = True
            ' The table goes to the host through the callback as a Statisztika event instead of
            ' being shown by this form.
            NucleusApp.ExtCallBackHandler.Invoke(Me, New telroZo.Common.nedEventArgs(telroZo.Common.EventTypes.Statisztika, 0, R1, Caption))
            res.Clear()
            res.Dispose()
        End If

        ' ds is cleared and disposed even when GetBNOStat returned Nothing.
        ds.Clear()
        ds.Dispose()
    End Sub

End Class
