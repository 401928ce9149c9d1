Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports telroZo.DBConn
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' What the take-over windows (DataSync, DataImport, DBMerge, SzuresImport, TorzsImport) share.
    ''' Another Nucleus database is opened through a second DBClient: "server|database" (the DBInst
    ''' form) is a SQL Server database, anything else a database file of the SQL Server Compact
    ''' version in use (AppConfig.DBCEVer); both with the user and password of the open connection.
    ''' A patient is the same in two databases when the TAJ number matches (TAJ table) or, without a
    ''' TAJ ("" or all zeros), when family name, given name and birth date match (SzemAdatok).
    ''' A patient (or a CO employer) is copied by the master card import
    ''' (NucleusApplication.ImportTKFromFile): the source's rows of the root are written in the
    ''' export's TKExport form (Data ID=root or Root=root, the root's Kartonok and TAJ rows, each
    ''' column an attribute; the import takes the columns it knows) to a temporary file, which is
    ''' read in as a new patient. The cards of a CO employee name the employer (Kartonok ExtraID =
    ''' the employer's RecordID); that employer is found here by name (Data RecordKey) or copied
    ''' the same way, and ExtraID follows its new ID.
    ''' </summary>
    Friend Module TKAtvetel

        ''' <summary>
        ''' Opens the Nucleus database named by <paramref name="spec"/>; Nothing, with
        ''' <paramref name="failText"/> and the reason written to the log, when it does not open or
        ''' is not a Nucleus database.
        ''' </summary>
        Friend Function OpenDatabase(spec As String, log As TextBox, failText As String) As DBClient
            Dim err = ""
            Dim src = OpenDatabase(spec, err)
            If src Is Nothing Then AddLog(log, failText & err)
            Return src
        End Function

        ''' <summary>The database file the user picks (<paramref name="title"/> as the dialog's caption); Nothing when cancelled.</summary>
        Friend Function ChooseDatabase(owner As Form, title As String) As String
            Using dlg As New OpenFileDialog With {.Title = title, .Filter = "Nucleus adatbázis (*.sdf)|*.sdf|Minden fájl (*.*)|*.*"}
                Return If(dlg.ShowDialog(owner) = DialogResult.OK, dlg.FileName, Nothing)
            End Using
        End Function

        Private Function OpenDatabase(spec As String, ByRef err As String) As DBClient
            spec = If(spec, "").Trim()
            If spec = "" Then
                err = "Nincs megadva az adatbázis."
                Return Nothing
            End If
            Dim cur As New DbConnectionStringBuilder With {.ConnectionString = NucleusApplication.NucleusApp.DBConn.DBClient.ConnectionString}
            Dim user As Object = Nothing, pwd As Object = Nothing
            cur.TryGetValue("User ID", user)
            cur.TryGetValue("Password", pwd)
            Dim parts = spec.Split("|"c)
            Dim src As DBClient
            Try
                If parts.Length = 2 Then
                    src = New DBClient(DBTypes.SqlServer, "System.Data.SqlClient", $"Data Source={parts(0)};Initial Catalog={parts(1)};User ID={user};Password={pwd}")
                Else
                    src = New DBClient(DBTypes.SqlServerCe, "System.Data.SqlServerCe." & NucleusApplication.NucleusApp.AppConfig.DBCEVer, $"Data Source={spec};Password={pwd}")
                End If
            Catch ex As Exception
                err = ex.Message
                Return Nothing
            End Try
            If Not src.Open() Then
                err = src.LastError
            ElseIf src.RunParametricScalar("SELECT ConfigString FROM Config WHERE ConfigPar=@P", "@P", "DBVersion") Is Nothing Then
                err = "A megadott adatbázis nem Nucleus adatbázis."
            Else
                Return src
            End If
            src.Dispose()
            Return Nothing
        End Function

        ''' <summary>
        ''' Lays a take-over window out: a button bar at the top and a read-only log filling the
        ''' rest; returns the log.
        ''' </summary>
        Friend Function LogLayout(f As Form, title As String, ParamArray controls() As Control) As TextBox
            f.Text = title
            f.Size = New Size(700, 460)
            f.StartPosition = FormStartPosition.CenterParent
            Dim log As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
            bar.Controls.AddRange(controls)
            f.Controls.Add(log)
            f.Controls.Add(bar)
            Return log
        End Function

        ''' <summary>Adds a line to the log and lets the window show it.</summary>
        Friend Sub AddLog(log As TextBox, line As String)
            log.AppendText(line & vbCrLf)
            Application.DoEvents()
        End Sub

        ''' <summary>The patient's root in <paramref name="db"/> (see the class summary); 0 when there is none.</summary>
        Friend Function FindPatient(db As DBClient, p As Person) As Long
            Dim taj = Base.TAJ.ToTaj9(p.TAJ)
            Dim v As Object
            If taj IsNot Nothing AndAlso taj <> "000000000" Then
                v = db.RunParametricScalar("SELECT Root FROM TAJ WHERE REPLACE(TAJ,' ','')=@TAJ ORDER BY ID", "@TAJ", taj)
            Else
                v = db.RunParametricScalar("SELECT Root FROM Data WHERE RecordType='SzemAdatok' AND XML LIKE @A AND XML LIKE @B AND XML LIKE @C ORDER BY ID",
                                           "@A", $"%CSALADI_NEV=""{p.CsaladiNev}""%", "@B", $"%KERESZTNEV=""{p.KeresztNev}""%", "@C", $"%SZUL_IDO=""{p.SzulIdo}""%")
            End If
            Return If(v Is Nothing OrElse IsDBNull(v), 0L, Convert.ToInt64(v))
        End Function

        ''' <summary>
        ''' Reads the root's rows from <paramref name="src"/> in the master card export's form, with the
        ''' records under the root's cards (Root = the card), so that the copy takes its cards whole.
        ''' </summary>
        Friend Function ExportFrom(src As DBClient, root As Long) As XElement
            Dim doc As New XElement("TKExport", New XAttribute("Version", 1), New XAttribute("PID", root))
            For Each t In {("Data", "ID=@PID OR Root=@PID OR Root IN (SELECT RecordID FROM Kartonok WHERE Root=@PID)", "ID"), ("Kartonok", "Root=@PID", "RecordID"), ("TAJ", "Root=@PID", "ID")}
                Dim rows = src.RunSqlToTable($"SELECT * FROM {t.Item1} WHERE {t.Item2} ORDER BY {t.Item3}", "@PID", root)
                If rows Is Nothing Then Continue For
                For Each r As DataRow In rows.Rows
                    Dim el As New XElement(t.Item1)
                    For Each c As DataColumn In rows.Columns
                        Dim v = r(c)
                        If IsDBNull(v) Then Continue For
                        el.SetAttributeValue(c.ColumnName, If(TypeOf v Is Date, CDate(v).ToString("s", CultureInfo.InvariantCulture), Convert.ToString(v, CultureInfo.InvariantCulture)))
                    Next
                    doc.Add(el)
                Next
            Next
            Return doc
        End Function

        ''' <summary>Reads an export into this database as a new patient (ImportTKFromFile); its new root, 0 on failure.</summary>
        Friend Function ImportRoot(doc As XElement) As Long
            Dim file = Path.Combine(Path.GetTempPath(), $"tk{Guid.NewGuid():N}.exp")
            Try
                doc.Save(file)
                Return NucleusApplication.ImportTKFromFile(file)
            Finally
                If IO.File.Exists(file) Then IO.File.Delete(file)
            End Try
        End Function

        ''' <summary>
        ''' The source's employers (Kartonok 'Munkáltató' RecordIDs), none mapped yet; the map that
        ''' <see cref="TakeOver"/> fills.
        ''' </summary>
        Friend Function EmployerMap(src As DBClient) As Dictionary(Of Long, Long)
            Return src.RunSqlToList("SELECT RecordID FROM Kartonok WHERE Type='Munkáltató'").ToDictionary(Function(s) CLng(s), Function(s) 0L)
        End Function

        ''' <summary>
        ''' The patient <paramref name="root"/> of <paramref name="src"/> here: the one found
        ''' (<paramref name="isNew"/> False) or a copy (True). 0 when it could not be copied or the
        ''' root has no personal data.
        ''' </summary>
        Friend Function TakeOver(src As DBClient, root As Long, employers As Dictionary(Of Long, Long), ByRef isNew As Boolean) As Long
            isNew = False
            Dim p = Person.GetPerson(src, root)
            If p Is Nothing Then Return 0
            Dim db = NucleusApplication.NucleusApp.DBConn.DBClient
            Dim found = FindPatient(db, p)
            If found > 0 Then Return found
            Dim newRoot = ImportRoot(ExportFrom(src, root))
            If newRoot <= 0 Then Return 0
            isNew = True
            For Each ex In src.RunSqlToList("SELECT DISTINCT ExtraID FROM Kartonok WHERE Root=@R", "@R", root).Select(Function(s) CLng(s))
                If Not employers.ContainsKey(ex) Then Continue For
                If employers(ex) = 0 Then
                    Dim v = db.RunParametricScalar("SELECT K.RecordID FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID WHERE K.Type='Munkáltató' AND D.RecordKey=@Name",
                                                   "@Name", src.RunParametricScalar("SELECT RecordKey FROM Data WHERE ID=@ID", "@ID", ex))
                    employers(ex) = If(v Is Nothing OrElse IsDBNull(v), ImportRoot(ExportFrom(src, ex)), Convert.ToInt64(v))
                End If
                If employers(ex) > 0 Then db.RunParametricSql("UPDATE Kartonok SET ExtraID=@New WHERE Root=@R AND ExtraID=@Old", "@New", employers(ex), "@R", newRoot, "@Old", ex)
            Next
            Return newRoot
        End Function

        ''' <summary>
        ''' Copies the patients <paramref name="roots"/> of <paramref name="src"/> that this database
        ''' lacks, one log line each; returns how many were copied.
        ''' </summary>
        Friend Function TakeOverAll(src As DBClient, roots As IEnumerable(Of Long), log As TextBox) As Integer
            Dim employers = EmployerMap(src)
            Dim n = 0
            For Each root In roots
                Dim p = Person.GetPerson(src, root)
                If p Is Nothing Then Continue For
                Dim name = $"{p.CsaladiNev} {p.KeresztNev} ({p.TAJ})"
                Dim isNew As Boolean
                If TakeOver(src, root, employers, isNew) <= 0 Then
                    AddLog(log, name & ": az átvétel nem sikerült.")
                ElseIf isNew Then
                    n += 1
                    AddLog(log, name & ": átvéve.")
                End If
            Next
            Return n
        End Function

        ''' <summary>The roots of every patient of the database (those with personal data).</summary>
        Friend Function AllPatients(db As DBClient) As IEnumerable(Of Long)
            Return db.RunSqlToList("SELECT DISTINCT Root FROM Data WHERE RecordType='SzemAdatok' AND Root IS NOT NULL").Select(Function(s) CLng(s)).ToList()
        End Function

    End Module

End Namespace
