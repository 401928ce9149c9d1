' Lets the user record a worker's workplace exposures on a form and saves them as a versioned
' list. The constructor loads the selectable chemical and biological items and reads the existing
' list, either from the database or from the supplied panel. ProcessOldList then ticks the
' controls that match its still-active rows. On OK, CreateNewList rebuilds the list from OldList
' and the current ticks: kept rows stay open, unticked rows get today's date as their end date,
' and newly ticked items are added once each. B_OK_Click writes the XML back to the source it was
' read from, and the checkbox handlers keep the option groups and the _E/_R pairs mutually
' exclusive.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Common.nedForms

Public Class Expoziciok
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    ''' <summary>
    ''' Root ID of the worker whose Data records are read and written; it is inserted into every SQL
    ''' filter.
    ''' </summary>
    Private ReadOnly Root As Long
    ''' <summary>
    ''' Rows as loaded when the form opened; they are not changed afterwards and are the base from
    ''' which CreateNewList derives NewList.
    ''' </summary>
    Private ReadOnly OldList As DataTable
    ''' <summary>
    ''' Cleared and rebuilt by CreateNewList on each OK, so pressing OK twice does not duplicate
    ''' rows.
    ''' </summary>
    Private ReadOnly NewList As DataTable
    ''' <summary>
    ''' Optional host panel. When Nothing, the form reads and writes the DolgExpoz record itself;
    ''' otherwise it takes its XML from the panel and hands the result back to it.
    ''' </summary>
    Private ReadOnly EPanel As nedFormPanel


    Public Sub New(rootid As Long, expPanel As nedFormPanel)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Root = rootid
        EPanel = expPanel
        Dim Lista As List(Of String)

        ' Option lists come from the Lists table, sorted by value.
        Lista = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='EXPOZICIOK' AND Code='Kémiai' ORDER BY Value")
        CLB_KEMIAI.Items.AddRange(Lista.ToArray)
        Lista.Clear()
        Lista = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='EXPOZICIOK' AND Code='Biológiai' ORDER BY Value")
        CLB_BIOLOGIAI.Items.AddRange(Lista.ToArray)
        Lista.Clear()

        ' Name and position come from the RecordKey of their records, and the workplace from the
        ' MUNKAHELY attribute of the DolgMunkh XML.
        L_NEV.Text = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE Root={Root} AND RecordType='SzemAdatok'"))
        L_BEOSZT.Text = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE Root={Root} AND RecordType='Beosztas'"))
        Dim xml As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT XML FROM Data WHERE Root={Root} AND RecordType='DolgMunkh'"))
        L_MHELY.Text = XmlFunctions.GetXMLAttribute(xml, "MUNKAHELY")

        If EPanel Is Nothing Then
            xml = NucleusApp.DBConn.GetDataXML($"Root={Root} AND RecordType='DolgExpoz'")
        Else
            xml = EPanel.CreateXML
        End If

        If String.IsNullOrEmpty(xml) Then
            ' With no stored list, the table is empty but has the same columns, so CreateNewList's
            ' copy loop has nothing to carry over. The positional copies there (Sor(0) to Sor(6))
            ' rely on this column order.
            OldList = New DataTable
            OldList.Columns.Add("Flag", GetType(String))
            OldList.Columns.Add("FELISM", GetType(String))
            OldList.Columns.Add("MEGSZUNT", GetType(String))
            OldList.Columns.Add("EXPOZICIOK", GetType(String))
            OldList.Columns.Add("EXP_PARAM", GetType(String))
            OldList.Columns.Add("ERTEK", GetType(String))
            OldList.Columns.Add("MEGJ", GetType(String))
        Else
            OldList = XmlFunctions.GetXMLAllListItems(xml, "DolgExpoziciok")
            ' Must run after the option lists are filled, because it ticks list items by their
            ' text.
            ProcessOldList()
        End If

        NewList = New DataTable
        NewList.Columns.Add("Flag", GetType(String))
        NewList.Columns.Add("FELISM", GetType(String))
        NewList.Columns.Add("MEGSZUNT", GetType(String))
        NewList.Columns.Add("EXPOZICIOK", GetType(String))
        NewList.Columns.Add("EXP_PARAM", GetType(String))
        NewList.Columns.Add("ERTEK", GetType(String))
        NewList.Columns.Add("MEGJ", GetType(String))
    End Sub


    ''' <summary>
    ''' Makes EXP1_1 to EXP1_3 act like radio buttons that can also all be off: ticking one unticks
    ''' the others. The nested CheckedChanged events raised by those assignments see Checked = False
    ''' and do nothing.
    ''' </summary>
    Private Sub EXP1_CheckedChanged(sender As Object, e As EventArgs) Handles EXP1_1.CheckedChanged, EXP1_2.CheckedChanged, EXP1_3.CheckedChanged
        Dim exp As CheckBox = CType(sender, CheckBox)
        If exp.Checked Then
            EXP1_1.Checked = (exp Is EXP1_1)
            EXP1_2.Checked = (exp Is EXP1_2)
            EXP1_3.Checked = (exp Is EXP1_3)
        End If
    End Sub

    ''' <summary>
    ''' Same single-choice rule for the four EXP10 options; CreateNewList stores only the Tag of the
    ''' ticked one.
    ''' </summary>
    Private Sub EXP10_CheckedChanged(sender As Object, e As EventArgs) Handles EXP10_1.CheckedChanged, EXP10_2.CheckedChanged, EXP10_3.CheckedChanged, EXP10_4.CheckedChanged
        Dim exp As CheckBox = CType(sender, CheckBox)
        If exp.Checked Then
            EXP10_1.Checked = (exp Is EXP10_1)
            EXP10_2.Checked = (exp Is EXP10_2)
            EXP10_3.Checked = (exp Is EXP10_3)
            EXP10_4.Checked = (exp Is EXP10_4)
        End If
    End Sub

    ''' <summary>
    ''' Keeps each _E/_R pair exclusive, where _R marks part of working time. The partner is found
    ''' by name: EXP5b_R gives the stem EXP5b_, then EXP5b_E and EXP5b_R are searched for anywhere
    ''' on the form. A missing partner throws because of the (0) index.
    ''' </summary>
    Private Sub EXPER_CheckedChanged(sender As Object, e As EventArgs) Handles EXP2_R.CheckedChanged, EXP2_E.CheckedChanged, EXP5_R.CheckedChanged,
        EXP5_E.CheckedChanged, EXP8_R.CheckedChanged, EXP8_E.CheckedChanged, EXP9_R.CheckedChanged, EXP9_E.CheckedChanged, EXP11_E.CheckedChanged,
        EXP11_R.CheckedChanged, EXP7_R.CheckedChanged, EXP7_E.CheckedChanged, EXP3_R.CheckedChanged, EXP3_E.CheckedChanged, EXP6_R.CheckedChanged,
        EXP6_E.CheckedChanged, EXP4_R.CheckedChanged, EXP4_E.CheckedChanged, EXP1_E.CheckedChanged, EXP1_R.CheckedChanged, EXP10_R.CheckedChanged,
        EXP10_E.CheckedChanged, EXP5b_E.CheckedChanged, EXP5b_R.CheckedChanged
        Dim ChcBox As CheckBox = CType(sender, CheckBox)
        Dim szam As String = ChcBox.Name.Substring(0, ChcBox.Name.Length - 1)

        If ChcBox.Checked Then
            Dim chk As CheckBox = CType(Controls.Find(szam & "E", True)(0), CheckBox)
            chk.Checked = (ChcBox Is chk)

            chk = CType(Controls.Find(szam & "R", True)(0), CheckBox)
            chk.Checked = (ChcBox Is chk)
        End If
    End Sub

    ''' <summary>
    ''' Ticks the form's controls to mirror each active row of OldList. Categories starting with Bi
    ''' or Ké go to the two checked lists. Categories containing Fizika go to P_FIZIKAI, and all
    ''' others go to P_MUNKAVEGZES.
    ''' </summary>
    Private Sub ProcessOldList()
        For Each Sor As DataRow In OldList.Rows
            Dim dt As Date
            Dim PnlObj As Panel
            Dim panelname As String

            ' A record counts as active when MEGSZUNT is missing or unparseable, or is later than
            ' today. A record closed today by an earlier save therefore stays unticked.
            If Not Date.TryParse(CStr(Sor("MEGSZUNT")), dt) OrElse Date.Compare(dt, Today) > 0 Then
                ' Continue For inside this Select moves on to the next row.
                Select Case Strings.Left(Sor("EXPOZICIOK").ToString.Trim, 2)
                    Case "Bi"
                        SetListItemChecked(CLB_BIOLOGIAI, CStr(Sor("EXP_PARAM")))
                        Continue For
                    Case "Ké"
                        SetListItemChecked(CLB_KEMIAI, CStr(Sor("EXP_PARAM")))
                        Continue For
                End Select

                If Sor("EXPOZICIOK").ToString.Contains("Fizika") Then
                    PnlObj = P_FIZIKAI
                Else
                    PnlObj = P_MUNKAVEGZES
                End If

                For Each grf As Control In PnlObj.Controls
                    ' EXP4, EXP5, EXP5b and EXP11 have no option boxes of their own. The control's
                    ' Text is the parameter, and only its _R or _E box is ticked, _R when MEGJ
                    ' contains rész.
                    If ((grf.Name = "EXP4" OrElse grf.Name = "EXP5" OrElse grf.Name = "EXP5b" OrElse grf.Name = "EXP11") AndAlso grf.Text = Sor("EXP_PARAM")) Then
                        panelname = grf.Name
                        If Sor("MEGJ").ToString.Contains("rész") Then
                            panelname &= "_R"
                        Else
                            panelname &= "_E"
                        End If
                        ' Find with False searches only the panel's direct children.
                        CType(PnlObj.Controls.Find(panelname, False)(0), CheckBox).Checked = True

                        Continue For
                    End If
                    ' Option boxes match on Tag or Text. The group's _R/_E box is found by
                    ' replacing the last character of the name, e.g. EXP2_3 becomes EXP2_R.
                    If TypeOf grf Is CheckBox AndAlso (grf.Tag = Sor("EXP_PARAM") Or grf.Text = Sor("EXP_PARAM")) Then
                        CType(grf, CheckBox).Checked = True
                        panelname = grf.Name
                        If Sor("MEGJ").ToString.Contains("rész") Then
                            panelname = panelname.Substring(0, panelname.Length - 1) & "R"
                        Else
                            panelname = panelname.Substring(0, panelname.Length - 1) & "E"
                        End If
                        CType(PnlObj.Controls.Find(panelname, False)(0), CheckBox).Checked = True
                    End If

                Next
            End If
        Next
    End Sub

    Private Sub SetListItemChecked(ByVal CLB As CheckedListBox, ByVal Item As String)
        ' An exactly matching entry is ticked first. Otherwise items match on their first five
        ' characters, and only the first list entry with that prefix is ticked.
        Dim idx As Integer = CLB.Items.IndexOf(Item)
        If idx >= 0 Then
            CLB.SetItemCheckState(idx, CheckState.Checked)
            Exit Sub
        End If
        ' Strings.Left returns the whole item when it is shorter than five characters; if no entry
        ' matches, nothing is ticked.
        Dim fs As String = Strings.Left(Item, 5)
        For i = 0 To CLB.Items.Count - 1
            If DirectCast(CLB.Items(i), String).StartsWith(fs) Then
                CLB.SetItemCheckState(i, CheckState.Checked)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds NewList in two passes. The first pass carries over every OldList row: rows ended
    ''' before today are copied verbatim, rows still ticked keep their end date, and unticked rows
    ''' get today's date as MEGSZUNT. The second pass adds an open row through AddItemIfNotExist for
    ''' every ticked control, skipping items the first pass already kept open.
    ''' </summary>
    Private Sub CreateNewList()
        Dim dt As Date
        Dim PnlObj As Panel
        Dim panelname As String
        Dim des As String       'Expoziciók típusa
        Dim expValue As String  'Expoziciók paraméterének értéke
        Dim expMegj As String   'Expoziciók megjegyzése
        Dim rszmvg As Boolean

        NewList.Clear()
        For Each Sor As DataRow In OldList.Rows
            ' A row ended today fails this test and is re-evaluated against the current ticks,
            ' like an active row.
            If Date.TryParse(CStr(Sor("MEGSZUNT")), dt) AndAlso Date.Compare(dt, Today) < 0 Then
                'A rekord egy korábbi verzió, ezért a régit egyszerűen másolom bele a NewList-be
                NewList.Rows.Add(Sor(0), Sor(1), Sor(2), Sor(3), Sor(4), Sor(5), Sor(6))
                Continue For
            End If

            ' Ticked list items keep their old MEGSZUNT, and unticked ones are closed with today's
            ' date in yyyy.MM.dd form. The category is written as the plain Biológiai or Kémiai
            ' text.
            Select Case Strings.Left(Sor("EXPOZICIOK").ToString.Trim, 2)
                Case "Bi"
                    If CheckListItemChecked(CLB_BIOLOGIAI, CStr(Sor("EXP_PARAM"))) Then
                        NewList.Rows.Add(Sor(0), Sor(1), Sor(2), "Biológiai", Sor(4), Sor(5), Sor(6))
                    Else
                        NewList.Rows.Add(Sor(0), Sor(1), Today.ToString("yyyy.MM.dd"), "Biológiai", Sor(4), Sor(5), Sor(6))
                    End If
                    Continue For
                Case "Ké"
                    If CheckListItemChecked(CLB_KEMIAI, CStr(Sor("EXP_PARAM"))) Then
                        NewList.Rows.Add(Sor(0), Sor(1), Sor(2), "Kémiai", Sor(4), Sor(5), Sor(6))
                    Else
                        NewList.Rows.Add(Sor(0), Sor(1), Today.ToString("yyyy.MM.dd"), "Kémiai", Sor(4), Sor(5), Sor(6))
                    End If
                    Continue For
            End Select

            ' Physical rows are stored under the single category Fizikai, while other rows keep
            ' their own category text.
            If Sor("EXPOZICIOK").ToString.Contains("Fizika") Then
                PnlObj = P_FIZIKAI
                des = "Fizikai"
            Else
                PnlObj = P_MUNKAVEGZES
                des = CStr(Sor("EXPOZICIOK"))
            End If

            ' Each matching control appends one row, so a row whose parameter matches no control
            ' in the panel is not carried into NewList.
            For Each grf As Control In PnlObj.Controls
                If ((grf.Name = "EXP4" OrElse grf.Name = "EXP5" OrElse grf.Name = "EXP5b" OrElse grf.Name = "EXP11") AndAlso grf.Text = Sor("EXP_PARAM")) Then
                    rszmvg = CType(PnlObj.Controls.Find(grf.Name & "_R", False)(0), CheckBox).Checked
                    ' Either box ticked keeps the row open. Part-time writes the fixed note.
                    ' Otherwise an old part-time note (containing rész) is cleared and any other
                    ' note is kept.
                    If rszmvg OrElse CType(PnlObj.Controls.Find(grf.Name & "_E", False)(0), CheckBox).Checked Then
                        If rszmvg Then
                            expMegj = "A munkaidő egy részében"
                        Else
                            If Sor("MEGJ").ToString.Contains("rész") Then
                                expMegj = ""
                            Else
                                expMegj = CStr(Sor("MEGJ"))
                            End If
                        End If
                        NewList.Rows.Add(Sor(0), Sor(1), Sor(2), des, Sor(4), Sor(5), expMegj)
                        Continue For
                    End If
                    ' With neither box ticked, the row is closed with today's date and keeps its
                    ' old note.
                    NewList.Rows.Add(Sor(0), Sor(1), Today.ToString("yyyy.MM.dd"), des, Sor(4), Sor(5), Sor(6))
                    Continue For
                End If
                If TypeOf grf Is CheckBox AndAlso (grf.Tag = Sor("EXP_PARAM") Or grf.Text = Sor("EXP_PARAM")) Then
                    If CType(grf, CheckBox).Checked Then
                        ' The option box's _R partner decides the note, as in the branch above.
                        panelname = grf.Name.Substring(0, grf.Name.Length - 1) & "R"
                        If CType(PnlObj.Controls.Find(panelname, False)(0), CheckBox).Checked Then
                            expMegj = "A munkaidő egy részében"
                        Else
                            If Sor("MEGJ").ToString.Contains("rész") Then
                                expMegj = ""
                            Else
                                expMegj = CStr(Sor("MEGJ"))
                            End If
                        End If
                        NewList.Rows.Add(Sor(0), Sor(1), Sor(2), des, Sor(4), Sor(5), expMegj)
                    Else
                        NewList.Rows.Add(Sor(0), Sor(1), Today.ToString("yyyy.MM.dd"), des, Sor(4), Sor(5), Sor(6))
                    End If
                End If
            Next
        Next
        ' Second pass: add an open row with an empty note for each ticked list item.
        For i = 0 To CLB_BIOLOGIAI.Items.Count - 1
            If CLB_BIOLOGIAI.CheckedIndices.Contains(i) Then
                AddItemIfNotExist("Biológiai", CStr(CLB_BIOLOGIAI.Items(i)), "")
            End If
        Next
        For i = 0 To CLB_KEMIAI.Items.Count - 1
            If CLB_KEMIAI.CheckedIndices.Contains(i) Then
                AddItemIfNotExist("Kémiai", CStr(CLB_KEMIAI.Items(i)), "")
            End If
        Next
        ' Single-choice groups store the Tag of the first ticked option as the parameter, and the
        ' category is the group control's Tag.
        If EXP1_1.Checked OrElse EXP1_2.Checked OrElse EXP1_3.Checked Then
            If EXP1_1.Checked Then
                expValue = CStr(EXP1_1.Tag)
            ElseIf EXP1_2.Checked Then
                expValue = CStr(EXP1_2.Tag)
            Else
                expValue = CStr(EXP1_3.Tag)
            End If
            If EXP1_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            AddItemIfNotExist(CStr(EXP1.Tag), expValue, expMegj)
        End If
        ' Multi-choice groups add one row per ticked option, all sharing the note from the group's
        ' _R box. For example, EXP2_3 and EXP2_R ticked give category EXP2.Tag, parameter
        ' EXP2_3.Text and the part-time note. Some options supply their Tag instead of their Text.
        If EXP2_1.Checked OrElse EXP2_2.Checked OrElse EXP2_3.Checked OrElse EXP2_4.Checked OrElse EXP2_5.Checked OrElse EXP2_6.Checked Then
            If EXP2_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            If EXP2_1.Checked Then AddItemIfNotExist(CStr(EXP2.Tag), CStr(EXP2_1.Tag), expMegj)
            If EXP2_2.Checked Then AddItemIfNotExist(CStr(EXP2.Tag), EXP2_2.Text, expMegj)
            If EXP2_3.Checked Then AddItemIfNotExist(CStr(EXP2.Tag), EXP2_3.Text, expMegj)
            If EXP2_4.Checked Then AddItemIfNotExist(CStr(EXP2.Tag), EXP2_4.Text, expMegj)
            If EXP2_5.Checked Then AddItemIfNotExist(CStr(EXP2.Tag), EXP2_5.Text, expMegj)
            If EXP2_6.Checked Then AddItemIfNotExist(CStr(EXP2.Tag), EXP2_6.Text, expMegj)
        End If
        If EXP3_1.Checked OrElse EXP3_2.Checked OrElse EXP3_3.Checked OrElse EXP3_4.Checked Then
            If EXP3_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            If EXP3_1.Checked Then AddItemIfNotExist(CStr(EXP3.Tag), EXP3_1.Text, expMegj)
            If EXP3_2.Checked Then AddItemIfNotExist(CStr(EXP3.Tag), EXP3_2.Text, expMegj)
            If EXP3_3.Checked Then AddItemIfNotExist(CStr(EXP3.Tag), EXP3_3.Text, expMegj)
            If EXP3_4.Checked Then AddItemIfNotExist(CStr(EXP3.Tag), CStr(EXP3_4.Tag), expMegj)
        End If
        ' For the E/R-only groups, the parameter is the group control's own Text, which is how
        ' ProcessOldList and the first pass recognise them.
        If EXP4_E.Checked OrElse EXP4_R.Checked Then
            If EXP4_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            AddItemIfNotExist(CStr(EXP4.Tag), EXP4.Text, expMegj)
        End If
        If EXP5_E.Checked OrElse EXP5_R.Checked Then
            If EXP5_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            AddItemIfNotExist(CStr(EXP5.Tag), EXP5.Text, expMegj)
        End If
        If EXP5b_E.Checked OrElse EXP5b_R.Checked Then
            If EXP5b_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            AddItemIfNotExist(CStr(EXP5b.Tag), EXP5b.Text, expMegj)
        End If
        If EXP6_1.Checked OrElse EXP6_2.Checked OrElse EXP6_3.Checked OrElse EXP6_4.Checked OrElse EXP6_5.Checked Then
            If EXP6_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            If EXP6_1.Checked Then AddItemIfNotExist(CStr(EXP6.Tag), EXP6_1.Text, expMegj)
            If EXP6_2.Checked Then AddItemIfNotExist(CStr(EXP6.Tag), EXP6_2.Text, expMegj)
            If EXP6_3.Checked Then AddItemIfNotExist(CStr(EXP6.Tag), EXP6_3.Text, expMegj)
            If EXP6_4.Checked Then AddItemIfNotExist(CStr(EXP6.Tag), EXP6_4.Text, expMegj)
            If EXP6_5.Checked Then AddItemIfNotExist(CStr(EXP6.Tag), EXP6_5.Text, expMegj)
        End If
        If EXP7_1.Checked OrElse EXP7_2.Checked Then
            If EXP7_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            If EXP7_1.Checked Then AddItemIfNotExist(CStr(EXP7.Tag), EXP7_1.Text, expMegj)
            If EXP7_2.Checked Then AddItemIfNotExist(CStr(EXP7.Tag), EXP7_2.Text, expMegj)
        End If
        If EXP8_1.Checked OrElse EXP8_2.Checked Then
            If EXP8_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            If EXP8_1.Checked Then AddItemIfNotExist(CStr(EXP8.Tag), CStr(EXP8_1.Tag), expMegj)
            If EXP8_2.Checked Then AddItemIfNotExist(CStr(EXP8.Tag), CStr(EXP8_2.Tag), expMegj)
        End If
        If EXP9_1.Checked OrElse EXP9_2.Checked OrElse EXP9_3.Checked Then
            If EXP9_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            If EXP9_1.Checked Then AddItemIfNotExist(CStr(EXP9.Tag), CStr(EXP9_1.Tag), expMegj)
            If EXP9_2.Checked Then AddItemIfNotExist(CStr(EXP9.Tag), CStr(EXP9_2.Tag), expMegj)
            If EXP9_3.Checked Then AddItemIfNotExist(CStr(EXP9.Tag), CStr(EXP9_3.Tag), expMegj)
        End If
        ' Same pattern as EXP1: the EXP10 handler keeps at most one option ticked, and its Tag is
        ' the parameter.
        If EXP10_1.Checked OrElse EXP10_2.Checked OrElse EXP10_3.Checked OrElse EXP10_4.Checked Then
            If EXP10_1.Checked Then
                expValue = CStr(EXP10_1.Tag)
            ElseIf EXP10_2.Checked Then
                expValue = CStr(EXP10_2.Tag)
            ElseIf EXP10_3.Checked Then
                expValue = CStr(EXP10_3.Tag)
            Else
                expValue = CStr(EXP10_4.Tag)
            End If

            If EXP10_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            AddItemIfNotExist(CStr(EXP10.Tag), expValue, expMegj)
        End If
        If EXP11_E.Checked OrElse EXP11_R.Checked Then
            If EXP11_R.Checked Then expMegj = "A munkaidő egy részében" Else expMegj = ""
            AddItemIfNotExist(CStr(EXP11.Tag), EXP11.Text, expMegj)
        End If
    End Sub

    Private Function CheckListItemChecked(ByVal CLB As CheckedListBox, ByVal Item As String) As Boolean
        ' Uses the same exact-then-prefix rule as SetListItemChecked, so ticking and reading
        ' back stay consistent.
        Dim idx As Integer = CLB.Items.IndexOf(Item)
        If idx >= 0 Then Return CLB.CheckedIndices.Contains(idx)
        Dim fs As String = Strings.Left(Item, 5)
        For i = 0 To CLB.Items.Count - 1
            If DirectCast(CLB.Items(i), String).StartsWith(fs) Then
                Return CLB.CheckedIndices.Contains(i)
            End If
        Next
        ' With no exact or prefix match the item counts as unticked, so the calling row is closed
        ' with today's date.
        Return False
    End Function

    ''' <summary>
    ''' Appends an open row dated today in FELISM, with empty Flag, MEGSZUNT and ERTEK, unless
    ''' NewList already holds an open row (empty MEGSZUNT) with the same category and parameter.
    ''' Quotes are doubled for the DataTable.Select filter syntax, e.g. O'x becomes O''x.
    ''' </summary>
    Private Sub AddItemIfNotExist(ByVal Category As String, ByVal Expoz As String, ByVal Megj As String)
        If NewList.Select($"EXPOZICIOK='{Replace(Category, "'", "''")}' AND EXP_PARAM='{Replace(Expoz, "'", "''")}' AND MEGSZUNT=''").Length = 0 Then
            NewList.Rows.Add("", Today.ToString("yyyy.MM.dd"), "", Category, Expoz, "", Megj)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds NewList from the current ticks and serialises it as a DolgExpoziciok list.
    ''' </summary>
    Private Sub B_OK_Click(sender As Object, e As EventArgs) Handles B_OK.Click
        CreateNewList()
        Dim xml As String = XmlFunctions.CreateXMLListFromDataTable(NewList, "DolgExpoziciok")

        If EPanel Is Nothing Then
            'Itt még a régi rendszerben működünk
            Dim ID As Object = NucleusApp.DBConn.RunScalarQry($"SELECT ID FROM Data WHERE Root={Root} AND RecordType='DolgExpoz'")
            ' Updates this root's existing DolgExpoz record when one is found, otherwise inserts a
            ' new one.
            If ID IsNot Nothing Then
                NucleusApp.DBConn.RunSqlUpdtRecord(CLng(ID), "DolgExpoz", 1, "DolgExpoziciok", Root, Root, xml)
            Else
                NucleusApp.DBConn.RunSqlAddRecord("DolgExpoz", 1, "DolgExpoziciok", Root, Root, xml)
            End If
        Else
            ' With a host panel, nothing is written to the database here; the panel is repopulated
            ' from the new XML.
            EPanel.PopulatePanel(xml)
            EPanel.DataXML = ""
        End If
    End Sub

End Class
