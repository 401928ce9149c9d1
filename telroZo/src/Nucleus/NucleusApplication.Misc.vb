Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "TAJ check and EESZT reports"

        ''' <summary>
        ''' Starts the TAJ console (AppForms.TAJKonzol) that runs the entitlement checks of the
        ''' session for <paramref name="praxis"/> with the OJOTE login. A console that is already
        ''' running takes the new login, state and handlers instead.
        ''' </summary>
        ''' <param name="suspended">The check starts suspended (the menu's "off" item).</param>
        ''' <param name="resultHandler">Gets every answer with the window that asked.</param>
        ''' <param name="eletutHandler">The front-end's handler of life-path answers (may be Nothing).</param>
        Public Sub InitTAJCheck(praxis As Integer, user As String, pwd As String, suspended As Boolean, resultHandler As EventHandler, eletutHandler As EventHandler)
            Dim console = TryCast(AppForms.TAJKonzol, TAJCheckConsole)
            If console Is Nothing OrElse console.IsDisposed Then
                AppForms.TAJKonzol = New TAJCheckConsole(praxis, user, pwd, suspended, resultHandler, eletutHandler)
                Return
            End If
            console.Praxis = praxis
            console.ResetUserInfo(user, pwd)
            console.Suspended = suspended
            console.ResultHandler = resultHandler
            console.EletutHandler = eletutHandler
        End Sub

        ''' <summary>
        ''' The shared part of the front-ends' EESZT progress handlers: every processed task is
        ''' counted in <see cref="EESZTService.STATS"/> and a failure is logged. The results of
        ''' documents sent to EESZT ("ES", "MS", "ZS") are shown on their open document window
        ''' (its SetEESZTRes); those are then handled (True) and the front-end does nothing more.
        ''' </summary>
        Public Function EESZTProgressHandler(sender As Object, taskType As String, result As Integer, refId As Long) As Boolean
            EESZTService.STATS.Count(taskType, result, refId)
            If result < 0 Then AddLogEntry(1, $"EESZT feladat sikertelen: {taskType} ({refId})")
            Select Case taskType
                Case "ES", "MS", "ZS"
                    For Each t In {FormManager.FormTypes.RTFDoc, FormManager.FormTypes.RTFDocument, FormManager.FormTypes.Dokumentum}
                        Dim doc = FormMgr.FindForm(t, refId)
                        If doc Is Nothing Then Continue For
                        doc.GetType().GetMethod("SetEESZTRes", {GetType(Boolean)})?.Invoke(doc, {CObj(result < 0)})
                        Exit For
                    Next
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Writes the EESZT task statistics to the session's usage log: from now on every task
        ''' the statistics count is logged with the running totals.
        ''' </summary>
        Public Shared Sub SetStatsLogging(stats As EESZTService.TaskStats)
            If stats Is Nothing Then Return
            stats.Logger = AddressOf NucleusApp.LogLog
        End Sub

#End Region

#Region "Start-up hooks"

        ''' <summary>The main menu bar of the front-end (set by <see cref="TWInitialize"/>).</summary>
        Public Property MainMenuBar As Form

        ''' <summary>
        ''' Registers the front-end's main menu bar with the application, once its items are
        ''' built. Nothing else is known of this step: the menu is only kept.
        ''' </summary>
        Public Sub TWInitialize(menu As Form)
            MainMenuBar = menu
        End Sub

        ''' <summary>True after <see cref="InitializeCognitiveFunctions"/> ran.</summary>
        Public Property CognitiveFunctionsInitialized As Boolean

        ''' <summary>
        ''' The last start-up step of the GP and MD programs. No configuration or function of it
        ''' is known; it only marks the step as done and logs it.
        ''' </summary>
        Public Sub InitializeCognitiveFunctions()
            CognitiveFunctionsInitialized = True
            LogLog("Kiegészítő funkciók inicializálva.")
        End Sub

        ''' <summary>
        ''' The practice belongs to the provider Bratavex (its name says so); its cards use the
        ''' DIAG_MEGJ list instead of ELL_OK.
        ''' </summary>
        Public ReadOnly Property IsBratavex As Boolean
            Get
                Return If(SzolgaltatoAdatok?.Nev, "").IndexOf("Bratavex", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

#End Region

#Region "Archive recovery"

        ''' <summary>
        ''' Restores the stored documents whose archive file is missing from the archive folder
        ''' (e.g. after a disk change) from a copy of the archive: <paramref name="source"/>, or
        ''' (Nothing) a folder the user chooses. A file is looked for under its relative path
        ''' ("A2024\….pdf") and by its name alone. The number of files restored is shown and
        ''' returned (-1 when cancelled).
        ''' </summary>
        Public Function RecoverArchive(source As String) As Integer
            If DBConn Is Nothing Then Return -1
            If String.IsNullOrEmpty(ArchiveFolder) Then SetArchiveFile()
            If String.IsNullOrEmpty(source) Then
                Using dlg As New FolderBrowserDialog With {.Description = "Válassza ki az archívum másolatát tartalmazó mappát:"}
                    If dlg.ShowDialog() <> DialogResult.OK Then Return -1
                    source = dlg.SelectedPath
                End Using
            End If
            Dim rows = DBConn.DBClient.RunSqlToTable("SELECT ArchiveFile FROM Dokumentumok WHERE ReportRecordID IS NULL AND ArchiveFile IS NOT NULL AND ArchiveFile<>''")
            Dim restored = 0, missing = 0
            If rows IsNot Nothing Then
                For Each r As DataRow In rows.Rows
                    Dim rel = CStr(r(0))
                    Dim target = $"{ArchiveFolder}\{rel}"
                    If File.Exists(target) Then Continue For
                    Dim found = {$"{source}\{rel}", $"{source}\{Path.GetFileName(rel.Replace("\"c, Path.DirectorySeparatorChar))}"}.FirstOrDefault(Function(f) File.Exists(f))
                    If found Is Nothing Then
                        missing += 1
                        Continue For
                    End If
                    Try
                        Directory.CreateDirectory(Path.GetDirectoryName(target.Replace("\"c, Path.DirectorySeparatorChar)))
                        File.Copy(found, target)
                        restored += 1
                    Catch ex As Exception
                        AddLogEntry(2, $"Az archív fájl nem állítható vissza ({rel}): {ex.Message}")
                        missing += 1
                    End Try
                Next
            End If
            ShowInfo("Archívum visszatöltése", $"Visszatöltött dokumentumok: {restored}<br/>Nem található: {missing}", Nothing)
            Return restored
        End Function

#End Region

#Region "Master card export and import"

        ' The rows a patient's export holds: table, the columns kept, the columns that hold Data IDs.
        Private Shared ReadOnly TKDateCols As String() = {"Created", "LastUpdated", "LastChecked"}
        Private Shared ReadOnly TKNumCols As String() = {"Version", "Root", "Parent", "RecordID", "Status", "ExtraID", "Prx", "Valid", "Indikacio"}
        Private Shared ReadOnly TKTables As (Table As String, Cols As String, Where As String)() = {
            ("Data", "ID,RecordType,Version,RecordKey,Root,Parent,XML,LargeXml,Created,LastUpdated", "ID=@PID OR Root=@PID"),
            ("Kartonok", "RecordID,Root,Type,Status,DateOpen,DateClose,DateMod,ExtraID,CFileName,Prx", "Root=@PID"),
            ("TAJ", "Root,TAJ,Valid,LastChecked,LastTranKod,LastComment,Indikacio", "Root=@PID")}

        ''' <summary>
        ''' Writes the patient's master card to the file "&lt;TAJ&gt;.exp" in <paramref name="folder"/>
        ''' (the TAJ as the TAJ table holds it; the patient ID when there is none): an XML
        ''' &lt;TKExport&gt; with the patient's Data rows (the root record and every record under it),
        ''' card (Kartonok) rows and TAJ rows, each an element whose attributes are its columns.
        ''' <paramref name="orvos"/> ("stamp|name") names the exporting doctor.
        ''' </summary>
        ''' <returns>True when the file was written.</returns>
        Public Shared Function ExportTKToFile(pid As Long, folder As String, orvos As String) As Boolean
            Dim db = NucleusApp.DBConn
            If db Is Nothing OrElse pid <= 0 OrElse String.IsNullOrEmpty(folder) Then Return False
            Dim root As New XElement("TKExport", New XAttribute("Version", 1), New XAttribute("PID", pid),
                                     New XAttribute("Orvos", If(orvos, "")), New XAttribute("Exported", Date.Now.ToString("s", CultureInfo.InvariantCulture)))
            For Each t In TKTables
                Dim rows = db.DBClient.RunSqlToTable($"SELECT {t.Cols} FROM {t.Table} WHERE {t.Where} ORDER BY " & t.Cols.Split(","c)(0), "@PID", pid)
                If rows Is Nothing Then
                    If t.Table = "Data" Then Return False
                    Continue For
                End If
                For Each r As DataRow In rows.Rows
                    Dim el As New XElement(t.Table)
                    For Each c As DataColumn In rows.Columns
                        Dim v = r(c)
                        If IsDBNull(v) OrElse v Is Nothing Then Continue For
                        el.SetAttributeValue(c.ColumnName, If(TypeOf v Is Date, CDate(v).ToString("s", CultureInfo.InvariantCulture), Convert.ToString(v, CultureInfo.InvariantCulture)))
                    Next
                    root.Add(el)
                Next
            Next
            Dim taj = db.DBClient.RunParametricScalar("SELECT TAJ FROM TAJ WHERE Root=@PID ORDER BY ID", "@PID", pid)
            Dim name = If(taj Is Nothing OrElse IsDBNull(taj) OrElse CStr(taj).Trim() = "", pid.ToString(), CStr(taj).Trim())
            For Each ch In Path.GetInvalidFileNameChars()
                name = name.Replace(ch, "_"c)
            Next
            Try
                root.Save($"{folder.TrimEnd("\"c)}\{name}.exp")
                Return True
            Catch ex As Exception
                NucleusApp.AddLogEntry(2, $"Törzskarton export hiba: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads a master card file written by <see cref="ExportTKToFile"/> into the database as
        ''' a new patient: the Data rows get new IDs (Root and Parent follow them; a link outside
        ''' the file becomes 0), the card and TAJ rows are added for the new IDs, all in one
        ''' transaction.
        ''' </summary>
        ''' <returns>The new patient's root ID; 0 when the file could not be imported.</returns>
        Public Shared Function ImportTKFromFile(file As String) As Long
            Dim db = NucleusApp.DBConn
            If db Is Nothing Then Return 0
            Dim doc As XElement
            Try
                doc = XElement.Load(file)
            Catch ex As Exception
                NucleusApp.AddLogEntry(2, $"Törzskarton import hiba ({file}): {ex.Message}")
                Return 0
            End Try
            Dim oldPid As Long
            If doc.Name.LocalName <> "TKExport" OrElse Not Long.TryParse(CStr(doc.Attribute("PID")), oldPid) Then Return 0
            Dim ids As New Dictionary(Of Long, Long)
            Dim map = Function(v As String) As Object
                          Dim old As Long, n As Long
                          Return If(Long.TryParse(v, old) AndAlso ids.TryGetValue(old, n), n, 0L)
                      End Function
            db.BeginTransaction()
            Dim ok = True
            For Each t In TKTables
                Dim cols = t.Cols.Split(","c).Where(Function(c) c <> "ID").ToArray()
                Dim sql = $"INSERT INTO {t.Table} ({String.Join(",", cols)}) VALUES ({String.Join(",", cols.Select(Function(c) "@" & c))})"
                For Each el In doc.Elements(t.Table)
                    Dim pars As New List(Of Object)
                    For Each c In cols
                        Dim v = CStr(el.Attribute(c))
                        Dim val As Object = DBNull.Value
                        If v Is Nothing Then
                        ElseIf t.Table <> "Data" AndAlso (c = "Root" OrElse c = "RecordID") Then
                            val = map(v)
                        ElseIf TKDateCols.Contains(c) Then
                            val = Date.Parse(v, CultureInfo.InvariantCulture)
                        ElseIf TKNumCols.Contains(c) Then
                            val = Long.Parse(v, CultureInfo.InvariantCulture)
                        Else
                            val = v
                        End If
                        pars.Add("@" & c)
                        pars.Add(val)
                    Next
                    Dim id = db.DBClient.RunSqlCmdID(sql, pars.ToArray())
                    If id <= 0 Then ok = False : Exit For
                    If t.Table = "Data" Then ids(CLng(el.Attribute("ID"))) = id
                Next
                If Not ok Then Exit For
                ' The links of the new Data rows follow their new IDs once all of them exist.
                If t.Table = "Data" Then
                    For Each el In doc.Elements("Data")
                        ok = ok AndAlso db.RunParametricSql("UPDATE Data SET Root=@Root, Parent=@Parent WHERE ID=@ID",
                                                            "@Root", map(CStr(el.Attribute("Root"))), "@Parent", map(CStr(el.Attribute("Parent"))), "@ID", ids(CLng(el.Attribute("ID"))))
                    Next
                    ok = ok AndAlso ids.ContainsKey(oldPid)
                End If
            Next
            If Not ok Then
                db.RollbackTransaction()
                Return 0
            End If
            db.CommitTransaction()
            Return ids(oldPid)
        End Function

#End Region

#Region "Invoicing"

        ''' <summary>
        ''' The session's token of the NAV online invoice reports; <see cref="CancelNAVOnlineTasks"/>
        ''' cancels it, and the senders stop their pending reports when it is cancelled.
        ''' </summary>
        Public ReadOnly Property NAVOnlineToken As CancellationToken
            Get
                Return _navCancel.Token
            End Get
        End Property
        Private _navCancel As New CancellationTokenSource

        ''' <summary>
        ''' Cancels the pending NAV online invoice reports of the session (on a change of practice
        ''' they must not go on under the new one); later reports get a fresh token.
        ''' </summary>
        Public Sub CancelNAVOnlineTasks()
            Dim old = Interlocked.Exchange(_navCancel, New CancellationTokenSource)
            old.Cancel()
            old.Dispose()
        End Sub

        ''' <summary>
        ''' Issues an invoice (SzlaSzamlak Statusz 1, numbered "year/serial" from the series
        ''' "Számla" + year) of the exam for the patient: issuer the provider, customer the patient,
        ''' fulfilment the day of the exam, cash, due today, and reports it to NAV online
        ''' (<see cref="NAVOnline.Send"/>, whose calls go to <paramref name="callBack"/>). Its one line is the driving-licence exam (<paramref name="gyik"/> 1)
        ''' or the default item of the price list (else "Vizsgálat") at its list price; the VAT
        ''' rate is the leading number of the item's VAT group (TM, AM … = 0).
        ''' </summary>
        ''' <param name="callBack">The front-end's callback for the NAV report's events.</param>
        ''' <returns>The ID of the new invoice; 0 when it could not be made.</returns>
        Public Function NewSzla(beteg As Person, gyik As Integer, vizsgDate As Date, callBack As EventHandler) As Long
            If DBConn Is Nothing OrElse beteg Is Nothing Then Return 0
            Dim item = DBConn.DBClient.RunSqlToRow(If(gyik = 1,
                "SELECT TOP(1) ID, Megnevezes, SzJSzam, ME, DefAr, AFACsop FROM SzlaCikkAr WHERE Megnevezes LIKE 'Vizsgálat, vezetői%' ORDER BY ID",
                "SELECT TOP(1) ID, Megnevezes, SzJSzam, ME, DefAr, AFACsop FROM SzlaCikkAr WHERE Alapert=1 OR Megnevezes='Vizsgálat' ORDER BY Alapert DESC, ID"))
            If item Is Nothing Then
                ShowWarrning("Számlázás", "A számlázási cikkek között nincs vizsgálat tétel.", Nothing)
                Return 0
            End If
            Dim netto = If(IsDBNull(item(4)), 0.0, CDbl(item(4)))
            Dim afaCsop = CStr(item(5))
            Dim rate = Val(New String(afaCsop.TakeWhile(Function(c) Char.IsDigit(c)).ToArray())) / 100
            Dim afa = Math.Round(netto * rate, 2)
            Dim brutto = netto + afa
            Dim sz = SzolgaltatoAdatok
            DBConn.BeginTransaction()
            Dim szamlaSzam = $"{Today:yyyy}/{DBConn.GetNewSerieNum("Számla" & Today.Year):00000}"
            Dim id = DBConn.DBClient.RunSqlCmdID("INSERT INTO SzlaSzamlak (KibocsatoId, KibocsatoNev, KibocsatoCimsor1, KibocsatoCimsor2, VevoId, VevoNev, VevoCimsor1, VevoCimsor2, Teljesites, Kibocsatas, FizMod, FizHatido, NettoTotal, BruttoTotal, Fizetendo, Statusz, SzamlaSzam) " &
                                                 "VALUES (@KId, @KNev, @KC1, @KC2, 0, @VNev, @VC1, @VC2, @Telj, @Kib, @FizMod, @Hat, @Netto, @Brutto, @Fizetendo, 1, @Szam)",
                                                 "@KId", sz.Praxis, "@KNev", sz.Nev, "@KC1", $"{sz.Irszam} {sz.Telepules}".Trim(), "@KC2", sz.Cimsor,
                                                 "@VNev", beteg.Nev, "@VC1", $"{beteg.Irszam} {beteg.LcTelepules}".Trim(), "@VC2", beteg.LcCimsor,
                                                 "@Telj", vizsgDate, "@Kib", Today, "@FizMod", "Készpénz", "@Hat", Today,
                                                 "@Netto", netto, "@Brutto", brutto, "@Fizetendo", $"{brutto:#,0} Ft", "@Szam", szamlaSzam)
            Dim ok = id > 0 AndAlso
                DBConn.RunParametricSql("INSERT INTO SzlaTetelsor (SzamlaId, Sor, CikkId, SzJSzam, Megnevezes, AfaCsop, Mennyiseg, ME, AfaErtek, NettoEgysegar, BruttoEgysegar, NettoOssz, BruttoOssz) VALUES (@Id, 1, @Cikk, @SzJ, @Nev, @Afa, 1, @ME, @AfaErtek, @Netto, @Brutto, @Netto, @Brutto)",
                                        "@Id", id, "@Cikk", item(0), "@SzJ", item(2), "@Nev", item(1), "@Afa", afaCsop, "@ME", item(3), "@AfaErtek", afa, "@Netto", netto, "@Brutto", brutto) AndAlso
                DBConn.RunParametricSql("INSERT INTO SzlaAFAOssz (SzamlaId, AfaCsop, AfaNev, AfaOssz, NettoOssz, BruttoOssz) VALUES (@Id, @Afa, @AfaNev, @AfaOssz, @Netto, @Brutto)",
                                        "@Id", id, "@Afa", afaCsop, "@AfaNev", afaCsop.Trim(), "@AfaOssz", afa, "@Netto", netto, "@Brutto", brutto)
            If Not ok Then
                DBConn.RollbackTransaction()
                ShowError("Számlázás", "A számla nem készíthető el!", Nothing)
                Return 0
            End If
            DBConn.CommitTransaction()
            Dim nav = NAVOnline.Send(id, callBack)
            ShowInfo("Számlázás", $"A számla elkészült: {szamlaSzam}, {beteg.Nev}, {item(1)}, {brutto:#,0} Ft.<br/>NAV: {nav}", Nothing)
            Return id
        End Function

        ''' <summary>
        ''' Opens the register of invoice customers (table SzlaVevok) for editing: a grid of the
        ''' customers where rows are added, changed and deleted; "Mentés" stores the changes.
        ''' </summary>
        ''' <param name="owner">The panel the button was on.</param>
        Public Shared Sub SzlaVevok(owner As Control)
            Dim db = NucleusApp.DBConn
            If db Is Nothing Then Return
            Dim cols = {"VevoNev", "Cimsor1", "Cimsor2", "AdoSzam", "MEGJ"}
            Dim heads = {"Vevő neve", "Cím 1. sor", "Cím 2. sor", "Adószám", "Megjegyzés"}
            Dim dt As New DataTable
            dt.Columns.Add("ID", GetType(Long))
            For Each c In cols
                dt.Columns.Add(c, GetType(String))
            Next
            Dim rows = db.DBClient.RunSqlToTable("SELECT ID, VevoNev, Cimsor1, Cimsor2, AdoSzam, MEGJ FROM SzlaVevok ORDER BY VevoNev")
            If rows IsNot Nothing Then
                For Each r As DataRow In rows.Rows
                    dt.Rows.Add(r.ItemArray.Select(Function(v) If(IsDBNull(v), CObj(DBNull.Value), If(TypeOf v Is String, CStr(v).Trim(), v))).ToArray())
                Next
            End If
            dt.AcceptChanges()
            Using f As New Form With {.Text = "Számla vevők", .Size = New Size(760, 420), .StartPosition = FormStartPosition.CenterParent}
                Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = dt, .AllowUserToAddRows = True, .AllowUserToDeleteRows = True}
                Dim save As New Button With {.Text = "Mentés", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                f.Controls.Add(grid)
                f.Controls.Add(save)
                AddHandler f.Shown, Sub()
                                        grid.Columns("ID").Visible = False
                                        For i = 0 To cols.Length - 1
                                            grid.Columns(cols(i)).HeaderText = heads(i)
                                        Next
                                    End Sub
                If f.ShowDialog(owner?.FindForm()) <> DialogResult.OK Then Return
                grid.EndEdit()
            End Using
            For Each r As DataRow In dt.Rows
                Select Case r.RowState
                    Case DataRowState.Deleted
                        db.RunParametricSql("DELETE FROM SzlaVevok WHERE ID=@ID", "@ID", r("ID", DataRowVersion.Original))
                    Case DataRowState.Added, DataRowState.Modified
                        If IsDBNull(r("VevoNev")) OrElse CStr(r("VevoNev")).Trim() = "" Then Continue For
                        Dim pars = cols.SelectMany(Function(c) {CObj("@" & c), If(c = "Cimsor1" AndAlso IsDBNull(r(c)), "", r(c))}).ToList()
                        If r.RowState = DataRowState.Added Then
                            db.RunParametricSql("INSERT INTO SzlaVevok (VevoNev, Cimsor1, Cimsor2, AdoSzam, MEGJ) VALUES (@VevoNev, @Cimsor1, @Cimsor2, @AdoSzam, @MEGJ)", pars.ToArray())
                        Else
                            pars.AddRange({"@ID", r("ID")})
                            db.RunParametricSql("UPDATE SzlaVevok SET VevoNev=@VevoNev, Cimsor1=@Cimsor1, Cimsor2=@Cimsor2, AdoSzam=@AdoSzam, MEGJ=@MEGJ WHERE ID=@ID", pars.ToArray())
                        End If
                End Select
            Next
        End Sub

#End Region

#Region "Windows"

        ''' <summary>
        ''' Opens the e-report window (AppForms.EJelentes) that sends report files to the NEAK
        ''' eJelentés service (address: Config EJelentesURL) with the eJelentés login. Each file
        ''' is posted as &lt;EJelentesKeres&gt;&lt;Felhasznalo/&gt;&lt;Jelszo/&gt;&lt;FajlNev/&gt;&lt;Tartalom&gt;base64&lt;/Tartalom&gt;&lt;/EJelentesKeres&gt;
        ''' and answered by &lt;EJelentesValasz&gt;&lt;HibaKod/&gt;&lt;Kozlemeny/&gt;&lt;/EJelentesValasz&gt; (HibaKod "0" =
        ''' accepted) or &lt;Hiba&gt;&lt;Kozlemeny/&gt;&lt;/Hiba&gt;. More files can be added in the window.
        ''' </summary>
        ''' <param name="files">The report files made just now (Nothing = none yet).</param>
        Public Sub OpenEjelentesForm(files As IEnumerable(Of String), user As String, pwd As String)
            If AppForms.EJelentes IsNot Nothing AndAlso Not AppForms.EJelentes.IsDisposed Then
                AppForms.EJelentes.WindowState = FormWindowState.Normal
                AppForms.EJelentes.BringToFront()
                Return
            End If
            Dim f As New Form With {.Text = "eJelentés", .Size = New Size(700, 360)}
            Dim list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
            list.Columns.Add("Fájl", 380)
            list.Columns.Add("Állapot", 280)
            For Each fn In If(files, Enumerable.Empty(Of String)())
                list.Items.Add(New ListViewItem({fn, "Feladásra vár"}))
            Next
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36}
            Dim add As New Button With {.Text = "Fájl hozzáadása", .AutoSize = True}
            Dim send As New Button With {.Text = "Feladás", .AutoSize = True}
            bar.Controls.AddRange({add, send})
            f.Controls.Add(list)
            f.Controls.Add(bar)
            AddHandler add.Click, Sub()
                                      Using dlg As New OpenFileDialog With {.Multiselect = True}
                                          If dlg.ShowDialog(f) = DialogResult.OK Then
                                              For Each fn In dlg.FileNames
                                                  list.Items.Add(New ListViewItem({fn, "Feladásra vár"}))
                                              Next
                                          End If
                                      End Using
                                  End Sub
            AddHandler send.Click, Sub()
                                       f.UseWaitCursor = True
                                       For Each it As ListViewItem In list.Items
                                           If it.SubItems(1).Text = "Elfogadva" Then Continue For
                                           it.SubItems(1).Text = SendEJelentes(it.Text, user, pwd)
                                           Application.DoEvents()
                                       Next
                                       f.UseWaitCursor = False
                                   End Sub
            AddHandler f.FormClosed, Sub() AppForms.EJelentes = Nothing
            AppForms.EJelentes = f
            f.Show()
        End Sub

        ''' <summary>Posts one report file; the state to show ("Elfogadva" or the error).</summary>
        Private Function SendEJelentes(file As String, user As String, pwd As String) As String
            Try
                Dim url = DBConn?.GetConfig("EJelentesURL").Trim()
                If String.IsNullOrEmpty(url) Then Return "Nincs megadva az eJelentés címe (Config: EJelentesURL)."
                Dim req = <EJelentesKeres>
                              <Felhasznalo><%= user %></Felhasznalo>
                              <Jelszo><%= pwd %></Jelszo>
                              <FajlNev><%= Path.GetFileName(file.Replace("\"c, Path.DirectorySeparatorChar)) %></FajlNev>
                              <Tartalom><%= Convert.ToBase64String(IO.File.ReadAllBytes(file)) %></Tartalom>
                          </EJelentesKeres>
                Dim text As String
                Using wc As New WebClient With {.Encoding = Encoding.UTF8}
                    wc.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
                    Try
                        text = wc.UploadString(url, req.ToString(SaveOptions.DisableFormatting))
                    Catch ex As WebException When ex.Response IsNot Nothing
                        Using r As New StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8)
                            text = r.ReadToEnd()
                        End Using
                    End Try
                End Using
                Dim ans = XElement.Parse(text)
                If ans.Name.LocalName = "EJelentesValasz" AndAlso ans.<HibaKod>.Value = "0" Then Return "Elfogadva"
                Return $"Hiba: {ans.<HibaKod>.Value} {ans.<Kozlemeny>.Value}".Trim()
            Catch ex As Exception
                AddLogEntry(2, $"eJelentés hiba ({file}): {ex.Message}")
                Return $"Hiba: {ex.Message}"
            End Try
        End Function

        ''' <summary>
        ''' Opens the structured referral to the ambulance service (OMSZ) of the exam sheet: an
        ''' existing one (its Data record <paramref name="id"/>) or, with 0, a new one filled with
        ''' the patient's data. Its fields are edited in a window and stored as the Data record
        ''' 'OMSZBeu' under the sheet (Parent = sheet, Root = patient).
        ''' </summary>
        Public Sub OpenOMSZBeu(id As Long, vl As VizsgalatiLap)
            If DBConn Is Nothing OrElse vl Is Nothing OrElse vl.ID <= 0 Then Return
            Dim fields As New List(Of (Name As String, Value As String))
            Dim xml = If(id > 0, DBConn.GetDataXML(id), Nothing)
            If xml IsNot Nothing Then
                For Each a In XDocument.Parse(xml).Root.Attributes()
                    fields.Add((a.Name.LocalName, a.Value))
                Next
            Else
                id = 0
                Dim p = vl.PersonalData
                fields.AddRange({("NEV", p.Nev), ("TAJ", p.TAJ), ("SZUL_IDO", p.SzulIdo), ("LAKCIM", p.Lakcim.Replace(vbCrLf, ", ")),
                                 ("DATUM", Today.ToString("yyyy.MM.dd")), ("BNO", ""), ("DIAGNOZIS", ""), ("MEGJEGYZES", "")})
            End If
            Using f As New Form With {.Text = "OMSZ beutaló", .Size = New Size(520, 360), .StartPosition = FormStartPosition.CenterParent}
                Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}
                grid.Columns.Add("Mezo", "Mező")
                grid.Columns.Add("Ertek", "Érték")
                grid.Columns(0).ReadOnly = True
                grid.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                For Each fd In fields
                    grid.Rows.Add(fd.Name, fd.Value)
                Next
                Dim save As New Button With {.Text = "Mentés", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                f.Controls.Add(grid)
                f.Controls.Add(save)
                If f.ShowDialog() <> DialogResult.OK Then Return
                grid.EndEdit()
                Dim rec As New XElement("Record")
                For Each r As DataGridViewRow In grid.Rows
                    rec.SetAttributeValue(CStr(r.Cells(0).Value), If(CStr(r.Cells(1).Value), ""))
                Next
                Dim text = New XDeclaration("1.0", "utf-8", Nothing).ToString() & rec.ToString(SaveOptions.DisableFormatting)
                If id > 0 Then
                    DBConn.RunSqlUpdtRecord(id, "OMSZBeu", 1, "OMSZBeu", vl.Root, vl.ID, text)
                Else
                    DBConn.RunSqlAddRecord("OMSZBeu", 1, "OMSZBeu", vl.Root, vl.ID, text)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' The exam sheet shown in a card window: the Content of the window (of the window that
        ''' holds the control) when it is an exam sheet, else Nothing.
        ''' </summary>
        Public Shared Function GetVizsgalatiLap(form As Object) As VizsgalatiLap
            Dim f As Object = form
            If TypeOf f Is Control AndAlso TypeOf f IsNot Form Then f = CType(f, Control).FindForm()
            If f Is Nothing Then Return Nothing
            Dim p = f.GetType().GetProperty("Content")
            If p Is Nothing OrElse p.GetIndexParameters().Length > 0 Then Return Nothing
            Return TryCast(p.GetValue(f), VizsgalatiLap)
        End Function

#End Region

    End Class

End Namespace
