' Holds one-off maintenance routines and schema upgrades for the database. ImportRecept turns rows
' of __Recept_Import into prescription records in Data and Receptek, then keeps the latest supply
' date per Root and OEP_TTT code in Gyogyszereles and the magistral recipes in Lists. MergeKart,
' CorrTAJAssign and CorrKilepettKart repair patient records: they merge two master cards, rebuild
' TAJ-to-Root links, and add missing Kartonok rows with their closing dates. CheckDBVer compares
' the database version with ExpectedDBVersion, runs the DBUpdater dialog on a mismatch, and then
' connects. Each UpgradeN creates its tables and indexes in one transaction, rolls back at the
' first failed statement, and writes the task stamp only after a commit.
Imports System.Reflection
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

Partial Public Class NucleusGP

    ''' <summary>
    ''' Processes import rows oldest first. Each row becomes a nedRecept whose XML is saved through
    ''' RunSqlAddRecord. Only a positive record id leads to the Receptek row and the follow-up
    ''' writes to Gyogyszereles and Lists. A row whose add fails is skipped silently and the loop
    ''' goes on.
    ''' </summary>
    Private Sub ImportRecept()

        ' Any answer other than Yes returns before the database is touched and before the wait
        ' cursor is set.
        If MsgBox("Biztos, hogy futattja a receptek importálását?", MsgBoxStyle.YesNo, "Kérdés") <> MsgBoxResult.Yes Then Exit Sub

        Dim t As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM __Recept_Import ORDER BY datum")
        Cursor.Current = Cursors.WaitCursor

        If t IsNot Nothing Then
            For Each r As DataRow In t.Rows
                ' The columns datum, Root, név, lakcim, taj, szul_ido and megj are cast directly.
                ' A DBNull in any of them throws, which ends the whole import partway through,
                ' with earlier rows already written.
                Dim rcptdate As Date = CType(r("datum"), Date)
                Dim rn As Long
                ' The prescription date goes to the constructor as yyyyMMdd, while Printed and the
                ' header birth date use yyyy.MM.dd. Each consumer expects its own format.
                Dim RP As New nedRecept.nedRecept(CType(r("Root"), Long), r, rcptdate.ToString("yyyyMMdd"), "", NucleusApp.PuphaDBDate)
                RP.SetHeader(CType(r("név"), String), CType(r("lakcim"), String), CType(r("taj"), String), DirectCast(r("szul_ido"), Date).ToString("yyyy.MM.dd"))
                ' SetHeader runs before CreateXML. The XML stored in DataXML is what
                ' RunSqlAddRecord saves, so the order of these three steps matters.
                RP.DataXML = RP.CreateXML()
                rn = NucleusApp.DBConn.RunSqlAddRecord("Recept", 1, RP.CreateKey, RP.RecordRoot, 0, RP.DataXML)
                If rn > 0 Then
                    ' RecordID is the id just returned by RunSqlAddRecord. Printed is set to the
                    ' prescription date, not today.
                    NucleusApp.DBConn.RunSqlCmd("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, Printed, FromID) Values (" & CStr(rn) & "," & CStr(RP.RecordRoot) & "," & CStr(RP.RecordParent) & ",'T',3,'" & rcptdate.ToString("yyyy.MM.dd") & "', 0)")

                    'Receptmodul bejegyzés (Gyogyszereles tábla) készítése
                    Dim Kiad As Integer = 0
                    ' The free-text megj field is searched for two labels, each followed by a
                    ' colon and one separator character before its value.
                    Dim txt As String = CType(r("megj"), String)
                    ' The "--" defaults fail both Date.TryParse and Integer.TryParse. A label
                    ' missing from megj therefore ends in the Kiad = 0 branch, and nothing is
                    ' written to Gyogyszereles.
                    Dim KivIdo As String = "--", EllIdo As String = "--", EllNap As String = "--"
                    Dim i As Integer = txt.IndexOf("Kiváltható")
                    If i > -1 Then
                        i = txt.IndexOf(":", i)
                        ' Substring(i + 2, 10) reads up to index i + 11, so a length of at least i
                        ' + 12 is needed. A shorter text leaves KivIdo at "--".
                        If i > -1 AndAlso txt.Length >= (i + 12) Then
                            KivIdo = txt.Substring(i + 2, 10)
                        End If
                    End If
                    ' After "Ellátva" there is either a full date or, in a shorter text, a day
                    ' count. For "Ellátva: 30 nap" the first test fails (15 is below 19), and
                    ' "30 na" is cut at the space to give "30".
                    i = txt.IndexOf("Ellátva")
                    If i > -1 Then
                        i = txt.IndexOf(":", i)
                        If i > -1 AndAlso txt.Length >= (i + 12) Then
                            EllIdo = txt.Substring(i + 2, 10)
                        ElseIf i > -1 AndAlso txt.Length > (i + 6) Then
                            ' Taking five characters from i + 2 needs a length of at least i + 7,
                            ' which the "> i + 6" test gives. Split keeps only the part before the
                            ' first space.
                            EllNap = txt.Substring(i + 2, 5).Split(" "c)(0)
                        End If
                    End If

                    Dim ellDate As Date
                    Dim kivDate As Date
                    ' A full Ellátva date wins, and Kiad is set to 1 only to pass the gate below.
                    ' Otherwise the supply end is worked out as the Kiváltható date plus the day
                    ' count. For 30 days, Kiad becomes 30 and ellDate is kivDate.AddDays(30). A
                    ' day count of 0 leaves Kiad at 0, so nothing is stored.
                    If Date.TryParse(EllIdo, ellDate) Then
                        Kiad = 1
                    ElseIf Date.TryParse(KivIdo, kivDate) AndAlso Integer.TryParse(EllNap, Kiad) Then
                        ellDate = kivDate.AddDays(Kiad)
                    Else
                        Kiad = 0
                    End If
                    If Kiad > 0 Then
                        ' A null TTT becomes an empty code, and single quotes are doubled in every
                        ' literal. The code reads Nothing as no matching row, which gets an
                        ' INSERT, and DBNull as a row with an empty ELLATVA, which gets an UPDATE.
                        Dim currEll As Object = NucleusApp.DBConn.RunScalarQry("SELECT ELLATVA FROM Gyogyszereles WHERE Root=" & RP.RecordRoot.ToString & " AND OEP_TTT='" & If(RP.TTT, "").Replace("'", "''") & "'")
                        If currEll Is Nothing Then
                            NucleusApp.DBConn.RunSqlCmd("INSERT INTO Gyogyszereles (Root, OEP_TTT, ELLATVA) Values(" & RP.RecordRoot.ToString & ",'" & If(RP.TTT, "").Replace("'", "''") & "','" & ellDate.ToString("yyyy.MM.dd") & "')")
                        Else
                            If IsDBNull(currEll) Then
                                NucleusApp.DBConn.RunSqlCmd("UPDATE Gyogyszereles SET ELLATVA='" & ellDate.ToString("yyyy.MM.dd") & "' WHERE Root=" & RP.RecordRoot.ToString & " AND OEP_TTT='" & If(RP.TTT, "").Replace("'", "''") & "'")
                            ElseIf ellDate.ToString("yyyy.MM.dd") > currEll.ToString Then
                                NucleusApp.DBConn.RunSqlCmd("UPDATE Gyogyszereles SET ELLATVA='" & ellDate.ToString("yyyy.MM.dd") & "' WHERE Root=" & RP.RecordRoot.ToString & " AND OEP_TTT='" & If(RP.TTT, "").Replace("'", "''") & "'")
                            End If

                        End If
                    End If

                    'Magisztraális gyógyszer bevitele (Listákba)
                    If RP.RCPT_TYPE = "M" Then
                        ' Lists entries are keyed by the first 25 characters of MAGISZT_NEV. Two
                        ' names that share those characters map to one entry, and the later import
                        ' overwrites its Value. The check followed by INSERT or UPDATE makes this
                        ' an upsert.
                        If NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Lists WHERE Name='Magisztrális' AND Code='" & Left(RP.MAGISZT_NEV, 25).Replace("'", "''") & "'") Is Nothing Then
                            NucleusApp.DBConn.RunSqlCmd("INSERT INTO Lists(Name, ListType, Code, Value) Values('Magisztrális','CodedItem','" & Left(RP.MAGISZT_NEV, 25).Replace("'", "''") & "','" & RP.MAGISTR.Replace("'", "''") & "')")
                        Else
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Lists SET Value='" & RP.MAGISTR.Replace("'", "''") & "' WHERE Name='Magisztrális' AND Code='" & Left(RP.MAGISZT_NEV, 25).Replace("'", "''") & "'")
                        End If
                    End If
                End If
            Next
            ' The table is cleared and disposed only when the query returned one. The cursor is
            ' reset in both cases.
            t.Clear()
            t.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' The first card chosen is the source and the second the target, as the "1-&gt;2" prompt
    ''' shows. The order of the two arguments to Merge follows that choice. Cancelling either search
    ''' (an id of zero or less) stops before any question is asked.
    ''' </summary>
    Private Sub MergeKart()
        Dim id1 As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        If id1 <= 0 Then Exit Sub
        Dim id2 As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        If id2 <= 0 Then Exit Sub
        If MsgBox("Biztos, hogy összevonja a kiválasztott két törzskartont (1->2)?", MsgBoxStyle.YesNo, "Kérdés") <> MsgBoxResult.Yes Then Exit Sub
        DataModel.Person.Merge(id1, id2)
    End Sub

    ''' <summary>
    ''' Finds active master cards (Status=1, Type starting "Törzskart") that have SzemAdatok data
    ''' but no TAJ row, and links each by the TAJSZAM in its XML. With an inner join, the filters
    ''' placed in ON behave exactly like a WHERE clause.
    ''' </summary>
    Private Sub CorrTAJAssign()
        If MsgBox("Biztos, hogy le akarja futtatni a TAJ összerendelések javítását?", MsgBoxStyle.YesNo, "Kérdés") <> MsgBoxResult.Yes Then Exit Sub
        Cursor.Current = Cursors.WaitCursor
        Dim t As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT K.ROOT, D.XML FROM Kartonok K INNER JOIN Data D ON K.Root = D.Root AND D.RecordType='SzemAdatok' AND K.Type LIKE 'Törzskart%' AND K.Status=1 AND K.ROOT NOT IN (SELECT ROOT FROM TAJ)")
        Dim TAJSzam As String
        Dim ID As Long
        If t IsNot Nothing Then
            For Each r As DataRow In t.Rows
                ID = CLng(r("Root"))
                TAJSzam = XmlFunctions.GetXMLAttribute(CStr(r("XML")), "TAJSZAM")
                ' A result of 0 is treated as the TAJ being unknown, and a new TAJ row is added
                ' for this Root. Any other id has its TAJ rows moved to this Root.
                Dim shid As Long = DataModel.Person.GetID(TAJSzam)
                If shid = 0 Then
                    NucleusApp.DBConn.RunSqlCmd(String.Format("INSERT INTO TAJ (TAJ, ROOT) VALUES('{0}',{1})", If(TAJSzam, "").Replace("'", "''"), ID))
                Else
                    ' This moves every TAJ row of the old Root shid to ID, not just the row
                    ' holding TAJSzam.
                    NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE TAJ SET ROOT={0} WHERE ROOT={1}", ID, shid))
                End If
            Next
            t.Clear()
            t.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
        MsgBox("A TAJ összerendelések javítása befejeződött.", MsgBoxStyle.Information, "Korrekció")
    End Sub

    ''' <summary>
    ''' Runs two passes. The first adds Kartonok rows with status 15 for Torzskart data records that
    ''' have none. The second fills DateClose on status-15 master cards where it is still null.
    ''' </summary>
    Private Sub CorrKilepettKart()
        If MsgBox("Biztos, hogy le akarja futtatni a kilépett betegek törzslapjainak javítását?", MsgBoxStyle.YesNo, "Kérdés") <> MsgBoxResult.Yes Then Exit Sub
        Cursor.Current = Cursors.WaitCursor
        ' The rows selected are Data records of type Torzskart whose ID appears in no Kartonok
        ' RecordID. Root points to the person record, which holds the entry and exit dates.
        Dim tt As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID, Root FROM Data WHERE RecordTYPE = 'Torzskart' AND ID NOT IN (SELECT RecordID FROM Kartonok)")
        Dim EBDate, KiDate, SexCode, NewType As String
        If tt IsNot Nothing Then
            For Each ar As DataRow In tt.Rows
                Dim SzemXML As String = NucleusApp.DBConn.GetDataXML("ID=" & ar("Root").ToString)
                EBDate = XmlFunctions.GetXMLAttribute(SzemXML, "BEJELENT_IDO")
                KiDate = XmlFunctions.GetXMLAttribute(SzemXML, "KIJELENT_IDO")

                Dim PXML As String = NucleusApp.DBConn.GetDataXML("RecordType='SzemAdatok' AND Root=" & ar("Root").ToString)
                SexCode = XmlFunctions.GetXMLAttribute(PXML, "NEM")
                ' A person younger than 14 years gets the _GY type whatever the sex. Otherwise
                ' only the exact text "1 - Férfi" gives _FI, and any other or missing value gives
                ' _NO.
                Dim IsChild As Boolean = (DataModel.Person.CalcEletkor(XmlFunctions.GetXMLAttribute(PXML, "SZUL_IDO"), DataModel.DateIntervals.Year) < 14)
                If IsChild Then
                    NewType = "Törzskarton_GY"
                Else
                    If SexCode = "1 - Férfi" Then
                        NewType = "Törzskarton_FI"
                    Else
                        NewType = "Törzskarton_NO"
                    End If
                End If

                ' Both dates must be 10 characters long. Otherwise no Kartonok row is added, and
                ' the record is picked up again on the next run.
                If EBDate.Length = 10 And KiDate.Length = 10 Then
                    ' This turns "YYYY.MM.DD" into "YYYYMMDD" by keeping the characters at 0–3,
                    ' 5–6 and 8–9. The separators themselves are never checked.
                    EBDate = EBDate.Substring(0, 4) & EBDate.Substring(5, 2) & EBDate.Substring(8, 2)
                    KiDate = KiDate.Substring(0, 4) & KiDate.Substring(5, 2) & KiDate.Substring(8, 2)
                    'Törzskartonok bevitele
                    NucleusApp.DBConn.RunSqlCmd("INSERT INTO Kartonok (RecordID, ROOT, Type, Status, DateOpen, DateClose, ExtraID) VALUES(" & ar("ID").ToString & "," & ar("Root").ToString & ",'" & NewType & "',15,'" & EBDate.Replace("'", "''") & "','" & KiDate.Replace("'", "''") & "',0)")
                End If
            Next
            tt.Clear()
            tt.Dispose()
        End If
        'Bejegyzések frissítése (Kijelentési dátum bevitele)
        tt = NucleusApp.DBConn.RunSqlToTable("SELECT RecordID, Root FROM Kartonok WHERE Type like 'Törzskart%' AND STATUS=15 AND DateClose is Null")
        If tt IsNot Nothing Then
            For Each ar As DataRow In tt.Rows
                KiDate = XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML("ID=" & ar("Root").ToString), "KIJELENT_IDO")
                ' As in the first pass, a KIJELENT_IDO that is not 10 characters long leaves
                ' DateClose null for a later run.
                If KiDate.Length = 10 Then
                    KiDate = KiDate.Substring(0, 4) & KiDate.Substring(5, 2) & KiDate.Substring(8, 2)
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET DateClose='" & KiDate.Replace("'", "''") & "' WHERE RecordID=" & ar("RecordID").ToString)
                End If
            Next
            tt.Clear()
            tt.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
        MsgBox("A kilépett betegek törzslapjainak javítása befejeződött.", MsgBoxStyle.Information, "Korrekció")
    End Sub

    ''' <summary>
    ''' Ends with Connect(True, MainMenu) on every path where JumpOut does not end the run. The
    ''' later checks use the version the updater returned, not the one first read.
    ''' </summary>
    Private Sub CheckDBVer()
        NucleusApp.DBVersion = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='DBVersion'"))
        Dim MinVersion As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='MinSWVersion'"))
        If MinVersion Is Nothing Then
            NucleusApp.DBConn.RunSqlCmd("INSERT Into Config (ConfigPar, ConfigString) Values ('MinSWVersion','1.2.6.9')")
            MinVersion = "1.2.6.9"
        End If
        If NucleusApp.DBVersion <> My.Resources.ExpectedDBVersion Then
            Dim dbu As New DBUpdater
            Dim nasm As [Assembly] = [Assembly].GetExecutingAssembly()
            ' The update script is read from an embedded resource. The Using block closes the
            ' reader, and the dialog object is disposed separately afterwards.
            Using sr As New System.IO.StreamReader(nasm.GetManifestResourceStream("Nucleus.GP_DBUpdateCommands.txt"))
                NucleusApp.DBVersion = dbu.ShowDialog(sr)
            End Using
            dbu.Dispose()
            ' The dialog's return value replaces DBVersion. An empty result ends the program
            ' through JumpOut.
            If NucleusApp.DBVersion = "" Then NucleusApplication.JumpOut(MainMenu)
        End If
        If NucleusApp.DBVersion <> My.Resources.ExpectedDBVersion Then
            ' The versions are compared by their numbers (1.10 after 1.9). A database older than
            ' expected after the update means the update failed, and the program stops.
            If AutoUpdate.CompareVersions(My.Resources.ExpectedDBVersion, NucleusApp.DBVersion) = -1 Then
                MsgBox("Az adatbázis verziószáma eltér a program által elvárt adatbázis verziótól." & vbCrLf _
                       & "Valószínűleg hiba történt a legutóbbi frissítés közben." & vbCrLf _
                       & "Kérjük vegye fel a kapcsolatot a telroZo Services Kft. Ügyfélszolálatával!", MsgBoxStyle.Critical,
                       "Adatbázis verzió eltérés")
                NucleusApplication.JumpOut(MainMenu)
            ElseIf AutoUpdate.CompareVersions(MinVersion, My.Application.Info.Version.ToString()) = -1 Then
                MsgBox("Az adatbázis verziószáma újabb mint a program által megkívánt adatbázis verzió!" & vbCrLf _
                       & "Valószínűleg ezen a gépen egy vagy több programfrissítés még nem történt meg." & vbCrLf _
                       & "A minimum szükséges szoftververzió: " & MinVersion & vbCrLf _
                       & "Ezzel a verzióval az adatbázis nem használható, kérjük pótolja a szükséges frissítéseket!", MsgBoxStyle.Critical,
                       "Adatbázis verzió eltérés")
                NucleusApplication.JumpOut(MainMenu)
            Else
                MsgBox("Az adatbázis verziószáma újabb mint a program által ismert adatbázis verzió!" & vbCrLf _
                       & "Valószínűleg ezen a gépen egy vagy több programfrissítés még nem történt meg." & vbCrLf _
                       & "Kérjük minnél előbb pótolja a hiányzó frissítéseket!", MsgBoxStyle.Critical,
                       "Adatbázis verzió eltérés")
            End If
        End If
        NucleusApp.DBConn.Connect(True, MainMenu)
    End Sub

    ''' <summary>
    ''' Creates TEXTD and its two indexes. With a separate index file, the table goes on the [Adat]
    ''' filegroup and the indexes on [Index]; otherwise both go to the default filegroup.
    ''' </summary>
    Private Sub Upgrade1()
        Dim fstr As String = ""
        Dim fsti As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            fstr = " ON [Adat]"
            fsti = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        Dim err As Boolean
        ' Each later statement runs only while err is False. The first failure skips the rest and
        ' leads to a rollback of everything done so far.
        err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE TEXTD (" _
                  & "[TID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," _
                  & "[PID] BIGINT NOT NULL," _
                  & "[REF] BIGINT NULL," _
                  & "[TTY] NCHAR(2) NOT NULL," _
                  & "[PRI] NCHAR(1) NULL," _
                  & "[TXT] NVARCHAR(2000) NOT NULL," _
                  & "[RCR] datetime NOT NULL," _
                  & "[RCH] datetime NOT NULL" _
                  & ")" & fstr)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_TTY] ON [TEXTD] ([PID],[TTY])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_TTY_REF] ON [TEXTD] ([PID],[TTY],[REF])" & fsti)
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
            Exit Sub
        End If
        NucleusApp.DBConn.CommitTransaction()
        ' The telroZoTask stamp is written only after a successful commit, so a failed upgrade
        ' leaves the previous stamp in place.
        NucleusApp.DBConn.SetConfig("telroZoTask", "20170505")
    End Sub

    ''' <summary>
    ''' Creates XMLSD, DIAG, EETD and EETL with their indexes in one transaction. Any failure undoes
    ''' every table, so the upgrade can be run again from scratch.
    ''' </summary>
    Private Sub Upgrade2()
        Dim fstr As String = ""
        Dim fsti As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            fstr = " ON [Adat]"
            fsti = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        Dim err As Boolean
        err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE XMLSD (" _
                & "[XID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," _
                & " [PID] BIGINT NOT NULL," _
                & " [XTY] NCHAR(2) NOT NULL," _
                & " [REF] BIGINT NULL," _
                & " [KEY] NVARCHAR(50) NOT NULL," _
                & " [XML] NTEXT NOT NULL," _
                & " [RCR] datetime NOT NULL," _
                & " [RCH] datetime NOT NULL" _
                & ")" & fstr)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_XMLSD_PID_XTY] ON [XMLSD] ([PID],[XTY])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_XMLSD_PID_XTY_REF] ON [XMLSD] ([PID],[XTY],[REF])" & fsti)
        ' DIAG keeps its date in DTM as a 10-character NCHAR rather than a datetime column.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [DIAG] (" _
                  & "[DID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," _
                  & "[PID] BIGINT NOT NULL," _
                  & "[DGT] NCHAR(1) NOT NULL," _
                  & "[REF] BIGINT NULL," _
                  & "[BNO] NCHAR(5) NOT NULL," _
                  & "[BNT] NVARCHAR(100) NULL," _
                  & "[DTM] NCHAR(10) NULL," _
                  & "[RCD] NCHAR(1) NULL," _
                  & "[CMT] NVARCHAR(200) NULL," _
                  & "[RCR] datetime NOT NULL," _
                  & "[RCH] datetime NOT NULL" _
                  & ")" & fstr)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_DIAG_PID_DGT] ON [DIAG] ([PID],[DGT])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_DIAG_PID_DGT_REF] ON [DIAG] ([PID],[DGT],[REF])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE EETD (" _
                & "[EED] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," _
                & "[ETY] NCHAR(2) NOT NULL," _
                & "[REF] BIGINT NOT NULL," _
                & "[DTM] DATETIME NOT NULL," _
                & "[STA] INT NOT NULL," _
                & "[EEP] BIGINT NULL," _
                & "[EID] NVARCHAR(30) NULL," _
                & "[EVS] BIGINT NULL," _
                & "[GID] NVARCHAR(30) NULL," _
                & "[EDT] DATETIME NULL" _
                & ")" & fstr)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_STA] ON [EETD] ([STA])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_ETY_REF] ON [EETD] ([ETY],[REF])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_EID_EVS] ON [EETD] ([EID],[EVS])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE EETL (" _
                & "[EEL] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," _
                & "[EED] BIGINT NOT NULL," _
                & "[UID] NVARCHAR(15) NOT NULL," _
                & "[ECD] INT," _
                & "[RES] INT," _
                & "[BCN] NVARCHAR(1000)," _
                & "[ERR] NVARCHAR(1000)," _
                & "[DTM] DATETIME NULL" _
                & ")" & fstr)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETL_EED] ON [EETL] ([EED])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETL_DTM] ON [EETL] ([DTM])" & fsti)
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
            Exit Sub
        End If
        ' The stamp is written only after the commit, as in the other upgrades, so a rolled-back
        ' run leaves it unchanged.
        NucleusApp.DBConn.CommitTransaction()
        NucleusApp.DBConn.SetConfig("telroZoTask", "20170725")
    End Sub

    ''' <summary>
    ''' Has a single CREATE TABLE and no indexes, so only the table filegroup suffix is needed.
    ''' </summary>
    Private Sub Upgrade3()
        Dim fstr As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            fstr = " ON [Adat]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        If Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [IMGD] (" _
                  & "[IID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," _
                  & "[IMG] IMAGE NOT NULL," _
                  & "[RCR] datetime NOT NULL" _
                  & ")" & fstr) Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
            Exit Sub
        End If
        NucleusApp.DBConn.CommitTransaction()
        NucleusApp.DBConn.SetConfig("telroZoTask", "20170825")
    End Sub

    ''' <summary>
    ''' ANTSZINT gets an identity column but no primary key. The only index created is on KGY_KOD.
    ''' </summary>
    Private Sub Upgrade4()
        Dim fstr As String = ""
        Dim fsti As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            fstr = " ON [Adat]"
            fsti = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        Dim err As Boolean
        err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ANTSZINT] (" _
                  & "[ID] INT IDENTITY (1, 1) NOT NULL," _
                  & " [KGY_KOD] NCHAR(9) NOT NULL," _
                  & " [INT_KOD] NCHAR(4) NOT NULL," _
                  & " [EGYSKOD] NCHAR(9) NULL," _
                  & " [OTH_KOD] NCHAR(6) NOT NULL," _
                  & " [SZAKKOD] NVARCHAR(4) NULL" _
                  & ")" & fstr)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANTSZINT_KGY] ON [ANTSZINT] ([KGY_KOD])" & fsti)
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
            Exit Sub
        End If
        NucleusApp.DBConn.CommitTransaction()
        NucleusApp.DBConn.SetConfig("telroZoTask", "20171020")
    End Sub

    Private Sub Upgrade5()
        Dim fstr As String = ""
        Dim fsti As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            fstr = " ON [Adat]"
            fsti = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        Dim err As Boolean
        ' The primary key includes Provider, which defaults to the number 0, so the same user code
        ' can appear once for each type, record and provider.
        err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [Users] (" _
                  & "[UserType] nchar(1) NOT NULL," _
                  & " [UserKod] [nchar](7) NOT NULL," _
                  & " [UserNev] nvarchar(50) NOT NULL," _
                  & " [Provider] nchar(9) NOT NULL DEFAULT 000000000," _
                  & " [RecId] bigint NOT NULL," _
                  & " [VizsgLapVersion] int NOT NULL DEFAULT 0," _
                  & " [Aktiv] bit NOT NULL," _
                  & " [GoogleCalId] nvarchar(100) NULL," _
                  & " CONSTRAINT [PK_Users] PRIMARY KEY ([UserType],[UserKod],[RecID],[Provider])" _
                  & ")" & fstr)
        ' PERS is created only if Users succeeded, and ECRD only if both earlier steps did. A
        ' failure in any of them rolls back all three.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PERS] (" _
                  & "[PID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," _
                  & " [NMF] NVARCHAR(31) NOT NULL," _
                  & " [NM1] NVARCHAR(26) NOT NULL," _
                  & " [BNM] NVARCHAR(50) NULL," _
                  & " [MNM] NVARCHAR(50) NOT NULL," _
                  & " [DOB] DATETIME NOT NULL," _
                  & " [POB] NVARCHAR(25) NOT NULL," _
                  & " [SEX] NCHAR(1) NOT NULL," _
                  & " [TAJ] NCHAR(9) NOT NULL," _
                  & " [IDT] NCHAR(1) NOT NULL," _
                  & " [IDN] NVARCHAR(25) NULL," _
                  & " [IDE] NVARCHAR(50) NULL," _
                  & " [NAT] NCHAR(3) NOT NULL," _
                  & " [ADR] NVARCHAR(95) NULL," _
                  & " [KGY] NVARCHAR(13) NULL," _
                  & " [KGE] DATETIME NULL," _
                  & " [JOB] NVARCHAR(25) NULL," _
                  & " [FAM] NCHAR(1) NULL," _
                  & " [EDU] NCHAR(1) NULL," _
                  & " [TEL] NVARCHAR(25) NULL," _
                  & " [EML] NVARCHAR(50) NULL," _
                  & " [PRX] NCHAR(1) NOT NULL," _
                  & " [REG] NCHAR(5) NOT NULL," _
                  & " [STA] NCHAR(1) NOT NULL," _
                  & " [RCR] DATETIME NOT NULL," _
                  & " [RCH] DATETIME NOT NULL" _
                  & ")" & fstr)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_PERS_TAJ] ON [PERS] ([TAJ])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_PERS_DOB] ON [PERS] ([DOB])" & fsti)
        ' ECRD uses IDN as a natural primary key instead of an identity column, so each IDN value
        ' can be stored only once.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ECRD] (" _
                  & "[IDN] NVARCHAR(25) NOT NULL PRIMARY KEY," _
                  & " [COU] NCHAR(2) NOT NULL," _
                  & " [STA] int NOT NULL," _
                  & " [VTO] datetime NOT NULL," _
                  & " [EDT] NVARCHAR(229) NOT NULL," _
                  & " [RCR] datetime NOT NULL," _
                  & " [RCH] datetime NOT NULL" _
                  & ")" & fstr)
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
            Exit Sub
        End If
        NucleusApp.DBConn.CommitTransaction()
        NucleusApp.DBConn.SetConfig("telroZoTask", "20180325")
    End Sub

    ''' <summary>
    ''' Creates ANAM, indexed by PID and by the ANT and REF pair, using the same
    ''' rollback-on-first-failure chain as the other upgrades.
    ''' </summary>
    Private Sub Upgrade6()
        Dim fstr As String = ""
        Dim fsti As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            fstr = " ON [Adat]"
            fsti = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        Dim err As Boolean
        err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ANAM] (" _
                  & "[AID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," _
                  & "[PID] BIGINT NOT NULL," _
                  & "[ANT] NCHAR(1) NOT NULL," _
                  & "[REF] BIGINT NULL," _
                  & "[DFR] NVARCHAR(10) NULL," _
                  & "[DTO] NVARCHAR(10) NULL," _
                  & "[OTH] NVARCHAR(6) NULL," _
                  & "[OEP] NVARCHAR(9) NULL," _
                  & "[DOC] NVARCHAR(5) NULL," _
                  & "[ANA] NVARCHAR(2000) NULL," _
                  & "[PRI] NCHAR(1) NULL," _
                  & "[CER] NCHAR(1) NULL," _
                  & "[RCR] datetime NOT NULL," _
                  & "[RCH] datetime NOT NULL" _
                  & ")" & fstr)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANAM_PID] ON [ANAM] ([PID])" & fsti)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANAM_ANT_REF] ON [ANAM] ([ANT],[REF])" & fsti)
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
            Exit Sub
        End If
        NucleusApp.DBConn.CommitTransaction()
        NucleusApp.DBConn.SetConfig("telroZoTask", "20180525")
    End Sub

End Class
