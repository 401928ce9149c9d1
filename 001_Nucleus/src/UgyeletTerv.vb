' Runs a Windows Forms dialog for planning a week of duty. Names from two lists, Orvosok and
' Noverek, are dragged onto a grid of labels. Each label is named O or N, then a day digit, then a
' period digit. Each grid is stored as one XML record in the Data table, keyed by ISO year and
' week. The constructor and DateSel_DateChanged both set EV and HET from the selected week's
' Thursday; EV & HET is the RecordKey that LoadPlan reads and B_SAVETERV_Click writes. Changing
' the week reloads the grid without saving the old one.
Imports System.Text
Imports telroZo.Nucleus.Common

Public Class UgyeletTerv

    ''' <summary>
    ''' One list entry: the name, and the hours shown in the list's second column. The constructor
    ''' always creates entries with 0 hours.
    ''' </summary>
    Friend Structure Dolgozok
        Friend Nev As String
        Friend Haviora As Integer

        Friend Sub New(ByVal dolgozo As String, ByVal ora As Integer)
            Me.Nev = dolgozo
            Me.Haviora = ora
        End Sub
    End Structure

    ''' <summary>
    ''' Gives access to the shared DBConn used for both loading and saving plans.
    ''' </summary>
    Private NucleusApp As telroZo.Nucleus.NucleusApplication = telroZo.Nucleus.NucleusApplication.NucleusApp
    Private Orvosok As New List(Of Dolgozok)
    Private Noverek As New List(Of Dolgozok)

    ''' <summary>
    ''' The year, month name and two-digit week of the week shown on screen. EV &amp; HET is the
    ''' RecordKey, so week 5 gives a key ending in "05".
    ''' </summary>
    Dim EV As String
    Dim MONTH As String
    Dim HET As String
    ''' <summary>
    ''' The grab offset inside DragBox, set to 6 when a drag starts. DragBox_MouseMove uses it to
    ''' keep the box under the pointer.
    ''' </summary>
    Private MPosX As Integer
    Private MPosY As Integer

    Public Sub New(ByVal inOrvosok As List(Of String), ByVal inNoverek As List(Of String))
        ' The week's Thursday gives the ISO year and week; DatePart alone can say 53 for late
        ' December days that ISO counts as week 1 of the next year.
        Dim csut As Date = Today.AddDays(3 - ((CInt(Today.DayOfWeek) + 6) Mod 7))
        EV = csut.Year.ToString
        ' The month comes from the real date, not the Thursday, so it is only used for display.
        MONTH = DataModel.Lists.Honapok(Today.Month)
        ' Right("00" & n, 2) pads to two digits: week 5 becomes "005", which gives "05"; week 53
        ' becomes "0053", which gives "53".
        HET = Microsoft.VisualBasic.Strings.Right("00" & DatePart(DateInterval.WeekOfYear, csut, FirstDayOfWeek.Monday, _
                    FirstWeekOfYear.FirstFourDays).ToString, 2)

        For Each dolgozo As String In inOrvosok
            Orvosok.Add(New Dolgozok(dolgozo, 0))
        Next

        For Each dolgozo As String In inNoverek
            Noverek.Add(New Dolgozok(dolgozo, 0))
        Next

        InitializeComponent()
    End Sub

    Private Sub UgyeletTerv_Load(sender As Object, e As System.EventArgs) _
    Handles MyBase.Load
        ' BeginUpdate and EndUpdate stop each ListView from redrawing once per added row.
        OrvosokList.BeginUpdate()
        NoverekList.BeginUpdate()

        For Each dolgozo As Dolgozok In Orvosok
            OrvosokList.Items.Add(New ListViewItem(New String() {dolgozo.Nev, _
                dolgozo.Haviora.ToString}))
        Next

        For Each dolgozo As Dolgozok In Noverek
            NoverekList.Items.Add(New ListViewItem _
                (New String() {dolgozo.Nev, dolgozo.Haviora.ToString}))
        Next

        OrvosokList.EndUpdate()
        NoverekList.EndUpdate()

        DateLine.Text = EV & ". " & MONTH & " (" & HET & ". hét)"

        ' Runs after DateLine is set, so the grid matches the week shown in the header.
        LoadPlan()
    End Sub

    Private Sub LoadPlan()
        Dim XMLData As String

        ' A week without a record gives Nothing, which reads as "".
        XMLData = Convert.ToString(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT XML FROM Data WHERE RecordType='{0}'" &
                    " AND RecordKey='{1}'", "UgyeletiTv", EV & HET)))

        If Not String.IsNullOrEmpty(XMLData) Then
            Dim Pattern As String
            Dim NApok As DataTable
            Dim CBOX As CheckBox
            Dim IDX As Integer

            ' Pattern holds one character per checkbox, CB1 to CB6, and "*" means checked. Setting
            ' Checked here raises CB1_CheckedChanged, which greys the matching labels or makes
            ' them accept drops again.
            Pattern = XmlFunctions.GetXMLAttribute(XMLData, "Pattern")

            For IDX = 1 To 6
                CBOX = DirectCast(Controls.Find("CB" & IDX.ToString, False)(0), CheckBox)
                If Pattern(IDX - 1) = "*" Then
                    CBOX.Checked = True
                Else
                    CBOX.Checked = False
                End If
            Next

            NApok = XmlFunctions.GetXMLAllListItems(XMLData, "NAPOK")

            ' PERIOD is the two-digit suffix written by B_SAVETERV_Click, such as "32" or "73". It
            ' selects the O and N label pair for that day and period.
            For Each NAP As System.Data.DataRow In NApok.Rows
                Dim orvoscimke As Label = DirectCast(Me.Controls.Find(String.Format("O{0}", NAP("PERIOD")), False)(0), Label)
                orvoscimke.Text = NAP("ORVOS").ToString

                Dim novercimke As Label = DirectCast(Me.Controls.Find(String.Format("N{0}", NAP("PERIOD")), False)(0), Label)
                novercimke.Text = NAP("NOVER").ToString
            Next
        Else
            Dim PeriodRows As Integer
            Dim CounterDatas As Integer
            Dim OrvosCimke As Label
            Dim NoverCimke As Label

            ' Days 1 to 7 and periods 0 to 2 are cleared, except label 10, which this loop skips.
            ' Period 3 only exists for day 7 and is cleared separately below.
            For PeriodRows = 1 To 7
                For CounterDatas = 0 To 2
                    If Not (PeriodRows = 1 And CounterDatas = 0) Then
                        OrvosCimke = DirectCast(Me.Controls.Find("O" & _
                                     PeriodRows.ToString & _
                                     CounterDatas.ToString, False)(0), Label)
                        NoverCimke = DirectCast(Me.Controls.Find("N" & _
                                     PeriodRows.ToString & _
                                     CounterDatas.ToString, False)(0), Label)

                        OrvosCimke.Text = ""
                        NoverCimke.Text = ""
                    End If
                Next
            Next

            O73.Text = ""
            N73.Text = ""

            ' With no saved record, only the sixth day's period 1 is enabled by default.
            CB1.Checked = False
            CB2.Checked = False
            CB3.Checked = False
            CB4.Checked = False
            CB5.Checked = False
            CB6.Checked = True
        End If
    End Sub

    Private Sub UgyeletTerv_FormClosing(sender As Object, e As FormClosingEventArgs) _
    Handles Me.FormClosing
        ' Empties both lists when the form closes.
        Noverek.Clear()
        Orvosok.Clear()
    End Sub

    Private Sub CB1_CheckedChanged(sender As Object, e As System.EventArgs) Handles CB1.CheckedChanged, _
        CB2.CheckedChanged, CB3.CheckedChanged, CB4.CheckedChanged, CB5.CheckedChanged, CB6.CheckedChanged

        Dim cbox As Control = CType(sender, Control)

        If cbox.Name <> "" Then
            ' Character 2 of "CBn" is the day digit n. Each box controls the period-1 labels On1
            ' and Nn1.
            Dim actlabel As Label = DirectCast(Me.Controls.Find("O" & cbox.Name.Substring(2, 1) & "1", _
                False)(0), Label)
            Dim actnlabel As Label = DirectCast(Me.Controls.Find("N" & cbox.Name.Substring(2, 1) & "1", _
                False)(0), Label)

            If Not CType(sender, CheckBox).Checked Then
                ' Greyed labels refuse drops and lose their text. DragBox_MouseUp also ignores any
                ' label that is not white.
                actlabel.BackColor = Color.LightGray
                actnlabel.BackColor = Color.LightGray
                actlabel.AllowDrop = False
                actnlabel.AllowDrop = False
                actlabel.Text = ""
                actnlabel.Text = ""
            Else
                actlabel.AllowDrop = True
                actnlabel.AllowDrop = True
                actlabel.BackColor = Color.White
                actnlabel.BackColor = Color.White
            End If
        End If
    End Sub

    Private Sub B_PREVWEEK_Click(sender As Object, e As EventArgs) _
    Handles B_PREVWEEK.Click, B_NEXTWEEK.Click

        ' Both buttons share this handler and are told apart by control name. Setting
        ' SelectionStart raises DateSel_DateChanged, which updates the header and the plan.
        If DirectCast(sender, Control).Name = "B_PREVWEEK" Then
            DateSel.SelectionStart = DateSel.SelectionStart.AddDays(-7)
        Else
            DateSel.SelectionStart = DateSel.SelectionStart.AddDays(7)
        End If

        DateSel.SelectionEnd = DateSel.SelectionStart
    End Sub

    Private Sub DateSel_DateChanged(sender As Object, e As DateRangeEventArgs) _
    Handles DateSel.DateChanged
        ' Keeps the old key so the plan is reloaded only when the ISO year or week really changes,
        ' not when the user moves to another day in the same week.
        Dim ACTEV As String = EV & HET

        Dim csut As Date = DateSel.SelectionStart.AddDays(3 - ((CInt(DateSel.SelectionStart.DayOfWeek) + 6) Mod 7))
        EV = csut.Year.ToString
        MONTH = DataModel.Lists.Honapok(DateSel.SelectionStart.Month)
        HET = Microsoft.VisualBasic.Strings.Right("00" & DatePart(DateInterval.WeekOfYear, csut, FirstDayOfWeek.Monday, _
                    FirstWeekOfYear.FirstFourDays).ToString, 2)

        DateLine.Text = EV & ". " & MONTH & " (" & HET & ". hét)"

        If ACTEV <> EV & HET Then
            LoadPlan()
        End If
    End Sub

    Private Sub B_SAVETERV_Click(sender As Object, e As EventArgs) _
    Handles B_SAVETERV.Click
        Dim ACTWEEK As String = EV & HET
        Dim ACTPATTERN As String = ""
        Dim IDX As Integer
        Dim XMLDATA As String
        Dim sb As New StringBuilder(256)
        Dim OLabel As Label
        Dim NLabel As Label
        Dim DataID As Long

        ' Builds the six-character Pattern that LoadPlan reads back, for example "     *" when
        ' only CB6 is checked.
        For IDX = 1 To 6
            If DirectCast(Controls.Find("CB" & IDX.ToString, False)(0), CheckBox).Checked Then
                ACTPATTERN &= "*"
            Else
                ACTPATTERN &= " "
            End If
        Next

        sb.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
        sb.Append("<Record WEEK =""" & ACTWEEK & """ Pattern=""" & _
                  ACTPATTERN & """ >")
        sb.Append("<List Name=""NAPOK"">")

        For IDX1 As Integer = 1 To 7
            For IDX2 As Integer = 0 To 2
                If Not (IDX1 = 1 And IDX2 = 0) Then
                    OLabel = DirectCast(Me.Controls.Find("O" & IDX1.ToString & IDX2.ToString, False)(0), Label)
                    NLabel = DirectCast(Me.Controls.Find("N" & IDX1.ToString & IDX2.ToString, False)(0), Label)
                    ' SecurityElement.Escape turns quotes, ampersands and angle brackets in names
                    ' into XML entities, so a name cannot break the attribute.
                    sb.Append("<ListItem PERIOD=""" & IDX1.ToString & IDX2.ToString() & _
                         """ ORVOS=""" & System.Security.SecurityElement.Escape(OLabel.Text) & """ NOVER=""" & _
                         System.Security.SecurityElement.Escape(NLabel.Text) & """ />")
                End If
            Next
        Next

        sb.Append("<ListItem PERIOD=""73"" ORVOS=""" & System.Security.SecurityElement.Escape(O73.Text) & _
                     """ NOVER=""" & System.Security.SecurityElement.Escape(N73.Text) & """ />")

        sb.Append("</List></Record>")

        XMLDATA = sb.ToString
        sb.Remove(0, sb.Length)

        ' A week with no record returns Nothing, which converts to 0. In that case a new record is
        ' added instead of updated.
        DataID = CType(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ID FROM Data WHERE RecordType='{0}'" &
                    " AND RecordKey='{1}'", "UgyeletiTv", ACTWEEK)), Long)

        If DataID > 0 Then
            NucleusApp.DBConn.RunSqlUpdtRecord(DataID, "UgyeletiTv", 1, ACTWEEK, 0, 0, XMLDATA)
        Else
            NucleusApp.DBConn.RunSqlAddRecord("UgyeletiTv", 1, ACTWEEK, 0, 0, XMLDATA)
        End If
    End Sub

    Private Sub NoverekList_MouseDown(sender As Object, e As MouseEventArgs) _
    Handles NoverekList.MouseDown
        ' GetItemAt returns Nothing when the click is not on a row. The drag then does not start.
        Dim liv As ListViewItem = NoverekList.GetItemAt(e.X, e.Y)

        If e.Button = Windows.Forms.MouseButtons.Left _
        AndAlso Not DragBox.Visible AndAlso Not liv Is Nothing Then
            DragBox.Text = liv.Text
            ' Tag records which list the name came from. The drop handler uses it to choose the O
            ' or N label, whatever label the pointer was over.
            DragBox.Tag = "N"
            MPosX = 6
            MPosY = 6
            DragBox.Visible = True
            DragBox.Focus()
            ' e is relative to the list, so adding the list's Location gives form coordinates.
            ' This places the box a few pixels up and left of the pointer.
            DragBox.Left = NoverekList.Location.X + e.X - 5
            DragBox.Top = NoverekList.Location.Y + e.Y - 5
        End If
    End Sub

    Private Sub OrvosokList_MouseDown(sender As Object, e As MouseEventArgs) _
    Handles OrvosokList.MouseDown
        Dim liv As ListViewItem = OrvosokList.GetItemAt(e.X, e.Y)

        If e.Button = Windows.Forms.MouseButtons.Left _
        AndAlso Not DragBox.Visible AndAlso Not liv Is Nothing Then
            DragBox.Text = liv.Text
            DragBox.Tag = "O"
            MPosX = 6
            MPosY = 6
            DragBox.Visible = True
            DragBox.Focus()
            DragBox.Left = OrvosokList.Location.X + e.X - 5
            DragBox.Top = OrvosokList.Location.Y + e.Y - 5
        End If
    End Sub

    Private Sub DragBox_MouseMove(sender As Object, e As MouseEventArgs) _
    Handles DragBox.MouseMove
        ' e is relative to DragBox itself, so shifting by e minus the grab offset keeps the
        ' pointer at the same spot inside the box.
        DragBox.Left = DragBox.Left + e.X - MPosX
        DragBox.Top = DragBox.Top + e.Y - MPosY
    End Sub

    Private Sub DragBox_MouseUp(sender As Object, e As MouseEventArgs) _
    Handles OrvosokList.MouseUp, NoverekList.MouseUp, DragBox.MouseUp
        ' DragBox is hidden first so that GetChildAtPoint, which skips invisible controls, finds
        ' the label under it rather than the box.
        DragBox.Visible = False
        Dim mp As Point = PointToClient(Control.MousePosition)
        Dim c As Control = GetChildAtPoint(mp, GetChildAtPointSkip.Invisible)
        Dim sorszam As Integer
        Dim oszlop As Integer

        If (Not c Is Nothing AndAlso TypeOf (c) Is Label) Then

            If (c.Name.Chars(0) = "O" Or c.Name.Chars(0) = "N") And _
               c.BackColor = Color.White Then

                ' A drop on either row of a column goes to the row matching the dragged name. A
                ' doctor dropped on N32 is written to O32.
                If DragBox.Tag.ToString = "O" Then
                    c = Me.Controls.Find("O" & c.Name.Substring(1), False)(0)
                Else
                    c = Me.Controls.Find("N" & c.Name.Substring(1), False)(0)
                End If
                c.Text = DragBox.Text

                ' The second and third characters of the name are the day and the period. For
                ' example, O32 gives day 3, period 2.
                sorszam = CInt(c.Name.Substring(1, 1))
                oszlop = CInt(c.Name.Substring(2, 1))

                ' Period 2 also fills the next day's period 0, for example O32 then O40, but only
                ' if that label is empty. Day 7 has no next day, so O72 fills O73 instead.
                If oszlop = 2 Then
                    If sorszam < 7 Then
                        oszlop = 0
                        sorszam += 1
                    Else
                        oszlop = 3
                    End If

                    c = Me.Controls.Find(c.Name.Substring(0, 1) & sorszam.ToString & _
                        oszlop.ToString, False)(0)
                    If c.Text = "" Then
                        c.Text = DragBox.Text
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' While the pointer stays inside the form, less a 20-pixel and a 60-pixel margin taken off
    ''' Width and Height, the box follows it. Leaving that area hides the box and cancels the drag.
    ''' </summary>
    Private Sub DragBox_MouseLeave(sender As Object, e As EventArgs) _
    Handles OrvosokList.MouseLeave, NoverekList.MouseLeave, DragBox.MouseLeave
        Dim mp As Point = PointToClient(Control.MousePosition)

        If mp.X > 0 And mp.Y > 0 And mp.X < Width - 20 And mp.Y < Height - 60 Then
            DragBox.Left = mp.X - 5
            DragBox.Top = mp.Y - 5
        Else
            DragBox.Visible = False
        End If
    End Sub
End Class
