' Collects practice details and counts for a statistical report and writes them out as an XML
' file. On the first tab, event handlers keep code fields (MF084, MF287, MF173, MF174, MF283_1) in
' step with their combo boxes and text boxes, and maintain a list of postal-code and locality
' pairs. The refresh button rebuilds the registered-population table and the visit, nurse-log and
' referral counters from three database queries. On the second tab, the generate button checks the
' required fields. It then copies an embedded XML template line by line into a StringBuilder,
' adding the values of controls whose names match each identifier and splicing in rows built by
' the Append helpers. The result is saved as UTF-8 in a folder the user picks.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Xml
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.nedRecept

Partial Public Class OSAP1021
    Inherits System.Windows.Forms.Form

#Region "TAB1 ------------------------------------------------------------------"
#Region "Page events"
    ''' <summary>
    ''' The selection becomes a 1-based code in MF084, and only code 1 shows the site controls.
    ''' While they are hidden, MF287 is blanked so the generator skips it, because empty values are
    ''' left out of the XML. When shown, having no SZERZMOD selection gives "0", which is cleared as
    ''' well.
    ''' </summary>
    Private Sub TEK_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TEK.SelectedIndexChanged
        Dim n As Integer = TEK.SelectedIndex + 1
        MF084.Text = n.ToString
        PTEKTELEP.Visible = (n = 1)
        LSZMOD.Visible = (n = 1)
        SZERZMOD.Visible = (n = 1)
        MF287.Visible = (n = 1)
        If n <> 1 Then
            MF287.Text = ""
        Else
            MF287.Text = (SZERZMOD.SelectedIndex + 1).ToString
            If MF287.Text = "0" Then MF287.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Stores the 1-based position of the selection. With no selection (index -1) this gives "0",
    ''' which the generator also omits.
    ''' </summary>
    Private Sub SZERZMOD_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SZERZMOD.SelectedIndexChanged
        MF287.Text = (SZERZMOD.SelectedIndex + 1).ToString
    End Sub

    Private Sub UGYHNAP_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UGYHNAP.SelectedIndexChanged
        ' Codes are the index plus 11: index 0 gives "11" and index 1 gives "12". Index 2 would
        ' give "13", which is replaced by "20".
        MF173.Text = (UGYHNAP.SelectedIndex + 11).ToString
        If MF173.Text = "13" Then MF173.Text = "20"
    End Sub

    Private Sub UGYHVEGE_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UGYHVEGE.SelectedIndexChanged
        ' Same mapping as for the start-of-hours code: index 0 gives "11", index 1 gives "12", and
        ' index 2 becomes "20" instead of "13".
        MF174.Text = (UGYHVEGE.SelectedIndex + 11).ToString
        If MF174.Text = "13" Then MF174.Text = "20"
    End Sub

    ''' <summary>
    ''' The lookup runs only when the postal code is exactly four characters long, and single quotes
    ''' are doubled to keep the SQL literal intact. The first locality found is preselected; any
    ''' other length empties the list.
    ''' </summary>
    Private Sub RIRSZAM_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RIRSZAM.TextChanged
        If RIRSZAM.Text.Length = 4 Then
            Dim l As List(Of String)
            l = NucleusApp.DBConn.RunSqlToList("SELECT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM='" & RIRSZAM.Text.Replace("'", "''") & "'")
            RLIST.Items.Clear()
            For Each s As String In l
                RLIST.Items.Add(s)
            Next
            If RLIST.Items.Count > 0 Then RLIST.SelectedIndex = 0
        Else
            RLIST.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to either part, so the combined text in MF283_1 always shows both values,
    ''' separated by a space.
    ''' </summary>
    Private Sub CIM_CHANGED(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MF284.TextChanged, MF283.TextChanged
        MF283_1.Text = MF283.Text & " " & MF284.Text
    End Sub

    Private Sub BADDRENDELO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BADDRENDELO.Click
        ' AppendTelepulesek splits this text at the first space. It takes the text before it as
        ' the postal code and the text after it as the locality. Duplicates are ignored.
        Dim s As String = RIRSZAM.Text & " " & RLIST.Text
        If Not RENDELO.Items.Contains(s) Then RENDELO.Items.Add(s)
    End Sub

    Private Sub BDELRENDELO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BDELRENDELO.Click
        ' Does nothing when no entry is selected.
        If RENDELO.SelectedItem IsNot Nothing Then RENDELO.Items.Remove(RENDELO.SelectedItem)
    End Sub

#End Region

#Region "Tab Page Bejelentett lakosság"
    ''' <summary>
    ''' Resets the table to fourteen rows with zero counts. BREFRESH_Click addresses rows by index:
    ''' 0-3 and 5-11 are age groups, 4 and 12 are subtotals and 13 is the grand total. Subitems 2, 3
    ''' and 4 hold the male, female and total counts. AppendLetszam reads the same positions, so
    ''' reordering rows or columns breaks both methods.
    ''' </summary>
    Private Sub InitLakosTabla()
        BEJLAKOS.Items.Clear()
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"1", "0 - 11 hónapos", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"2", "1 - 4 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"3", "5 - 14 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"4", "14 - 18 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"5", "Csecsemők és gyermekek összesen", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"6", "19 - 24 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"7", "25 - 34 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"8", "35 - 44 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"9", "45 - 54 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"10", "55 - 64 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"11", "65 - 74 éves", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"12", "75 éves és idősebb", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"13", "19 évesek és idősebbek összesen", "0", "0", "0"}))
        BEJLAKOS.Items.Add(New ListViewItem(New String() {"14", "Mindösszesen", "0", "0", "0"}))
    End Sub

    ''' <summary>
    ''' Recomputes everything from scratch with three queries: registered patients, visit and
    ''' nurse-log records opened in the period, and referrals. Each query adds the K.Prx practice
    ''' filter only when the logged-in user's Praxis is not 0. A query that returns Nothing skips
    ''' its block and leaves those outputs untouched.
    ''' </summary>
    Private Sub BREFRESH_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BREFRESH.Click
        Dim Kdate As String

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' A lekérdezés időintervaluma 2023.01.01 -tõl 2023.12.31-ig terjedõ idõszak
        Dim HonapKezd As New Date(2023, 1, 1)
        Dim HonapVege As New Date(2023, 12, 31)

        Dim dt As DataTable
        ' Az adatok begyüjtése táblázatba a bejelentés és megszûnés idõpontjának figyelembe vételével
        dt = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D1.XML,D2.XML FROM Kartonok K INNER JOIN Data D1 ON K.Root=D1.ID AND K.Type Like 'Törzs%' INNER JOIN Data D2 ON D1.ID=D2.ROOT AND D2.RecordType='Szemadatok'{0}",
                                 IIf(NucleusApp.LoggedInUser.Praxis = 0, "", " AND K.Prx=" & NucleusApp.LoggedInUser.Praxis)))

        ' The registration dates are compared as strings, so this end date is formatted as
        ' yyyy.MM.dd. The comparison follows date order only while the stored attributes use the
        ' same zero-padded layout.
        Kdate = HonapVege.ToString("yyyy.MM.dd")
        Dim Hdate As String
        Dim Szuldate As String
        Dim Korcsop, Oszlop_akt, Sor_gyerm_ossz As Integer

        ' Must run before counting, because every count below is read back from the cell text and
        ' incremented.
        InitLakosTabla()

        If dt IsNot Nothing Then
            BEJLAKOS.BeginUpdate()
            For Each r As DataRow In dt.Rows
                Dim Bdate As String = XmlFunctions.GetXMLAttribute(r(0), "BEJELENT_IDO")
                Hdate = XmlFunctions.GetXMLAttribute(r(0), "KIJELENT_IDO")
                ' A patient counts if registered on or before the period end and either not
                ' deregistered or deregistered on or after it. An empty KIJELENT_IDO means the
                ' patient is still registered.
                If Bdate <= Kdate And (Hdate >= Kdate Or String.IsNullOrEmpty(Hdate)) Then
                    Szuldate = XmlFunctions.GetXMLAttribute(r(1), "SZUL_IDO")
                    ' Age in whole years at the period end is the month difference divided by 12,
                    ' truncated by Fix; for example, 30 months gives 2.5, which becomes 2. The
                    ' group index returned is used directly as the table row.
                    Korcsop = NucleusApplication.GetKorcsopIdx(CInt(Fix(DateDiff(DateInterval.Month, CDate(Szuldate), HonapVege) / 12)), 1)
                    ' Only a first character of "1" selects the male column; any other value
                    ' selects the female column.
                    If XmlFunctions.GetXMLAttribute(r(1), "NEM")(0) = "1" Then
                        Oszlop_akt = 2 'Férfi
                    Else
                        Oszlop_akt = 3 'Nõ
                    End If

                    ' Indexes above 3 are adult groups, so they feed the adult subtotal row 12;
                    ' indexes 0-3 feed the child subtotal row 4.
                    If Korcsop > 3 Then
                        Sor_gyerm_ossz = 12
                    Else
                        Sor_gyerm_ossz = 4
                    End If

                    ' Each patient adds 1 to six cells: the gender and total cells of their own
                    ' row, of the subtotal row and of the grand total row. The text is parsed with
                    ' CDbl and written back after the increment.
                    BEJLAKOS.Items(Korcsop).SubItems(Oszlop_akt).Text = CDbl(BEJLAKOS.Items(Korcsop).SubItems(Oszlop_akt).Text) + 1

                    BEJLAKOS.Items(Korcsop).SubItems(4).Text = CDbl(BEJLAKOS.Items(Korcsop).SubItems(4).Text) + 1

                    BEJLAKOS.Items(Sor_gyerm_ossz).SubItems(Oszlop_akt).Text = CDbl(BEJLAKOS.Items(Sor_gyerm_ossz).SubItems(Oszlop_akt).Text) + 1

                    BEJLAKOS.Items(Sor_gyerm_ossz).SubItems(4).Text = CDbl(BEJLAKOS.Items(Sor_gyerm_ossz).SubItems(4).Text) + 1

                    'Mindösszesen
                    BEJLAKOS.Items(13).SubItems(Oszlop_akt).Text = CDbl(BEJLAKOS.Items(13).SubItems(Oszlop_akt).Text) + 1

                    BEJLAKOS.Items(13).SubItems(4).Text = CDbl(BEJLAKOS.Items(13).SubItems(4).Text) + 1

                End If

            Next r
            dt.Clear()
            dt.Dispose()
            BEJLAKOS.EndUpdate()
        End If

        ' Rows whose DateOpen falls within the period, compared as yyyyMMdd strings. K.Type
        ' separates visit sheets from nurse-log entries.
        dt = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D.XML,K.Type FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID AND K.Type in ('VizsgalatiLap','Nővérnapló') AND DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2}",
                                                            HonapKezd, HonapVege, IIf(NucleusApp.LoggedInUser.Praxis = 0, "", " AND K.Prx=" & NucleusApp.LoggedInUser.Praxis)))

        If dt IsNot Nothing Then
            'Páciens ellátások (Vizitlap) - saját rendelés
            Dim ELLATAS_SAJAT As Integer = 0
            Dim ELLATAS_TELE As Integer = 0
            Dim BETEG_ATVETEL As Integer = 0
            Dim ELLATAS_SAJAT_ROSSZ As Integer = 0

            'Nõvérnapló
            Dim SZAKRENDELO_G As Integer = 0
            Dim IN_ROHAZM_G As Integer = 0
            Dim OSSZESEN_G As Integer = 0
            Dim SAJAT_RENDELO_G As Integer = 0
            Dim VESZHELY_G As Integer = 0

            Dim Jelleg As String
            Dim Jelleg_g, Hely_G As String

            For Each r As DataRow In dt.Rows
                Hely_G = XmlFunctions.GetXMLAttribute(r(0), "Record", "_ELL_HELY")
                ' Each visit sheet lands in exactly one of ELLATAS_SAJAT (when _ELL_HELY is "1")
                ' or ELLATAS_SAJAT_ROSSZ. TELE equal to "True" is counted on top of that,
                ' independently.
                If r(1).ToString = "VizsgalatiLap" Then
                    Jelleg = XmlFunctions.GetXMLAttribute(r(0), "Record", "TELE")
                    If Jelleg = "True" Then
                        ELLATAS_TELE += 1
                    End If
                    If Hely_G = "1" Then
                        ELLATAS_SAJAT += 1
                    Else
                        ELLATAS_SAJAT_ROSSZ += 1
                    End If
                Else
                    ' Each nurse-log entry adds to OSSZESEN_G and to exactly one bucket chosen by
                    ' _ELL_TIP. Any value other than 1, 2 or 3, including empty, goes to
                    ' VESZHELY_G, and BETEG_ATVETEL is filled only here.
                    Jelleg_g = XmlFunctions.GetXMLAttribute(r(0), "Record", "_ELL_TIP")
                    OSSZESEN_G += 1
                    If Hely_G = "1" Then
                        SAJAT_RENDELO_G += 1
                    End If

                    If Jelleg_g = "1" Then
                        SZAKRENDELO_G += 1
                    ElseIf Jelleg_g = "2" Then
                        IN_ROHAZM_G += 1
                    ElseIf Jelleg_g = "3" Then
                        BETEG_ATVETEL += 1
                    Else
                        VESZHELY_G += 1
                    End If

                End If
            Next r

            FECA230.Text = ELLATAS_SAJAT.ToString
            FECA231.Text = ELLATAS_SAJAT_ROSSZ.ToString
            FECA222.Text = SZAKRENDELO_G.ToString
            FECA223.Text = IN_ROHAZM_G.ToString
            FECA224.Text = BETEG_ATVETEL.ToString
            FECA225.Text = VESZHELY_G.ToString
            FECA238.Text = ELLATAS_TELE.ToString
            ' Nurse-log entries whose _ELL_HELY is not "1"; for example, 10 entries with 7 marked
            ' "1" give 3.
            FECA237.Text = (OSSZESEN_G - SAJAT_RENDELO_G).ToString
            FECA236.Text = SAJAT_RENDELO_G.ToString

            dt.Clear()
            dt.Dispose()
        End If

        'Tovabbkuldesek
        dt = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D1.XML FROM Dokumentumok D INNER JOIN Data D1 ON D.FormDataRecID=D1.ID AND D1.RecordKey like 'Tovabbkuld%' INNER JOIN Data D2 ON D.ROOT=D2.ROOT AND D2.RecordType='Szemadatok' INNER JOIN Kartonok K ON D.Parent=K.RecordID AND K.Type='VizsgalatiLap' AND K.DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2}",
                                     HonapKezd, HonapVege, IIf(NucleusApp.LoggedInUser.Praxis = 0, "", $" AND K.Prx={NucleusApp.LoggedInUser.Praxis}")))
        If dt IsNot Nothing Then
            ' Institution codes marked FEK; a referral counts as inpatient when its KGY_KOD
            ' appears in this list.
            Dim tovok As IList(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT KGY_KOD from INTEZMENYEK WHERE JEL='FEK'")
            Dim Tov_Fekvo, Tov_Jarobeteg, Tov_Egyeb As Integer
            Dim Tov_ok, Kgy_kod As String
            Tov_Fekvo = 0
            Tov_Jarobeteg = 0
            Tov_Egyeb = 0
            For Each r As DataRow In dt.Rows
                Tov_ok = XmlFunctions.GetXMLAttribute(r(0), "Record", "_TOV_OK")
                Kgy_kod = XmlFunctions.GetXMLAttribute(r(0), "Record", "KGY_KOD")
                ' Each referral is counted once. Reasons 1 and 2 take precedence over the
                ' institution check, so such a referral to an FEK institution still counts in
                ' Tov_Jarobeteg.
                If Tov_ok = "1" Or Tov_ok = "2" Then
                    Tov_Jarobeteg += 1 ' Jaron kívüli ellátást igénylõk = jQuery("#MF289").val()=="1" || jQuery("#MF289").val()=="2"
                Else
                    If tovok.Contains(Kgy_kod) Then ' Fekvõ beteg továbbküldés FEK intézménybe küldött
                        Tov_Fekvo += 1
                    Else ' egyéb
                        Tov_Egyeb += 1
                    End If
                End If
            Next

            FECA232.Text = Tov_Fekvo.ToString
            FECA233.Text = Tov_Jarobeteg.ToString
            FECA234.Text = Tov_Egyeb.ToString
            tovok.Clear()
            dt.Clear()
            dt.Dispose()
        End If
        ' Reached only when no query or conversion throws; otherwise the wait cursor stays until
        ' the next cursor change.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Arrow

    End Sub
#End Region

#Region "Tab Page Beteg forgalom"

#End Region

#End Region

#Region "TAB2 ------------------------------------------------------------------"
    ''' <summary>
    ''' Validation gathers every message into one text, shows it once and returns before the
    ''' template is read, so no file is produced.
    ''' </summary>
    Private Sub BGenXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BGenXML.Click

        Dim hiba As String = ""
        ' The value must be exactly eight characters long; it is also written as the id value and
        ' used in the output file name.
        If M003_G.Text.Trim.Length = 0 Or M003_G.Text.Length <> 8 Then hiba += "A KSH törzsszám nincs/nem jól van megadva."
        If NEME.Text.Length = 0 Then hiba += " Az adatszolgáltató orvos neme nincs megadva."
        If FECA219.Text.Trim.Length = 0 Then hiba += " Az ápolók száma nincs megadva."
        If JEMAIL.Text.Trim.Length = 0 Then hiba += " Az orvos e-mail címe nincs megadva."
        If KEMAIL.Text.Trim.Length = 0 Then hiba += " Az kitöltő e-mail címe nincs megadva."
        If MF291.Text.Trim.Length = 0 Then hiba += " A rendelő címe (házszám) nincs megadva."
        If PRAXTIP.Text.Length = 0 OrElse
            KORZET.Text = "" OrElse
            MVISZONY.Text = "" OrElse
            TEK.Text = "" OrElse
            UGYHNAP.Text = "" OrElse
            UGYHVEGE.Text = "" Then hiba += " A praxira vontakozó adatok hiányosak."

        ' Filled in before the validation result is checked, so a blank field gets this default
        ' even when generation is stopped.
        If VGEA002.Text.Trim.Length = 0 Then VGEA002.Text = " 10"

        If hiba <> "" Then
            NucleusApplication.ShowError("OSAP1021 statisztika", hiba, Me)
            Exit Sub
        End If

        ' The template comes from the embedded resource, and each line is appended as soon as it
        ' is read. The output therefore follows the template order, and each inserted value goes
        ' directly after the line that triggered it.
        Dim reader As TextReader = New StreamReader(Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Nucleus.OSAP1021.xml"))
        Dim s As String = reader.ReadLine
        Const SOR_ELEJE As String = "<identifier>"
        Dim azon As String
        Dim mezo As Control()

        Dim xml As New StringBuilder(1024)
        Try
        While Not s Is Nothing
            xml.Append(s)
            s = s.Trim
            ' After a table marker, the following line is read and appended at once. Its
            ' identifier decides which generated rows are spliced in after it. The site list is
            ' added only when MF084 is "1", that is, when the first TEK option is chosen.
            If s = "<table>" Then
                ' Itt érkezünk, ha egy táblázatot találtunk.
                s = reader.ReadLine
                xml.Append(s)
                s = s.Trim
                azon = GetAzon(s)

                If azon = "rendelo1_ism" AndAlso MF084.Text = "1" Then
                    ' Telephelyek listája.
                    AppendTelepulesek(xml)
                End If

                If azon = "bejlakos-ism" Then
                    ' Bejelentett lakosság adatok, korcsoportos bontásban
                    AppendLetszam(xml)
                End If

                If azon = "fiu-ism" Then
                    ' Fiú gyermekek fõ betegség szerinti adatsora.
                    AppendBetegs(xml, BETFIUK, "SOR_FIU", "SF0051", 38, 5, "FECA30", "F")
                End If

                If azon = "leany-ism" Then
                    ' Leány gyermekek fõ betegség szerinti adatsora.
                    AppendBetegs(xml, BETLANYOK, "SOR_LEANY", "SF0052", 38, 5, "FECA30", "L")
                End If
                If azon = "ffi-ism" Then
                    ' Férfi betegek fõ betegség szerinti adatsora.
                    AppendBetegs(xml, BETFFIAK, "SOR_FFI", "SF0061", 40, 8, "FECA40", "F")
                End If
                If azon = "nok-ism" Then
                    ' Nõi betegek fõ betegség szerinti adatsora.
                    AppendBetegs(xml, BETNOK, "SOR_NOK", "SF0062", 40, 8, "FECA40", "N")
                End If
            ElseIf s.StartsWith(SOR_ELEJE) Then
                ' Itt érkezünk, ha egy azonosítóval kezdõdõ sort találtunk.
                azon = GetAzon(s)
                ' The search is recursive, so controls nested inside tab pages are found, and the
                ' first match is used. Empty or "0" values are skipped, leaving that identifier
                ' without a value element.
                mezo = Controls.Find(azon, True)
                If mezo.Length > 0 Then
                    Dim mtext As String = mezo(0).Text.Trim
                    If mtext <> "" AndAlso mtext <> "0" Then
                        xml.Append(String.Format("      <value>{0}</value>", mtext))
                    End If
                End If

            ElseIf s = "<name>id</name>" Then
                ' The id element receives the eight-character code from M003_G.
                xml.Append(String.Format("            <value>{0}</value>", M003_G.Text))
            End If

            s = reader.ReadLine
        End While
        Finally
        ' Closing happens even when reading throws. The exception still propagates, so the folder
        ' dialog is not shown.
        reader.Close()
        reader.Dispose()
        End Try

        FolderBrowserDialog1.RootFolder = Environment.SpecialFolder.MyComputer
        FolderBrowserDialog1.Description = "A generált XML file helye:"
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            Dim fn As String = FolderBrowserDialog1.SelectedPath
            ' Joining the folder and the name can double the separator when the chosen path
            ' already ends in a backslash, for example a drive root; the Replace collapses it.
            fn = String.Format("{0}\adat_1021_23_0_{1}.xml", fn, M003_G.Text).Replace("\\", "\")
            Try
                ' An existing file with the same name is overwritten. Any write failure is
                ' reported to the user instead of being thrown.
                Using writer As TextWriter = New StreamWriter(fn, False, Encoding.UTF8)
                    writer.WriteLine(xml.ToString)
                    writer.Close()
                End Using
                NucleusApplication.ShowInfo(String.Format("Az xml jelentés létrehozára került a {0} fájlba.", fn), Me)
            Catch ex As Exception
                NucleusApplication.ShowError("Fájl mentése", String.Format("Az xml fájl létrehozása nem sikerült:<br/>{0}", ex.Message), Me)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Twelve is the length of "&lt;identifier&gt;", so the result is the text between that tag and
    ''' the next "&lt;". For example, "&lt;identifier&gt;MF084&lt;/identifier&gt;" gives "MF084".
    ''' The line must be trimmed and begin with the tag; with no later "&lt;", the result is empty.
    ''' </summary>
    Private Function GetAzon(ByVal line As String) As String

        Dim res = ""
        Dim idx As Integer = line.IndexOf("<", 12)
        If idx > 0 Then
            res = line.Substring(12, idx - 12)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Entries are "postal code, space, locality", as added by BADDRENDELO_Click. For example,
    ''' "1234 Town Name" splits into "1234" and "Town Name". Entries whose code equals MF283 are
    ''' left out. A checked entry gets "1" in MF286; an unchecked one gets an empty value.
    ''' </summary>
    Private Sub AppendTelepulesek(ByRef xml As System.Text.StringBuilder)
        Dim res, rTag, irszam, telepules As String

        For i As Integer = 0 To RENDELO.Items.Count - 1
            If RENDELO.CheckedIndices.Contains(i) Then
                rTag = "1"
            Else
                rTag = ""
            End If

            irszam = RENDELO.Items(i).ToString.Split(" "c)(0)
            If irszam <> MF283.Text Then
                telepules = RENDELO.Items(i).ToString.Substring(irszam.Length + 1)
                res = String.Format("<row><data><identifier>VA08B2</identifier><value>{0}</value></data><data><identifier>VA08B1</identifier><value>{1}</value></data>", irszam, telepules)
                res &= String.Format("<data><identifier>VA08B0</identifier><value>{0}</value></data><data><identifier>MF119</identifier><value></value></data>", RENDELO.Items(i))
                res &= String.Format("<data><identifier>XMLD41</identifier><value>1</value></data><data><identifier>MF286</identifier><value>{0}</value></data></row>", rTag)
                xml.Append(res)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one row per table line. SORAZON is the 1-based row number, FECA101, FECA102 and
    ''' FECA103 come from subitems 2, 3 and 4, and SF002 is the same number padded to two digits,
    ''' for example 3 becomes "03".
    ''' </summary>
    Private Sub AppendLetszam(ByRef xml As System.Text.StringBuilder)
        Dim res As String
        For i As Integer = 1 To 14
            res = String.Format("<row s=""P""><data s=""P""><identifier>SORAZON</identifier><value>{0}</value></data><data><identifier>FECA101</identifier><value>{1}</value></data>", i, BEJLAKOS.Items(i - 1).SubItems(2).Text) &
            String.Format("<data><identifier>FECA102</identifier><value>{0}</value></data><data><identifier>FECA103</identifier><value>{1}</value></data>", BEJLAKOS.Items(i - 1).SubItems(3).Text, BEJLAKOS.Items(i - 1).SubItems(4).Text) &
            String.Format("<data><identifier>SF002</identifier><value>{0:00}</value></data></row>", i)
            xml.Append(res)
        Next i
    End Sub

    ''' <summary>
    ''' Each row carries its 1-based number and the column identifier with the fixed value 01,
    ''' followed by one cell per column, named prefix plus column number plus suffix. For example,
    ''' prefix "FECA30", column 2 and suffix "F" give "FECA302F", read from SubItems(3). The list
    ''' must have at least sorok rows, each with oszlopok plus two subitems.
    ''' </summary>
    Private Sub AppendBetegs(ByRef xml As System.Text.StringBuilder, ByVal LV As nedListView, ByVal sorazon As String, ByVal oszlopazon As String, ByVal sorok As Integer, ByVal oszlopok As Integer, ByVal mezonev As String, ByVal mezosuffix As String)
        Dim val As String
        For i As Integer = 1 To sorok
            val = String.Format("<row s=""P""><data s=""P""><identifier>{0}</identifier><value>{1}</value></data><data><identifier>{2}</identifier><value>01</value></data>", sorazon, i, oszlopazon)
            For j As Integer = 1 To oszlopok
                Dim n = LV.Items(i - 1).SubItems(j + 1).Text
                val &= String.Format("<data><identifier>{0}{1}{2}</identifier><value>{3}</value></data>", mezonev, j, mezosuffix, n)
            Next j
            val &= "</row>"
            xml.Append(val)
        Next i
    End Sub

#End Region

    Private Sub KSHLink_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles KSHLink.LinkClicked
        ' Opens the target stored in the clicked link's LinkData.
        NucleusApplication.OpenLinkExt(e.Link.LinkData.ToString)
    End Sub

    Private Sub OSAP1021_HelpButtonClicked(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.HelpButtonClicked
        NucleusApp.ShowHelp(True, My.Resources.WebResources & "help/osap1021.html", "Nucleus GP - On-line segítség", "OSAP 1021 statisztika xml készítése és feladása", False)
        ' Cancelling stops the form from entering its built-in help mode after the help page has
        ' been shown.
        e.Cancel = True
    End Sub

End Class
