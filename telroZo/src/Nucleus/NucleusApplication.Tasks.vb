Imports System.IO
Imports System.Threading
Imports telroZo.Common
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "Program life"

        ''' <summary>
        ''' Ends the program: closes the windows and the database connection, logs the exit and
        ''' leaves the process. It does not return.
        ''' </summary>
        ''' <param name="mainForm">The main menu window (may be Nothing).</param>
        Public Shared Sub JumpOut(mainForm As Form)
            Dim app = NucleusApp
            app.AddLogEntry(0, "A program leállt.")
            Try
                If mainForm IsNot Nothing AndAlso Not mainForm.IsDisposed Then mainForm.Hide()
                app.DBConn?.Disconnect()
            Catch
                ' Leaving the program must not fail on a broken window or connection.
            End Try
            Environment.Exit(0)
        End Sub

        ''' <summary>
        ''' Handles an exception no one caught on the UI thread: logs it and shows it, then the
        ''' program goes on.
        ''' </summary>
        Public Shared Sub ExceptionHandler(sender As Object, e As ThreadExceptionEventArgs)
            Dim ex = e?.Exception
            If ex Is Nothing Then Return
            NucleusApp.AddLogEntry(2, ex.ToString())
            ShowError("Váratlan hiba", $"A programban váratlan hiba történt:<br/><br/>{ex.Message}", Nothing)
        End Sub

        ''' <summary>
        ''' The version of the common library (telroZo.dll) the program runs with; "" when it is
        ''' not installed.
        ''' </summary>
        Public Shared Function GetCommonBinVersion() As String
            Try
                Dim file = GetType(NucleusApplication).Assembly.Location
                If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then Return ""
                Return GetType(NucleusApplication).Assembly.GetName().Version.ToString()
            Catch
                Return ""
            End Try
        End Function

#End Region

#Region "Database checks"

        ''' <summary>
        ''' Checks that the connected database is a Nucleus database of the front-end's kind: it
        ''' must hold a Config table, and its kind (Config "DBType": GP for GP/UGY,
        ''' MD/CO/Community for the MD program) must fit. A database of another kind is refused with
        ''' a message.
        ''' </summary>
        Public Function ValidateDB(frontEnd As FE) As Boolean
            If DBConn Is Nothing Then Return False
            If Not DBConn.IsTableExists("Config") Then
                ShowError("Adatbázis hiba", "A megnyitott adatbázis nem Nucleus adatbázis, vagy sérült!", Nothing)
                Return False
            End If
            Dim kind = DBConn.GetConfig("DBType").Trim().ToUpperInvariant()
            If kind = "" Then Return True
            Dim ok As Boolean
            Select Case frontEnd
                Case FE.GP, FE.UGY : ok = kind = "GP" OrElse kind = "UGY"
                Case FE.MD, FE.CO, FE.Community : ok = kind = "MD" OrElse kind = "CO" OrElse kind = "COMMUNITY"
                Case Else : ok = kind = frontEnd.ToString().ToUpperInvariant()
            End Select
            If Not ok Then ShowError("Adatbázis hiba", $"A megnyitott adatbázis ({kind}) ezzel a programmal nem használható!", Nothing)
            Return ok
        End Function

        ''' <summary>
        ''' The installation's GUID for the program code ("GP", "MD" …), kept in Config as
        ''' GUID_&lt;code&gt; (with a practice number &gt;= 0: GUID_&lt;code&gt;_&lt;praxis&gt;); a new one is made
        ''' and stored on first use.
        ''' </summary>
        Public Function GetGUID(code As String, praxis As Integer) As String
            Dim name = If(praxis >= 0, $"GUID_{code}_{praxis}", $"GUID_{code}")
            If DBConn Is Nothing Then Return System.Guid.NewGuid().ToString()
            Dim g = DBConn.GetConfig(name)
            If String.IsNullOrEmpty(g) Then
                g = System.Guid.NewGuid().ToString()
                DBConn.SetConfig(name, g)
            End If
            Return g
        End Function

#End Region

#Region "Practice and user data"

        ''' <summary>
        ''' Loads the provider of the licence (the one chosen at login when its identifier is set,
        ''' else the user's practice), its county, the practice's doctor and the kind of practice,
        ''' and clears DemoMode for a real provider.
        ''' </summary>
        ''' <param name="isGP">GP program (paediatric practice flag) rather than MD (Femina flag).</param>
        ''' <param name="orvos">The practice's doctor; replaced when empty or on a full load.</param>
        ''' <param name="asszisztens">The assistant's name; set for an assistant login.</param>
        ''' <param name="fullLoad">Reload the doctor too (start-up), not only the provider.</param>
        Public Sub LoadPraxisData(isGP As Boolean, ByRef orvos As Orvos, ByRef asszisztens As String, fullLoad As Boolean)
            If DBConn Is Nothing Then Return
            Dim chosen = SzolgaltatoAdatok
            Dim prx = If(LoggedInUser Is Nothing, 1, LoggedInUser.Praxis)
            Dim xml As String = Nothing
            If chosen IsNot Nothing AndAlso Not chosen.Default AndAlso Not String.IsNullOrEmpty(chosen.Azonosito) Then
                Dim all = DBConn.DBClient.RunSqlToTable("SELECT Version, XML FROM Data WHERE RecordType='Szolgltato'")
                If all IsNot Nothing Then
                    For Each r As DataRow In all.Rows
                        Dim s As New Szolgaltato(0, If(IsDBNull(r(1)), "", CStr(r(1))))
                        If s.Azonosito = chosen.Azonosito Then
                            xml = CStr(r(1))
                            If Not IsDBNull(r(0)) Then prx = CInt(r(0))
                            Exit For
                        End If
                    Next
                End If
            End If
            If xml Is Nothing Then xml = DBConn.GetSzolgXml(prx)
            Dim szolg As New Szolgaltato(prx, xml)
            If chosen IsNot Nothing Then szolg.Default = chosen.Default
            If szolg.NyilvTartSzam.Length >= 2 Then
                Dim megye = DBConn.DBClient.RunParametricScalar("SELECT Value FROM Lists WHERE Name='Megye' AND Code=@Code", "@Code", szolg.NyilvTartSzam.Substring(0, 2))
                If megye IsNot Nothing AndAlso Not IsDBNull(megye) Then szolg.Megye = CStr(megye)
            End If
            SzolgaltatoAdatok = szolg
            If fullLoad OrElse orvos Is Nothing OrElse String.IsNullOrEmpty(orvos.PecsetSzam) Then
                orvos = New Orvos(DBConn.GetDataXML("RecordType='Orvos' And Version=1"))
            End If
            If LoggedInUser IsNot Nothing AndAlso LoggedInUser.UserLevel = 3 Then asszisztens = LoggedInUser.Nev
            If isGP Then
                IsChildPraxis = szolg.Szakmakod = "6302"
            Else
                IsFemina = szolg.Szakmakod.StartsWith("04")
            End If
            If szolg.Azonosito <> "" AndAlso szolg.Azonosito <> "123456789" Then DemoMode = False
        End Sub

        ''' <summary>
        ''' Stores the provider data (Data 'Szolgltato', Version = practice) and the practice's
        ''' doctor (Data 'Orvos' Version 1, key "PecsetSzam - Nev") after the settings changed, and
        ''' keeps the licence key in the configuration.
        ''' </summary>
        Public Sub SavePraxisData(licKey As String, orvos As Orvos)
            If DBConn Is Nothing OrElse SzolgaltatoAdatok Is Nothing Then Return
            AppConfig.LicKey = If(licKey, "")
            Dim prx = If(SzolgaltatoAdatok.Praxis > 0, SzolgaltatoAdatok.Praxis, 1)
            Dim id = DBConn.GetRecordID($"RecordType='Szolgltato' AND Version={prx}")
            If id > 0 Then
                DBConn.RunSqlUpdtRecord(id, "Szolgltato", prx, SzolgaltatoAdatok.Azonosito, 0, 0, SzolgaltatoAdatok.ToXml())
            Else
                DBConn.RunSqlAddRecord("Szolgltato", prx, SzolgaltatoAdatok.Azonosito, 0, 0, SzolgaltatoAdatok.ToXml())
            End If
            If orvos Is Nothing OrElse String.IsNullOrEmpty(orvos.PecsetSzam) Then Return
            id = DBConn.GetRecordID("RecordType='Orvos' AND Version=1")
            If id > 0 Then
                DBConn.RunSqlUpdtRecord(id, "Orvos", 1, orvos.ToString(), 0, 0, orvos.ToXML())
            Else
                DBConn.RunSqlAddRecord("Orvos", 1, orvos.ToString(), 0, 0, orvos.ToXML())
            End If
        End Sub

        ''' <summary>
        ''' Loads the user-selectable switches: every Config row with ResourceName 'UserPar' sets
        ''' the <see cref="GlobalOptions"/> property of its ConfigPar ("true" = on). The user's own
        ''' rows (ResourceName 'UserPar_&lt;front-end&gt;_&lt;name&gt;') come after and win.
        ''' </summary>
        ''' <param name="name">The doctor's name.</param>
        ''' <param name="frontEnd">"GP", "UGY", "MD" or "CO".</param>
        Public Sub LoadUserPars(name As String, frontEnd As String)
            If DBConn Is Nothing Then Return
            ApplyOptions(DBConn.DBClient.RunSqlToTable("SELECT ConfigPar, ConfigString FROM Config WHERE ResourceName='UserPar'"))
            ApplyOptions(DBConn.DBClient.RunSqlToTable("SELECT ConfigPar, ConfigString FROM Config WHERE ResourceName=@Res", "@Res", $"UserPar_{frontEnd}_{name}"))
        End Sub

        Private Sub ApplyOptions(rows As DataTable)
            If rows Is Nothing Then Return
            For Each r As DataRow In rows.Rows
                If IsDBNull(r(0)) Then Continue For
                Dim p = GetType(Options).GetProperty(CStr(r(0)).Trim(), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                If p IsNot Nothing AndAlso p.PropertyType Is GetType(Boolean) Then
                    p.SetValue(GlobalOptions, Not IsDBNull(r(1)) AndAlso CStr(r(1)).Trim().Equals("true", StringComparison.OrdinalIgnoreCase))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sets the archive file that new documents go to: a file per year ("A&lt;yyyy&gt;") in the
        ''' archive folder (AppConfig.ArchFolder, by default AppDataFolder\Archiv), which is made
        ''' when missing.
        ''' </summary>
        Public Sub SetArchiveFile()
            ArchiveFolder = If(String.IsNullOrEmpty(AppConfig.ArchFolder), $"{AppDataFolder}\Archiv", AppConfig.ArchFolder)
            ArchiveFile = $"A{Today:yyyy}"
            Try
                Directory.CreateDirectory($"{ArchiveFolder}\{ArchiveFile}")
            Catch ex As Exception
                AddLogEntry(2, $"Az archívum mappa nem hozható létre: {ex.Message}")
            End Try
        End Sub

        ''' <summary>The folder of the archive files (see <see cref="SetArchiveFile"/>).</summary>
        Public Property ArchiveFolder As String = ""

#End Region

#Region "Backup and maintenance"

        ''' <summary>
        ''' After asking, backs up the database: a server database through
        ''' <see cref="DBBackup"/>, a database file by copying it (and the configuration file) to
        ''' AppDataFolder\Backup. A success is stored as Config LastBackup (yyyy.MM.dd).
        ''' </summary>
        Public Function FullBackup() As Boolean
            If DBConn Is Nothing Then Return False
            If Not ShowYesNoQuestion("Biztonsági mentés", "Biztos, hogy elvégzi a teljes biztonsági mentést?", Nothing) Then Return False
            Dim ok As Boolean
            If DBConn.GetConnectionType() = DBTypes.SqlServer Then
                ok = DBBackup()
            Else
                Dim folder = $"{AppDataFolder}\Backup"
                Try
                    Directory.CreateDirectory(folder)
                    DBConn.Disconnect()
                    File.Copy(AppConfig.DBFile, $"{folder}\{Path.GetFileName(AppConfig.DBFile.Replace("\"c, Path.DirectorySeparatorChar))}.{Now:yyyyMMddHHmm}.backup", True)
                    If File.Exists(ConfigFilePath) Then File.Copy(ConfigFilePath, $"{folder}\{AppConfigFile}.{Now:yyyyMMddHHmm}.backup", True)
                    ok = True
                Catch ex As Exception
                    AddLogEntry(2, $"Mentési hiba: {ex.Message}")
                End Try
                DBConn.Connect(True, Nothing)
                If ok Then DBConn.SetConfig("LastBackup", Today.ToString("yyyy.MM.dd"))
            End If
            If ok Then
                ShowInfo("Biztonsági mentés", "A biztonsági mentés elkészült.", Nothing)
            Else
                ShowError("Biztonsági mentés", "A biztonsági mentés nem sikerült!", Nothing)
            End If
            Return ok
        End Function

        ''' <summary>
        ''' Backs up the SQL Server database on the server (BACKUP DATABASE into the folder of
        ''' Config BackupFolder, or the server's default folder) and stores Config LastBackup.
        ''' </summary>
        Public Function DBBackup() As Boolean
            If DBConn Is Nothing OrElse DBConn.GetConnectionType() <> DBTypes.SqlServer Then Return False
            Dim parts = AppConfig.DBInst.Split("|"c)
            If parts.Length <> 2 Then Return False
            Dim folder = DBConn.GetConfig("BackupFolder")
            Dim target = If(folder = "", "", folder.TrimEnd("\"c) & "\") & $"{parts(1)}_{Now:yyyyMMddHHmm}.bak"
            Dim ok = DBConn.RunParametricSql($"BACKUP DATABASE [{parts(1).Replace("]", "]]")}] TO DISK=@File WITH INIT", "@File", target)
            If ok Then DBConn.SetConfig("LastBackup", Today.ToString("yyyy.MM.dd"))
            Return ok
        End Function

        ''' <summary>
        ''' Reorganises the SQL Server database: rebuilds the indexes of every table and updates the
        ''' statistics. A database file has nothing to reorganise here (False).
        ''' </summary>
        Public Function DBReorg() As Boolean
            If DBConn Is Nothing OrElse DBConn.GetConnectionType() <> DBTypes.SqlServer Then Return False
            Return DBConn.RunSqlCmd("EXEC sp_MSforeachtable 'ALTER INDEX ALL ON ? REBUILD'") AndAlso DBConn.RunSqlCmd("EXEC sp_updatestats")
        End Function

#End Region

#Region "Callbacks"

        ''' <summary>
        ''' The shared part of the front-ends' callback: handles the events that the common windows
        ''' raise. True when the event was handled; the front-end handles the rest.
        ''' The statistics and lists hand over a table (RTFTable), an RTF writer document or
        ''' ready RTF in Content with the title in Details ("title|tag" for Text); it is shown in a
        ''' document window at once, as the caller disposes the table's data when the call returns.
        ''' </summary>
        Public Function CallBackHandler(sender As Object, e As EventArgs) As Boolean
            Dim ne = TryCast(e, nedEventArgs)
            If ne Is Nothing Then Return False
            Select Case ne.EventType
                Case EventTypes.ShowRTFTable, EventTypes.Statisztika, EventTypes.OpenInForms, EventTypes.RTFDocument,
                     EventTypes.ShowInfo, EventTypes.ShowTableStat, EventTypes.Text
                    Dim body As String
                    If TypeOf ne.Content Is RTFTable Then
                        body = CType(ne.Content, RTFTable).GenerateNextPage()
                    ElseIf TypeOf ne.Content Is RtfWriter.RtfDocument Then
                        body = CType(ne.Content, RtfWriter.RtfDocument).render()
                    ElseIf TypeOf ne.Content Is String Then
                        body = CStr(ne.Content)
                    Else
                        Return False
                    End If
                    Dim title = If(ne.Details, "").Split("|"c)(0)
                    Dim doc As New ReportWindows.RTFDocument(GUI.DPIScale, False, False, ExtCallBackHandler)
                    FormMgr.Add(doc)
                    doc.LoadContent(title, Nothing, body)
                    doc.Show()
                    doc.HideSaveButton = True
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>Frees the slot of the indicators window when it closes.</summary>
        Public Sub Indikatorok_FormClosed(sender As Object, e As FormClosedEventArgs)
            AppForms.Indikatorok = Nothing
        End Sub

        ''' <summary>Frees the slot of the care list when it closes.</summary>
        Public Sub Gondozasok_FormClosed(sender As Object, e As FormClosedEventArgs)
            AppForms.Gondozasok = Nothing
        End Sub

        ''' <summary>Frees the slot of the CoVid follow-up list when it closes.</summary>
        Public Sub CoVidGond_FormClosed(sender As Object, e As FormClosedEventArgs)
            AppForms.CoVidGond = Nothing
        End Sub

        ''' <summary>Frees the slot of the eDocument manager when it closes.</summary>
        Public Sub EDoc_FormClosed(sender As Object, e As FormClosedEventArgs)
            AppForms.EDocuments = Nothing
        End Sub

        ''' <summary>Frees the slot of the practice-community report when it closes.</summary>
        Public Sub Praxiskoz_FormClosed(sender As Object, e As FormClosedEventArgs)
            AppForms.Praxiskoz = Nothing
        End Sub

        ''' <summary>Frees the slot of the oncocytology log when it closes.</summary>
        Public Sub OnkocytNaplo_FormClosed(sender As Object, e As FormClosedEventArgs)
            AppForms.OnkocytNaplo = Nothing
        End Sub

#End Region

    End Class

End Namespace
