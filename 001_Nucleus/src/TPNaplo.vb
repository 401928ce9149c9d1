' A WinForms form that lists the records returned by TappenzLap.TPLista in a grid and lets the
' user act on the selected one. Three radio buttons choose the query mode: RB_TPNLEVOK, a date
' interval, or a single patient held in PID. RefreshDataView turns each returned row into a
' display row in the DataSet table "TPNaplo", and every action handler reads the hidden ID and the
' status text back from that grid. Most actions change the record's Status bit field in Kartonok
' with SQL and then rebuild the view. The status text layout built in RefreshDataView is what the
' handlers parse, so the two must change together.
Imports System.ComponentModel
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

''' <summary>
''' The form is opened with no patient, showing all records, or with a patient ID, which starts it
''' in single-patient mode.
''' </summary>
Public Class TPNaplo

    ''' <summary>
    ''' Shared application object that supplies the database connection, the logged-in user's
    ''' practice and the helper dialogs used throughout the form.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    ''' <summary>
    ''' Created in Load and disposed in FormClosing. While it is Nothing, RefreshDataView does
    ''' nothing, which makes refreshes triggered during construction harmless.
    ''' </summary>
    Private DS As DataSet
    ''' <summary>
    ''' Patient ID used only when RB_Beteg is checked. It stays 0 until the ID constructor or the
    ''' patient search sets it.
    ''' </summary>
    Private PID As Long


    ''' <summary>
    ''' Konstruktor. Minden beteg táppénzes napló adatainak megjelenítése.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        TolDate.Value = Today.AddMonths(-3)

    End Sub

    ''' <summary>
    ''' Konstruktor. Egy beteg táppénzes napló adatainak megjelenítése.
    ''' </summary>
    Public Sub New(ID As Long)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        TolDate.Value = Today.AddMonths(-3)
        ' PID must be set before SetBetegNeve, which leaves the name box empty unless PID is
        ' positive.
        Me.PID = ID
        SetBetegNeve()

        ' Checking this fires OPTION_CheckedChanged, which calls RefreshDataView. DS is still
        ' Nothing at that point, so no query runs until Load builds the table and refreshes.
        RB_Beteg.Checked = True

    End Sub

    ''' <summary>
    ''' One handler serves all three radio buttons. A switch raises CheckedChanged twice, once for
    ''' the button turning off and once for the one turning on, and the Checked test below limits it
    ''' to a single refresh.
    ''' </summary>
    Private Sub OPTION_CheckedChanged(sender As Object, e As EventArgs) Handles RB_TPNLEVOK.CheckedChanged, RB_INTERVALL.CheckedChanged, RB_Beteg.CheckedChanged

        ' The date pickers and the query button only matter in interval mode. The patient name and
        ' search button only matter in patient mode.
        Me.TolDate.Enabled = Me.RB_INTERVALL.Checked
        Me.IgDate.Enabled = Me.RB_INTERVALL.Checked
        Me.B_LEKERDEZ.Enabled = Me.RB_INTERVALL.Checked

        Me.BETEGNEVE.Enabled = Me.RB_Beteg.Checked
        Me.B_BETEGKERESES.Enabled = Me.RB_Beteg.Checked

        If CType(sender, RadioButton).Checked Then
            RefreshDataView()
        End If

    End Sub

    ''' <summary>
    ''' Builds the single string-typed table the grid binds to. Column order matters because later
    ''' handlers index cells by position: 0 is the ID, 1 the status marks and 4 the end date.
    ''' </summary>
    Private Sub TPNaplo_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim DT As New DataTable

        DS = New DataSet
        DT.Columns.Add("ID", GetType(String))
        DT.Columns.Add("Státusz", GetType(String))
        DT.Columns.Add("Táppénz naplóssz.", GetType(String))
        DT.Columns.Add("Táppénz kezdete", GetType(String))
        DT.Columns.Add("Táppénz vége", GetType(String))
        DT.Columns.Add("TAJ szám", GetType(String))
        DT.Columns.Add("Név (Szül.idő)", GetType(String))
        DT.Columns.Add("Táppénzre vétel oka", GetType(String))
        DT.Columns.Add("Felvétel módja", GetType(String))
        DT.Columns.Add("Táppénz jellege", GetType(String))
        DT.TableName = "TPNaplo"
        DS.Tables.Add(DT)

        RefreshDataView()

    End Sub

    ''' <summary>
    ''' Requeries and refills the grid for the current mode. Existing rows are cleared first, so a
    ''' refresh never duplicates entries.
    ''' </summary>
    Private Sub RefreshDataView()

        If Not DS Is Nothing Then
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            DS.Tables("TPNaplo").Clear()
            ' The patient ID is passed only in patient mode. In the other modes 0 is passed and
            ' the dates and RB_TPNLEVOK flag choose the rows.
            Dim TPNaplokarton = telroZo.Nucleus.Common.DataModel.Kartonok.TappenzLap.TPLista(NucleusApp.LoggedInUser.Praxis, Me.RB_TPNLEVOK.Checked, Me.TolDate.Value, Me.IgDate.Value,
                                                                                            IIf(RB_Beteg.Checked, PID, 0))

            If TPNaplokarton IsNot Nothing Then
                Dim sId As String, sstatus As String, sNaploSzam As String, sKezdet As String, sVeg As String,
                    sTajszam As String, sNev As String, sTPoka As String, sFelvetel As String, sJellege As String
                Dim Statusz As Integer
                Dim sResult As String
                ' The three status marks start as a single space each, so an unset flag leaves a
                ' blank at its position in the status text.
                Dim s1 As String = " "
                Dim s2 As String = " "
                Dim s3 As String = " "
                For Each Karton As DataRow In TPNaplokarton.Rows
                    sId = Karton.Item("RecordID")
                    sKezdet = Karton.Item("DateOpen")
                    ' DateOpen is expected as an eight-character YYYYMMDD string and is re-cut
                    ' with dots. For example "12345678" becomes "1234.56.78". A shorter value
                    ' would make Substring throw.
                    sKezdet = sKezdet.Substring(0, 4) & "." & sKezdet.Substring(4, 2) & "." & sKezdet.Substring(6, 2)
                    ' A missing DateClose gives an empty end-date cell, which B_LEZTORL_Click and
                    ' B_Kuld_Click read as "not closed".
                    If IsDBNull(Karton.Item("DateClose")) Then
                        sVeg = ""
                    Else
                        sVeg = Karton.Item("DateClose")
                        sVeg = sVeg.Substring(0, 4) & "." & sVeg.Substring(4, 2) & "." + sVeg.Substring(6, 2)
                    End If
                    Statusz = Karton.Item("Status")

                    ' Bit 1 sets the first mark and bit 4 the second. According to the form's own
                    ' messages, a blank first mark means no report has been made yet.
                    If (Statusz And 1) = 1 Then
                        s1 = "X"
                    End If

                    If (Statusz And 4) = 4 Then
                        s2 = "X"
                    End If

                    ' Bits 16, 32 and 64 share the third mark and are tested in that order, so a
                    ' later bit wins. For example, Status 49 (32+16+1) gives "X |   | T", because
                    ' T overwrites K.
                    If (Statusz And 16) = 16 Then
                        s3 = "K"
                    End If


                    If (Statusz And 32) = 32 Then
                        s3 = "T"
                    End If

                    If (Statusz And 64) = 64 Then
                        s3 = "V"
                    End If

                    ' The fixed layout puts mark one at index 0, mark two at index 4 and mark
                    ' three at index 8. Handlers rely on Chars(0), Substring(4,1), Substring(0,5)
                    ' and the last character.
                    sstatus = s1 & " | " & s2 & " | " & s3

                    ' Each row's detail XML is fetched with a separate database call, so the
                    ' refresh costs one query per listed record.
                    sResult = NucleusApp.DBConn.GetDataXML("ID = " & Karton.Item("RecordID").ToString)
                    sTajszam = Base.TAJ.ToTaj11(XmlFunctions.GetXMLAttribute(sResult, "TAJSZAM"))

                    ' GetXMLFormatted merges two attributes into one cell, such as a name with the
                    ' birth date in parentheses, or the BNO code with its name.
                    sNev = XmlFunctions.GetXMLFormatted(sResult, "{0} ({1})", "NEV", "SZUL_IDO")
                    sNaploSzam = XmlFunctions.GetXMLAttribute(sResult, "TPNAPLOSORSZAM")
                    sTPoka = XmlFunctions.GetXMLFormatted(sResult, "{0} - {1}", "BNO", "BNO_NEV")
                    sFelvetel = XmlFunctions.GetXMLAttribute(sResult, "FELV_MOD")
                    sJellege = XmlFunctions.GetXMLAttribute(sResult, "TP_JELL")
                    DS.Tables("TPNaplo").Rows.Add(sId, sstatus, sNaploSzam, sKezdet, sVeg, sTajszam, sNev, sTPoka, sFelvetel, sJellege)

                    ' The marks are only ever set inside the loop, never cleared. Without this
                    ' reset, a flag from one record would carry over into every later row.
                    s1 = " "
                    s2 = " "
                    s3 = " "

                Next
                TPNaplokarton.Clear()
                TPNaplokarton.Dispose()
                System.Windows.Forms.Cursor.Current = Cursors.Arrow
            End If
            ' Rebinding regenerates the grid columns, so the widths are reapplied each time.
            TPNaploView.DataSource = DS.Tables("TPNaplo")
            TPNaploView.Columns(0).Width = TPNaploView.Columns(0).MinimumWidth
            TPNaploView.Columns(0).Visible = False
            ' Widths are fractions of the current grid width. For example, on a 1000-pixel grid
            ' the status column gets 60 pixels and the name column 240.
            TPNaploView.Columns(1).Width = TPNaploView.Width * 0.06
            TPNaploView.Columns(2).Width = TPNaploView.Width * 0.08
            TPNaploView.Columns(3).Width = TPNaploView.Width * 0.095
            TPNaploView.Columns(4).Width = TPNaploView.Width * 0.095
            TPNaploView.Columns(5).Width = TPNaploView.Width * 0.095
            TPNaploView.Columns(6).Width = TPNaploView.Width * 0.24
            TPNaploView.Columns(7).Width = TPNaploView.Width * 0.26
            TPNaploView.Columns(8).Width = TPNaploView.Width * 0.1
            TPNaploView.Columns(9).Width = TPNaploView.Width * 0.2
        End If
    End Sub

    Private Sub TPNaploView_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles TPNaploView.ColumnWidthChanged
        ' This keeps the hidden ID column at its narrowest whenever a column width changes.
        If e.Column.Index = 0 Then
            e.Column.Width = e.Column.MinimumWidth
        End If
    End Sub

    ''' <summary>
    ''' DS is Nothing if Load never ran, hence the guard before clearing and disposing.
    ''' </summary>
    Private Sub TPNaplo_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not DS Is Nothing Then
            DS.Clear()
            DS.Dispose()
        End If
    End Sub

    Private Sub B_LEKERDEZ_Click(sender As Object, e As EventArgs) Handles B_LEKERDEZ.Click
        RefreshDataView()
    End Sub

    ''' <summary>
    ''' RowIndex is -1 for a header click, which opens nothing. The grid is disabled for the
    ''' duration of the OpenKarton call and re-enabled after it returns.
    ''' </summary>
    Private Sub TPNaploView_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles TPNaploView.CellDoubleClick
        If e.RowIndex > -1 Then
            Dim karton = CLng(TPNaploView.Rows(e.RowIndex).Cells(0).Value)
            TPNaploView.Enabled = False
            Program.GP.OpenKarton(karton)
            TPNaploView.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' A blank first mark only produces a message. Otherwise, after confirmation, the Status mask
    ''' 143 keeps bits 1, 2, 4, 8 and 128 and clears 16, 32 and 64. Bit 16 (shown as K) is then set,
    ''' and the record is opened for editing.
    ''' </summary>
    Private Sub B_KORR_Click(sender As Object, e As EventArgs) Handles B_KORR.Click
        If TPNaploView.SelectedRows.Count > 0 Then
            Dim karton = CLng(TPNaploView.SelectedRows(0).Cells(0).Value)
            If TPNaploView.SelectedRows(0).Cells(1).Value.ToString.Chars(0) = " " Then
                MsgBox("A kiválasztott táppénzes naplóbejegyzésről még nem készült jelentés, így a bejegyzés egyszerűen javítható. Duplaklikkel nyissa meg a bejegyzést a javításhoz!", MsgBoxStyle.Information, "Táppénz korrekció")
            Else
                If MsgBox("Biztos, hogy kijelöli korrekcióra a táppénzes naplóbejegyzést?", MsgBoxStyle.YesNo, "Táppénz korrekció") = MsgBoxResult.Yes Then
                    'Karton státuszának átírása korrekcióra.
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = (STATUS & 143) | 16  WHERE RecordID=" & karton)

                    'Karton megnyitása javításhoz.
                    Program.GP.OpenKarton(karton)
                End If
            End If
        Else
            MsgBox("Nincs kiválasztva táppénzes naplóbejegyzés!", MsgBoxStyle.Exclamation, "Táppénz korrekció")
        End If
    End Sub

    ''' <summary>
    ''' The grid is refreshed only when TappenzLap.Delete returns True. On False the view is left
    ''' unchanged.
    ''' </summary>
    Private Sub B_TORL_Click(sender As Object, e As EventArgs) Handles B_TORL.Click
        If TPNaploView.SelectedRows.Count > 0 Then
            Dim karton = CLng(TPNaploView.SelectedRows(0).Cells(0).Value)
            If Common.DataModel.Kartonok.TappenzLap.Delete(karton) Then
                RefreshDataView()
            End If
        Else
            MsgBox("Nincs kiválasztva táppénzes naplóbejegyzés!", MsgBoxStyle.Exclamation, "Táppénz korrekció")
        End If
    End Sub

    ''' <summary>
    ''' Works only on a record that has an end date and whose second mark is blank. It deletes the
    ''' record's "TPLezaras" data, resets Status and DateClose, and refreshes the grid.
    ''' </summary>
    Private Sub B_LEZTORL_Click(sender As Object, e As EventArgs) Handles B_LEZTORL.Click
        Dim karton As Long
        If TPNaploView.SelectedRows.Count > 0 Then
            If TPNaploView.SelectedRows(0).Cells(4).Value.ToString = "" Then
                MsgBox("A kiválasztott táppénzes naplóbejegyzés még nincs lezárva!", MsgBoxStyle.Exclamation, "Táppénz korrekció")
            Else
                If TPNaploView.SelectedRows(0).Cells(1).Value.ToString.Substring(4, 1) = "X" Then
                    telroZo.Nucleus.NucleusApplication.ShowError("Táppénz lezárás visszavonása", "A táppénz lezárás már lejelentésre került, ezért nem visszavonható!", Me)
                Else
                    If MsgBox("Biztos, hogy viszavonja a táppénzes naplóbejegyzés lezárását?", MsgBoxStyle.YesNo, "Táppénz korrekció") = MsgBoxResult.Yes Then
                        karton = TPNaploView.SelectedRows(0).Cells(0).Value
                        'Tábla törlése
                        telroZo.Nucleus.Common.DataModel.Data.Delete(karton, "TPLezaras")

                        'Karton státuszának átírása
                        If TPNaploView.SelectedRows(0).Cells(1).Value.ToString.Chars(4) = "X" Then
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = (STATUS & 137) | 16, DateClose = null, CFileName = null WHERE RecordID=" & karton)
                        Else
                            ' Mask 249 clears bits 2 and 4 and keeps the rest. Nulling DateClose
                            ' makes the entry show an empty end date again after the refresh.
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = STATUS & 249, DateClose = null  WHERE RecordID=" & karton)
                        End If

                        MsgBox("A táppénzes naplóbejegyzés lezárásának törlése megtörtént.", MsgBoxStyle.Information, "Táppénz korrekció")
                        RefreshDataView()
                    End If
                End If
            End If
        Else
            MsgBox("Nincs kiválasztva táppénzes naplóbejegyzés!", MsgBoxStyle.Exclamation, "Táppénz korrekció")
        End If
    End Sub

    ''' <summary>
    ''' Refuses when the first mark is set and the end date is empty, or when the status text starts
    ''' with "X | X", meaning both of the first two flags are set.
    ''' </summary>
    Private Sub B_Kuld_Click(sender As Object, e As EventArgs) Handles B_Kuld.Click
        If TPNaploView.SelectedRows.Count > 0 Then
            Dim karton = CLng(TPNaploView.SelectedRows(0).Cells(0).Value)
            Dim jelentesdatum As String = TPNaploView.SelectedRows(0).Cells(1).Value.ToString

            'Ha jelentett és nem korrekciós állapotban van
            If (jelentesdatum.Chars(0) = "X" And
                TPNaploView.SelectedRows(0).Cells(4).Value.ToString = "") Or
                jelentesdatum.Substring(0, 5) = "X | X" Then
                MsgBox("A kiválasztott táppénzes naplóbejegyzésről már készült jelentés. Újraküldeni csak korrekcióval lehetséges.", MsgBoxStyle.Information, "Visszamenőleges táppénz adatok küldése")
            Else
                ' After confirmation, mask 143 clears bits 16, 32 and 64 and bit 64 is set, which
                ' shows as V on the next refresh.
                If MsgBox("Biztos, hogy kijelöli küldésre a táppénzes naplóbejegyzést?" & vbNewLine &
                          "Ezt az opciót csak a visszamenőlegesen rögzített táppénznaplókra kell alkalmazni, ha a vonatkozó időszakra a jelentésküldés már megtörtént!",
                          MsgBoxStyle.YesNo, "Visszamenőleges táppénz adatok küldése") = MsgBoxResult.Yes Then
                    'Karton státuszának átírása visszamenőleges küldésre.
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = (STATUS & 143) | 64  WHERE RecordID=" & karton)
                    MsgBox("A legközelebbi jelentéskészítés a bejegyzés elküldésre kerül.", MsgBoxStyle.Information, "Visszamenőleges táppénz adatok küldése")
                    RefreshDataView()
                End If
            End If
        Else
            MsgBox("Nincs kiválasztva táppénzes naplóbejegyzés!", MsgBoxStyle.Exclamation, "Táppénz korrekció")
        End If
    End Sub

    ''' <summary>
    ''' Only records whose third mark is T or V can be unmarked. The status string's last character
    ''' is that mark.
    ''' </summary>
    Private Sub B_VISSZ_Click(sender As Object, e As EventArgs) Handles B_VISSZ.Click
        Dim karton As Long
        Dim statusz As String

        If TPNaploView.SelectedRows.Count > 0 Then
            karton = TPNaploView.SelectedRows(0).Cells(0).Value
            statusz = Strings.Right(TPNaploView.SelectedRows(0).Cells(1).Value.ToString, 1)
            If statusz <> "T" And statusz <> "V" Then
                MsgBox("A kiválasztott táppénzes naplóbejegyzés nincs jelölve sem törlésere sem visszamenőleges adatküldésre.", MsgBoxStyle.Information, "Jelölés visszavonása")
            Else
                If MsgBox("Biztos, hogy visszavonja a kijelölést?", MsgBoxStyle.YesNo, "Jelölés visszavonása") = MsgBoxResult.Yes Then
                    'Karton státuszának átírása
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = STATUS & 143 WHERE RecordID=" & karton)
                    MsgBox("A jelölés visszavonásra került.", MsgBoxStyle.Information, "Jelölés visszavonása")
                    RefreshDataView()
                End If

            End If
        Else
            MsgBox("Nincs kiválasztva táppénzes naplóbejegyzés!", MsgBoxStyle.Exclamation, "Jelölés visszavonása")
        End If
    End Sub

    ''' <summary>
    ''' Prints the rows currently in the grid's table, not a fresh query. The hidden ID and the
    ''' status marks are left out of the printout.
    ''' </summary>
    Private Sub B_Print_Click(sender As Object, e As EventArgs) Handles B_Print.Click
        Dim ListDatatable As DataTable, RTFTable As RTFTable
        Dim RTFHEADER As String
        Dim s As String

        ListDatatable = New DataTable

        ListDatatable.Columns.Add("Ssz.", GetType(String))
        ListDatatable.Columns.Add("Táppénz naplóssz.", GetType(String))
        ListDatatable.Columns.Add("Táppénz kezdete", GetType(String))
        ListDatatable.Columns.Add("Felvétel módja", GetType(String))
        If RB_Beteg.Checked Then
            ListDatatable.Columns.Add("Táppénz vége", GetType(String))
        Else
            ListDatatable.Columns.Add("Táppénzes napok", GetType(String))
        End If
        ListDatatable.Columns.Add("TAJ szám", GetType(String))
        ListDatatable.Columns.Add("Név (Szül.idő)", GetType(String))
        ListDatatable.Columns.Add("Táppénzre vétel oka", GetType(String))
        ListDatatable.Columns.Add("Táppénz jellege", GetType(String))

        ' ItemArray positions follow the Load column order. Here 8, the intake method, is moved
        ' ahead of 4, the end date, to match the print column order.
        For Each Request As DataRow In DS.Tables("TPNaplo").Rows
            If RB_Beteg.Checked Then
                ListDatatable.Rows.Add("0", Request.ItemArray(2), Request.ItemArray(3), Request.ItemArray(8), Request.ItemArray(4), Request.ItemArray(5),
                                          Request.ItemArray(6), Request.ItemArray(7), Request.ItemArray(9))
            Else
                s = (Person.CalcEletkor(Request.ItemArray(3), DateIntervals.Year) + 1).ToString
                ListDatatable.Rows.Add("0", Request.ItemArray(2), Request.ItemArray(3), Request.ItemArray(8), s, Request.ItemArray(5),
                                  Request.ItemArray(6), Request.ItemArray(7), Request.ItemArray(9))
            End If
        Next

        RTFTable = New RTFTable(ListDatatable.DefaultView, "Courier New", 8, NucleusApplication.NucleusApp.DefaultValues.A4L1)
        If RB_Beteg.Checked Then
            RTFTable.SetColumns("Sor- szám", "Napló s.sz.", "Tp. áll. kezdete", "Felvétel módja", "Tp. áll. vége", "TAJ szám", "Név (születési idő)", "Tp. oka", "Táppénz jellege")
            RTFTable.SetColumnsWidths(-4, 5, 10, 17, 10, 11, 49, 5, 27)
        Else
            RTFTable.SetColumns("Sor- szám", "Napló s.sz.", "Tp. áll. kezdete", "Felvétel módja", "Tp. napok", "TAJ szám", "Név (születési idő)", "Tp. oka", "Táppénz jellege")
            RTFTable.SetColumnsWidths(-4, 5, 10, 19, -5, 11, 49, 5, 27)
        End If

        ' The RTF header declares code page 1250 and charset 238 so that the Hungarian accented
        ' characters in the provider and doctor lines display correctly.
        RTFHEADER = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset238 Microsoft Sans Serif;}}" & vbNewLine &
                    "\viewkind4\uc1\pard\lang1038\f0\fs20 " & vbNewLine &
                    "A háziorvosi szolgálat működtetője: \b " & NucleusApplication.NucleusApp.SzolgaltatoAdatok.Azonosito & ", " & NucleusApplication.NucleusApp.SzolgaltatoAdatok.Nev & "\b0\line " & vbNewLine &
                    "A háziorvos neve: \b " & Program.GP.OrvosAdatok.Nev & "\b0\line " & vbNewLine &
                    "A nyomtatás dátuma: \b " & Today.ToString("yyyy.MM.dd") & "\b0\line\par" & vbNewLine &
                    "}" & vbNewLine

        Dim rtf As New telroZo.Nucleus.Common.RTFDocument(telroZo.Nucleus.NucleusApplication.NucleusApp.GUI.DPIScale,
                                                         False, False, telroZo.Nucleus.NucleusApplication.NucleusApp.ExtCallBackHandler)
        rtf.LoadContent("Jelenleg is táppénzen lévő biztosítottak", RTFHEADER, RTFTable.GenerateNextPage)
        rtf.Show()
        rtf.SetToA4L()
        rtf.HideSaveButton = True
        rtf.HideMenu = True
        ' The printable table is cleared and disposed only after the RTF document has been loaded
        ' and shown.
        If Not ListDatatable Is Nothing Then
            ListDatatable.Clear()
            ListDatatable.Dispose()
        End If
    End Sub

    Private Sub B_Refresh_Click(sender As Object, e As EventArgs) Handles B_Refresh.Click
        RefreshDataView()
    End Sub

    ''' <summary>
    ''' An empty name box means no patient is chosen.
    ''' </summary>
    Private Sub SetBetegNeve()

        BETEGNEVE.Text = If(PID > 0,
                            NucleusApp.DBConn.GetRecordKey(PID, "SzemadAtok"), "")

    End Sub

    Private Sub B_BETEGKERESES_Click(sender As Object, e As EventArgs) Handles B_BETEGKERESES.Click


        ' Only a positive ID from the search dialog replaces PID. Otherwise the previous patient
        ' and the current view stay as they are.
        Dim ujPID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        If ujPID > 0 Then
            PID = ujPID
            Call SetBetegNeve()
            RefreshDataView()
        End If

    End Sub

    Private Sub TPNaplo_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles MyBase.HelpButtonClicked

        NucleusApp.ShowHelp(True, My.Resources.WebResources & "help/tpnaplo.html", "Nucleus GP - On-line segítség",
                            "A teljes táppénzes napló", False)

        ' Cancelling the event suppresses the form's default help-button behaviour, so only the
        ' online help page opens.
        e.Cancel = True

    End Sub

    ''' <summary>
    ''' Copies current personal data from the person record at the root of the selected card into
    ''' that card's XML. LAKCIM and FOGLALKOZAS are overwritten only when non-null. The grid itself
    ''' is not refreshed, so it shows the old values until the next refresh.
    ''' </summary>
    Private Sub B_FRISSIT_Click(sender As Object, e As EventArgs) Handles B_FRISSIT.Click

        If TPNaploView.SelectedRows.Count <> 0 Then

            Dim karton = CLng(TPNaploView.SelectedRows(0).Cells(0).Value)
            ' GetPerson returning Nothing is treated as a guardian without a card of their own,
            ' and no update is made.
            Dim keszBeteg = Common.DataModel.Person.GetPerson(Base.Karton.GetRoot(karton), True)

            If keszBeteg IsNot Nothing Then

                Dim karXml As New Common.DataModel.DataXml(NucleusApp.DBConn.GetDataXML(karton))

                karXml("NEV") = keszBeteg.Nev
                If Not keszBeteg.Lakcim Is Nothing Then karXml("LAKCIM") = keszBeteg.Lakcim
                If Not keszBeteg.Foglalkozas Is Nothing Then karXml("FOGLALKOZAS") = keszBeteg.Foglalkozas
                karXml("TAJSZAM") = keszBeteg.TAJ
                karXml("SZUL_IDO") = keszBeteg.SzulIdo

                ' The XML is loaded, modified and written back as a whole, so attributes not
                ' assigned above keep their stored values.
                Data.Update(karton, karXml.XML)
                NucleusApplication.ShowInfo("Az adatok frissítésre kerültek.", Me)

            Else
                NucleusApplication.ShowWarrning("Kartonnal nem rendelkező gondviselő esetén a frissítés nem lehetséges.", Me)

            End If
        Else
            NucleusApplication.ShowWarrning("Nincs kiválasztva táppénzes naplóbejegyzés!", Me)
        End If

    End Sub
End Class
