' Collects the data of one host-form record into a dialog, lets the user adjust it, and prints it
' onto a pre-printed A4 sheet by drawing text and short lines at fixed coordinates. The Load
' handler reads the Kartonok row and the TAPPENZNAPLO panel, fills the labels and date pickers,
' and keeps the period state in fields (TPKezd, TPVeg, Folyt, Kkepes, FelvMod, MegszMod). The
' date-change handler and the page renderer both read that state. IDOSZAK_ValueChanged keeps the
' one- or two-part period fields in step whenever a picker changes. The print button picks a
' printer and its offsets; PD_PrintPage then draws the layout chosen by NYTIP_SZ and SZTPSZ and
' adds a TPEllenorz note record, which MEGJNYOMTATAS later lists in an RTF report.
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports System.Xml
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.Text

Public Class TPNyomtatas
    Private _NucleusApp As telroZo.Nucleus.NucleusApplication = telroZo.Nucleus.NucleusApplication.NucleusApp
    ''' <summary>
    ''' One PrintDocument is reused for every print from this dialog. Its PrintPage handler is
    ''' re-attached on each click, and the form's FormClosed handler disposes it.
    ''' </summary>
    Private _Pd As System.Drawing.Printing.PrintDocument = New System.Drawing.Printing.PrintDocument
    Private TPForm As telroZo.Common.nedForms.nedForm
    ''' <summary>
    ''' Start date parsed from the panel's TP_DATUM. It is the lower bound of IDVEG and the first
    ''' day of the inclusive day count printed for short periods.
    ''' </summary>
    Private TPKezd As DateTime
    ''' <summary>
    ''' Parsed from DateClose only when that column is not NULL; otherwise it keeps its default
    ''' value. Every comparison with it is therefore guarded by Not Folyt.
    ''' </summary>
    Private TPVeg As DateTime
    ''' <summary>
    ''' First character of FELV_MOD. "I" or "V" move the default period start seven days past TPKezd
    ''' and can disable NYTIP_K.
    ''' </summary>
    Private FelvMod As String
    ''' <summary>
    ''' First character of the MEGSZ_MOD closing value, or empty while the record is open. "K" or
    ''' "B" set Kkepes, and "H" makes the date handler pre-tick a hospital field.
    ''' </summary>
    Private MegszMod As String
    ''' <summary>
    ''' True when DateClose is NULL, meaning the record has no end date yet.
    ''' </summary>
    Private Folyt As Boolean
    Private Kkepes As Boolean
    ''' <summary>
    ''' Copied from the chosen printer configuration just before Print. PD_PrintPage adds it to
    ''' every coordinate.
    ''' </summary>
    Private XOffset As Integer
    Private YOffset As Integer
    Private Root As Int64
    ''' <summary>
    ''' Kept False while Load preselects SZTPSZ, so that SZTPSZ_SelectedIndexChanged does not write
    ''' the configuration value straight back while it is being read.
    ''' </summary>
    Private Initialized As Boolean = False

    Friend WithEvents PrintDocument As System.Drawing.Printing.PrintDocument


    ''' <summary>
    ''' The host form is stored before InitializeComponent. Load queries the database by its RecID
    ''' and reads its panels, so the dialog cannot work without it.
    ''' </summary>
    Public Sub New(ByVal tForm As telroZo.Common.nedForms.nedForm)
        TPForm = tForm
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Turns a numeric month string into an entry of Lists.Honapok. For example, "03" gives
    ''' Lists.Honapok(3), while non-numeric text or a number above 12 gives an empty string.
    ''' </summary>
    Private Function GetMonth(ByVal month As String) As String
        Dim iM As Integer
        If Integer.TryParse(month, iM) AndAlso iM <= 12 Then
            GetMonth = Lists.Honapok(iM)
        Else
            GetMonth = ""
        End If
    End Function
    ''' <summary>
    ''' Returns Lists.Szamok(n) for n from 1 to 7 and an empty string otherwise. The only caller
    ''' passes the day count of periods shorter than eight days.
    ''' </summary>
    Private Function GetNum(ByVal n As Integer) As String
        If n > 0 AndAlso n <= 7 Then
            GetNum = Lists.Szamok(n)
        Else
            GetNum = ""
        End If
    End Function

    ''' <summary>
    ''' Fills every field of the dialog once, when the form loads. The order matters: Folyt, TPVeg
    ''' and the mode fields are set before IDKEZD.Text is assigned, because that assignment can fire
    ''' IDOSZAK_ValueChanged, which reads them.
    ''' </summary>
    Private Sub TPNyomtatas_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim r As Object()
        Dim s As String
        Dim TPNAPLO As telroZo.Common.nedForms.nedFormPanel
        Dim GyKartonID As Int64
        Dim cim As String
        Dim sz As String
        Dim Nparts As Hashtable
        Dim P0 As Integer
        Dim P1 As Integer
        Initialized = False

        ' The columns are used by position: 0 is Root, 3 is DateClose as a yyyyMMdd string, and 4
        ' is the ExtraID later used to find the child's record.
        r = _NucleusApp.DBConn.RunSqlToRow("Select Root, Status, DateOpen, DateClose, ExtraID FROM Kartonok WHERE RecordID = " & TPForm.RecID)
        GyKartonID = CLng(r(4))

        ' Sztornó 3510/140 A esetén, a nyomtatvány sorszáma a Systemconfig táblában van tárolva:
        sz = _NucleusApp.DBConn.GetConfig("Nyomtatványszám01")

        ' If the stored value is not one of SZTPSZ's items, SelectedItem stays Nothing and the
        ' next line falls back to "3517-140/a".
        SZTPSZ.SelectedItem = sz
        If SZTPSZ.SelectedItem Is Nothing Then SZTPSZ.SelectedItem = "3517-140/a"

        Initialized = True

        Root = r(0)
        ' Only the stored values 1 and 2 are restored. For example, 2 selects the third entry,
        ' while 0 or any value of 3 or more selects the first.
        If CDbl(My.Settings.TPNyomtDest) > 0 And CDbl(My.Settings.TPNyomtDest) < 3 Then
            DestPrinter.SelectedIndex = My.Settings.TPNyomtDest
        Else
            DestPrinter.SelectedIndex = 0
        End If
        ' NYOMTATAS_Click stores 1 when CB_Center is unchecked, so a value above 0 restores that
        ' choice. A value of 0 leaves the designer's default.
        If CDbl(My.Settings.TPNyomtAlign) > 0 Then
            CB_Center.Checked = False
        End If

        ' A closed record gets TPVeg from the yyyyMMdd string rebuilt as yyyy.MM.dd before
        ' conversion. MEGSZ_MOD must be non-empty here, because Substring(0, 1) throws on an empty
        ' string.
        If Not IsDBNull(r(3)) Then
            Folyt = False
            s = r(3)
            TPVeg = Convert.ToDateTime(s.Substring(0, 4) & "." & s.Substring(4, 2) & "." & s.Substring(6, 2))
            MegszMod = TPForm.GetControlValue("TP_LEZARAS", "MEGSZ_MOD").Substring(0, 1)
            Kkepes = MegszMod = "K" OrElse MegszMod = "B"
        Else
            Folyt = True
            MegszMod = ""
            Kkepes = False
        End If

        TPNAPLO = TPForm.FindPanel("TAPPENZNAPLO")

        ' TP_JELL and FELV_MOD also use Substring(0, 1), so the panel must supply non-empty values
        ' for them.
        TP_NAPLOSSZ.Text = TPNAPLO.GetControlValue("TPNAPLOSORSZAM")
        TP_JELL.Text = TPNAPLO.GetControlValue("TP_JELL").Substring(0, 1)
        FelvMod = TPNAPLO.GetControlValue("FELV_MOD").Substring(0, 1)

        ' Only the value "1" pre-ticks UZ_BAL; its CheckedChanged handler then shows the related
        ' controls.
        If TP_JELL.Text = "1" Then UZ_BAL.Checked = True

        s = TPNAPLO.GetControlValue("TP_DATUM")
        TPKezd = Convert.ToDateTime(s)

        ' Modes "I" and "V" propose a start one week after TPKezd; any other mode starts at TPKezd
        ' itself.
        If FelvMod = "I" Or FelvMod = "V" Then
            IDKEZD.Text = TPKezd.AddDays(7).ToString("yyyy.MM.dd")
        Else
            IDKEZD.Text = TPKezd.ToString("yyyy.MM.dd")
        End If
        IDKEZD.MinDate = Convert.ToDateTime(s)
        ' MaxDate is narrowed to TPVeg only when that is not below MinDate, because DateTimePicker
        ' throws when MaxDate is set below MinDate.
        If Not Folyt Then If IDKEZD.MinDate <= TPVeg Then IDKEZD.MaxDate = TPVeg
        ' The TP_DATUM text is assumed to be laid out as yyyy.MM.dd. The year, month and day are
        ' cut at positions 0, 5 and 8, and the month is shown as a name through GetMonth.
        TP_KEZD_EV.Text = s.Substring(0, 4)
        TP_KEZD_HO.Text = GetMonth(s.Substring(5, 2))
        TP_KEZD_NAP.Text = s.Substring(8, 2)

        NEVE.Text = TPNAPLO.GetControlValue("NEV")
        SZUL_EVE.Text = TPNAPLO.GetControlValue("SZUL_IDO").Substring(0, 4)
        TAJ_SZAMA.Text = TPNAPLO.GetControlValue("TAJSZAM")
        ANYJA_NEVE.Text = TPNAPLO.GetControlValue("_ANYJA_NEVE")
        ' Falls back to ANYJA_NEVE when the underscored field is empty.
        If ANYJA_NEVE.Text = "" Then ANYJA_NEVE.Text = TPNAPLO.GetControlValue("ANYJA_NEVE")
        ' Splits the address by position. A space within the first eight characters ends the
        ' postcode, and the first comma after that separates settlement from street line. For
        ' example, "AAAA BBB, CCC" gives IRSZAM "AAAA", TELEPULES "BBB" and CIMSOR "CCC". Without
        ' a comma, the whole remainder becomes TELEPULES.
        cim = TPNAPLO.GetControlValue("LAKCIM").Trim
        P1 = cim.IndexOf(" ")
        If P1 > -1 And P1 < 8 Then
            IRSZAM.Text = cim.Substring(0, P1)
            cim = cim.Substring(P1 + 1).TrimStart
        Else
            IRSZAM.Text = ""
        End If
        P1 = cim.IndexOf(",")
        If P1 > -1 Then
            TELEPULES.Text = cim.Substring(0, P1)
            CIMSOR.Text = cim.Substring(P1 + 1).TrimStart
        Else
            TELEPULES.Text = cim
            CIMSOR.Text = ""
        End If
        MUNKOR.Text = TPNAPLO.GetControlValue("FOGLALKOZAS")

        If TP_JELL.Text = "5" Then
            ' Gyermekápolás esetén a gyermek adatai
            P_GY.Visible = True
            ' For type "5", the child's SzemAdatok record is found under Root = ExtraID from the
            ' Kartonok row. The attributes of its Record element are read into a Hashtable.
            ' SZUL_IDO is cut as yyyy.MM.dd in the same way as TP_DATUM.
            Nparts = XmlFunctions.GetXMLAttributes(_NucleusApp.DBConn.GetDataXML("Root=" & GyKartonID & " AND RecordType='SzemAdatok'"), "Record")
            s = CStr(Nparts.Item("SZUL_IDO"))
            GY_SZUL_EV.Text = s.Substring(0, 4)
            GY_SZUL_HO.Text = GetMonth(s.Substring(5, 2))
            GY_SZULNAP.Text = s.Substring(8, 2)
            GYERMEK_NEVE.Text = DirectCast(Nparts.Item("CSALADI_NEV"), String) & " " & DirectCast(Nparts.Item("KERESZTNEV"), String)
            GY_TAJ.Text = CStr(Nparts.Item("TAJSZAM"))
            GY_ANYJANEVE.Text = CStr(Nparts.Item("ANYJA_NEVE"))
            Nparts.Clear()
        End If

        ' DayOfWeek gives Sunday as 0, so it is remapped to 7 to get Monday=1 through Sunday=7.
        ' Adding 14 - P0 to IDKEZD lands on the Sunday of the week after IDKEZD's week. For
        ' example, a Wednesday (P0=3) adds 11 days.
        P0 = TPKezd.DayOfWeek
        If P0 = 0 Then P0 = 7
        IDVEG.Value = IDKEZD.Value.AddDays(14 - P0)
        ' A closed record never proposes an end past TPVeg. MaxDate is then pinned to the proposed
        ' end, so the user can only shorten the period.
        If Not Folyt And TPVeg < IDVEG.Value Then IDVEG.Value = TPVeg
        IDVEG.MinDate = TPKezd
        IDVEG.MaxDate = IDVEG.Value

        If Folyt Then
            KKEPESEV.Text = ""
            KKEPESHO.Text = ""
            KKEPESNAP.Text = ""
        Else
            ' The day after TPVeg is filled in only when the record closed as "K" or "B" and the
            ' printed period ends exactly on TPVeg. Otherwise the three fields stay empty.
            If Kkepes And TPVeg = IDVEG.Value Then
                s = TPVeg.AddDays(1).ToString("yyyyMMdd")
                KKEPESEV.Text = s.Substring(0, 4)
                KKEPESHO.Text = GetMonth(s.Substring(4, 2))
                KKEPESNAP.Text = s.Substring(6, 2)
            Else
                KKEPESEV.Text = ""
                KKEPESHO.Text = ""
                KKEPESNAP.Text = ""
            End If
            ' When the whole record spans fewer than seven days and the mode is "I" or "V",
            ' NYTIP_K is disabled, so only the NYTIP_SZ layout can be chosen.
            If DateDiff(DateInterval.Day, TPKezd, TPVeg) < 7 Then
                If FelvMod = "I" Or FelvMod = "V" Then NYTIP_K.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows exactly one of the two option panels, matching the selected print type.
    ''' </summary>
    Private Sub NYTIP_CheckedChanged(sender As Object, e As EventArgs) Handles NYTIP_SZ.CheckedChanged, NYTIP_K.CheckedChanged
        P_TIP1.Visible = NYTIP_SZ.Checked
        P_TIP2.Visible = NYTIP_K.Checked
    End Sub
    ''' <summary>
    ''' The four handlers below show each date picker, and its companion control, only while its
    ''' checkbox is ticked. IDOSZAK_ValueChanged also ticks the hospital boxes itself.
    ''' </summary>
    Private Sub ID1GYHELYRE_CheckedChanged(sender As Object, e As EventArgs) Handles ID1GYHELYRE.CheckedChanged
        ID1GYHELYRE_DT.Visible = ID1GYHELYRE.Checked
        L1.Visible = ID1GYHELYRE.Checked
    End Sub
    Private Sub ID1KORHAZBA_CheckedChanged(sender As Object, e As EventArgs) Handles ID1KORHAZBA.CheckedChanged
        ID1KORHAZBA_DT.Visible = ID1KORHAZBA.Checked
        L2.Visible = ID1KORHAZBA.Checked
    End Sub

    Private Sub ID2GYHELYRE_CheckedChanged(sender As Object, e As EventArgs) Handles ID2GYHELYRE.CheckedChanged
        ID2GYHELYRE_DT.Visible = ID2GYHELYRE.Checked
        L3.Visible = ID2GYHELYRE.Checked
    End Sub
    Private Sub ID2KORHAZBA_CheckedChanged(sender As Object, e As EventArgs) Handles ID2KORHAZBA.CheckedChanged
        ID2KORHAZBA_DT.Visible = ID2KORHAZBA.Checked
        L4.Visible = ID2KORHAZBA.Checked
    End Sub

    ''' <summary>
    ''' UZ_BAL controls whether UB_UZEMBEN and BAL_DATE are shown; PD_PrintPage prints them only
    ''' while UZ_BAL is checked.
    ''' </summary>
    Private Sub UZ_BAL_CheckedChanged(sender As Object, e As EventArgs) Handles UZ_BAL.CheckedChanged
        UB_UZEMBEN.Visible = UZ_BAL.Checked
        L5.Visible = UZ_BAL.Checked
        BAL_DATE.Visible = UZ_BAL.Checked
    End Sub

    ''' <summary>
    ''' Splits the range IDKEZD to IDVEG into a first part ending on Sunday and an optional second
    ''' part. It is raised by either picker and by P_ID2 visibility changes, and it changes
    ''' IDVEG.Value and P_ID2.Visible itself, so it re-enters. Each pass computes the same IDV, and
    ''' the comparison before the final IDVEG assignment ends the chain once the values agree.
    ''' </summary>
    Private Sub IDOSZAK_ValueChanged(sender As Object, e As EventArgs) Handles IDKEZD.ValueChanged, IDVEG.ValueChanged, P_ID2.VisibleChanged
        Dim N0 As Integer
        Dim IDV As DateTime
        Dim IDV1 As DateTime
        Dim IDK2 As DateTime

        Dim s As String
        Dim sk As String
        Dim sv As String
        ' An empty IDKEZD text means there is no start date to work from yet, so nothing is
        ' recalculated.
        If IDKEZD.Text = "" Then Exit Sub
        ' Computes the same latest end as Load, based on the current IDKEZD. The week reaches the
        ' Sunday after the start's week and is capped at TPVeg when the record is closed.
        N0 = IDKEZD.Value.DayOfWeek : If N0 = 0 Then N0 = 7
        IDV = IDKEZD.Value.AddDays(14 - N0)
        If Not Folyt And TPVeg < IDV Then IDV = TPVeg
        ' DateTimePicker throws when Value is set outside MinDate..MaxDate. An out-of-window end
        ' is therefore handled by first widening the bounds to include IDV and then moving the
        ' value to IDV.
        If Not (IDVEG.Value >= IDKEZD.Value And IDVEG.Value <= IDV) Then
            If IDVEG.MinDate > IDV Then IDVEG.MinDate = IDV
            If IDVEG.MaxDate < IDV Then IDVEG.MaxDate = IDV
            IDVEG.Value = IDV
        End If
        ' After any correction, IDVEG is limited to run from IDKEZD up to IDV.
        IDVEG.MinDate = IDKEZD.Value
        IDVEG.MaxDate = IDV
        IDV = IDVEG.Value

        s = IDKEZD.Text
        ID1KEZDEV.Text = s.Substring(0, 4)
        ' These period fields hold the month as two digits, unlike TP_KEZD_HO, which holds a month
        ' name.
        ID1KEZDHO.Text = s.Substring(5, 2)
        ID1KEZDNAP.Text = s.Substring(8, 2)

        ' The first part ends on the Sunday of IDKEZD's own week. For example, a Wednesday start
        ' (N0=3) ends it 4 days later. If IDVEG falls on or before that Sunday, the first part is
        ' cut there and P_ID2 is hidden. Otherwise the second part runs from the following Monday
        ' to IDVEG.
        IDV1 = IDKEZD.Value.AddDays(7 - N0)
        If IDV1 >= IDVEG.Value Then
            IDV1 = IDVEG.Value
            P_ID2.Visible = False
            IDV = IDVEG.Value
        Else
            P_ID2.Visible = True
        End If
        sv = IDV1.ToString("yyyyMMdd")
        ID1VEGEV.Text = sv.Substring(0, 4)
        ID1VEGHO.Text = sv.Substring(4, 2)
        ID1VEGNAP.Text = sv.Substring(6, 2)

        ' Second-part fields are refreshed only while P_ID2 is visible; otherwise they keep their
        ' old text but are not printed.
        If P_ID2.Visible Then
            IDK2 = IDV1.AddDays(1)
            s = IDK2.ToString("yyyyMMdd")
            ID2KEZDEV.Text = s.Substring(0, 4)
            ID2KEZDHO.Text = s.Substring(4, 2)
            ID2KEZDNAP.Text = s.Substring(6, 2)
            sv = IDV.ToString("yyyyMMdd")
            ID2VEGEV.Text = sv.Substring(0, 4)
            ID2VEGHO.Text = sv.Substring(4, 2)
            ID2VEGNAP.Text = sv.Substring(6, 2)
        End If

        ' Assigns IDVEG only when the value differs, so re-entry through ValueChanged stops here.
        If IDVEG.Value <> IDV Then IDVEG.Value = IDV

        If Folyt Then
            KKEPESEV.Text = ""
            KKEPESHO.Text = ""
            KKEPESNAP.Text = ""
        Else
            ' Recomputed after every change, because the date after TPVeg applies only while the
            ' chosen end equals TPVeg.
            If Kkepes And TPVeg = IDV Then
                sk = TPVeg.AddDays(1).ToString("yyyyMMdd")
                KKEPESEV.Text = sk.Substring(0, 4)
                KKEPESHO.Text = GetMonth(sk.Substring(4, 2))
                KKEPESNAP.Text = sk.Substring(6, 2)
            Else
                KKEPESEV.Text = ""
                KKEPESHO.Text = ""
                KKEPESNAP.Text = ""
            End If
            If DateDiff(DateInterval.Day, TPKezd, TPVeg) < 7 Then
                If FelvMod = "I" Or FelvMod = "V" Then NYTIP_K.Enabled = False
            End If
        End If

        ' A record closed as "H" ticks the hospital box of whichever part ends the period, dated
        ' the day after TPVeg, and clears the other part's box. Any other case clears both boxes,
        ' which also discards a manual tick.
        If MegszMod = "H" And IDVEG.Value = TPVeg Then
            If P_ID2.Visible Then
                ID2KORHAZBA.Checked = True
                ID2KORHAZBA_DT.Value = TPVeg.AddDays(1)
                ID1KORHAZBA.Checked = False
            Else
                ID1KORHAZBA.Checked = True
                ID1KORHAZBA_DT.Value = TPVeg.AddDays(1)
                ID2KORHAZBA.Checked = False
            End If
        Else
            ID1KORHAZBA.Checked = False
            ID2KORHAZBA.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' The alignment and destination choices are written to My.Settings before printing, so Load
    ''' restores them the next time the dialog opens.
    ''' </summary>
    Private Sub NYOMTATAS_Click(sender As Object, e As EventArgs) Handles NYOMTATAS.Click

        Dim PrinterConfig As telroZo.Common.nedReports.PrinterConfig

        My.Settings.TPNyomtDest = DestPrinter.SelectedIndex
        If CB_Center.Checked Then
            My.Settings.TPNyomtAlign = 0
        Else
            My.Settings.TPNyomtAlign = 1
        End If

        _Pd.PrinterSettings.Copies = 1
        _Pd.PrinterSettings.Duplex = Printing.Duplex.Simplex
        ' Picks the printer configuration. Index 0, or index 1 whose IPrinter2 has an empty name,
        ' uses IPrinter; index 1 with a name uses IPrinter2; any other index uses IPrinterV.
        If DestPrinter.SelectedIndex = 0 OrElse (DestPrinter.SelectedIndex = 1 And _NucleusApp.AppConfig.IPrinter2.PrinterName = "") Then
            PrinterConfig = _NucleusApp.AppConfig.IPrinter
        ElseIf DestPrinter.SelectedIndex = 1 AndAlso Not _NucleusApp.AppConfig.IPrinter2.PrinterName = "" Then
            PrinterConfig = _NucleusApp.AppConfig.IPrinter2
        Else
            PrinterConfig = _NucleusApp.AppConfig.IPrinterV
        End If
        _Pd.PrinterSettings.PrinterName = PrinterConfig.PrinterName
        ' With zero margins and OriginAtMargins on, drawing coordinates are measured from the
        ' sheet's top-left corner. The default page unit of printer graphics is 1/100 inch, the
        ' same unit as the paper size.
        _Pd.DefaultPageSettings.Margins = New Printing.Margins(0, 0, 0, 0)
        _Pd.DefaultPageSettings.PaperSize = New Printing.PaperSize("A4", 827, 1169) ' a value is in 1/100 inch
        _Pd.DefaultPageSettings.Landscape = False
        _Pd.OriginAtMargins = True
        XOffset = PrinterConfig.OffsetX
        YOffset = PrinterConfig.OffsetY

        Try
            ' Removing the handler before adding it keeps exactly one subscription on the reused
            ' _Pd, however often the button is pressed. Removing a handler that is not attached
            ' does nothing.
            RemoveHandler _Pd.PrintPage, AddressOf PD_PrintPage
            AddHandler _Pd.PrintPage, AddressOf PD_PrintPage
            _Pd.Print()
        Catch ex As Exception
            ' Any exception from printing, including one raised inside PD_PrintPage, is shown as a
            ' message instead of ending the dialog.
            MsgBox(ex.Message, MsgBoxStyle.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a single page. NYTIP_SZ selects the wide layout (two variants chosen by SZTPSZ);
    ''' otherwise the narrow layout is drawn with one or two period columns. Every x coordinate adds
    ''' XOffs, which combines the printer's OffsetX with a shift set by CB_Center. Every y
    ''' coordinate adds YOffset plus 12.
    ''' </summary>
    Private Sub PD_PrintPage(sender As Object, ev As Printing.PrintPageEventArgs)
        Dim FonB As SolidBrush = New SolidBrush(Color.Black)
        Dim FontS As New Font("Courier New", 13)
        Dim FontT As New Font("Times New Roman", 11)
        Dim FontN As New Font("Courier New", 18)
        Dim FontR As New Font("Courier New", 12)
        Dim LP As New Pen(Color.Black, 1)
        Dim sz As String = ""
        Dim nap As Integer
        Dim XML As String
        Dim XOffs As Integer = 0
        Dim YOffs As Integer = YOffset + 12

        ' Counts days inclusively, so a record that starts and ends on the same day gives 1. It is
        ' used only under Not Folyt, where TPVeg has actually been read.
        nap = DateDiff(DateInterval.Day, TPKezd, TPVeg) + 1

        If NYTIP_SZ.Checked Then
            ' NYOMTATVÁNY A KERESŐKÉPTELEN (TERHESSÉGI) ÁLLOMÁNYBA VÉTELRŐL
            If SZTPSZ.SelectedItem Is "3510-140/a" Then
                ' The horizontal shift depends on both the layout and the alignment. For example,
                ' with OffsetX 10 and CB_Center checked, XOffs is 30, so NEVE is drawn at x = 205.
                If CB_Center.Checked Then
                    XOffs = XOffset + 20
                Else
                    XOffs = XOffset - 5
                End If
                ev.Graphics.DrawString(NEVE.Text, FontT, FonB, 175 + XOffs, 215 + YOffs)
                ev.Graphics.DrawString(SZUL_EVE.Text, FontS, FonB, 430 + XOffs, 215 + YOffs)
                ev.Graphics.DrawString(TAJ_SZAMA.Text, FontS, FonB, 170 + XOffs, 243 + YOffs)
                ev.Graphics.DrawString(MUNKOR.Text, FontS, FonB, 300 + XOffs, 243 + YOffs)
                ev.Graphics.DrawString(ANYJA_NEVE.Text, FontT, FonB, 170 + XOffs, 275 + YOffs)

                ev.Graphics.DrawString(IRSZAM.Text, FontS, FonB, 157 + XOffs, 292 + YOffs)
                ev.Graphics.DrawString(TELEPULES.Text & ", " & CIMSOR.Text, FontT, FonB, 220 + XOffs, 292 + YOffs)

                ev.Graphics.DrawString(TP_KEZD_EV.Text, FontS, FonB, 370 + XOffs, 315 + YOffs)
                ev.Graphics.DrawString(TP_KEZD_HO.Text, FontT, FonB, 120 + XOffs, 340 + YOffs)
                ev.Graphics.DrawString(TP_KEZD_NAP.Text, FontS, FonB, 310 + XOffs, 340 + YOffs)

                ev.Graphics.DrawString(TP_JELL.Text, FontN, FonB, 149 + XOffs, 392 + YOffs)

                If P_GY.Visible Then
                    ev.Graphics.DrawString(GYERMEK_NEVE.Text, FontT, FonB, 523 + XOffs, 308 + YOffs)
                    ev.Graphics.DrawString(GY_TAJ.Text, FontS, FonB, 581 + XOffs, 331 + YOffs)

                    ev.Graphics.DrawString(GY_SZUL_EV.Text, FontT, FonB, 558 + XOffs, 351 + YOffs)
                    ev.Graphics.DrawString(GY_SZUL_HO.Text, FontT, FonB, 605 + XOffs, 351 + YOffs)
                    ev.Graphics.DrawString(GY_SZULNAP.Text, FontT, FonB, 698 + XOffs, 351 + YOffs)

                    ev.Graphics.DrawString(GY_ANYJANEVE.Text, FontT, FonB, 585 + XOffs, 372 + YOffs)
                End If

                ' When UZ_BAL is checked, short lines are drawn at fixed positions: one always,
                ' and a second whose position depends on UB_UZEMBEN. BAL_DATE's text is assumed to
                ' be laid out as yyyy.MM.dd.
                If UZ_BAL.Checked Then
                    ev.Graphics.DrawLine(LP, 414 + XOffs, 439 + YOffs, 438 + XOffs, 439 + YOffs)
                    If UB_UZEMBEN.Checked Then
                        ev.Graphics.DrawLine(LP, 414 + XOffs, 463 + YOffs, 438 + XOffs, 463 + YOffs)
                    Else
                        ev.Graphics.DrawLine(LP, 448 + XOffs, 463 + YOffs, 472 + XOffs, 463 + YOffs)
                    End If
                    ev.Graphics.DrawString(BAL_DATE.Text.Substring(0, 4), FontS, FonB, 190 + XOffs, 465 + YOffs)
                    ev.Graphics.DrawString(GetMonth(BAL_DATE.Text.Substring(5, 2)), FontT, FonB, 270 + XOffs, 465 + YOffs)
                    ev.Graphics.DrawString(BAL_DATE.Text.Substring(8, 2), FontS, FonB, 415 + XOffs, 465 + YOffs)
                End If
                If FEKVO1.Checked Then
                    ev.Graphics.DrawLine(LP, 103 + XOffs, 512 + YOffs, 163 + XOffs, 512 + YOffs)
                ElseIf JARO1.Checked Then
                    ev.Graphics.DrawLine(LP, 300 + XOffs, 512 + YOffs, 350 + XOffs, 512 + YOffs)
                End If
                ' The closing date and the day count appear only for closed records shorter than
                ' eight days. For example, 5 days prints "5 " followed by GetNum(5).
                If Not Folyt Then
                    If nap < 8 Then
                        ev.Graphics.DrawString(KKEPESEV.Text, FontS, FonB, 105 + XOffs, 542 + YOffs)
                        ev.Graphics.DrawString(KKEPESHO.Text, FontT, FonB, 188 + XOffs, 542 + YOffs)
                        ev.Graphics.DrawString(KKEPESNAP.Text, FontS, FonB, 323 + XOffs, 542 + YOffs)
                        ev.Graphics.DrawString(nap & " " & GetNum(nap), FontS, FonB, 365 + XOffs, 562 + YOffs)
                    End If
                End If
                ev.Graphics.DrawString(TP_NAPLOSSZ.Text, FontS, FonB, 188 + XOffs, 648 + YOffs)
                ' The practice stamp number comes from Program.GP.OrvosAdatok, not from this
                ' dialog.
                ev.Graphics.DrawString(Program.GP.OrvosAdatok.PecsetSzam, FontS, FonB, 410 + XOffs, 648 + YOffs)
            Else
                ' NYOMTATVÁNY A KERESŐKÉPTELEN (TERHESSÉGI) ÁLLOMÁNYBA VÉTELRŐL - régi nyomtatvány
                If CB_Center.Checked Then
                    XOffs = XOffset + 18
                Else
                    XOffs = XOffset - 12
                End If
                ev.Graphics.DrawString(NEVE.Text, FontT, FonB, 175 + XOffs, 110 + YOffs)
                ev.Graphics.DrawString(SZUL_EVE.Text, FontS, FonB, 430 + XOffs, 110 + YOffs)
                ev.Graphics.DrawString(TAJ_SZAMA.Text, FontS, FonB, 170 + XOffs, 138 + YOffs)
                ev.Graphics.DrawString(MUNKOR.Text, FontS, FonB, 300 + XOffs, 138 + YOffs)
                ev.Graphics.DrawString(ANYJA_NEVE.Text, FontT, FonB, 170 + XOffs, 160 + YOffs)

                ev.Graphics.DrawString(IRSZAM.Text, FontS, FonB, 157 + XOffs, 187 + YOffs)
                ev.Graphics.DrawString(TELEPULES.Text & ", " & CIMSOR.Text, FontT, FonB, 220 + XOffs, 187 + YOffs)

                ev.Graphics.DrawString(TP_KEZD_EV.Text, FontS, FonB, 370 + XOffs, 210 + YOffs)
                ev.Graphics.DrawString(TP_KEZD_HO.Text, FontT, FonB, 120 + XOffs, 235 + YOffs)
                ev.Graphics.DrawString(TP_KEZD_NAP.Text, FontS, FonB, 310 + XOffs, 235 + YOffs)

                ev.Graphics.DrawString(TP_JELL.Text, FontN, FonB, 451 + XOffs, 270 + YOffs)

                If P_GY.Visible Then
                    ev.Graphics.DrawString(GYERMEK_NEVE.Text, FontT, FonB, 523 + XOffs, 152 + YOffs)
                    ev.Graphics.DrawString(GY_TAJ.Text, FontS, FonB, 581 + XOffs, 175 + YOffs)

                    ev.Graphics.DrawString(GY_SZUL_EV.Text, FontT, FonB, 558 + XOffs, 195 + YOffs)
                    ev.Graphics.DrawString(GY_SZUL_HO.Text, FontT, FonB, 605 + XOffs, 195 + YOffs)
                    ev.Graphics.DrawString(GY_SZULNAP.Text, FontT, FonB, 698 + XOffs, 195 + YOffs)

                    ev.Graphics.DrawString(GY_ANYJANEVE.Text, FontT, FonB, 585 + XOffs, 216 + YOffs)
                End If

                If UZ_BAL.Checked Then
                    ev.Graphics.DrawLine(LP, 426 + XOffs, 324 + YOffs, 450 + XOffs, 324 + YOffs)
                    If UB_UZEMBEN.Checked Then
                        ev.Graphics.DrawLine(LP, 426 + XOffs, 348 + YOffs, 450 + XOffs, 348 + YOffs)
                    Else
                        ev.Graphics.DrawLine(LP, 460 + XOffs, 348 + YOffs, 484 + XOffs, 348 + YOffs)
                    End If
                    ev.Graphics.DrawString(BAL_DATE.Text.Substring(0, 4), FontS, FonB, 190 + XOffs, 350 + YOffs)
                    ev.Graphics.DrawString(GetMonth(BAL_DATE.Text.Substring(5, 2)), FontT, FonB, 270 + XOffs, 350 + YOffs)
                    ev.Graphics.DrawString(BAL_DATE.Text.Substring(8, 2), FontS, FonB, 415 + XOffs, 350 + YOffs)
                End If

                If FEKVO1.Checked Then
                    ev.Graphics.DrawLine(LP, 103 + XOffs, 397 + YOffs, 163 + XOffs, 397 + YOffs)
                ElseIf JARO1.Checked Then
                    ev.Graphics.DrawLine(LP, 310 + XOffs, 397 + YOffs, 360 + XOffs, 397 + YOffs)
                    ev.Graphics.DrawString(KIJARHAT_TOL.Text, FontS, FonB, 152 + XOffs, 403 + YOffs)
                    ev.Graphics.DrawString(KIJARHAT_IG.Text, FontS, FonB, 203 + XOffs, 403 + YOffs)
                End If

                If Not Folyt Then
                    If nap < 8 Then
                        ev.Graphics.DrawString(KKEPESEV.Text, FontS, FonB, 105 + XOffs, 447 + YOffs)
                        ev.Graphics.DrawString(KKEPESHO.Text, FontT, FonB, 188 + XOffs, 447 + YOffs)
                        ev.Graphics.DrawString(KKEPESNAP.Text, FontS, FonB, 323 + XOffs, 447 + YOffs)
                        ev.Graphics.DrawString(nap & " " & GetNum(nap), FontS, FonB, 365 + XOffs, 480 + YOffs)
                    End If
                End If
                ev.Graphics.DrawString(TP_NAPLOSSZ.Text, FontS, FonB, 188 + XOffs, 585 + YOffs)
                ev.Graphics.DrawString(Program.GP.OrvosAdatok.PecsetSzam, FontS, FonB, 410 + XOffs, 585 + YOffs)
            End If

            ' Értesítés beküldése ellenőrzésre:
            XML = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                  "<Record ELL_DATUM=""" & Today.ToString("yyyy.MM.dd") & """ " &
                  "MEGJEGYZES=""&quot;Orvosi igazolás a keresőképtelen állományba vételről&quot; / széles táppénzes lap kinyomtatásra került.""" &
                  " />"
            ' A TPEllenorz record with today's date and a fixed note is added every time this
            ' layout is rendered, whether or not the printer actually produced the sheet.
            ' MEGJNYOMTATAS lists these records.
            _NucleusApp.DBConn.RunSqlAddRecord("TPEllenorz", 1, Today.ToString("yyyy.MM.dd"), TPForm.RecID, TPForm.RecID, XML)

        Else
            ' NYOMTATVÁNY A FOLYAMATOS KERESŐKÉPTELENSÉGRŐL
            If CB_Center.Checked Then
                XOffs = XOffset + 8
            Else
                XOffs = XOffset - 209
            End If
            ' The month name is shortened to its first three characters plus a dot, and "sze."
            ' becomes "szept.". Text of two characters or fewer gives an empty string, as when
            ' KKEPESHO is blank.
            If KKEPESHO.Text.Length > 2 Then
                sz = KKEPESHO.Text.Substring(0, 3) & "."
            Else
                sz = ""
            End If
            If sz = "sze." Then sz = "szept."
            ev.Graphics.DrawString(TP_NAPLOSSZ.Text, FontR, FonB, 390 + XOffs, 173 + YOffs)
            ev.Graphics.DrawString(NEVE.Text, FontT, FonB, 325 + XOffs, 197 + YOffs)
            ev.Graphics.DrawString(TAJ_SZAMA.Text, FontR, FonB, 351 + XOffs, 224 + YOffs)
            ev.Graphics.DrawString(SZUL_EVE.Text, FontR, FonB, 533 + XOffs, 224 + YOffs)
            ev.Graphics.DrawString(ANYJA_NEVE.Text, FontT, FonB, 356 + XOffs, 244 + YOffs)
            ev.Graphics.DrawString(IRSZAM.Text, FontR, FonB, 349 + XOffs, 273 + YOffs)
            ev.Graphics.DrawString(TELEPULES.Text, FontT, FonB, 403 + XOffs, 273 + YOffs)
            ev.Graphics.DrawString(CIMSOR.Text, FontT, FonB, 300 + XOffs, 296 + YOffs)
            ' With CB_NODATE checked, the whole period block is skipped, including the TPEllenorz
            ' record. Only the patient data and the left-hand provider address are printed.
            If CB_NODATE.Checked = False Then
                ev.Graphics.DrawString(ID1KEZDEV.Text, FontR, FonB, 223 + XOffs, 348 + YOffs)
                ev.Graphics.DrawString(ID1KEZDHO.Text, FontR, FonB, 279 + XOffs, 348 + YOffs)
                ev.Graphics.DrawString(ID1KEZDNAP.Text, FontR, FonB, 350 + XOffs, 348 + YOffs)
                ev.Graphics.DrawString(ID1VEGEV.Text, FontR, FonB, 223 + XOffs, 369 + YOffs)
                ev.Graphics.DrawString(ID1VEGHO.Text, FontR, FonB, 279 + XOffs, 369 + YOffs)
                ev.Graphics.DrawString(ID1VEGNAP.Text, FontR, FonB, 350 + XOffs, 369 + YOffs)
                ev.Graphics.DrawString(TP_JELL.Text, FontN, FonB, 363 + XOffs, 407 + YOffs)
                ' In the first column, the closing day is printed only when there is no second
                ' part; otherwise it belongs in the second column below.
                If Not Folyt And Not P_ID2.Visible Then
                    ev.Graphics.DrawString(sz, FontR, FonB, 294 + XOffs, 449 + YOffs)
                    ev.Graphics.DrawString(KKEPESNAP.Text, FontR, FonB, 361 + XOffs, 449 + YOffs)
                End If
                If ID1GYHELYRE.Checked Then
                    ' Month and day are cut from the picker text, assuming a yyyy.MM.dd layout.
                    ev.Graphics.DrawString(ID1GYHELYRE_DT.Text.Substring(5, 2), FontR, FonB, 315 + XOffs, 473 + YOffs)
                    ev.Graphics.DrawString(ID1GYHELYRE_DT.Text.Substring(8, 2), FontR, FonB, 361 + XOffs, 473 + YOffs)
                End If
                If ID1KORHAZBA.Checked Then
                    ev.Graphics.DrawString(ID1KORHAZBA_DT.Text.Substring(5, 2), FontR, FonB, 315 + XOffs, 498 + YOffs)
                    ev.Graphics.DrawString(ID1KORHAZBA_DT.Text.Substring(8, 2), FontR, FonB, 361 + XOffs, 498 + YOffs)
                End If

                If JARO2.Checked Then
                    ev.Graphics.DrawLine(LP, 226 + XOffs, 545 + YOffs, 274 + XOffs, 542 + YOffs)
                    ev.Graphics.DrawString(ID1KIJARHAT_TOL.Text, FontR, FonB, 275 + XOffs, 544 + YOffs)
                    ev.Graphics.DrawString(ID1KIJARHAT_IG.Text, FontR, FonB, 350 + XOffs, 544 + YOffs)
                ElseIf FEKVO2.Checked Then
                    ev.Graphics.DrawLine(LP, 336 + XOffs, 547 + YOffs, 398 + XOffs, 547 + YOffs)
                End If

                ' The second column, and a second copy of the provider address further right, are
                ' drawn only when the period was split in two.
                If P_ID2.Visible Then
                    ev.Graphics.DrawString(ID2KEZDEV.Text, FontR, FonB, 409 + XOffs, 348 + YOffs)
                    ev.Graphics.DrawString(ID2KEZDHO.Text, FontR, FonB, 463 + XOffs, 348 + YOffs)
                    ev.Graphics.DrawString(ID2KEZDNAP.Text, FontR, FonB, 536 + XOffs, 348 + YOffs)
                    ev.Graphics.DrawString(ID2VEGEV.Text, FontR, FonB, 409 + XOffs, 369 + YOffs)
                    ev.Graphics.DrawString(ID2VEGHO.Text, FontR, FonB, 463 + XOffs, 369 + YOffs)
                    ev.Graphics.DrawString(ID2VEGNAP.Text, FontR, FonB, 536 + XOffs, 369 + YOffs)
                    ev.Graphics.DrawString(TP_JELL.Text, FontN, FonB, 548 + XOffs, 407 + YOffs)
                    If Not Folyt Then
                        ev.Graphics.DrawString(sz, FontR, FonB, 483 + XOffs, 449 + YOffs)
                        ev.Graphics.DrawString(KKEPESNAP.Text, FontR, FonB, 549 + XOffs, 449 + YOffs)
                    End If
                    If ID2GYHELYRE.Checked Then
                        ev.Graphics.DrawString(ID2GYHELYRE_DT.Text.Substring(5, 2), FontR, FonB, 498 + XOffs, 473 + YOffs)
                        ev.Graphics.DrawString(ID2GYHELYRE_DT.Text.Substring(8, 2), FontR, FonB, 549 + XOffs, 473 + YOffs)
                    End If
                    If ID2KORHAZBA.Checked Then
                        ev.Graphics.DrawString(ID2KORHAZBA_DT.Text.Substring(5, 2), FontR, FonB, 498 + XOffs, 498 + YOffs)
                        ev.Graphics.DrawString(ID2KORHAZBA_DT.Text.Substring(8, 2), FontR, FonB, 549 + XOffs, 498 + YOffs)
                    End If

                    If JARO3.Checked Then
                        ev.Graphics.DrawLine(LP, 410 + XOffs, 545 + YOffs, 458 + XOffs, 545 + YOffs)
                        ev.Graphics.DrawString(ID2KIJARHAT_TOL.Text, FontR, FonB, 460 + XOffs, 547 + YOffs)
                        ev.Graphics.DrawString(ID2KIJARHAT_IG.Text, FontR, FonB, 535 + XOffs, 547 + YOffs)
                    ElseIf FEKVO3.Checked Then
                        ev.Graphics.DrawLine(LP, 523 + XOffs, 547 + YOffs, 552 + XOffs, 547 + YOffs)
                    End If
                    ev.Graphics.DrawString(_NucleusApp.SzolgaltatoAdatok.Irszam, FontR, FonB, 469 + XOffs, 612 + YOffs)
                    ev.Graphics.DrawString(_NucleusApp.SzolgaltatoAdatok.Telepules, FontT, FonB, 412 + XOffs, 629 + YOffs)
                    ev.Graphics.DrawString(_NucleusApp.SzolgaltatoAdatok.Cimsor, FontT, FonB, 412 + XOffs, 646 + YOffs)
                End If
                ' The note records the printed range in yyyy.MM.dd form from the two pickers, not
                ' the split parts.
                XML = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                      "<Record ELL_DATUM=""" & Today.ToString("yyyy.MM.dd") & """ " &
                      "MEGJEGYZES=""Folyamatos keresőképtelenségi igazolás / keskeny papír kinyomtatásra került. Időszak: " & IDKEZD.Value.ToString("yyyy.MM.dd") & " - " & IDVEG.Value.ToString("yyyy.MM.dd") & ". "" />"
                _NucleusApp.DBConn.RunSqlAddRecord("TPEllenorz", 1, Today.ToString("yyyy.MM.dd"), TPForm.RecID, TPForm.RecID, XML)
            End If
            ' The provider address from _NucleusApp.SzolgaltatoAdatok is always printed in the
            ' left column of the narrow layout.
            ev.Graphics.DrawString(_NucleusApp.SzolgaltatoAdatok.Irszam, FontR, FonB, 285 + XOffs, 612 + YOffs)
            ev.Graphics.DrawString(_NucleusApp.SzolgaltatoAdatok.Telepules, FontT, FonB, 229 + XOffs, 629 + YOffs)
            ev.Graphics.DrawString(_NucleusApp.SzolgaltatoAdatok.Cimsor, FontT, FonB, 229 + XOffs, 646 + YOffs)
        End If

        ' Fonts, brush and pen are created for each page and disposed once drawing finishes.
        FontS.Dispose()
        FontT.Dispose()
        FontN.Dispose()
        FontR.Dispose()
        FonB.Dispose()
        LP.Dispose()

        ' Only one page is ever printed for each Print call.
        ev.HasMorePages = False
    End Sub

    Private Sub TPNyomtatas_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Releases the shared PrintDocument when the dialog closes.
        _Pd.Dispose()
    End Sub

    ''' <summary>
    ''' Persists the chosen form number under the same configuration key that Load reads, but only
    ''' after Load has finished its preselection.
    ''' </summary>
    Private Sub SZTPSZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SZTPSZ.SelectedIndexChanged
        If Initialized Then
            _NucleusApp.DBConn.SetConfig("Nyomtatványszám01", SZTPSZ.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' Shared by all three JARO boxes. Each date range is enabled only while its own box is
    ''' checked, and each range is printed only in its matching layout or column.
    ''' </summary>
    Private Sub JARO1_CheckedChanged(sender As Object, e As EventArgs) Handles JARO1.CheckedChanged, JARO2.CheckedChanged, JARO3.CheckedChanged
        KIJARHAT_TOL.Enabled = JARO1.Checked
        KIJARHAT_IG.Enabled = JARO1.Checked

        ID1KIJARHAT_TOL.Enabled = JARO2.Checked
        ID1KIJARHAT_IG.Enabled = JARO2.Checked

        ID2KIJARHAT_TOL.Enabled = JARO3.Checked
        ID2KIJARHAT_IG.Enabled = JARO3.Checked
    End Sub

    ''' <summary>
    ''' Checking CB_NODATE disables both pickers and both period panels, matching the print path
    ''' that then skips every period field.
    ''' </summary>
    Private Sub CB_NODATE_CheckedChanged(sender As Object, e As EventArgs) Handles CB_NODATE.CheckedChanged
        IDKEZD.Enabled = CB_NODATE.Checked = False
        IDVEG.Enabled = CB_NODATE.Checked = False
        P_ID1.Enabled = CB_NODATE.Checked = False
        P_ID2.Enabled = CB_NODATE.Checked = False
    End Sub

    ''' <summary>
    ''' Builds an RTF list of every TPEllenorz record under this record's RecID, the same record
    ''' type the print handler adds. Each entry shows RecordKey in bold, then the MEGJEGYZES
    ''' attribute of the stored XML.
    ''' </summary>
    Private Sub MEGJNYOMTATAS_Click(sender As Object, e As EventArgs) Handles MEGJNYOMTATAS.Click
        ' TÁPPÉNZES ELLENŐRZÉSEK MEGJEGYZÉSEINEK LISTÁJA
        Dim rtfDoc As New telroZo.Common.nedReports.RtfWriter.RtfDocument(telroZo.Common.nedReports.RtfWriter.PaperSize.A4, telroZo.Common.nedReports.RtfWriter.PaperOrientation.Portrait, telroZo.Common.nedReports.RtfWriter.Lcid.Hungarian)
        Dim rtfPar As telroZo.Common.nedReports.RtfWriter.RtfParagraph = rtfDoc.addParagraph
        Dim mFont As telroZo.Common.nedReports.RtfWriter.FontDescriptor = rtfDoc.createFont("Courier New")
        Dim [ME] As DataTable = _NucleusApp.DBConn.RunSqlToTable("SELECT RecordKey,XML FROM Data WHERE Root=" & TPForm.RecID & " AND RecordType='TPEllenorz'")
        Dim R As DataRow
        Dim repForm As telroZo.Common.nedReports.nedReportForm
        rtfPar.Alignment = telroZo.Common.nedReports.RtfWriter.Align.Center
        rtfPar.addText("Táppénzes naplószám: ", mFont, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
        ' The header reuses text already on the dialog, so it reflects what Load filled in rather
        ' than a fresh query.
        rtfPar.AddText(TP_NAPLOSSZ.Text & vbCrLf)
        rtfPar.addText("Név (TAJ Szám): ", mFont, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
        rtfPar.AddText(NEVE.Text & "(" & TAJ_SZAMA.Text & ")" & vbCrLf)
        rtfPar.addText("Táppénz kezdete: ", mFont, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
        rtfPar.AddText(TP_KEZD_EV.Text & "." & TP_KEZD_HO.Text & "." & TP_KEZD_NAP.Text & vbCrLf)

        rtfPar = rtfDoc.addParagraph
        rtfPar.Alignment = telroZo.Common.nedReports.RtfWriter.Align.Justify
        rtfPar.addText("Táppénz ellenőrzések: " & vbCrLf, mFont, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.UnderLine)
        ' Rows are read only when the query returned a table. The table is cleared and disposed
        ' after use.
        If Not IsNothing([ME]) Then
            For Each R In [ME].Rows
                rtfPar.addText(R(0).ToString & ": ", mFont, 10, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.Bold)
                rtfPar.AddText(XmlFunctions.GetXMLAttribute(R(1), "MEGJEGYZES") & vbCrLf & vbCrLf)
            Next
            [ME].Clear()
            [ME].Dispose()
        End If
        ' The RTF goes into the TEXT1 rich text box of the report form, which is filled only when
        ' NewReport returns one. The dialog then closes in every case.
        repForm = Program.GP.NewReport(0L, "EmptyPage", 1, False, "Táppénz ellenőrzések")
        If Not repForm Is Nothing Then
            CType(repForm.GetReportElement("TEXT1"), System.Windows.Forms.RichTextBox).Rtf = rtfDoc.render
        End If
        Me.Close()
    End Sub
End Class
