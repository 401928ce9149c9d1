' Builds monthly reports for a provider chosen in this dialog. The CT/MRI monthly report and the
' EU card report are written as fixed-width text files to the chosen output folder, while BFLIST
' only reports its error list. StartJelentesek reads the provider's name and codes from its XML
' record, then NextJelentes runs one ticked report at a time on a new BackgroundWorker. Each Run*
' routine calls its builder (CTMR, EU or BF), which returns a DataSet whose HIBAJEGYZÉK table
' collects error texts. WorkerCompleted may open a report page from the text left in RTF, then
' calls NextJelentes again, so the chain ends only when no ticked report is left undone. The Done
' flags, PrintReport, ReportTitle and RTF are form fields that carry state between these steps.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports telroZo.Common
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports

Public Class Jelentesek

  ''' <summary>
  ''' Shared application object; its DBConn runs every query of this form, and SzolgaltatoAdatok
  ''' supplies the place name printed under RTF reports.
  ''' </summary>
  Dim NucleusApp As NucleusApplication = NucleusApplication.NucleusApp

  Dim Files As List(Of String) = New List(Of String)

  ''' <summary>
  ''' Set by a Run* routine or by WorkerCompleted when a report fails; cleared in StartJelentesek
  ''' before a new chain and read at the end of NextJelentes.
  ''' </summary>
  Dim HasErrors As Boolean
  ''' <summary>
  ''' OK_Button_Click always clears this; when set, NextJelentes asks whether to go on after errors.
  ''' </summary>
  Dim WithEjel As Boolean

  Dim OrvosNev, OrvosPecset As String

  ''' <summary>
  ''' Replaced with a new instance for each report; CTMR, EU and BF call ReportProgress on it, so it
  ''' must exist and be running when they are called.
  ''' </summary>
  Dim BGWorker As BackgroundWorker

  ''' <summary>
  ''' Each flag is set at the start of its Run* routine, so NextJelentes does not start a report
  ''' again even if it failed; StartJelentesek clears them all.
  ''' </summary>
  Dim MOJJELDone, EUJELDone, CTMRJELDone, BFLISTDone As Boolean

  Public Sub New()

    InitializeComponent()

  End Sub

  ''' <summary>
  ''' At least one report type must be ticked; the provider check follows in StartJelentesek.
  ''' </summary>
  Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click

    'kell választani legalább egy listatípust
    If Not (MOJJEL.Checked Or CTMRJEL.Checked Or EUJEL.Checked Or BFLIST.Checked) Then
      MsgBox("Nem választotta ki egyik jelentéstípust sem!", MsgBoxStyle.Information, "Jelentések")
      Exit Sub
    End If

    WithEjel = False

    StartJelentesek()

  End Sub

  ''' <summary>
  ''' Filled by StartJelentesek from the selected provider before any worker starts; the Run*
  ''' routines and builders read these values during the run.
  ''' </summary>
  Dim Szolg, SZNEV, GYFKOD, FINKOD As String

  ''' <summary>
  ''' Reads the provider record, resets the chain state, disables the form and starts the first
  ''' report; if the provider XML is empty nothing starts and the form stays enabled.
  ''' </summary>
  Private Sub StartJelentesek()

    If Szolgaltato.SelectedItem Is Nothing Then
      MsgBox("Válassza ki a szolgáltató akinek a jelentését el akarja készíteni!", MsgBoxStyle.Critical, "Jelentések")
      Exit Sub
    End If

    ' The combo value comes from the Version column (see Jelentesek_Load); builders pass it
    ' through CInt, so it must be numeric.
    Szolg = CType(Szolgaltato.SelectedItem, nedFormPanel.ComboItem).Value

    ' Provider record XML; its Nev, Azonosito and NyilvTartSzam attributes give the name, code and
    ' registration value used in reports and file names.
    Dim szolgXML As String = NucleusApp.DBConn.GetSzolgXml(CInt(Szolg))

    If Not String.IsNullOrEmpty(szolgXML) Then

      SZNEV = XmlFunctions.GetXMLAttribute(szolgXML, "Nev")
      GYFKOD = XmlFunctions.GetXMLAttribute(szolgXML, "Azonosito")
      ' Drops the first five characters; a value shorter than five makes Substring throw, and
      ' exactly five gives an empty FINKOD in the file names.
      FINKOD = XmlFunctions.GetXMLAttribute(szolgXML, "NyilvTartSzam").Substring(5)

      MOJJELDone = False
      CTMRJELDone = False
      EUJELDone = False
      BFLISTDone = False

      HasErrors = False

      ProgressLabel.Text = "Jelentések készítése..."

      ProgressLabel.Visible = True

      JelentesProgress.Value = 0

      JelentesProgress.Visible = True

      ' The form stays disabled until NextJelentes finds no more work, so the ticks and period
      ' fields do not change while workers read them.
      Me.Enabled = False

      NextJelentes()

    End If

  End Sub

  ''' <summary>
  ''' Picks the next ticked report that is not yet done, in the fixed order CT/MRI, EU, BFLIST, and
  ''' runs it on a new worker. WorkerCompleted calls back here, so this acts as the loop of the
  ''' chain. When nothing is left, it re-enables the form and closes it with DialogResult.OK.
  ''' </summary>
  Private Sub NextJelentes()

    If BGWorker IsNot Nothing Then BGWorker.Dispose()

    ' A new worker for each report means only one DoWork handler is ever attached, so the handler
    ' added below is the one that runs.
    BGWorker = New BackgroundWorker

    BGWorker.WorkerReportsProgress = True

    AddHandler BGWorker.RunWorkerCompleted, AddressOf WorkerCompleted
    AddHandler BGWorker.ProgressChanged, AddressOf ReportProgress

    ' Cleared before every run, so a report page opens only when the current Run* routine sets it
    ' after success.
    PrintReport = False

    If CTMRJEL.Checked AndAlso Not CTMRJELDone Then

      ProgressLabel.Text = "CT/MRI havijelentés készítése..."

      AddHandler BGWorker.DoWork, AddressOf RunCTMRJEL

      BGWorker.RunWorkerAsync()

      Exit Sub

    End If

    If EUJEL.Checked AndAlso Not EUJELDone Then

      ProgressLabel.Text = "EU jelentés készítése..."

      AddHandler BGWorker.DoWork, AddressOf RunEUJEL

      BGWorker.RunWorkerAsync()

      Exit Sub

    End If

    If BFLIST.Checked AndAlso Not BFLISTDone Then

      ProgressLabel.Text = "Betegforgalmi lista készítése..."

      AddHandler BGWorker.DoWork, AddressOf RunBFLIST

      BGWorker.RunWorkerAsync()

      Exit Sub

    End If

    ' Reached only when every ticked CT/MRI, EU and BFLIST report has been run.
    ProgressLabel.Visible = False

    JelentesProgress.Value = 0

    Me.Enabled = True

    If WithEjel Then

      If HasErrors Then
        If MsgBox("A jelentések készítése közben hibák léptek fel! Folytatja az eJelentést?", MsgBoxStyle.YesNo, "Jelentések") <> MsgBoxResult.Yes Then
          WithEjel = False
        End If
      End If

    End If

    BGWorker.Dispose()

    DialogResult = Windows.Forms.DialogResult.OK

    Me.Close()

  End Sub

  Private ReportForm As nedReportForm

  ''' <summary>
  ''' Written by the Run* routines during the worker run and read by WorkerCompleted afterwards; RTF
  ''' holds either RTF markup or plain text.
  ''' </summary>
  Private ReportTitle, RTF As String

  Private PrintReport As Boolean

  ''' <summary>
  ''' Runs after each report. A thrown exception is shown, counted as an error and stops printing;
  ''' otherwise a report page may open with the prepared text. Then the next report is started.
  ''' </summary>
  Private Sub WorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

    If e.Error IsNot Nothing Then
      ' Exceptions thrown in DoWork, including non-IO errors from WriteFile or the builders,
      ' arrive here as e.Error.
      MsgBox("Hiba a jelentés készítésekor:" & vbCrLf & e.Error.Message, MsgBoxStyle.Critical, "Jelentések")
      HasErrors = True
      PrintReport = False
    End If

    If PrintReport Then

      ReportForm = Program.MD.NewReport(0L, "EmptyPage", 1, False, ReportTitle)

      If ReportForm IsNot Nothing Then

        Dim textControl As RichTextBox = CType(ReportForm.GetReportElement("TEXT1"), RichTextBox)

        ' Text starting with "{\rtf" is loaded as rich text and gets a signing block appended;
        ' anything else is shown as plain text.
        If RTF.StartsWith("{\rtf") Then

          textControl.Rtf = RTF
          ' Moving the caret to the end makes the SelectedRtf assignment insert the place, today's
          ' date and a signature line after the report instead of replacing it.
          textControl.SelectionStart = textControl.TextLength

          textControl.SelectedRtf = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}}" & vbCrLf &
                                    "\viewkind4\uc1\pard\lang1033\f0\fs17\line\par\par " & NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Today.ToString("yyyy.MM.dd") & "\par" & vbCrLf &
                                    "\pard\qr ..........................................................................\tab\line E.ü. szolg. képviselője\tab\tab\lang1038\par}"

        Else

          ' A fixed-width font keeps the columns built with RSizeStr in the CT/MRI summary lined
          ' up.
          textControl.Font = New Font("Courier New", 10.0F)

          textControl.Text = RTF

        End If

      End If

      ' Lets the new report page paint before the next report starts.
      System.Windows.Forms.Application.DoEvents()

    End If

    NextJelentes()

  End Sub

  ''' <summary>
  ''' Builders send 100 * i / row count with i taken before it is incremented, so values run from 0
  ''' to below 100; for example, 4 rows give 0, 25, 50 and 75.
  ''' </summary>
  Private Sub ReportProgress(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)

    JelentesProgress.Value = e.ProgressPercentage

    JelentesProgress.Refresh()

  End Sub

  Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click

    DialogResult = Windows.Forms.DialogResult.Cancel

    Me.Close()

  End Sub

  ''' <summary>
  ''' Marks the list done, builds it and shows at most 26 error lines; no file is written and no
  ''' report page is prepared.
  ''' </summary>
  Private Sub RunBFLIST()

    BFLISTDone = True

    Cursor.Current = Cursors.WaitCursor

    Dim BFDS As DataSet = BF(Szolg, BFEV.Text & BFHO.Text)

    Cursor.Current = Cursors.Arrow

    If BFDS Is Nothing Then

      MsgBox("Hiba a ""Betegfogadási lista"" készítésekor!", MsgBoxStyle.Critical, "Jelentések")

      HasErrors = True

      Exit Sub

    End If

    ' A list with any error entry counts as failed.
    If BFDS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then

      Dim SB As New StringBuilder
      ' i is incremented after each append and then compared with 25, so at most 26 errors are
      ' listed.
      Dim i As Object = 0

      For Each item As DataRow In BFDS.Tables("HIBAJEGYZÉK").Rows

        SB.Append(vbCrLf)
        SB.Append(item.ItemArray(0))

        i = i + 1

        If i > 25 Then
          Exit For
        End If

      Next

      MsgBox("A ""Betegfogadási lista"" készítésekor a következő problémák léptek fel:" & vbCrLf & SB.ToString, MsgBoxStyle.Critical, "Jelentések")

      SB.Remove(0, SB.Length)

      HasErrors = True

      PrintReport = False

    End If

    BFDS.Clear()

    BFDS.Dispose()

  End Sub

  ''' <summary>
  ''' Builds the EU card report. If there are errors, at most 26 are shown and no file is written.
  ''' An empty result also counts as an error. Otherwise the rows go to TET&lt;FINKOD&gt;.INT in the
  ''' output folder, and an RTF cover page is prepared for WorkerCompleted.
  ''' </summary>
  Private Sub RunEUJEL()

    EUJELDone = True

    Cursor.Current = Cursors.WaitCursor

    Dim EUDS As DataSet = EU(Szolg, EUEV.Text & EUHO.Text)

    Cursor.Current = Cursors.Arrow

    If EUDS Is Nothing Then

      MsgBox("Hiba az elszámoláson alapuló ellátások (EU kártyás) jelentésének készítésekor!", MsgBoxStyle.Critical, "Jelentések")

      HasErrors = True

      Exit Sub

    End If

    If EUDS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then

      Dim SB As New StringBuilder
      Dim i As Object = 0

      For Each item As DataRow In EUDS.Tables("HIBAJEGYZÉK").Rows

        SB.Append(vbCrLf)
        SB.Append(item.ItemArray(0))

        i = i + 1

        If i > 25 Then
          Exit For
        End If

      Next

      MsgBox("Az elszámoláson alapuló ellátások (EU kártyás) jelentésének készítésekor a következő problémák léptek fel:" & vbCrLf & SB.ToString, MsgBoxStyle.Critical, "Jelentések")

      SB.Remove(0, SB.Length)

      HasErrors = True

      PrintReport = False

    Else

      ' No errors but also no rows is reported and marked as an error, and no file is written.
      If EUDS.Tables("EU").Rows.Count = 0 Then

        MsgBox("Az elszámoláson alapuló ellátások (EU kártyás) jelentés nem tartalmaz egyetlen rekordot sem.", MsgBoxStyle.Information, "Jelentések")

        HasErrors = True

      Else

        Dim filename As String = "TET" & FINKOD & ".INT"

        ' Start index 1 skips HIBAJEGYZÉK (index 0), so only the EU table is written.
        If WriteFile(KimenetiFolder.Text & "\" & filename, EUDS, False, 1) Then

          MsgBox("Az elszámoláson alapuló ellátások (EU kártyás) jelentése elkészült.", MsgBoxStyle.Information, "Jelentések")

          PrintReport = True

          ReportTitle = "Elszámoláson alapuló (EU kártyás) ellátások havijelentése"

          ' The \'xx escapes are characters of code page 1250, matching \ansicpg1250. The period,
          ' provider codes, file name and record count sit between \b and \b0, so they print in
          ' bold.
          RTF = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil\fcharset238 Microsoft Sans Serif;}}" & vbCrLf &
                "\viewkind4\uc1\pard\lang1033\f0\fs23 A vonatkoz\'e1si id\lang1038\f1\'f5szak: \b " & EUEV.Text & "." & EUHO.Text & "\b0\par" & vbCrLf &
                "\pard\lang1038\f1\fs23\par" & vbCrLf &
                "\pard\lang1033\f0\fs23 A szolg\'e1ltat\'f3 m\lang1038\f1\'fb\lang1033\f0 k\'f6dtet\lang1038\f1\'f5\lang1033\f0 je: \b " & GYFKOD & "\b0\par" & vbCrLf &
                "A szolg\'e1ltat\'f3 nyilv\'e1ntart\'e1si sz\'e1ma: \b " & FINKOD & "\lang1038\b0\f1\par" & vbCrLf &
                "Ell\'e1t\'e1si forma k\'f3dja: \b 63 \b0\par" & vbCrLf &
                "\pard\lang1038\f1\fs23\par" & vbCrLf &
                "\pard\lang1033\f0\fs23 Mell\'e9kelt lemezek sz\'e1ma: \b 1\lang1038\b0\f1\fs23\par" & vbCrLf &
                "\fs23 Az adat\'e1llom\'e1ny neve: \b " & filename & "\b0\par" & vbCrLf &
                "\'d6sszes rekordsz\'e1m: \b " & EUDS.Tables("EU").Rows.Count.ToString & "\lang1038\b0\f1\par" & vbCrLf &
                "}" & vbCrLf

        End If

      End If

    End If

    EUDS.Clear()

    EUDS.Dispose()

  End Sub

  ''' <summary>
  ''' Builds the CT/MRI report. If there are errors, at most 33 sorted error lines become the
  ''' printed report and no file is written. Otherwise the detail table goes to
  ''' cj&lt;FINKOD&gt;&lt;month&gt;.txt, and a plain-text cover sheet with totals per provider code
  ''' and category is prepared.
  ''' </summary>
  Private Sub RunCTMRJEL()

    CTMRJELDone = True

    Cursor.Current = Cursors.WaitCursor

    Dim CTMRDS As DataSet = CTMR(Szolg, CTMREV.Text & CTMRHO.Text, CTMRKORR.Checked)

    Cursor.Current = Cursors.Arrow

    If CTMRDS Is Nothing Then

      MsgBox("Hiba a CT/MRI havijelentés jelentésének készítésekor!", MsgBoxStyle.Critical, "Jelentések")

      HasErrors = True

      Exit Sub

    End If

    If CTMRDS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then

      Dim SB As New StringBuilder

      ' Sorting the default view lists errors alphabetically; the loop reads the view, not the
      ' table rows.
      CTMRDS.Tables("HIBAJEGYZÉK").DefaultView.Sort = "[HIBA] Asc"

      For i As Integer = 0 To CTMRDS.Tables("HIBAJEGYZÉK").DefaultView.Count - 1

        SB.Append(vbCrLf)
        SB.Append(CTMRDS.Tables("HIBAJEGYZÉK").DefaultView(i)("HIBA"))

        ' The check follows the append, with i starting at 0, so at most 33 lines are added.
        If i > 31 Then Exit For

      Next

      ReportTitle = "CT/MRI havijelentés hibajegyzék"

      RTF = SB.ToString
      SB.Remove(0, SB.Length)

      HasErrors = True

      ' Unlike the other reports, the error list itself is printed as a report page.
      PrintReport = True

    Else

      ' For example, FINKOD "12345" and month "03" give cj1234503.txt; the correction tick changes
      ' only the internal table name, not the file name.
      Dim filename As String = "cj" & FINKOD & CTMRHO.Text & ".txt"

      ' Start index 2 skips HIBAJEGYZÉK and OSSZESITO, so only the detail table is written.
      If WriteFile(KimenetiFolder.Text & "\" & filename, CTMRDS, False, 2) Then

        Dim osszeg As Integer = CTMRDS.Tables(2).Rows.Count

        osszeg.ToString()

        MsgBox("A CT/MRI havijelentés elkészült.", MsgBoxStyle.Information, "Jelentések")

        PrintReport = True
        ReportTitle = "Kisérőjegyzék"
        RTF = " Az Intézmény neve    : " & SZNEV & vbCrLf &
              " finanszírozási kódja : " & FINKOD & vbCrLf & vbCrLf &
              " Elszámolási időszak  : " & CTMREV.Text & "." & CTMRHO.Text & vbCrLf & vbCrLf &
              " Rendelés     Téritési kat.    Esetszám      Beav. db.           Pontszám " & vbCrLf

        Dim ossz As Integer = 0

        For Each item As DataRow In CTMRDS.Tables("OSSZESITO").Rows

          ' Each OSSZESITO row is right-aligned into columns 10, 10, 17, 16 and 20 characters
          ' wide, under the heading above.
          RTF &= RSizeStr(item(0), 10) & RSizeStr(item(1), 10) & RSizeStr(item(2), 17) & RSizeStr(item(3), 16) & RSizeStr(item(4), 20) & vbCrLf

          ' Sums the PONT column for the total line.
          ossz += item(4)

        Next

        RTF &= " ------------------------------------------------------------------------ " & vbCrLf &
               " Összesen:                                           " & RSizeStr(ossz, 20) & vbCrLf &
               vbCrLf & vbCrLf & vbCrLf & vbCrLf &
               "  ...........................       p.h.     ..........................." & vbCrLf &
               "  Adatszolgáltatásért felelős                    Az intézet vezetője"

      End If

    End If

    CTMRDS.Clear()

    CTMRDS.Dispose()

  End Sub

  ''' <summary>
  ''' Writes each table from index from onward, one line per row, with column values joined without
  ''' separators, so fixed widths must already be in the values (see SizeStr). Returns True only
  ''' after all lines are written. An IOException is shown and gives False; other exceptions pass to
  ''' the worker.
  ''' </summary>
  Private Function WriteFile(ByVal File As String, ByVal DS As DataSet, ByVal IncludeTableName As Boolean, ByVal from As Integer) As Boolean

    Dim Writer As TextWriter = Nothing

    Dim clen As Integer = 0
    Dim RowText As String = ""

    WriteFile = False

    Try
      ' Output uses code page 852 and overwrites any existing file, since append is False.
      Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(852)

      Writer = New StreamWriter(File, False, encoding)

      For i As Integer = from To DS.Tables.Count - 1

        clen = DS.Tables(i).Columns.Count - 1

        For Each row As DataRow In DS.Tables(i).Rows

          If IncludeTableName Then

            ' When requested, the table name is the row prefix; CTMR pads its detail table name to
            ' eight characters for this.
            RowText = DS.Tables(i).TableName

          Else

            RowText = ""

          End If

          For cc As Integer = 0 To clen

            RowText &= row.ItemArray(cc).ToString

          Next

          Writer.WriteLine(RowText)

        Next

      Next

      Writer.Flush()

      Writer.Close()

      Writer.Dispose()

      WriteFile = True

    Catch ex As IOException

      MsgBox("A jelentés diszkre írásakor hiba történt:" & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "Jelentések készítése")

    Finally

      ' Runs after a failure too, so the file handle is released in every case.
      If Writer IsNot Nothing Then

        Writer.Close()

        Writer.Dispose()

      End If

    End Try

  End Function

  ''' <summary>
  ''' Builds HIBAJEGYZÉK (errors), OSSZESITO (totals per provider code and category) and a detail
  ''' table named "cj" or "ck", padded to eight characters. It reads CT/MRI records opened in the
  ''' month of idoszak. Each record gives one detail row per procedure code that the OENO table
  ''' qualifies, and progress goes through BGWorker.
  ''' </summary>
  Private Function CTMR(ByVal szolg As String, idoszak As String, korr As Boolean) As DataSet

    Dim DS As New DataSet

    Dim DT As DataTable
    Dim i As Integer = 0

    ' idoszak is yyyyMM; for example, "YYYY03" gives the range YYYY0301 to YYYY0331, where the
    ' last day comes from adding one month and subtracting one day.
    Dim vdate As Date = CDate(idoszak.Substring(0, 4) & "." & idoszak.Substring(4, 2) & ".01")

    Dim IDOSZAK1 As String = vdate.ToString("yyyyMMdd")
    Dim IDOSZAK2 As String = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, vdate)).ToString("yyyyMMdd")

    Dim RecNum As Integer = 0

    'hibajegyzék tábla
    DT = New DataTable
    DT.TableName = "HIBAJEGYZÉK"
    DT.Columns.Add("HIBA", GetType(String))
    DS.Tables.Add(DT)

    'összesítő tábla
    DT = New DataTable
    DT.TableName = "OSSZESITO"
    DT.Columns.Add("GYFKOD", GetType(String))
    DT.Columns.Add("TERKAT", GetType(String))
    DT.Columns.Add("ESET", GetType(Integer))
    DT.Columns.Add("BEAV", GetType(Integer))
    DT.Columns.Add("PONT", GetType(Integer))
    DS.Tables.Add(DT)

    ' Inner joins keep only records with personal data, a CT/MRI exam and a financing record, for
    ' this provider and month. Diagnosis, AFELH and permanent address are outer joins, so columns
    ' 5 to 7 may be DBNull.
    Dim Table As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT K.Root,K.DateOpen,D.XML,D1.XML,D2.XML,D3.XML,D4.XML,D5.XML" &
                                                             " FROM KARTONOK K" &
                                                             " INNER JOIN Data D ON K.Root=D.Root AND K.ExtraID=" & CInt(szolg).ToString & " AND D.RecordType='SzemAdatok'" &
                                                             " INNER JOIN Data D1 ON K.RecordID=D1.Root AND D1.RecordType='CTMRVizsg' AND K.Type='CTMR' AND K.DateOpen BETWEEN '" & IDOSZAK1 & "' AND '" & IDOSZAK2 & "'" &
                                                             " INNER JOIN Data D2 ON K.RecordID=D2.Root And D2.RecordType='OEPFIN'" &
                                                             " Left OUTER JOIN Data D3 ON K.RecordID=D3.Root And D3.RecordType='Diagnozis'" &
                                                             " Left OUTER JOIN Data D4 ON K.RecordID=D4.Root And D4.RecordType='AFELH'" &
                                                             " Left OUTER JOIN Data D5 ON K.Root=D5.Root And D5.RecordType='Lakcim' AND D5.RecordKey='Állandó lakcím'")

    If Not Table Is Nothing Then

      Dim TAJ, SZULDAT, VIZSG, TERMIN, HIQKOD, IRSZAM, EUCARD, KEZDAT, BRPont, VIZSGTIP, VIZSGJELL, KULDO, KULDGY, KERBNO, VEGBNO, KEZIDO, BADAT As String
      Dim List, BRpList As List(Of String)
      Dim x As Integer
      Dim Pont As Integer
      Dim OENO As Hashtable

      DT = Nothing

      'adattábla
      Dim BORDER As DataTable = New DataTable
      ' The name depends on the correction tick, and the two extra correction columns are added
      ' only in that case.
      If korr Then
        BORDER.TableName = "ck      "
      Else
        BORDER.TableName = "cj      "
      End If
      ' The trailing numbers note field widths; SizeStr pads values to these widths when rows are
      ' added.
      BORDER.Columns.Add("IDOSZAK", GetType(String))        '8
      BORDER.Columns.Add("GYFKOD", GetType(String))         '9
      BORDER.Columns.Add("TERKAT", GetType(String))         '1
      BORDER.Columns.Add("WHOKOD", GetType(String))         '5
      BORDER.Columns.Add("WHO1SZOR", GetType(String))       '2
      BORDER.Columns.Add("TAJ", GetType(String))            '25
      BORDER.Columns.Add("SZULDAT", GetType(String))        '8
      BORDER.Columns.Add("KEZDAT", GetType(String))         '8
      BORDER.Columns.Add("VIZSGTIP", GetType(String))       '1
      BORDER.Columns.Add("VIZSGJELL", GetType(String))      '1
      BORDER.Columns.Add("KULDO", GetType(String))          '1
      BORDER.Columns.Add("KULDEGYS", GetType(String))       '5
      BORDER.Columns.Add("KERBNO", GetType(String))         '5
      BORDER.Columns.Add("VEGBNO", GetType(String))         '5
      BORDER.Columns.Add("SZJELTIP", GetType(String))       '1
      BORDER.Columns.Add("ALLPOLG", GetType(String))        '3
      BORDER.Columns.Add("KEZIDO", GetType(String))         '4
      BORDER.Columns.Add("BADAT", GetType(String))          '  9
      BORDER.Columns.Add("ELSZNYIL", GetType(String))       '2
      BORDER.Columns.Add("TERMEN", GetType(String))         '8
      BORDER.Columns.Add("TERMOD", GetType(String))         '1
      BORDER.Columns.Add("IRSZAM", GetType(String))         '4
      If korr Then
        BORDER.Columns.Add("KORRTIP", GetType(String))        '1
        BORDER.Columns.Add("KORRIDO", GetType(String))        '4
      End If
      DS.Tables.Add(BORDER)

      ' The provider code is padded to 9 characters once and used both in detail rows and as the
      ' OSSZESITO key.
      Dim GYFK As String = SizeStr(GYFKOD, 9)

      For Each row As DataRow In Table.Rows

        BGWorker.ReportProgress(CInt(100 * i / Table.Rows.Count), "Jelentés készítése...")

        i += 1

        EUCARD = Nothing

        KEZDAT = CStr(row(1))

        OENO = XmlFunctions.GetXMLAttributes(CStr(row(2)), "Record")

        ' Spaces are removed first, so the nine-zero test below compares the compacted value.
        TAJ = OENO("TAJSZAM").Replace(" ", "")

        VIZSG = CStr(OENO("_ALLAMPOLGARSAG"))

        'EUCARD vagy egyéb
        If TAJ = "000000000" Then

          ' A TAJ of nine zeros sets the category to "0" and looks up an EU card record under the
          ' same root; the EUCard block below then replaces TAJ and nationality.
          TERMIN = "0"

          EUCARD = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE Root=" & row("Root").ToString & " AND RecordType='EUCard'")

        Else

          ' Other TAJ values are split by first digit: 8, 7 or 6 give "2", anything else gives
          ' "1".
          If TAJ.StartsWith("8") OrElse TAJ.StartsWith("7") OrElse TAJ.StartsWith("6") Then

            TERMIN = "2"

          Else

            TERMIN = "1"

          End If

        End If

        ' The birth date loses its dots, for example "YYYY.MM.DD" becomes "YYYYMMDD".
        SZULDAT = OENO("SZUL_IDO").Replace(".", "")

        VIZSG = CStr(OENO("_ALLAMPOLGARSAG"))

        OENO.Clear()

        ' Every OENO_KOD of the exam becomes a candidate detail row in the loop below.
        List = XmlFunctions.GetXMLAllListItemsFormatted(CStr(row(3)), "OENOList", "{0}", {"OENO_KOD"})

        'CT MRI tábla
        OENO = XmlFunctions.GetXMLAttributes(CStr(row(3)), "Record")

        Dim VIZTIP As String = CStr(OENO("Modality"))

        ' The exam time loses its colon, for example "08:30" becomes "0830", to fit the
        ' 4-character field.
        KEZIDO = OENO("VIZSGTIME").Replace(":", "")

        ' AKUT "Igen" maps to "2", "Ügyelet" to "3", anything else to "1".
        If OENO("AKUT") = "Igen" Then

          VIZSGTIP = "2"

        ElseIf OENO("AKUT") = "Ügyelet" Then

          VIZSGTIP = "3"

        Else

          VIZSGTIP = "1"

        End If

        ' An empty ANESZT gives "1", any other value gives "2".
        If OENO("ANESZT") = "" Then

          VIZSGJELL = "1"

        Else

          VIZSGJELL = "2"

        End If

        OENO.Clear()

        OENO = XmlFunctions.GetXMLAttributes(CStr(row(4)), "Record")

        HIQKOD = SizeStr(CStr(OENO("_TERKAT")), 1)

        KULDO = SizeStr(CStr(OENO("KEROORV")), 5)

        KULDGY = SizeStr(CStr(OENO("KGY_KOD")), 9)

        KERBNO = SizeStr(CStr(OENO("BNO")), 5)

        ' Pads with zeros on the left and keeps the last 8 characters after removing spaces; for
        ' example, "123" becomes "00000123", and SizeStr(BADAT, 9) later adds one trailing space.
        BADAT = "00000000" & OENO("NAPLOSZ")

        BADAT = Strings.Right(BADAT.Replace(" ", ""), 8)

        OENO.Clear()

        'EUcard
        If Not EUCARD Is Nothing Then

          ' For EU cards, nationality comes from the Lists table keyed by the card's first two
          ' characters, and TAJ becomes the card text from the fifth character on, so the card
          ' value must be at least four characters long.
          VIZSG = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='EUCARD_OKOD' AND Code='" & Strings.Left(EUCARD, 2).Replace("'", "''") & "'"))
          TAJ = EUCARD.Substring(4)
          TERMIN = "0"

          HIQKOD = "E"

        End If

        'kiegészítő adatok

        If IsDBNull(row(6)) Then

          ' No AFELH record gives "00".
          BRPont = "00"

        Else

          Dim BRVal As Double = 0

          BRpList = XmlFunctions.GetXMLAllListItemsFormatted(CStr(row(6)), "AFELH", "{0}|{1}|{2}", {"ITEM", "ME", "MENNY"})

          If Not BRpList Is Nothing Then

            For Each BRL As String In BRpList

              ' Only items starting with these names add to the total; each formatted item is
              ' ITEM|ME|MENNY, and the third part is the amount.
              If BRL.StartsWith("Dotarem") OrElse BRL.StartsWith("IOMERON") OrElse BRL.StartsWith("Multi Hance") OrElse BRL.StartsWith("MultiHance") Then

                Dim items() As String = BRL.Split("|"c)

                Dim rvalue As Double

                ' Dots become commas before parsing with the current culture, so amounts parse as
                ' decimals only where comma is the decimal separator; amounts that fail to parse
                ' are skipped.
                If items.Length > 2 AndAlso Double.TryParse(items(2).Replace(".", ","), rvalue) Then

                  BRVal = BRVal + rvalue

                End If

              End If

            Next

          End If

          ' The summed amount is divided by 10 and formatted to at least two digits; for example,
          ' 150 gives "15" and 7 gives "01".
          BRPont = (BRVal / 10).ToString("00")

        End If

        If IsDBNull(row(5)) Then

          VEGBNO = ""

        Else

          ' Only the first diagnosis BNO code is used.
          VEGBNO = XmlFunctions.GetXMLListFirstItemFormatted(CStr(row(5)), "DIAGNOZIS", "{0}", {"BNO"})

        End If

        If IsDBNull(row(7)) Then

          IRSZAM = ""

        Else

          IRSZAM = XmlFunctions.GetXMLAttribute(CStr(row(7)), "IR_SZAM")

        End If

        'ha ennek a listának az OENO-ja is van benne akkor majd a pontszám tábla alapján kell a 31-es indexűeket figyelni
        x = 1

        ' x is 1 only for the first code of a record, so ESET in OSSZESITO grows once per record
        ' while BEAV grows once per code.
        For Each item As String In List

          ' A code with INDEX 31 and an empty JEL is reported with "00" in place of the AFELH
          ' points.
          Dim ok As Object = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM OENO WHERE OENO_KOD='" & Replace(item, "'", "''") & "' AND [INDEX]='31' AND JEL=''")

          If ok = 1 Then

            'pontszám nincs figyelembe véve!

            BORDER.Rows.Add(idoszak, GYFK, HIQKOD, SizeStr(item, 5), "00", SizeStr(TAJ, 25), SizeStr(SZULDAT, 8), KEZDAT, VIZSGTIP, VIZSGJELL, KULDO, KULDGY, KERBNO, SizeStr(VEGBNO, 5), TERMIN, SizeStr(VIZSG, 3), SizeStr(KEZIDO, 4), SizeStr(BADAT, 9), "  ", "  ", "  ", SizeStr(IRSZAM, 4))

          Else

            ' A code with INDEX 31 and JEL 'K' is reported with BRPont; when BRPont is "00" an
            ' error is logged, but the row is still added. Codes matching neither query get no
            ' detail row.
            ok = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM OENO WHERE OENO_KOD='" & Replace(item, "'", "''") & "' AND [INDEX]='31' AND JEL='K'")

            If ok = 1 Then

              If BRPont = "00" Then

                DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & KEZDAT & "/" & TAJ & " vizsgálat esetében a korntrasztanyag mennyisége hiányzik.")

              End If

              BORDER.Rows.Add(idoszak, GYFK, HIQKOD, SizeStr(item, 5), BRPont, SizeStr(TAJ, 25), SizeStr(SZULDAT, 8), KEZDAT, VIZSGTIP, VIZSGJELL, KULDO, KULDGY, KERBNO, SizeStr(VEGBNO, 5), TERMIN, SizeStr(VIZSG, 3), SizeStr(KEZIDO, 4), SizeStr(BADAT, 9), "  ", "  ", "  ", SizeStr(IRSZAM, 4))

            End If

          End If

          'összesítő
          Pont = CInt(NucleusApp.DBConn.RunScalarQry("SELECT Pont FROM Pontok WHERE OENO='" & Replace(item, "'", "''") & "'"))

          ' Totals are kept for every code, including codes that got no detail row; a new key
          ' starts with one case, one procedure and the code's points.
          Dim oss As DataRow() = DS.Tables("OSSZESITO").Select("GYFKOD='" & GYFK & "' AND TERKAT='" & HIQKOD & "'")

          If oss.Length = 0 Then

            DS.Tables("OSSZESITO").Rows.Add(GYFK, HIQKOD, 1, 1, Pont)

          Else

            ' For example, a record with three codes worth 10, 20 and 30 points adds 1 case, 3
            ' procedures and 60 points.
            oss(0)(2) = oss(0)(2) + x
            oss(0)(3) = oss(0)(3) + 1
            oss(0)(4) = oss(0)(4) + Pont

          End If

          x = 0

        Next

        ' Counts source records, not detail rows.
        RecNum += 1

      Next

      Table.Clear()

      Table.Dispose()

    End If

    ' An empty month becomes an error entry, which makes RunCTMRJEL print the error list instead
    ' of writing a file.
    If RecNum = 0 Then

      DS.Tables("HIBAJEGYZÉK").Rows.Add("A jelentés egyetlen rekordot sem tartalmaz!")

    End If

    Return DS

  End Function

  ''' <summary>
  ''' Reads CT/MRI financing records of the month for this provider and handles only those whose
  ''' _TERKAT is "0E". Each such record either adds one EU row or adds one HIBAJEGYZÉK entry naming
  ''' the missing or malformed data.
  ''' </summary>
  Private Function EU(ByVal szolg As String, Period As String) As DataSet

    Dim DS As New DataSet

    ' Turns the yyyyMM period into its first and last day, as in CTMR.
    Dim IDOSZAK As Date = CDate(Period.Substring(0, 4) & "." & Period.Substring(4, 2) & ".01")

    Dim yfi As String = IDOSZAK.ToString("yyyyMMdd")
    Dim NYF As String = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, IDOSZAK)).ToString("yyyyMMdd")

    Dim i As Integer = 0
    Dim x As Integer

    Dim DT As DataTable

    'hibajegyzék tábla
    DT = New DataTable
    DT.TableName = "HIBAJEGYZÉK"
    DT.Columns.Add("HIBA", GetType(String))
    DS.Tables.Add(DT)

    Dim MHELY_AZON, NYOMT_AZON, ELLAT_AZON, BIZT_AZON, VEZNEV, UTONEV, KBIZT_ORSZ, BIZT_NEV, KBIZT_AZON, KARTYA_AZON, KARTYA_DAT, KBIZT_NEV, KBIZT_CIM, NEM, SZULDAT As String

    Dim Table As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT K.RecordID, K.ROOT, K.DateOpen, D.XML FROM Kartonok AS K" &
                                                             " INNER JOIN Data AS D ON K.RecordID = D.ROOT AND K.ExtraID=" & CInt(szolg).ToString & " AND D.RecordType='OEPFIN' AND K.Type = 'CTMR' AND K.DateOpen BETWEEN '" & yfi & "' AND '" & NYF & "'")

    Dim EUKARTYA As String = ""
    Dim XMLString As String = ""

    DT = New DataTable
    DT.TableName = "EU"
    DT.Columns.Add("IDOSZAK", GetType(String))         '6
    DT.Columns.Add("NYOMT_AZON", GetType(String))      '30        8
    DT.Columns.Add("MHELY_AZON", GetType(String))      '30
    DT.Columns.Add("ELLFORM_AZON", GetType(String))    '2
    DT.Columns.Add("ELLAT_AZON", GetType(String))      '20
    DT.Columns.Add("FELVDAT", GetType(String))         '8
    DT.Columns.Add("TAVDAT", GetType(String))          '8
    DT.Columns.Add("BIZT_AZON", GetType(String))       '12
    DT.Columns.Add("NEM", GetType(String))             '1
    DT.Columns.Add("SZULDAT", GetType(String))         '8
    DT.Columns.Add("VEZNEV", GetType(String))          '30
    DT.Columns.Add("UTONEV", GetType(String))          '30
    DT.Columns.Add("KBIZT_ORSZ", GetType(String))      '3
    DT.Columns.Add("KBIZT_AZON", GetType(String))      '30
    DT.Columns.Add("KARTYA_AZON", GetType(String))     '20
    DT.Columns.Add("KARTYA_DAT", GetType(String))      '8
    DT.Columns.Add("NYOMT_TOLDAT", GetType(String))    '8    'EDIT
    DT.Columns.Add("NYOMT_IGDAT", GetType(String))     '4    'EDIT
    DT.Columns.Add("KBIZT_NEV", GetType(String))       '30   'EDIT
    DT.Columns.Add("KBIZT_CIM", GetType(String))       '40   'EDIT
    DS.Tables.Add(DT)

    If Table IsNot Nothing Then

      For Each row As DataRow In Table.Rows

        'progress
        BGWorker.ReportProgress(CInt(100 * i / Table.Rows.Count), "Jelentés készítése...")

        i += 1

        ' Records of other categories are skipped without an error.
        If XmlFunctions.GetXMLAttribute(CStr(row("XML")), "_TERKAT") = "0E" Then

          ' The financing record's RecordKey is the sequence number used in messages and in the
          ' row.
          NYOMT_AZON = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE ID=" & row("RecordID").ToString))

          EUKARTYA = NucleusApp.DBConn.GetDataXML("RecordType='EUCard' AND ROOT=" & row("ROOT").ToString)

          ' A record with no EU card is logged and skipped.
          If String.IsNullOrEmpty(EUKARTYA) Then

            DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & NYOMT_AZON & " naplósorszámon végzett ellátás térítési kategóriája ""Elszámoláson alapuló nemzetközi szerződés alapján történő ellátás"", de nincs rögzítve a jogosultságot igazoló dokumentum!")

          Else

            Dim eudata As Hashtable = XmlFunctions.GetXMLAttributes(EUKARTYA, "Record")

            ELLAT_AZON = CStr(row("DateOpen"))

            MHELY_AZON = "EUCARD"

            'Azon / EUKARTYA INFO
            BIZT_AZON = SizeStr(CStr(eudata("EUTAJ")), 20)  'beteg adatok
            VEZNEV = SizeStr(CStr(eudata("CSALADI_NEV")), 31)
            UTONEV = SizeStr(CStr(eudata("KERESZTNEV")), 26)
            KBIZT_ORSZ = SizeStr(CStr(eudata("COUNTRYCODE")), 3)

            BIZT_NEV = CStr(eudata("BIZTOSITO"))
            If Not String.IsNullOrEmpty(BIZT_NEV) Then

              BIZT_NEV = BIZT_NEV.Replace(" - ", "-")

              ' " - " is first turned into "-"; the text before the first dash is the insurer id
              ' and the rest is the name. x > 0 requires a non-empty id, so "AB-Name" passes,
              ' while "-Name" or a value with no dash is an error.
              x = BIZT_NEV.IndexOf("-")

              If x > 0 Then

                KBIZT_AZON = SizeStr(BIZT_NEV.Substring(0, x), 26)

                KBIZT_NEV = SizeStr(BIZT_NEV.Substring(x + 1).TrimStart, 30)

                KBIZT_CIM = SizeStr("    ", 40)

                KARTYA_AZON = SizeStr(CStr(eudata("KARTYASZAM")), 20)

                KARTYA_DAT = CStr(eudata("KARTYA_LEJARAT"))

                If Not String.IsNullOrEmpty(KARTYA_DAT) Then

                  ' The card expiry must be exactly 10 characters, read as DD?MM?YYYY and
                  ' rearranged to YYYYMMDD.
                  If KARTYA_DAT.Length <> 10 Then

                    DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & BIZT_AZON & " EU kártya adatai hibásak!")

                  Else

                    KARTYA_DAT = KARTYA_DAT.Substring(6, 4) & KARTYA_DAT.Substring(3, 2) & KARTYA_DAT.Substring(0, 2)

                    'Beteg adatok
                    XMLString = NucleusApp.DBConn.GetDataXML("RecordType='SzemAdatok' AND ROOT=" & row("ROOT").ToString)

                    If Not String.IsNullOrEmpty(XMLString) Then

                      NEM = SizeStr(XmlFunctions.GetXMLAttribute(XMLString, "NEM"), 1)

                      SZULDAT = XmlFunctions.GetXMLAttribute(XMLString, "SZUL_IDO")

                      If Not String.IsNullOrEmpty(SZULDAT) Then

                        If SZULDAT.Length <> 10 Then

                          DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & BIZT_AZON & " EU kártya tulajdonosának személyi adatai hiányosak!")

                        Else

                          ' The birth date is read as YYYY?MM?DD and keeps only the digit parts,
                          ' for example "YYYY.MM.DD" becomes "YYYYMMDD".
                          SZULDAT = SZULDAT.Substring(0, 4) & SZULDAT.Substring(5, 2) & SZULDAT.Substring(8, 2)

                          ' Values fill the EU columns by position, and WriteFile later writes
                          ' them in that order with no separators.
                          DS.Tables("EU").Rows.Add(Period, MHELY_AZON, SizeStr(GYFKOD, 9), "63", NYOMT_AZON, ELLAT_AZON, ELLAT_AZON, BIZT_AZON, NEM, SZULDAT, VEZNEV, UTONEV, KBIZT_ORSZ, KBIZT_AZON, KARTYA_AZON, KARTYA_DAT, "        ", "        ", KBIZT_NEV, KBIZT_CIM)

                        End If

                      Else

                        DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & BIZT_AZON & " EU kártya tulajdonosának személyi adatai hiányosak!")

                      End If

                    Else

                      DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & BIZT_AZON & " EU kártya tulajdonosának személyi adatai hiányosak!")

                    End If

                    'elnevezése: -cégnév

                    'adatszolgáltatási kód : 63

                  End If

                Else

                  DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & BIZT_AZON & " EU kártya adatai hibásak!")

                End If

              Else

                DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & BIZT_AZON & " EU kártya adatai hibásak!")

              End If

            Else

              DS.Tables("HIBAJEGYZÉK").Rows.Add("A " & BIZT_AZON & " EU kártya adatai hibásak!")

            End If

            eudata.Clear()

          End If

        End If

      Next

    End If

    If Table IsNot Nothing Then

      Table.Clear()

      Table.Dispose()

    End If

    Return DS

  End Function

  ''' <summary>
  ''' Opens EllNaplo for the selected provider with the CT/MRI year and month; without a selection
  ''' nothing happens.
  ''' </summary>
  Private Sub Lista_Button_Click(sender As Object, e As EventArgs) Handles Lista_Button.Click

    If Szolgaltato.SelectedItem Is Nothing Then

      Exit Sub

    End If

    Szolg = CType(Szolgaltato.SelectedItem, nedFormPanel.ComboItem).Value

    Dim ENLH As New EllNaplo(Szolg, CTMREV.Text & CTMRHO.Text)

    ENLH.ShowDialog()

  End Sub

  ''' <summary>
  ''' Creates the HIBAJEGYZÉK and Betegfogadasi tables, then walks the month's CT/MRI financing
  ''' records joined to their exam records, reporting progress.
  ''' </summary>
  Private Function BF(szolg As String, Period As String) As DataSet

    Dim DS As New DataSet

    Dim IDOSZAK As Date = CDate(Period.Substring(0, 4) & "." & Period.Substring(4, 2) & ".01")

    Dim yfi As String = IDOSZAK.ToString("yyyyMMdd")
    Dim NYF As String = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, IDOSZAK)).ToString("yyyyMMdd")

    Dim i As Integer = 0

    Dim DT As DataTable

    'hibajegyzék tábla
    DT = New DataTable
    DT.TableName = "HIBAJEGYZÉK"
    DT.Columns.Add("HIBA", GetType(String))
    DS.Tables.Add(DT)

    Dim Table As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT K.RecordID, K.ROOT, K.DateOpen, D1.XML, D2.XML CTMR FROM Kartonok AS K" &
                                                             " INNER JOIN Data AS D1 ON K.RecordID = D1.ROOT AND K.ExtraID=" & CInt(szolg).ToString & " AND D1.RecordType='OEPFIN' AND K.Type = 'CTMR' AND K.DateOpen BETWEEN '" & yfi & "' AND '" & NYF & "'" &
                                                             " INNER JOIN Data D2 ON D1.Root=D2.Root AND D2.RecordType='CTMRVizsg'")

    'BF tábla
    DT = New DataTable
    DT.TableName = "Betegfogadasi"
    DT.Columns.Add("ID", GetType(String))
    DT.Columns.Add("Idopont", GetType(Date))
    DT.Columns.Add("Tipus", GetType(String))
    DT.Columns.Add("Surgosseg", GetType(String))
    DT.Columns.Add("TerKat", GetType(String))
    DT.Columns.Add("ElojegyzesDatuma", GetType(String))
    DT.Columns.Add("ElojegyzesSorszama", GetType(String))
    DT.Columns.Add("VarhatoIdopont", GetType(String))
    DS.Tables.Add(DT)

    If Not Table Is Nothing Then

      Dim ESTIPUS, KONTRAST As String

      For Each row As DataRow In Table.Rows

        BGWorker.ReportProgress(CInt(100 * i / Table.Rows.Count), "Lista készítése...")

        i += 1

        ESTIPUS = XmlFunctions.GetXMLAttribute(CStr(row("XML")), "_TERKAT")

        KONTRAST = XmlFunctions.GetXMLAttribute(CStr(row("CTMR")), "AKUT")

      Next

    End If

    If Not Table Is Nothing Then

      Table.Clear()

      Table.Dispose()

    End If

    Return DS

  End Function

  ''' <summary>
  ''' Pads with spaces on the right and cuts to Len; for example, SizeStr("AB", 5) gives "AB   " and
  ''' SizeStr("ABCDEF", 5) gives "ABCDE".
  ''' </summary>
  Private Function SizeStr(ByVal Str As String, ByVal Len As Integer) As String

    Return Strings.Left(Str & "                                                  ", Len)

  End Function

  ''' <summary>
  ''' Pads with spaces on the left and keeps the last Len characters; for example, RSizeStr("42", 5)
  ''' gives "   42", and longer input loses its leading characters.
  ''' </summary>
  Private Function RSizeStr(ByVal Str As String, ByVal Len As Integer) As String

    Return Strings.Right("                                                  " & Str, Len)

  End Function

  Private Function SizeNumStr(ByVal Str As String, ByVal Len As Integer) As String

    Return Strings.Right("000000000000000000000000000000" & Str, Len)

  End Function

  Private Sub B_KimenetiFolder_Click(sender As Object, e As EventArgs) Handles B_KimenetiFolder.Click

    FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer

    ' Opens the browser at the folder already typed, if any.
    If KimenetiFolder.Text <> "" Then FolderBrowserDialog1.SelectedPath = KimenetiFolder.Text

    If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

      KimenetiFolder.Text = FolderBrowserDialog1.SelectedPath

    End If

  End Sub

  ''' <summary>
  ''' Presets every year and month pair to the previous month, with the month zero-padded (3 gives
  ''' "03"); in January this gives December of the year before. Then it fills the provider list.
  ''' </summary>
  Private Sub Jelentesek_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    Dim ido As Date = DateAdd(DateInterval.Month, -1, Today)
    Dim Ev As String = ido.Year.ToString
    Dim Ho As String = Strings.Right("00" & ido.Month.ToString, 2)

    MOJEV.Text = Ev
    MOJHO.Text = Ho

    CTMREV.Text = Ev
    CTMRHO.Text = Ho

    EUEV.Text = Ev
    EUHO.Text = Ho

    BFEV.Text = Ev
    BFHO.Text = Ho

    'szolgáltatók keresése
    Dim Table As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT Version, XML FROM Data WHERE RecordType='Szolgltato' AND Version in (SELECT SubString(ConfigPar,7,1) FROM Config WHERE ConfigPar Like 'OJOTE_%')")

    If Not Table Is Nothing Then

      ' Providers are Szolgltato records whose Version equals the seventh character of a ConfigPar
      ' like 'OJOTE_%', the character right after the prefix; each becomes a combo item with
      ' Version as value and Nev as text.
      For Each row As DataRow In Table.Rows

        Szolgaltato.Items.Add(New nedFormPanel.ComboItem(CStr(row(0)), XmlFunctions.GetXMLAttribute(CStr(row(1)), "Nev")))

      Next

      Table.Clear()

      Table.Dispose()

    End If

  End Sub

  ''' <summary>
  ''' Accepts only the current or previous year and puts focus back otherwise; bound only to the MOJ
  ''' and CT/MRI year boxes.
  ''' </summary>
  Private Sub EV_OnLeave(sender As Object, e As EventArgs) Handles MOJEV.Leave, CTMREV.Leave

    Dim evSzam As Integer
    If Not Integer.TryParse(CStr(sender.Text), evSzam) OrElse evSzam < Today.Year - 1 OrElse evSzam > Today.Year Then

      MsgBox("A beírt év nem megfelelő!", MsgBoxStyle.Information, "Jelentések")

      sender.Focus()

    End If

  End Sub

  ''' <summary>
  ''' Rejects text that is not an integer or is above 12; bound only to the MOJ and CT/MRI month
  ''' boxes.
  ''' </summary>
  Private Sub HO_OnLeave(sender As Object, e As EventArgs) Handles MOJHO.Leave, CTMRHO.Leave

    Dim hoSzam As Integer
    If Not Integer.TryParse(CStr(sender.Text), hoSzam) OrElse hoSzam > 12 Then

      MsgBox("A beírt hónap nem megfelelő!", MsgBoxStyle.Information, "Jelentések")

      sender.Focus()

    End If

  End Sub

  ''' <summary>
  ''' Each report's period inputs follow its tick box, and the provider list is usable only while at
  ''' least one report is ticked.
  ''' </summary>
  Private Sub JEL_CheckedChanged(sender As Object, e As EventArgs) Handles MOJJEL.CheckedChanged, CTMRJEL.CheckedChanged, EUJEL.CheckedChanged, BFLIST.CheckedChanged

    MOJEV.Enabled = MOJJEL.Checked
    MOJHO.Enabled = MOJJEL.Checked

    CTMREV.Enabled = CTMRJEL.Checked
    CTMRHO.Enabled = CTMRJEL.Checked
    CTMRKORR.Enabled = CTMRJEL.Checked

    EUEV.Enabled = EUJEL.Checked
    EUHO.Enabled = EUJEL.Checked

    BFEV.Enabled = BFLIST.Checked
    BFHO.Enabled = BFLIST.Checked

    Szolgaltato.Enabled = MOJJEL.Checked OrElse CTMRJEL.Checked OrElse EUJEL.Checked OrElse BFLIST.Checked

  End Sub

End Class
