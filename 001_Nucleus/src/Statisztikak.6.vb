' Builds the statistics form's reports and keeps its input boxes in range, with every query going
' through NucleusApp.DBConn. A shared callback prepares form panels by loading their layout XML
' and checks BNO codes typed into list views. Leave handlers clamp the week, month and year boxes
' so the report methods get usable numbers. One report lists controlled-substance notices as an
' RTF table passed to the external callback. Two vaccination-demand forms select patients with
' open registration cards, compute each patient's age at the quarter start, and merge marks and
' counts into RTF templates.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

Partial Public Class Statisztikak
    Inherits System.Windows.Forms.Form

#Region " Common Events "

    ''' <summary>
    ''' Dispatches on the sender type. Form panels get their descriptor loaded and are initialised,
    ''' and list views get their BNO column checked. Any other sender, or a panel event other than
    ''' InitializePanel, is ignored.
    ''' </summary>
    Private Sub StatCallBack(ByVal sender As Object, ByVal e As System.EventArgs)

        If TypeOf e Is nedEventArgs AndAlso TypeOf sender Is nedFormPanel Then
            Dim ea As nedEventArgs = DirectCast(e, nedEventArgs)
            Dim fp As nedFormPanel = DirectCast(sender, nedFormPanel)

            Select Case ea.EventType
                Case EventTypes.InitializePanel '33
                    ' The resource manager is asked first. The panel XML is read from the
                    ' Resources table only when that call reports failure, and it is then
                    ' registered with the GUI colours. Quotes in the panel name are doubled for
                    ' the SQL literal, while the version is appended unquoted as a number.
                    If (Not NucleusApp.ResMgr.GetPanel(fp.PanelXMLName, fp.PanelXMLVersion, fp.Descriptor)) Then
                        fp.Descriptor = NucleusApp.ResMgr.AddPanel(fp.PanelXMLName, fp.PanelXMLVersion, CStr(NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Resources WHERE ResourceType='nedPanel' and ResourceName='" & Replace(fp.PanelXMLName, "'", "''") & "' and Version=" & fp.PanelXMLVersion)), NucleusApp.GUI.Colors)
                    End If
                    ' The panel is given this same method as its event handler.
                    fp.Initialize(New System.EventHandler(AddressOf StatCallBack))
            End Select


        ElseIf TypeOf sender Is nedListView Then
            ' List-view events are expected to carry oEventArgs, and the cast is direct.
            Dim oe As oEventArgs = DirectCast(e, oEventArgs)

            Select Case oe.Message
                Case "BNOListChanged"
                    Dim lv As nedTextInput = DirectCast(sender, nedListView).EditBox
                    ' Only edits in the VEG_BNO or KEZD_BNO columns are validated; other columns
                    ' pass through unchanged.
                    If lv IsNot Nothing AndAlso (lv.Name = "VEG_BNO" Or (lv.Name = "KEZD_BNO")) Then
                        ' The typed code must match a BNO row exactly. A Nothing result is treated
                        ' as not found, so the user is warned and the column is blanked instead of
                        ' keeping an unknown code.
                        If NucleusApp.DBConn.RunScalarQry("SELECT BNO FROM BNO WHERE BNO = '" & Replace(lv.Text, "'", "''") & "'") Is Nothing Then
                            MsgBox("A beírt BNO kód hibás!", MsgBoxStyle.Exclamation, "BNO hiba")
                            DirectCast(sender, nedListView).SetColumnText(lv.Name, "")
                        End If
                    End If
            End Select
        End If
    End Sub


#End Region

#Region " Functions "
    ''' <summary>
    ''' Kort ad vissza öt éves intervallumonként a relatív dátum alapján.
    ''' </summary>
    Private Function GetKorcsopIdx3(ByVal SZULDATE As String, ByVal RELDATE As String) As Integer
        ' Only the four-digit year prefixes are compared, so months and days are ignored. Both
        ' strings must start with a numeric year, or Substring or Convert throws.
        Dim d As Integer = Convert.ToInt32(RELDATE.Substring(0, 4)) - Convert.ToInt32(SZULDATE.Substring(0, 4))
        ' A difference of 1 or less gives group 0. Otherwise the integer part of d/5+1 is
        ' returned, because / is floating-point division in VB: d=2 gives Int(1.4)=1, d=12 gives
        ' Int(3.4)=3, and d=15 gives 4.
        If d > 1 Then
            Return Int((d / 5) + 1)
        Else
            Return 0
        End If
    End Function

#End Region

#Region " Form Events "

    ''' <summary>
    ''' When the week box is left, blank or non-numeric text becomes 01 and values above 53 become
    ''' 53. Any number up to 53, including 0, is kept exactly as typed.
    ''' </summary>
    Private Sub INFL_HET_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles INFL_HET.Leave
        Dim ROW = CType(sender, MaskedTextBox)
        If ROW.Text = "" Then
            ROW.Text = "01"
        Else
            Dim i As Integer
            If Integer.TryParse(ROW.Text, i) Then
                If i > 53 Then
                    i = 53
                    ROW.Text = i.ToString("00")
                End If
            Else
                ROW.Text = "01"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Month boxes follow the same rule with a ceiling of 12. Only clamped values are rewritten in
    ''' two-digit form, so a typed 7 stays 7.
    ''' </summary>
    Private Sub HO_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles ELLSZER_HO.Leave, ELLSZER_HOIG.Leave, ANAPL_HO.Leave
        Dim ROW = CType(sender, MaskedTextBox)
        If ROW.Text = "" Then
            ROW.Text = "01"
        Else
            Dim i As Integer
            If Integer.TryParse(ROW.Text, i) Then
                If i > 12 Then
                    i = 12
                    ROW.Text = i.ToString("00")
                End If
            Else
                ROW.Text = "01"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blank or non-numeric years fall back to the current year, and later years are cut to it.
    ''' There is no lower bound.
    ''' </summary>
    Private Sub EV2_Leave(ByVal sender As Object, e As EventArgs) Handles HMAP_EV.Leave, INFL_EV.Leave, ELLSZER_EV.Leave, ANAPL_EV.Leave
        Dim ROW = CType(sender, MaskedTextBox)
        If ROW.Text = "" Then
            ROW.Text = Today.Year.ToString
        Else
            Dim i As Integer
            If Integer.TryParse(ROW.Text, i) Then
                If i > Today.Year Then
                    ROW.Text = Today.Year.ToString
                End If
            Else
                ROW.Text = Today.Year.ToString
            End If
        End If
    End Sub

    ''' <summary>
    ''' The vaccination year box may run up to one year ahead of today, while blank or invalid input
    ''' still defaults to the current year.
    ''' </summary>
    Private Sub EV_Leave(ByVal sender As Object, e As EventArgs) Handles OLIG_EV.Leave
        Dim ROW = CType(sender, MaskedTextBox)
        If ROW.Text = "" Then
            ROW.Text = Today.Year.ToString
        Else
            Dim i As Integer
            If Integer.TryParse(ROW.Text, i) Then
                If i > (Today.Year + 1) Then
                    ROW.Text = (Today.Year + 1).ToString
                End If
            Else
                ROW.Text = Today.Year.ToString
            End If
        End If
    End Sub

#End Region

    '------------------------------------------------------------------------------------------------------------------------
    '       Kiadott ellenőrzött szer értesítések
    '------------------------------------------------------------------------------------------------------------------------
#Region "Ellsz"

    ''' <summary>
    ''' Collects KABSZREND documents created within a month range of one year and hands them to the
    ''' external callback as a printable table.
    ''' </summary>
    Private Sub Ellszerek()
        Cursor.Current = Cursors.WaitCursor
        ' Both bounds use ELLSZER_EV, so the range stays inside one year. It starts on day 01 of
        ' ELLSZER_HO and ends before day 01 of the month after ELLSZER_HOIG, so months 03 to 05
        ' take documents up to but excluding the first of month 6. If HOIG is earlier than HO, no
        ' rows match.
        Dim dt As DataTable = NucleusApp.DBConn.RunSqlToTable([String].Format("SELECT D2.XML,D.Created FROM Dokumentumok D INNER JOIN Data D2 ON D.ReportRecordID=D2.ID AND D.ReportName='KABSZREND' WHERE D.CREATED >= '{0}.{1}.01' AND D.CREATED < DateAdd(m,1,'{2}.{3}.01')", Replace(Me.ELLSZER_EV.Text, "'", "''"), Replace(Me.ELLSZER_HO.Text, "'", "''"), Replace(Me.ELLSZER_EV.Text, "'", "''"), Replace(Me.ELLSZER_HOIG.Text, "'", "''")))
        If (dt IsNot Nothing) Then
            Dim ts As DataTable = New DataTable()
            ts.Columns.Add("Értesítő kódja", GetType([String]))
            ts.Columns.Add("Dátum", GetType([String]))
            ts.Columns.Add("Név", GetType([String]))
            ts.Columns.Add("TAJ", GetType([String]))
            ts.Columns.Add("Szer megnevezése", GetType([String]))
            ts.Columns.Add("Patika neve és címe", GetType([String]))
            For Each dr As DataRow In dt.Rows
                ' Each document's XML is reduced to the attributes of its Record element, which
                ' are then looked up by name.
                Dim xml As Hashtable = XmlFunctions.GetXMLAttributes(CType(dr.Item(0), [String]), "Record")
                ' KOR_TAJ must hold a comma-separated value whose second part is the TAJ number.
                ' Without a comma the index (1) throws, and a missing attribute makes ToString
                ' throw.
                Dim TAJ As [String] = xml("KOR_TAJ").ToString().Split(New Char() {","c})(1).Trim()
                ' The document's Created time is written as yyyy.MM.dd, and the remaining
                ' attributes are copied unchanged.
                ts.Rows.Add(New Object() {xml("ERT_KOD"), (CType(dr.Item(1), DateTime)).ToString("yyyy.MM.dd"), xml("NEV"), TAJ, xml("KABSZER"), xml("GYOGYSZERTAR")})
            Next

            ' The source table is released once all its rows have been copied into ts.
            dt.Clear()
            dt.Dispose()
            If (ts IsNot Nothing) Then
                ' Width is NucleusApp.DefaultValues.A4P1 minus 3. The printed headings and widths
                ' below are given per column, in the same order as the columns of ts.
                Dim rtft As RTFTable = New RTFTable(ts.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
                rtft.SetColumns(New [String]() {"Értesítő kódja", "Dátum", "Név", "TAJ szám", "Ellenőrzött szer neve", "Patika neve és címe"})
                rtft.SetColumnsWidths(New Integer() {12, 10, 30, 11, 45, 35})
                rtft.TruncateData = False
                rtft.PrintRowDividers = True
                ' mehet címmel...
                NucleusApp.ExtCallBackHandler.Invoke(Me, New nedEventArgs(EventTypes.ShowInfo, 0, rtft, String.Format("Kiadott ellenőrzött szer értesítések {0}. év {1}.-{2}. hónapjá(ai)ban", Me.ELLSZER_EV.Text, Me.ELLSZER_HO.Text, Me.ELLSZER_HOIG.Text)))
                ' ts is cleared and disposed only after the callback has been given the table
                ' built on its DefaultView.
                ts.Clear()
                ts.Dispose()
            End If
        End If
        ' The cursor is reset whether or not the query returned a table.
        Cursor.Current = Cursors.Arrow
    End Sub
#End Region

    '------------------------------------------------------------------------------------------------------------------------
    '           Oltigény nyomtatvány - 2011 előtt
    '------------------------------------------------------------------------------------------------------------------------
#Region "Oltásigény"
    ''' <summary>
    ''' Produces the quarterly vaccination-demand form. Patients with an open Törzs card are
    ''' selected, each one's age at the quarter start decides which vaccine columns get an x, and
    ''' rows plus totals are merged into Oltig.tx.
    ''' </summary>
    Private Sub Oltasigeny()
        ' A blank quarter stops here with a warning. The year box is not checked, and CInt below
        ' needs numeric year and quarter text.
        If OLIG_NEV.Text = "" Then
            NucleusApplication.ShowWarrning("A negyedév nincs megadva!", "Az időszak megadása kötelező.", Me)
            Exit Sub
        End If
        ' ez mindenhol van
        Dim ds = New DataSet
        Dim dt As DataTable
        Dim RegDatumVege As Date
        ' The quarter maps to its first month as q*3-2 (1→1, 2→4, 3→7, 4→10), and six years are
        ' subtracted. The query keeps SzemAdatok records whose birth date is on or after this
        ' limit; that date is the ten characters ending one before the last character of
        ' RecordKey. It is returned with its day set to 01. A Praxis of 0 adds no practice filter.
        RegDatumVege = New Date(CInt(OLIG_EV.Text) - 6, (CInt(OLIG_NEV.Text) * 3) - 2, 1)
        ' Lekérdezés
        Dim cb = NucleusApp.DBConn.RunSqlToTable("SELECT D1.RecordKey,Substring(D1.RecordKey,Len(D1.RecordKey)-10,8)+'01',COALESCE(T.TAJ,'') " +
            "FROM Data D LEFT OUTER JOIN TAJ T ON D.Root=T.Root INNER JOIN Kartonok K ON D.ID=K.RecordID" +
            String.Format("{0}", IIf(NucleusApp.LoggedInUser.Praxis = 0, "", " AND K.Prx=" + NucleusApp.LoggedInUser.Praxis.ToString)) +
            String.Format(" INNER JOIN Data D1 ON D.Root=D1.Root AND D1.RecordType='SzemAdatok' AND K.Type like 'Törzs%' and K.DateClose is null AND Substring(D1.RecordKey,Len(D1.RecordKey)-10,10)>='{0:yyyy.MM.dd}'", RegDatumVege))
        ' Feltöltés
        ' RTF doc
        Dim doc As New RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf Program.GP.CallBack)

        ' Running totals of marks per vaccine column, written into the header row once all
        ' patients are processed.
        Dim _oltando_I1 = 0
        Dim _oltando_I2 = 0
        Dim _oltando_I3 = 0
        Dim _oltando_I4 = 0
        Dim _oltando_I5 = 0
        Dim _oltando_I6 = 0
        ' Moving the date forward six years makes it the quarter start, so the ages below are
        ' whole years from the day-01 birth date to that point.
        RegDatumVege = RegDatumVege.AddYears(6) ' Ez csak újrajelölés
        ' Készítsük elõ a dokumentum adatstruktúráját!
        ' 1. Az elsõ tábla a dokumentum fejadatait tartalmazza.
        dt = New DataTable("doc")            'Fejlécadatokat tartalmaz
        dt.Columns.Add("IDOSZAK", GetType([String]))
        dt.Columns.Add("ORV_NEVE", GetType([String]))
        dt.Columns.Add("MAI_DATUM", GetType([String]))
        dt.Columns.Add("PTX1", GetType([String]))
        dt.Columns.Add("PTX2", GetType([String]))
        dt.Columns.Add("TTX", GetType([String]))
        dt.Columns.Add("MMR", GetType([String]))
        dt.Columns.Add("PCV", GetType([String]))
        dt.Columns.Add("VAR", GetType([String]))
        ds.Tables.Add(dt)
        ' The second table gets one row for each patient who has at least one mark.
        dt = New DataTable("OLTANDO")           ' A köztes táblák
        dt.Columns.Add("C1", GetType([String])) ' TAJ
        dt.Columns.Add("C2", GetType([String])) ' Név
        dt.Columns.Add("C3", GetType([String])) ' Született
        dt.Columns.Add("C4", GetType([String])) ' Gyerekbénulás
        dt.Columns.Add("C5", GetType([String])) ' Tetánusz diftéria
        dt.Columns.Add("C6", GetType([String])) ' Tbc
        dt.Columns.Add("C7", GetType([String])) ' MMR
        dt.Columns.Add("C8", GetType([String])) ' 7 vegyértékû
        dt.Columns.Add("C9", GetType([String])) ' Varicella
        If cb IsNot Nothing Then
            For Each rw As DataRow In cb.Rows
                Dim I1 As String = ""
                Dim I2 As String = ""
                Dim I3 As String = ""
                Dim I4 As String = ""
                Dim I5 As String = ""
                Dim I6 As String = ""

                ' rw(1) is the day-01 birth date string returned by the query.
                Dim GI As Integer = DataModel.Person.CalcEletkor(CDate(CType(rw(1), String)), RegDatumVege, DataModel.DateIntervals.Years)
                ' Gyerekbénulás (2+, 5+  )
                If GI >= 0 AndAlso GI <= 2 Then
                    I1 = ("x")
                    _oltando_I1 += 1
                End If
                If GI >= 1 AndAlso GI <= 3 Then
                    I1 += "x"
                    _oltando_I1 += 1
                End If
                If GI >= 2 AndAlso GI <= 4 Then
                    I1 += "x"
                    _oltando_I1 += 1
                End If

                ' Tetanusz diftéria
                If GI >= 16 AndAlso GI <= 18 Then
                    I2 = ("x")
                    _oltando_I2 += 1
                End If
                ' Tetanusz diftéria rev.
                If GI >= 70 AndAlso GI <= 72 Then
                    I3 = ("x")
                    _oltando_I3 += 1
                End If

                ' Tbc
                If GI >= 13 AndAlso GI <= 15 Then
                    I4 = ("x")
                    _oltando_I4 += 1
                End If

                ' MMR
                If GI >= 0 AndAlso GI <= 2 Then
                    I5 = ("x")
                    _oltando_I5 += 1
                End If
                If GI >= 2 AndAlso GI <= 4 Then
                    I5 += "x"
                    _oltando_I5 += 1
                End If
                ' Unlike the two windows above, this one assigns instead of appending. Ages 10 to
                ' 12 lie outside both earlier MMR windows, so I5 becomes a single x.
                If GI >= 10 AndAlso GI <= 12 Then
                    I5 = ("x")
                    _oltando_I5 += 1
                End If

                ' 7 vegyértékû
                If GI >= 10 AndAlso GI <= 15 Then
                    ' A single mark covers the whole span of ages 10 to 15.
                    I6 = ("x")
                    _oltando_I6 += 1
                End If

                If I1 <> "" OrElse I2 <> "" OrElse I3 <> "" OrElse I4 <> "" OrElse I5 <> "" OrElse I6 <> "" Then
                    ' Values are positional: RecordKey, TAJ, an empty third value, then the six
                    ' mark strings for C4 to C9.
                    dt.Rows.Add({rw(0), rw(2), "", I1, I2, I3, I4, I5, I6})
                End If

            Next
            cb.Clear()
            cb.Dispose()
        End If
        ' The patient table is added even when the query returned Nothing, so the template always
        ' gets both tables.
        ds.Tables.Add(dt)
        ' The header row is appended last because it carries the final totals. Its values follow
        ' the doc columns in order, with the six counters going to PTX1 through VAR.
        ds.Tables(0).Rows.Add({OLIG_EV.Text + " / " + OLIG_NEV.Text + ". negyedév", Program.GP.OrvosAdatok.Nev, Date.Today.ToString("yyyy.MM.dd"), _oltando_I1, _oltando_I2, _oltando_I3, _oltando_I4, _oltando_I5, _oltando_I6})
        doc.HideSaveButton = True
        ' The merged form opens with read protection and without a save button.
        doc.ShowMergeDocument("Oltig.tx", Nothing, Nothing, ds, RTFDocument.Protection.Read)


    End Sub

    ''' <summary>
    ''' Monthly-breakdown variant with the same patient selection. Each exact age is counted into
    ''' fixed H columns, group sums O1 to O5 are derived from them, and month labels are filled
    ''' before merging into oltig2.tx.
    ''' </summary>
    Private Sub OltasigenyHavi()
        If OLIG_NEV.Text = "" Then
            NucleusApplication.ShowWarrning("A negyedév nincs megadva!", "Az időszak megadása kötelező.", Me)
            Exit Sub
        End If
        ' ez mindenhol van
        Dim ds = New DataSet
        Dim dt As DataTable
        ' NEGYEDEV holds the quarter's first month, not the quarter number; quarter 2 gives 4.
        Dim NEGYEDEV As Integer = (CInt(OLIG_NEV.Text) * 3) - 2
        Dim EV As Integer = CInt(OLIG_EV.Text)
        Dim RegDatumVege As Date
        RegDatumVege = New Date(EV - 6, NEGYEDEV, 1)
        ' Lekérdezés
        Dim cb = NucleusApp.DBConn.RunSqlToTable("SELECT D1.RecordKey,Substring(D1.RecordKey,Len(D1.RecordKey)-10,8)+'01',COALESCE(T.TAJ,'') " +
            "FROM Data D LEFT OUTER JOIN TAJ T ON D.Root=T.Root INNER JOIN Kartonok K ON D.ID=K.RecordID" +
            String.Format("{0}", IIf(NucleusApp.LoggedInUser.Praxis = 0, "", " AND K.Prx=" + NucleusApp.LoggedInUser.Praxis.ToString)) +
            String.Format(" INNER JOIN Data D1 ON D.Root=D1.Root AND D1.RecordType='SzemAdatok' AND K.Type like 'Törzs%' and K.DateClose is null AND Substring(D1.RecordKey,Len(D1.RecordKey)-10,10)>='{0:yyyy.MM.dd}'", RegDatumVege))
        ' Feltöltés
        ' RTF doc
        Dim doc As New RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf Program.GP.CallBack)

        ' H1 to H21 count patients by single year of age, and O1 to O5 are sums of H columns
        ' formed after the loop.
        Dim _oltando_H1 = 0
        Dim _oltando_H2 = 0
        Dim _oltando_H3 = 0
        Dim _oltando_H4 = 0
        Dim _oltando_H5 = 0
        Dim _oltando_H6 = 0
        Dim _oltando_H7 = 0
        Dim _oltando_H8 = 0
        Dim _oltando_H9 = 0
        Dim _oltando_H10 = 0
        Dim _oltando_H11 = 0
        Dim _oltando_H12 = 0
        Dim _oltando_H13 = 0
        Dim _oltando_H14 = 0
        Dim _oltando_H15 = 0
        Dim _oltando_H16 = 0
        Dim _oltando_H17 = 0
        Dim _oltando_H18 = 0
        Dim _oltando_H19 = 0
        Dim _oltando_H20 = 0
        Dim _oltando_H21 = 0
        Dim _oltando_O1 = 0
        Dim _oltando_O2 = 0
        Dim _oltando_O3 = 0
        Dim _oltando_O4 = 0
        Dim _oltando_O5 = 0
        RegDatumVege = RegDatumVege.AddYears(6) ' Ez csak újrajelölés
        ' Készítsük elõ a dokumentum adatstruktúráját!
        ' Kitöltés jön....
        dt = New DataTable("doc")
        dt.Columns.Add("EV", GetType([String]))
        dt.Columns.Add("NEGYEDEV", GetType([String]))
        dt.Columns.Add("MEGYE", GetType([String]))
        dt.Columns.Add("KERINTEZET", GetType([String]))
        dt.Columns.Add("HO1", GetType([String]))
        dt.Columns.Add("HO2", GetType([String]))
        dt.Columns.Add("HO3", GetType([String]))
        dt.Columns.Add("I1", GetType([String]))
        dt.Columns.Add("I2", GetType([String]))
        dt.Columns.Add("I3", GetType([String]))
        dt.Columns.Add("I4", GetType([String]))
        dt.Columns.Add("I5", GetType([String]))
        dt.Columns.Add("I6", GetType([String]))
        dt.Columns.Add("I7", GetType([String]))
        dt.Columns.Add("I8", GetType([String]))
        dt.Columns.Add("I9", GetType([String]))
        dt.Columns.Add("I10", GetType([String]))
        dt.Columns.Add("I11", GetType([String]))
        dt.Columns.Add("I12", GetType([String]))
        dt.Columns.Add("I13", GetType([String]))
        dt.Columns.Add("I14", GetType([String]))
        dt.Columns.Add("I15", GetType([String]))
        dt.Columns.Add("I16", GetType([String]))
        dt.Columns.Add("I17", GetType([String]))

        dt.Columns.Add("H1", GetType([String]))
        dt.Columns.Add("H2", GetType([String]))
        dt.Columns.Add("H3", GetType([String]))
        dt.Columns.Add("H4", GetType([String]))
        dt.Columns.Add("H5", GetType([String]))
        dt.Columns.Add("H6", GetType([String]))
        dt.Columns.Add("H7", GetType([String]))
        dt.Columns.Add("H8", GetType([String]))
        dt.Columns.Add("H9", GetType([String]))
        dt.Columns.Add("H10", GetType([String]))
        dt.Columns.Add("H11", GetType([String]))
        dt.Columns.Add("H12", GetType([String]))
        dt.Columns.Add("H13", GetType([String]))
        dt.Columns.Add("H14", GetType([String]))
        dt.Columns.Add("H15", GetType([String]))
        dt.Columns.Add("H16", GetType([String]))
        dt.Columns.Add("H17", GetType([String]))
        dt.Columns.Add("H18", GetType([String]))
        dt.Columns.Add("H19", GetType([String]))
        dt.Columns.Add("H20", GetType([String]))
        dt.Columns.Add("H21", GetType([String]))
        dt.Columns.Add("O1", GetType([String]))
        dt.Columns.Add("O2", GetType([String]))
        dt.Columns.Add("O3", GetType([String]))
        dt.Columns.Add("O4", GetType([String]))
        dt.Columns.Add("O5", GetType([String]))

        ' The data set holds only this table, and its single row carries every label and count.
        ds.Tables.Add(dt)
        If cb IsNot Nothing Then
            For Each rw As DataRow In cb.Rows
                Dim GI As Integer = DataModel.Person.CalcEletkor(CDate(CType(rw(1), String)), RegDatumVege, DataModel.DateIntervals.Years)
                ' Some ages map to more than one H column; age 2 adds to H9, H11 and H13. Ages 5
                ' to 9, and any age not listed, add nothing.
                Select Case GI
                    Case 0
                        _oltando_H15 += 1
                    Case 1
                        _oltando_H12 += 1
                        _oltando_H14 += 1
                    Case 2
                        _oltando_H9 += 1
                        _oltando_H11 += 1
                        _oltando_H13 += 1
                    Case 3
                        _oltando_H8 += 1
                        _oltando_H10 += 1
                    Case 4
                        _oltando_H7 += 1
                    Case 10
                        _oltando_H21 += 1
                    Case 11
                        _oltando_H20 += 1
                    Case 12
                        _oltando_H19 += 1

                    Case 13
                        _oltando_H18 += 1
                    Case 14
                        _oltando_H17 += 1
                    Case 15
                        _oltando_H16 += 1

                    Case 16
                        _oltando_H6 += 1
                    Case 17
                        _oltando_H5 += 1
                    Case 18
                        _oltando_H4 += 1

                    Case 70
                        _oltando_H3 += 1
                    Case 71
                        _oltando_H2 += 1
                    Case 72
                        _oltando_H1 += 1

                    Case 5
                    Case 6
                    Case 7
                    Case 8
                    Case 9
                End Select
            Next
            cb.Clear()
            cb.Dispose()
            ' Betesszük a végeredményt a rekordba!
            _oltando_O1 = _oltando_H1 + _oltando_H2 + _oltando_H3
            ' O2 adds H4 to H15, which are ages 0 to 4 and 16 to 18. Ages 1 to 3 are counted
            ' through more than one column, so one patient aged 2 adds 3 to O2.
            _oltando_O2 = _oltando_H4 + _oltando_H5 + _oltando_H6 + _oltando_H7 + _oltando_H8 + _oltando_H9 + _oltando_H10 + _oltando_H11 + _oltando_H12 + _oltando_H13 + _oltando_H14 + _oltando_H15
            ' O3 covers ages 13 to 15.
            _oltando_O3 = _oltando_H16 + _oltando_H17 + _oltando_H18
            ' O4 takes H7 to H9, H13 to H15 and H19 to H21, which are ages 0 to 4 and 10 to 12,
            ' with age 2 counted twice through H9 and H13. O5 covers ages 10 to 15.
            _oltando_O4 = _oltando_H7 + _oltando_H8 + _oltando_H9 + _oltando_H13 + _oltando_H14 + _oltando_H15 + _oltando_H19 + _oltando_H20 + _oltando_H21
            _oltando_O5 = _oltando_H16 + _oltando_H17 + _oltando_H18 + _oltando_H19 + _oltando_H20 + _oltando_H21
        End If

        Dim NegyedevSzoveg As String = OLIG_NEV.Text.Trim()
        Dim Q As String
        ' Any quarter text other than 1, 2 or 3 is shown as IV.
        Select Case NegyedevSzoveg
            Case "1"
                Q = "I."
            Case "2"
                Q = "II."
            Case "3"
                Q = "III."
            Case Else
                Q = "IV."
        End Select

        ' HO1 to HO3 name the quarter's three months in the selected year. HON1 to HON3 name the
        ' same months six years earlier, and OL1 to OL3 one year earlier; Honapok is indexed by
        ' month number.
        Dim HO1 = OLIG_EV.Text + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        Dim HO2 = OLIG_EV.Text + ". " + DataModel.Lists.Honapok(NEGYEDEV + 1)
        Dim HO3 = OLIG_EV.Text + ". " + DataModel.Lists.Honapok(NEGYEDEV + 2)
        Dim HON1 = (EV - 6).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        Dim HON2 = (EV - 6).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV + 1)
        Dim HON3 = (EV - 6).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV + 2)
        Dim OL1 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        Dim OL2 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV + 1)
        Dim OL3 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV + 2)

        ' Steps back one quarter: month 1 wraps to 10 with EV reduced, otherwise 3 is subtracted.
        ' The labels use EV-1, so quarter 3 gives months 4 to 6 of the previous year, and quarter
        ' 1 gives months 10 to 12 two years back.
        NEGYEDEV = NEGYEDEV - 3
        If NEGYEDEV < 1 Then
            NEGYEDEV = 10
            EV -= 1
        End If
        Dim HOO1 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        Dim HOO2 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV + 1)
        Dim HOO3 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV + 2)

        ' A second step gives the quarter before that for MO1 to MO3, again labelled with EV-1;
        ' quarter 3 yields months 1 to 3 of the previous year.
        NEGYEDEV = NEGYEDEV - 3
        If NEGYEDEV < 1 Then
            NEGYEDEV = 10
            EV -= 1
        End If
        Dim MO1 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        Dim MO2 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV + 1)
        Dim MO3 = (EV - 1).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV + 2)

        ' Year and first month are re-read from the inputs, because the quarter steps above
        ' changed EV and NEGYEDEV.
        EV = CInt(OLIG_EV.Text)
        NEGYEDEV = (CInt(OLIG_NEV.Text) * 3) - 2
        ' Each step below goes back one month, wrapping 1→12 and reducing the year. For quarter 1,
        ' UTOL1 to UTOL5 are month 1 of the year and then months 12, 11, 10 and 9 of the year
        ' before.
        Dim UTOL1 = (EV).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        NEGYEDEV -= 1
        If NEGYEDEV < 1 Then
            NEGYEDEV = 12
            EV -= 1
        End If
        Dim UTOL2 = (EV).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        NEGYEDEV -= 1
        If NEGYEDEV < 1 Then
            NEGYEDEV = 12
            EV -= 1
        End If
        Dim UTOL3 = (EV).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        NEGYEDEV -= 1
        If NEGYEDEV < 1 Then
            NEGYEDEV = 12
            EV -= 1
        End If
        Dim UTOL4 = (EV).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        NEGYEDEV -= 1
        If NEGYEDEV < 1 Then
            NEGYEDEV = 12
            EV -= 1
        End If
        Dim UTOL5 = (EV).ToString() + ". " + DataModel.Lists.Honapok(NEGYEDEV)
        NEGYEDEV -= 1
        If NEGYEDEV < 1 Then
            NEGYEDEV = 12
            EV -= 1
        End If
        ' Values are positional and must match all 50 doc columns. After the header fields come
        ' HO1 to HO3, then I1 to I17 in the order HON, MO, UTOL5 down to UTOL1, HOO and OL,
        ' followed by H1 to H21 and O1 to O5.
        dt.Rows.Add({OLIG_EV.Text, Q,
                     NucleusApp.SzolgaltatoAdatok.Megye, NucleusApp.SzolgaltatoAdatok.Azonosito + " " + NucleusApp.SzolgaltatoAdatok.Nev,
                     HO1, HO2, HO3, HON1, HON2, HON3, MO1, MO2, MO3, UTOL5, UTOL4, UTOL3, UTOL2, UTOL1, HOO1, HOO2, HOO3, OL1, OL2, OL3,
                     _oltando_H1, _oltando_H2, _oltando_H3, _oltando_H4, _oltando_H5, _oltando_H6, _oltando_H7, _oltando_H8, _oltando_H9, _oltando_H10, _oltando_H11, _oltando_H12, _oltando_H13, _oltando_H14, _oltando_H15, _oltando_H16, _oltando_H17, _oltando_H18, _oltando_H19, _oltando_H20, _oltando_H21,
                     _oltando_O1, _oltando_O2, _oltando_O3, _oltando_O4, _oltando_O5})


        doc.HideSaveButton = True
        ' Unlike the quarterly form, oltig2.tx opens with edit protection, though its save button
        ' is still hidden.
        doc.ShowMergeDocument("oltig2.tx", Nothing, Nothing, ds, RTFDocument.Protection.Edit)
    End Sub

#End Region

#Region " COMPONENTS "

#End Region

End Class
