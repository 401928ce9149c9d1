' Builds a month's log of CTMR examinations for one service unit and shows it in a grid. On load,
' a table of 22 string columns is defined, and RefreshDataView fills it. RefreshDataView queries
' the records opened in the month named by the period string, unpacks the XML payloads of their
' joined Data rows into fixed-width codes, and adds one row per qualifying OENO code. The same
' table is cleared and refilled on each refresh and disposed on closing. Double-clicking a row
' opens its record through the hidden first column.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Common.nedReports
Imports telroZo.Common

Public Class EllNaplo
  ''' <summary>
  ''' Shared application object whose DBConn runs every query in this form.
  ''' </summary>
  Private NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
  ''' <summary>
  ''' Grid table shared by Load, RefreshDataView and FormClosing; RefreshDataView clears it rather
  ''' than recreating it.
  ''' </summary>
  Private DT As DataTable
  Private PID As Long
  Private Szolg, Idoszak As String
  Private GYFKOD, FINKOD As String

  ''' <summary>
  ''' The service code is pasted unquoted into the SQL as the K.ExtraID value. The period must start
  ''' with four year digits followed by two month digits, because RefreshDataView reads it with
  ''' fixed Substring offsets.
  ''' </summary>
  Public Sub New(szolgt As String, idsz As String)
    Szolg = szolgt
    Idoszak = idsz
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' The 22 columns defined here must match the 22 positional values RefreshDataView adds per row
  ''' and the column indexes 0 to 21 it sizes afterwards.
  ''' </summary>
  Private Sub TPNaplo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    DT = New DataTable
    DT.Columns.Add("ID", GetType(String))
    DT.Columns.Add("Név", GetType(String))
    DT.Columns.Add("Térítési kategória", GetType(String))
    DT.Columns.Add("WHO", GetType(String))
    DT.Columns.Add("Kontraszt a. (x10ml)", GetType(String))
    DT.Columns.Add("TAJ", GetType(String))
    DT.Columns.Add("Szül. dátum", GetType(String))
    DT.Columns.Add("Vizsgálat dátuma", GetType(String))
    DT.Columns.Add("Vizsgálat típus", GetType(String))
    DT.Columns.Add("Vizsgálat jellege", GetType(String))
    DT.Columns.Add("Beküldő orvos", GetType(String))
    DT.Columns.Add("Beküldő egység", GetType(String))
    DT.Columns.Add("Kérő BNO", GetType(String))
    DT.Columns.Add("Eredmáenz BNO", GetType(String))
    DT.Columns.Add("Szem.azon. típusa", GetType(String))
    DT.Columns.Add("Állampolgárság", GetType(String))
    DT.Columns.Add("Vizsgálat időpontja", GetType(String))
    DT.Columns.Add("Naplószám", GetType(String))
    DT.Columns.Add("ELSZNYIL", GetType(String))
    DT.Columns.Add("TERMEN", GetType(String))
    DT.Columns.Add("TERMOD", GetType(String))
    DT.Columns.Add("Irányítószám", GetType(String))


    RefreshDataView()
  End Sub
  Private Sub RefreshDataView()
    Dim CCUR As Integer = 0
    Dim MinDate As Date
    ' Example: period "202403" gives 2024.03.01, so StartDate is "20240301". One month later minus
    ' one day is 2024.03.31, so EndDate is "20240331", and the inclusive BETWEEN covers the whole
    ' month.
    MinDate = CDate(Idoszak.Substring(0, 4) & "." & Idoszak.Substring(4, 2) & ".01")
    Dim StartDate As String = MinDate.ToString("yyyyMMdd")
    Dim EndDate As String = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, MinDate)).ToString("yyyyMMdd")

    Dim DR As DataRow
    Dim DT_CTMR As DataTable
    Dim NBR As Integer = 0
    ' Result ordinals used below: 0 Root, 1 DateOpen, 2 to 7 the six XML payloads, 8 RecordID, 9
    ' RecordKey. SzemAdatok, CTMRVizsg and OEPFIN rows are required. Diagnozis, AFELH and the
    ' permanent-address Lakcim row may be missing, which gives DBNull in columns 5 to 7.
    DT_CTMR = NucleusApp.DBConn.RunSqlToTable("SELECT " &
                                              "K.Root,K.DateOpen," &
                                              "D.XML,D1.XML,D2.XML,D3.XML,D4.XML,D5.XML," &
                                              "K.RecordID,D.RecordKey " &
                                              "FROM KARTONOK K " &
                                              "INNER JOIN Data D ON K.Root=D.Root AND K.ExtraID=" & Szolg & " AND D.RecordType='" & "SzemAdatok" & "' " &
                                              "INNER JOIN Data D1 ON K.RecordID=D1.Root AND D1.RecordType='" & "CTMRVizsg" & "' AND K.Type='" & "CTMR" & "' AND K.DateOpen BETWEEN '" & StartDate & "' AND '" & EndDate & "' " &
                                              "INNER JOIN Data D2 ON K.RecordID=D2.Root And D2.RecordType='" & "OEPFIN" & "' " &
                                              "Left OUTER JOIN Data D3 ON K.RecordID=D3.Root And D3.RecordType='" & "Diagnozis" & "' " &
                                              "Left OUTER JOIN Data D4 ON K.RecordID=D4.Root And D4.RecordType='" & "AFELH" & "' " &
                                              "Left OUTER JOIN Data D5 ON K.Root=D5.Root And D5.RecordType='" & "Lakcim" & "' AND D5.RecordKey='" & "Állandó lakcím" & "'" &
                                              "")
    ' When the query yields Nothing, the old rows stay and are rebound below.
    If DT_CTMR IsNot Nothing Then
      DT.Clear()

      Cursor.Current = Cursors.WaitCursor
      For Each DR In DT_CTMR.Rows
        CCUR += 1
        Dim PID As Long = CType(DR(8), Long)
        Dim KekorVizsgId As String = CType(DR(9), String)
        Dim EUCARD_OKOD As String = Nothing
        ' Holds K.DateOpen, which is placed at position 7 of each grid row.
        Dim NevSorok As String = CType(DR(1), String)
        Dim TER As Hashtable = XmlFunctions.GetXMLAttributes(DR(2), "Record")
        Dim TAJ As String = TER("TAJSZAM").Replace(" ", "")
        Dim ALL As String = TER("_ALLAMPOLGARSAG")
        Dim KAT As String
        ' The number is compared after its spaces are removed. All zeros gives category "0" and
        ' triggers an EUCard lookup; a leading 8, 7 or 6 gives "2"; anything else, such as "123
        ' 456 789", gives "1".
        If TAJ = "000000000" Then
          KAT = "0"
          EUCARD_OKOD = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE Root=" & DR("Root").ToString & " AND RecordType='EUCard'")
        ElseIf TAJ.StartsWith("8") OrElse TAJ.StartsWith("7") OrElse TAJ.StartsWith("6") Then
          KAT = "2"
        Else
          KAT = "1"
        End If
        Dim SZULDAT As String = TER("SZUL_IDO").Replace(".", "")

        ALL = TER("_ALLAMPOLGARSAG")
        TER.Clear()
        ' Read before TER is replaced, because these codes decide how many grid rows this record
        ' produces.
        Dim OENO_List As List(Of String) = XmlFunctions.GetXMLAllListItemsFormatted(DR(3), "OENOList", "{0}", New String() {"OENO_KOD"})
        TER = XmlFunctions.GetXMLAttributes(DR(3), "Record")
        Dim MODALITY As String = TER("Modality")
        Dim VIZSNAP As String = TER("VIZSGTIME").Replace(":", "")
        Dim AKUT As String
        ' "Igen" maps to 2, "Ügyelet" to 3, and any other value, including a missing key, maps to
        ' 1.
        If TER("AKUT") = "Igen" Then
          AKUT = "2"
        ElseIf TER("AKUT") = "Ügyelet" Then
          AKUT = "3"
        Else
          AKUT = "1"
        End If
        Dim REG As String
        ' A missing ANESZT key returns Nothing, which VB compares equal to "", so it also gives
        ' "1".
        If TER("ANESZT") = "" Then
          REG = "1"
        Else
          REG = "2"
        End If
        TER.Clear()
        TER = XmlFunctions.GetXMLAttributes(DR(4), "Record")
        Dim TERKAT As String = SizeStr(TER("_TERKAT"), 1)
        Dim KEROOV As String = SizeStr(TER("KEROORV"), 5)
        Dim KGY_KOD As String = SizeStr(TER("KGY_KOD"), 9)
        Dim BNO As String = SizeStr(TER("BNO"), 5)
        ' Left-pads with zeros, strips spaces and keeps the last 8 characters. Example: "12 34"
        ' becomes "0000000012 34", then "000000001234", then "00001234".
        Dim NAPLOSZ As String = "00000000" & TER("NAPLOSZ")
        NAPLOSZ = Strings.Right(NAPLOSZ.Replace(" ", ""), 8)
        TER.Clear()
        ' EUCARD_OKOD is set only in the all-zero branch above. In that case nationality is looked
        ' up by its first two characters, the identifier becomes the text after its fourth
        ' character, and the categories are forced to "0" and "E".
        If EUCARD_OKOD IsNot Nothing Then
          ALL = NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='EUCARD_OKOD' AND Code='" & Strings.Left(EUCARD_OKOD, 2).Replace("'", "''") & "'")
          TAJ = EUCARD_OKOD.Substring(4)
          KAT = "0"
          TERKAT = "E"
        End If

        ' Sums the MENNY field of the matching contrast items and divides by 10. Example: 50 + 100
        ' gives 15, shown as "15"; 80 gives "08". The "00" format only sets a minimum width, so
        ' 1000 gives "100".
        Dim KONTRASZT As String
        If IsDBNull(DR(6)) Then
          KONTRASZT = "00"
        Else
          Dim KONTR As Double = 0
          Dim KONTR_LIST As List(Of String) = XmlFunctions.GetXMLAllListItemsFormatted(DR(6), "AFELH", "{0}|{1}|{2}", New String() {"ITEM", "ME", "MENNY"})
          If KONTR_LIST IsNot Nothing Then
            Dim iCC As Double
            For Each CC As String In KONTR_LIST
              If CC.StartsWith("IOMERON") OrElse CC.StartsWith("Multi Hance") OrElse CC.StartsWith("MultiHance") Then
                Dim CC1() As String = CC.Split("|"c)
                ' The point is turned into a comma before TryParse, which uses the current
                ' culture. Entries with fewer than three fields or an unparsable quantity are
                ' skipped.
                If CC1.Length > 2 AndAlso Double.TryParse(CC1(2).Replace(".", ","), iCC) Then
                  KONTR += iCC
                End If
              End If
            Next
          End If
          Dim FK As Double = KONTR / 10
          KONTRASZT = FK.ToString("00")
        End If
        Dim DIAG As String
        If IsDBNull(DR(5)) Then
          DIAG = ""
        Else
          ' Only the first BNO of the DIAGNOZIS list is used.
          DIAG = XmlFunctions.GetXMLListFirstItemFormatted(DR(5), "DIAGNOZIS", "{0}", New String() {"BNO"})
        End If

        Dim IRSZ As String
        If IsDBNull(DR(7)) Then
          IRSZ = ""
        Else
          IRSZ = XmlFunctions.GetXMLAttribute(DR(7), "IR_SZAM")
        End If
        ' Each OENO code must exist with INDEX '31'. JEL '' produces a row with contrast "00", JEL
        ' 'K' produces a row with the computed contrast, and any other code adds no row.
        For Each CC As String In OENO_List
          If NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM OENO WHERE OENO_KOD='" & CC.Replace("'", "''") & "' AND [INDEX]='31' AND JEL=''") = 1 Then
            ' Values are positional against the 22 columns. The three two-space strings fill
            ' positions 18 to 20.
            DT.Rows.Add(PID,
                        KekorVizsgId,
                        TERKAT,
                        SizeStr(CC, 5),
                        "00",
                        SizeStr(TAJ, 25),
                        SizeStr(SZULDAT, 8),
                        NevSorok,
                        AKUT,
                        REG,
                        KEROOV,
                        KGY_KOD,
                        BNO,
                        SizeStr(DIAG, 5),
                        KAT,
                        SizeStr(ALL, 3),
                        SizeStr(VIZSNAP, 4),
                        SizeStr(NAPLOSZ, 9),
                        "  ",
                        "  ",
                        "  ",
                        SizeStr(IRSZ, 4))
          ElseIf NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM OENO WHERE OENO_KOD='" & CC.Replace("'", "''") & "' AND [INDEX]='31' AND JEL='K'") = 1 Then
            ' Identical to the row above except position 4, which carries the contrast total.
            DT.Rows.Add(PID,
                        KekorVizsgId,
                        TERKAT,
                        SizeStr(CC, 5),
                        KONTRASZT,
                        SizeStr(TAJ, 25),
                        SizeStr(SZULDAT, 8),
                        NevSorok,
                        AKUT,
                        REG,
                        KEROOV,
                        KGY_KOD,
                        BNO,
                        SizeStr(DIAG, 5),
                        KAT,
                        SizeStr(ALL, 3),
                        SizeStr(VIZSNAP, 4),
                        SizeStr(NAPLOSZ, 9),
                        "  ",
                        "  ",
                        "  ",
                        SizeStr(IRSZ, 4))
          End If

        Next

        NBR += 1
      Next
      ' Restores the cursor once all rows are added and releases the query table, whose data has
      ' already been copied into DT.
      Cursor.Current = Cursors.Arrow
      DT_CTMR.Clear()
      DT_CTMR.Dispose()
    End If

    ' Widths are fractions of the grid width, for example 0.3 of 1000 px gives 300 px. Together
    ' they add up to 1.46 times the grid width. Column 0 holds the record ID and is hidden at its
    ' minimum width.
    EllNaploView.DataSource = DT
    EllNaploView.Columns(0).Width = EllNaploView.Columns(0).MinimumWidth
    EllNaploView.Columns(0).Visible = False
    EllNaploView.Columns(1).Width = EllNaploView.Width * 0.3
    EllNaploView.Columns(2).Width = EllNaploView.Width * 0.03
    EllNaploView.Columns(3).Width = EllNaploView.Width * 0.06
    EllNaploView.Columns(4).Width = EllNaploView.Width * 0.03
    EllNaploView.Columns(5).Width = EllNaploView.Width * 0.2
    EllNaploView.Columns(6).Width = EllNaploView.Width * 0.08
    EllNaploView.Columns(7).Width = EllNaploView.Width * 0.08
    EllNaploView.Columns(8).Width = EllNaploView.Width * 0.02
    EllNaploView.Columns(9).Width = EllNaploView.Width * 0.02
    EllNaploView.Columns(10).Width = EllNaploView.Width * 0.06
    EllNaploView.Columns(11).Width = EllNaploView.Width * 0.1
    EllNaploView.Columns(12).Width = EllNaploView.Width * 0.07
    EllNaploView.Columns(13).Width = EllNaploView.Width * 0.07
    EllNaploView.Columns(14).Width = EllNaploView.Width * 0.05
    EllNaploView.Columns(15).Width = EllNaploView.Width * 0.05
    EllNaploView.Columns(16).Width = EllNaploView.Width * 0.08
    EllNaploView.Columns(17).Width = EllNaploView.Width * 0.08
    EllNaploView.Columns(18).Width = EllNaploView.Width * 0.01
    EllNaploView.Columns(19).Width = EllNaploView.Width * 0.01
    EllNaploView.Columns(20).Width = EllNaploView.Width * 0.01
    EllNaploView.Columns(21).Width = EllNaploView.Width * 0.05
  End Sub
  Private Sub TPNaploView_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles EllNaploView.ColumnWidthChanged
    ' Keeps the hidden ID column at its narrowest when columns are resized.
    If e.Column.Index = 0 Then e.Column.Width = e.Column.MinimumWidth
  End Sub

  ''' <summary>
  ''' Releases the shared table when the form closes.
  ''' </summary>
  Private Sub EllNaplo_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
    If Me.DT IsNot Nothing Then
      DT.Clear()
      DT.Dispose()
    End If
  End Sub

  Private Sub B_LEKERDEZ_Click(sender As Object, e As EventArgs)
    RefreshDataView()
  End Sub

  ''' <summary>
  ''' A RowIndex of -1 is the header row. Column 0 carries K.RecordID, which is used to open the
  ''' record.
  ''' </summary>
  Private Sub EllNaploView_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles EllNaploView.CellDoubleClick
    If e.RowIndex > -1 Then
      Dim K As Long = EllNaploView.Rows(e.RowIndex).Cells(0).Value
      Program.MD.OpenKarton(K)
    End If
  End Sub
  Private Sub B_KORR_Click(sender As Object, e As EventArgs) Handles B_KORR.Click

  End Sub

  Private Sub B_Print_Click(sender As Object, e As EventArgs) Handles B_Print.Click

  End Sub

  ''' <summary>
  ''' Re-runs the query for the same service and period given to the constructor.
  ''' </summary>
  Private Sub B_Refresh_Click(sender As Object, e As EventArgs) Handles B_Refresh.Click
    RefreshDataView()
  End Sub
  Private Sub EllNaplo_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked

  End Sub

  ''' <summary>
  ''' Pads with 50 spaces, then keeps the first Len characters, producing fixed-width text for Len
  ''' up to 50. Example: ("AB", 5) gives "AB   " and ("ABCDEFG", 5) gives "ABCDE". Nothing yields
  ''' all spaces.
  ''' </summary>
  Private Function SizeStr(ByVal Str As String, ByVal Len As Integer) As String
    Return Strings.Left(Str & "                                                  ", Len)
  End Function
End Class
