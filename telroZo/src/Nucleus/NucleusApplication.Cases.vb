Imports System.IO
Imports telroZo.Common
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "CoVid cases"

        ' A CoVid case is an EVNT row of group 'CV' and type 'B' (its EID is the case ID): PID the
        ' patient, DTM the day it began, REF the case's data sheet (an 'A' event whose REF is the
        ' XMLSD row of type 'CV'), KEY the card (Kartonok RecordID) it belongs to, "0" before the
        ' card is saved, CMT its diagnosis (BNO U0720 suspected, U0710 confirmed), STA 1 once closed.
        ' The status sheets of a case are documents 'rtf_CoVStat' whose Parent is the case ID.

        ''' <summary>BNO code of a suspected CoVid infection.</summary>
        Public Const CoVidGyanu As String = "U0720"
        ''' <summary>BNO code of a confirmed CoVid infection.</summary>
        Public Const CoVidIgazolt As String = "U0710"

        ''' <summary>
        ''' The patient's latest CoVid case that is still open (its ID); 0 when the patient has none.
        ''' </summary>
        ''' <param name="root">The patient's root ID.</param>
        Public Function GetLastCoVidCase(root As Long) As Long
            If DBConn Is Nothing OrElse root <= 0 OrElse Not DBConn.IsTableExists("EVNT") Then Return 0
            Dim v = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) EID FROM EVNT WHERE PID=@PID AND EVG='CV' AND EVT='B' AND STA=0 ORDER BY DTM DESC, EID DESC", "@PID", root)
            Return If(v Is Nothing OrElse IsDBNull(v), 0L, Convert.ToInt64(v))
        End Function

        ''' <summary>
        ''' Moves the patient's CoVid cases recorded under the card oldRef (0: before the card was
        ''' saved) to the card newRef; True when the statement ran.
        ''' </summary>
        Public Function UpdateCoVidCase(root As Long, oldRef As Long, newRef As Long) As Boolean
            If DBConn Is Nothing OrElse Not DBConn.IsTableExists("EVNT") Then Return False
            Return DBConn.DBClient.RunParametricSql("UPDATE EVNT SET [KEY]=@New WHERE PID=@PID AND EVG='CV' AND EVT='B' AND [KEY]=@Old",
                                                    "@New", newRef.ToString(), "@PID", root, "@Old", oldRef.ToString())
        End Function

        ''' <summary>
        ''' Deletes a wrongly recorded CoVid case: the case, its data sheet event and the sheet's
        ''' XML; its documents stay. The journal showing the cases is filled again.
        ''' </summary>
        ''' <param name="caseID">The case ID.</param>
        ''' <param name="naplo">The CoVid journal (may be Nothing).</param>
        Public Function DeleteCoVidCase(caseID As Long, naplo As Naplo) As Boolean
            If DBConn Is Nothing OrElse caseID <= 0 Then Return False
            Dim sheet = DBConn.DBClient.RunParametricScalar("SELECT REF FROM EVNT WHERE EID=@ID AND EVG='CV' AND EVT='B'", "@ID", caseID)
            If sheet Is Nothing OrElse IsDBNull(sheet) Then Return False
            Dim ok = DBConn.DBClient.RunParametricSql("DELETE FROM XMLSD WHERE XTY='CV' AND XID IN (SELECT REF FROM EVNT WHERE EID=@A AND EVG='CV' AND EVT='A')", "@A", sheet) AndAlso
                     DBConn.DBClient.RunParametricSql("DELETE FROM EVNT WHERE EVG='CV' AND ((EVT='A' AND EID=@A) OR (EVT='B' AND EID=@B))", "@A", sheet, "@B", caseID)
            If ok Then AddLogEntry(0, $"CoVid eset törölve: {caseID}")
            naplo?.ReloadData()
            Return ok
        End Function

        ''' <summary>
        ''' The diagnosis (BNO code) of a CoVid case: the case's own one, else the patient's latest
        ''' U07 diagnosis; "" when there is none.
        ''' </summary>
        Public Function GetCoVidDiag(caseID As Long) As String
            If DBConn Is Nothing OrElse caseID <= 0 Then Return ""
            Dim row = DBConn.DBClient.RunSqlToRow("SELECT PID, CMT FROM EVNT WHERE EID=@ID AND EVG='CV' AND EVT='B'", "@ID", caseID)
            If row Is Nothing Then Return ""
            Dim bno = If(IsDBNull(row(1)), "", CStr(row(1)).Trim())
            If bno <> "" Then Return bno
            Dim d = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) BNO FROM DIAG WHERE PID=@PID AND BNO LIKE 'U07%' ORDER BY RCR DESC", "@PID", row(0))
            Return If(d Is Nothing OrElse IsDBNull(d), "", CStr(d).Trim())
        End Function

        ''' <summary>
        ''' Prepares the data of the infectious disease report (OSZIR) of the patient's latest case
        ''' of the group ("CV": CoVid): the patient's personal data, the diagnosis and the day,
        ''' stored as an XMLSD row of type 'SZ' (KEY the group, REF the case) that the report
        ''' sending takes. An earlier, unsent row of the same case is replaced.
        ''' </summary>
        ''' <param name="group">The event group of the case ("CV").</param>
        ''' <param name="root">The patient's root ID.</param>
        ''' <param name="datum">The day of the report (yyyy.MM.dd).</param>
        ''' <returns>The XMLSD ID of the data; 0 when the patient has no open case or it could not be stored.</returns>
        Public Function CreateOSZIRData(group As String, root As Long, datum As String) As Long
            If DBConn Is Nothing OrElse Not DBConn.IsTableExists("XMLSD") Then Return 0
            Dim caseID = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) EID FROM EVNT WHERE PID=@PID AND EVG=@G AND EVT='B' AND STA=0 ORDER BY DTM DESC, EID DESC", "@PID", root, "@G", group)
            If caseID Is Nothing OrElse IsDBNull(caseID) Then
                ShowWarrning("Fertőző betegség jelentés", "A betegnek nincs nyitott esete, amelyről jelentés készíthető.", Nothing)
                Return 0
            End If
            Dim p = DBConn.GetDataXML(root, "SzemAdatok")
            Dim x As New XElement("Record",
                New XAttribute("CSOPORT", group), New XAttribute("DATUM", If(datum, "")),
                New XAttribute("TAJSZAM", XmlAttr(p, "TAJSZAM")), New XAttribute("NEV", $"{XmlAttr(p, "CSALADI_NEV")} {XmlAttr(p, "KERESZTNEV")}".Trim()),
                New XAttribute("SZUL_IDO", XmlAttr(p, "SZUL_IDO")), New XAttribute("NEM", XmlAttr(p, "NEM")),
                New XAttribute("BNO", If(group = "CV", GetCoVidDiag(CLng(caseID)), "")),
                New XAttribute("SZOLG", SzolgaltatoAdatok.Azonosito), New XAttribute("ORVOS", LoggedInUser.OrvosInfo.PecsetSzam))
            DBConn.DBClient.RunParametricSql("DELETE FROM XMLSD WHERE PID=@PID AND XTY='SZ' AND REF=@REF", "@PID", root, "@REF", caseID)
            Dim xid = DBConn.DBClient.RunSqlCmdID("INSERT INTO XMLSD (PID,XTY,REF,[KEY],[XML],RCR,RCH) VALUES (@PID,'SZ',@REF,@KEY,@XML,@Now,@Now)",
                                                  "@PID", root, "@REF", caseID, "@KEY", group, "@XML", x.ToString(SaveOptions.DisableFormatting), "@Now", Date.Now)
            Return Math.Max(0L, xid)
        End Function

        ''' <summary>
        ''' Fills the CoVid journal (a Naplo of Connection 2): the cases of the kinds ticked
        ''' (box 1 suspected, box 2 confirmed, none ticked: both), closed ones too with box 4. Keys:
        ''' the case ID and the patient.
        ''' </summary>
        Friend Sub FillCoVidNaplo(naplo As Naplo)
            Dim t As New DataTable
            t.Columns.Add("_ID", GetType(Long))
            t.Columns.Add("_Root", GetType(Long))
            For Each c In {"Név", "TAJ", "Kezdete", "Diagnózis", "Állapot"}
                t.Columns.Add(c, GetType(String))
            Next
            If DBConn IsNot Nothing AndAlso DBConn.IsTableExists("EVNT") Then
                Dim rows = DBConn.DBClient.RunSqlToTable("SELECT E.EID, E.PID, E.DTM, E.CMT, E.STA, D.XML FROM EVNT E LEFT JOIN Data D ON D.Root=E.PID AND D.RecordType='SzemAdatok' WHERE E.EVG='CV' AND E.EVT='B' ORDER BY E.DTM DESC")
                Dim gyanu = naplo.IsChecked(0), igazolt = naplo.IsChecked(1)
                If rows IsNot Nothing Then
                    For Each r As DataRow In rows.Rows
                        Dim bno = If(IsDBNull(r("CMT")), "", CStr(r("CMT")).Trim())
                        Dim closed = Not IsDBNull(r("STA")) AndAlso CInt(r("STA")) <> 0
                        If closed AndAlso Not naplo.IsChecked(3) Then Continue For
                        If gyanu <> igazolt AndAlso (bno = CoVidIgazolt) <> igazolt Then Continue For
                        Dim p = If(IsDBNull(r("XML")), "", CStr(r("XML")))
                        t.Rows.Add(r("EID"), r("PID"), $"{XmlAttr(p, "CSALADI_NEV")} {XmlAttr(p, "KERESZTNEV")}".Trim(), XmlAttr(p, "TAJSZAM"),
                                   If(IsDBNull(r("DTM")), "", Convert.ToDateTime(r("DTM")).ToString("yyyy.MM.dd")),
                                   bno, If(closed, "Lezárt", If(bno = CoVidIgazolt, "Igazolt fertőzés", "CoVid gyanú")))
                    Next
                End If
            End If
            naplo.SetData(t)
        End Sub

        ''' <summary>
        ''' Fills the practice-community journal (Connection 1) with the activities recorded by
        ''' <see cref="CollectPKTev"/> in the period: with "Részletes lista" (check box 4) one row per
        ''' exam sheet, else one row per patient with the number of sheets. Keys: the sheet (or the
        ''' patient's last one) and the patient.
        ''' </summary>
        Friend Sub FillPraxKozNaplo(naplo As Naplo)
            Dim t As New DataTable
            t.Columns.Add("_ID", GetType(Long))
            t.Columns.Add("_Root", GetType(Long))
            For Each c In {"Név", "TAJ", "Dátum", "Alkalom", "Orvos", "Egység"}
                t.Columns.Add(c, GetType(String))
            Next
            If DBConn IsNot Nothing AndAlso DBConn.IsTableExists("EVNT") Then
                Dim rows = DBConn.DBClient.RunSqlToTable("SELECT E.REF, E.PID, E.DTM, D.XML FROM EVNT E LEFT JOIN Data D ON D.Root=E.PID AND D.RecordType='SzemAdatok' " &
                                                         "WHERE E.EVG='PK' AND E.EVT='V' AND E.DTM>=@From AND E.DTM<@To ORDER BY E.PID, E.DTM", "@From", naplo.StartDate, "@To", naplo.EndDate.AddDays(1))
                For Each g In If(rows?.Rows.Cast(Of DataRow)(), Enumerable.Empty(Of DataRow)()).GroupBy(Function(r) CLng(r("PID")))
                    Dim p = Convert.ToString(g.First()("XML"))
                    Dim name = $"{XmlAttr(p, "CSALADI_NEV")} {XmlAttr(p, "KERESZTNEV")}".Trim()
                    Dim items = If(naplo.IsChecked(3), g.Select(Function(r) {r}), {g.ToArray()})
                    For Each rs In items
                        Dim last = rs.Last()
                        t.Rows.Add(last("REF"), g.Key, name, XmlAttr(p, "TAJSZAM"), Convert.ToDateTime(last("DTM")).ToString("yyyy.MM.dd"), rs.Length.ToString(), naplo.PraxisPecset, naplo.PraxisUnit)
                    Next
                Next
            End If
            naplo.SetData(t)
        End Sub

#End Region

#Region "Access lists"

        ''' <summary>
        ''' Checks under access lists (<see cref="UseACLs"/>) whether the user may open a card or a
        ''' document. What belongs to no one (no ACL row), or to the user, opens; the administrator
        ''' may open another user's records to read only (<paramref name="registered"/> is then set);
        ''' anyone else is told so and refused. Without access lists everything opens.
        ''' </summary>
        ''' <param name="recID">The card (Kartonok RecordID), 0 when a document is checked.</param>
        ''' <param name="docID">The document (Dokumentumok ID); its card decides when it has no row of its own.</param>
        ''' <param name="userID">The user; 0 for the one logged in.</param>
        ''' <param name="registered">Set to True when the record may only be read.</param>
        Public Function CheckACL(recID As Long, docID As Long, userID As Long, ByRef registered As Boolean) As Boolean
            If Not UseACLs OrElse DBConn Is Nothing OrElse Not DBConn.IsTableExists("ACL") Then Return True
            Dim owner As Object = Nothing
            If recID > 0 Then
                owner = ACLOwner("K", recID)
            ElseIf docID > 0 Then
                owner = ACLOwner("D", docID)
                If owner Is Nothing Then
                    Dim parent = DBConn.DBClient.RunParametricScalar("SELECT Parent FROM Dokumentumok WHERE ID=@ID", "@ID", docID)
                    If parent IsNot Nothing AndAlso Not IsDBNull(parent) Then owner = ACLOwner("K", Convert.ToInt64(parent))
                End If
            End If
            If owner Is Nothing Then Return True
            Dim user = If(userID > 0, userID, LoggedInUser.UserID)
            If CLng(owner) = user Then Return True
            If LoggedInUser.UserLevel = 1 Then
                registered = True
                Return True
            End If
            ShowWarrning("Hozzáférés", "Ezt a dokumentumot más felhasználó készítette, Önnek nincs hozzá hozzáférési joga.", Nothing)
            Return False
        End Function

        Private Function ACLOwner(type As String, id As Long) As Object
            Dim v = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) UserID FROM ACL WHERE ObjType=@T AND ObjID=@ID", "@T", type, "@ID", id)
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, CObj(Convert.ToInt64(v)))
        End Function

        ''' <summary>
        ''' Under access lists, records the logged-in user as the owner of a new card, with the
        ''' version of the form it was made with (see <see cref="GetACLObjVer"/>).
        ''' </summary>
        Public Function AddACL(recID As Long, version As Integer) As Boolean
            Return AddACLRow("K", recID, version)
        End Function

        ''' <summary>Under access lists, records the logged-in user as the owner of a new document.</summary>
        Public Function AddDocACL(docID As Long) As Boolean
            Return AddACLRow("D", docID, 0)
        End Function

        Private Function AddACLRow(type As String, id As Long, version As Integer) As Boolean
            If Not UseACLs OrElse DBConn Is Nothing OrElse id <= 0 OrElse Not DBConn.IsTableExists("ACL") Then Return False
            If ACLOwner(type, id) IsNot Nothing Then Return True
            Return DBConn.DBClient.RunParametricSql("INSERT INTO ACL (ObjType,ObjID,UserID,Prx,Version,Created) VALUES (@T,@ID,@U,@P,@V,@C)",
                                                    "@T", type, "@ID", id, "@U", LoggedInUser.UserID, "@P", LoggedInUser.Praxis, "@V", version, "@C", Date.Now)
        End Function

        ''' <summary>
        ''' The version of the exam sheet form a card was made with (its ACL row); for a card
        ''' without one, the version of Config 'VizsgalatiLap', else <see cref="VizsgLapVersion"/>.
        ''' </summary>
        Public Function GetACLObjVer(recID As Long) As Integer
            If DBConn Is Nothing Then Return VizsgLapVersion
            If DBConn.IsTableExists("ACL") Then
                Dim v = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) Version FROM ACL WHERE ObjType='K' AND ObjID=@ID", "@ID", recID)
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CInt(v) > 0 Then Return CInt(v)
            End If
            Dim c = New ConfigPar("VizsgalatiLap").Version
            Return If(c > 0, c, VizsgLapVersion)
        End Function

        ''' <summary>
        ''' The user with the code (a doctor's stamp number) as "code - name": from the Users
        ''' table, else from the doctors' records; the code itself when no one has it.
        ''' </summary>
        Public Function GetUser(kod As String) As String
            kod = If(kod, "").Trim()
            If kod = "" OrElse DBConn Is Nothing Then Return kod
            Dim v As Object = Nothing
            If DBConn.IsTableExists("Users") Then v = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) RTRIM(UserKod) + ' - ' + UserNev FROM Users WHERE RTRIM(UserKod)=@Kod", "@Kod", kod)
            If v Is Nothing OrElse IsDBNull(v) Then v = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) RecordKey FROM Data WHERE RecordType='Orvos' AND RecordKey LIKE @Key", "@Key", kod & " - %")
            Return If(v Is Nothing OrElse IsDBNull(v), kod, CStr(v))
        End Function

#End Region

#Region "Panel events (driving licence, firearms, certificates)"

        ''' <summary>
        ''' A choice of the driving licence (VEN) panel changed. The rule behind it is not in the
        ''' code; as the least the callers imply, the panel's other controls whose names start
        ''' with "VEN" are enabled only while the choice is on (a ticked box, a chosen value).
        ''' </summary>
        Public Sub VENEvents(sender As Object, arg As oEventArgs)
            EnableDependants(sender, arg, "VEN")
        End Sub

        ''' <summary>A choice of the certificate (IGA) panel changed; as <see cref="VENEvents"/> for "IGA" controls.</summary>
        Public Sub IGAEvents(sender As Object, arg As oEventArgs)
            EnableDependants(sender, arg, "IGA")
        End Sub

        ''' <summary>A choice of the firearms licence (LOF) panel changed; as <see cref="VENEvents"/> for "LOF" controls.</summary>
        Public Sub LOFEvents(sender As Object, arg As oEventArgs)
            EnableDependants(sender, arg, "LOF")
        End Sub

        ''' <summary>
        ''' Checks a date field of the driving licence or firearms panel (ValidateVEN,
        ''' ValidateLOF): a value must be a day (yyyy.MM.dd), which is then written in that form;
        ''' anything else is refused with a message and cleared.
        ''' </summary>
        ''' <returns>True when the field is empty or holds a day.</returns>
        Public Function VENValidation(sender As Object, arg As oEventArgs) As Boolean
            Dim c = TryCast(arg?.Target, Control)
            If c Is Nothing OrElse c.Text.Trim() = "" Then Return True
            Dim d As Date
            If Date.TryParseExact(c.Text.Trim().TrimEnd("."c), {"yyyy.MM.dd", "yyyy.M.d", "yyyyMMdd", "yyyy-MM-dd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                c.Text = d.ToString("yyyy.MM.dd")
                Return True
            End If
            ShowWarrning("Hibás adat", $"A megadott érték ({c.Text}) nem érvényes dátum (éééé.hh.nn)!", TryCast(sender, Control)?.FindForm())
            c.Text = ""
            Return False
        End Function

        Private Shared Sub EnableDependants(sender As Object, arg As oEventArgs, prefix As String)
            Dim panel = TryCast(sender, Control)
            Dim src = TryCast(arg?.Target, Control)
            If panel Is Nothing OrElse src Is Nothing Then Return
            Dim isOn As Boolean
            If TypeOf src Is CheckBox Then
                isOn = CType(src, CheckBox).Checked
            Else
                Dim t = src.Text.Trim()
                isOn = t <> "" AndAlso Not t.StartsWith("Nem", StringComparison.OrdinalIgnoreCase)
            End If
            For Each c In nedForms.nedForm.AllControls(panel)
                If c IsNot src AndAlso c.Name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then c.Enabled = isOn
            Next
        End Sub


#End Region

#Region "Practice community"

        ''' <summary>
        ''' Records a saved exam sheet (no other card) as an activity of the practice community (EVNT group 'PK',
        ''' type 'V', REF the sheet, KEY the community's identifier, the sheet's day). True when it
        ''' was recorded now, so the sheet must be sent to the EESZT again with the community.
        ''' </summary>
        ''' <param name="form">The exam sheet's window (RecID the sheet, ExtraID the patient).</param>
        Public Function CollectPKTev(form As Object) As Boolean
            If DBConn Is Nothing OrElse form Is Nothing OrElse SzolgaltatoAdatok.PKAzon = "" OrElse Not DBConn.IsTableExists("EVNT") Then Return False
            Dim rec As Long = CLng(form.RecID), root As Long = CLng(form.ExtraID)
            If rec <= 0 Then Return False
            If DBConn.DBClient.RunParametricScalar("SELECT TOP(1) 1 FROM EVNT WHERE EVG='PK' AND EVT='V' AND REF=@R", "@R", rec) IsNot Nothing Then Return False
            Dim day = Today
            Dim open = DBConn.DBClient.RunParametricScalar("SELECT DateOpen FROM Kartonok WHERE RecordID=@R AND Type='VizsgalatiLap'", "@R", rec)
            If open Is Nothing Then Return False
            If Not IsDBNull(open) Then Date.TryParseExact(CStr(open).Trim(), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day)
            Return EllEvent.SaveNewEvent(DBConn.DBClient, root, "PK", "V", day, rec, SzolgaltatoAdatok.PKAzon, "", LoggedInUser.Praxis) > 0
        End Function

#End Region

#Region "Care journals"

        ''' <summary>
        ''' Fills the pregnancy care journal: one row per pregnancy (a patient's 'TerhGond'
        ''' records of one expected birth day, VARHSZUL), from its latest exam sheet opened in the
        ''' period; closed ones (LEZAR set by <see cref="TerhGondNaploFunctions"/>) only when asked.
        ''' Keys: the latest exam sheet and the patient.
        ''' </summary>
        Public Sub RefreshTerhGondozasok(naplo As Naplo, grid As DataGridView, tol As Date, ig As Date, connection As Integer, search As String, lezartIs As Boolean, view As String)
            Dim t As New DataTable
            t.Columns.Add("_ID", GetType(Long))
            t.Columns.Add("_Root", GetType(Long))
            For Each c In {"Név", "TAJ", "Utolsó vizsgálat", "Terhességi hét", "Várható szülés", "Állapot"}
                t.Columns.Add(c, GetType(String))
            Next
            Dim rows = DBConn?.DBClient.RunSqlToTable("SELECT K.RecordID, K.Root, K.DateOpen, T.XML, P.XML PXML FROM Data T INNER JOIN Kartonok K ON T.Root=K.RecordID AND K.Type='VizsgalatiLap' LEFT JOIN Data P ON P.Root=K.Root AND P.RecordType='SzemAdatok' WHERE T.RecordType='TerhGond' ORDER BY K.DateOpen DESC, K.RecordID DESC")
            If rows IsNot Nothing Then
                Dim seen As New HashSet(Of String)
                For Each r As DataRow In rows.Rows
                    Dim x = If(IsDBNull(r("XML")), "", CStr(r("XML")))
                    If Not seen.Add($"{r("Root")}|{XmlAttr(x, "VARHSZUL")}") Then Continue For
                    Dim nyitva = If(IsDBNull(r("DateOpen")), "", CStr(r("DateOpen")).Trim())
                    If nyitva < tol.ToString("yyyyMMdd") OrElse nyitva > ig.ToString("yyyyMMdd") Then Continue For
                    Dim lezar = XmlAttr(x, "LEZAR")
                    If lezar <> "" AndAlso Not lezartIs Then Continue For
                    Dim p = If(IsDBNull(r("PXML")), "", CStr(r("PXML")))
                    Dim nev = $"{XmlAttr(p, "CSALADI_NEV")} {XmlAttr(p, "KERESZTNEV")}".Trim()
                    If Not String.IsNullOrEmpty(search) AndAlso nev.IndexOf(search, StringComparison.CurrentCultureIgnoreCase) < 0 Then Continue For
                    t.Rows.Add(r("RecordID"), r("Root"), nev, XmlAttr(p, "TAJSZAM"), If(nyitva.Length = 8, $"{nyitva.Substring(0, 4)}.{nyitva.Substring(4, 2)}.{nyitva.Substring(6)}", nyitva),
                               XmlAttr(x, "SZTERHH"), XmlAttr(x, "VARHSZUL"), If(lezar = "", "Gondozás alatt", $"Lezárva {lezar}"))
                Next
            End If
            ShowInJournal(naplo, grid, t)
        End Sub

        ''' <summary>
        ''' The buttons of the pregnancy care journal after "new": "BtnDel" closes the chosen
        ''' pregnancy (LEZAR = today on its latest 'TerhGond' record) after asking, "BtnPrint"
        ''' prints the list.
        ''' </summary>
        ''' <param name="refer">The button's name.</param>
        ''' <param name="id">The chosen row's exam sheet.</param>
        Public Sub TerhGondNaploFunctions(naplo As Naplo, refer As String, id As Long)
            Select Case refer
                Case "BtnDel"
                    If id <= 0 OrElse DBConn Is Nothing Then Return
                    If Not ShowYesNoQuestion("Gondozás lezárása", "Biztos, hogy lezárja a kijelölt terhesgondozást?", naplo) Then Return
                    Dim recID = DBConn.GetRecordID($"Root={id} AND RecordType='TerhGond'")
                    If recID <= 0 Then Return
                    Dim x As New DataXml(DBConn.GetDataXML(recID))
                    x.Add("LEZAR", Today.ToString("yyyy.MM.dd"))
                    Data.Update(recID, x.XML)
                    naplo.ReloadData()
                Case "BtnPrint"
                    PrintJournal(naplo)
            End Select
        End Sub

        ''' <summary>
        ''' Fills the journal of the employees in care (occupational health): one row per care
        ''' (DIAG kind 'G', comment "type|start|end"); a care with an end only when asked. Keys:
        ''' the patient and the diagnosis row.
        ''' </summary>
        ''' <param name="connection">The journal's connection (-1: all practices).</param>
        ''' <param name="lezartIs">Show closed cares too.</param>
        Public Sub RefreshFoglEuGondozasok(naplo As Naplo, grid As DataGridView, connection As Integer, lezartIs As Boolean)
            Dim t As New DataTable
            t.Columns.Add("_Root", GetType(Long))
            t.Columns.Add("_ID", GetType(Long))
            For Each c In {"Név", "Gondozás", "Kezdete", "Vége"}
                t.Columns.Add(c, GetType(String))
            Next
            If DBConn IsNot Nothing AndAlso DBConn.IsTableExists("DIAG") Then
                Dim rows = DBConn.DBClient.RunSqlToTable("SELECT G.DID, G.PID, G.DTM, G.CMT, P.XML FROM DIAG G LEFT JOIN Data P ON P.Root=G.PID AND P.RecordType='SzemAdatok' WHERE G.DGT='G' ORDER BY G.PID, G.DTM")
                If rows IsNot Nothing Then
                    For Each r As DataRow In rows.Rows
                        Dim parts = (If(IsDBNull(r("CMT")), "", CStr(r("CMT"))) & "||").Split("|"c)
                        If parts(2).Trim() <> "" AndAlso Not lezartIs Then Continue For
                        Dim p = If(IsDBNull(r("XML")), "", CStr(r("XML")))
                        t.Rows.Add(r("PID"), r("DID"), $"{XmlAttr(p, "CSALADI_NEV")} {XmlAttr(p, "KERESZTNEV")}".Trim(), parts(0),
                                   If(parts(1) <> "", parts(1), If(IsDBNull(r("DTM")), "", CStr(r("DTM")))), parts(2))
                    Next
                End If
            End If
            ShowInJournal(naplo, grid, t)
        End Sub

        ''' <summary>Shows a journal's rows: in the journal window when there is one, else in the grid given.</summary>
        Public Shared Sub ShowInJournal(naplo As Naplo, grid As DataGridView, t As DataTable)
            If naplo IsNot Nothing Then
                naplo.SetData(t)
            ElseIf grid IsNot Nothing Then
                grid.DataSource = t
            End If
        End Sub

        ''' <summary>Prints the visible columns of a journal's list as a table document.</summary>
        Private Sub PrintJournal(naplo As Naplo)
            Dim ds = CollectGondozasokDS(naplo)
            Dim t = ds.Tables("GONDOZASOK")
            If t Is Nothing OrElse t.Rows.Count = 0 Then Return
            Dim table As New RTFTable(t.DefaultView, "Arial", 8, DefaultValues.A4L1 - 3)
            table.SetColumns(t.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray())
            CallBackHandler(naplo, New nedEventArgs(EventTypes.ShowRTFTable, 0, table, naplo.Text))
        End Sub

#End Region

#Region "Cytology"

''        ''' <summary>
        ''' The fields of a cytology request as its referral text carries them: attribute, record
        ''' ('OnkoCyt' the request, 'NgyStat' the gynaecological status), label, and the attribute
        ''' of the result panel that takes it. The smear number ("Kenetszám") is made of the
        ''' request's ORVOS/year of MINTA/AZON, as the cytology side reads it with the sample day
        ''' ("Mintavétel") by GetTextDataPart.
        ''' </summary>
        Private Shared ReadOnly CytoFields As String()() = {
            New String() {"", "OnkoCyt", "Kenetszám", "KENETSZ"}, New String() {"MINTA", "OnkoCyt", "Mintavétel", "MINTADAT"},
            New String() {"ORVOS", "OnkoCyt", "Beküldő orvos", "ORVOS"}, New String() {"UTMENS", "OnkoCyt", "Utolsó menstruáció", "UTMENS"},
            New String() {"CIKLJEL", "NgyStat", "Ciklus jellege", "CIKLJEL"}, New String() {"CIKLSZ", "NgyStat", "Ciklus hossza", "CIKLSZ"},
            New String() {"ANTCP", "NgyStat", "Fogamzásgátlás", "ANTCP"}, New String() {"HORMP", "NgyStat", "Hormonkezelés", "HORMP"},
            New String() {"IUDDatum", "NgyStat", "IUD behelyezése", "IUDDatum"}, New String() {"PARTUS", "NgyStat", "Szülések", "PARTUS"},
            New String() {"ABANT", "NgyStat", "Művi abortuszok", "ABANT"}, New String() {"SPAB", "NgyStat", "Spontán abortuszok", "SPAB"}}

        ''' <summary>
        ''' The text of a cytology request for its referral (BEUTADAT): one "label: value" line
        ''' per field of the request (the 'OnkoCyt' record of the document's exam sheet) and of the
        ''' patient's gynaecological status; empty fields are left out.
        ''' </summary>
        ''' <param name="docID">The cytology document (its Parent is the exam sheet).</param>
        Public Function CreateCytoBeutTxt(docID As Long) As String
            If DBConn Is Nothing Then Return ""
            Dim ids = DBConn.DBClient.RunSqlToRow("SELECT Root, Parent FROM Dokumentumok WHERE ID=@ID", "@ID", docID)
            If ids Is Nothing OrElse IsDBNull(ids(1)) Then Return ""
            Return CytoText(DBConn.GetDataXML(CLng(ids(1)), "OnkoCyt"), DBConn.GetDataXML(CLng(ids(0)), "NgyStat"))
        End Function

        ''' <summary>The referral text of a request (see <see cref="CreateCytoBeutTxt"/>) from the two records' XML.</summary>
        Public Shared Function CytoText(requestXml As String, statusXml As String) As String
            Dim lines As New List(Of String)
            For Each f In CytoFields
                Dim v As String
                If f(0) = "" Then
                    Dim azon = XmlAttr(requestXml, "AZON")
                    v = If(azon = "", "", $"{XmlAttr(requestXml, "ORVOS")}/{Left(XmlAttr(requestXml, "MINTA"), 4)}/{azon}")
                Else
                    v = XmlAttr(If(f(1) = "OnkoCyt", requestXml, statusXml), f(0))
                End If
                v = v.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
                If v <> "" Then lines.Add($"{f(2)}: {v}")
            Next
            Return String.Join(vbCrLf, lines)
        End Function

        ''' <summary>
        ''' The XML (a Record element) of the cytology result panel made from a request's referral
        ''' text (<see cref="CreateCytoBeutTxt"/>): each "label: value" line of a known label gives
        ''' the panel's attribute; other lines are left out. Nothing when no line is known.
        ''' </summary>
        Public Function CreateCytoXmlFromTxt(txt As String) As String
            Dim x As New XElement("Record")
            For Each line In If(txt, "").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim i = line.IndexOf(":"c)
                If i <= 0 Then Continue For
                Dim label = line.Substring(0, i).Trim()
                Dim f = CytoFields.FirstOrDefault(Function(c) c(2).Equals(label, StringComparison.OrdinalIgnoreCase))
                If f IsNot Nothing Then x.SetAttributeValue(f(3), line.Substring(i + 1).Trim())
            Next
            Return If(x.HasAttributes, x.ToString(SaveOptions.DisableFormatting), Nothing)
        End Function


        ''' <summary>
        ''' The patient's latest in-house cytology request (an 'OnkoCyt' record with a sample ID on
        ''' one of the patient's exam sheets): {the XML for the result panel, the request's XML,
        ''' its record ID}; Nothing when there is none.
        ''' </summary>
        ''' <param name="root">The patient's root ID.</param>
        Public Function GetLastCytoRequest(root As Long) As Object()
            If DBConn Is Nothing Then Return Nothing
            Dim rows = DBConn.DBClient.RunSqlToTable("SELECT D.ID, D.XML FROM Data D INNER JOIN Kartonok K ON K.RecordID=D.Root WHERE K.Root=@Root AND D.RecordType='OnkoCyt' ORDER BY D.ID DESC", "@Root", root)
            If rows Is Nothing Then Return Nothing
            For Each r As DataRow In rows.Rows
                Dim xml = If(IsDBNull(r(1)), "", CStr(r(1)))
                If XmlAttr(xml, "AZON") = "" Then Continue For
                Return {CreateCytoXmlFromTxt(CytoText(xml, DBConn.GetDataXML(root, "NgyStat"))), xml, r(0)}
            Next
            Return Nothing
        End Function

#End Region

#Region "Laboratory"

        ''' <summary>
        ''' The lab request documents (rtf_EEILAB) made in this session for the Thetis laboratory
        ''' (HL7Lab resource "Thetis").
        ''' </summary>
        Public ReadOnly Property LaborReqs As New List(Of Long)

        ''' <summary>
        ''' The sample label of the exam sheet's lab request as the laboratory (Thetis) returned it
        ''' on receiving the request (Base64): the LABEL of the 'HL7Label' record under the
        ''' request document. Nothing while the laboratory has not received it.
        ''' </summary>
        ''' <param name="recID">The exam sheet.</param>
        Public Function CheckLaborReq(recID As Long) As String
            If DBConn Is Nothing Then Return Nothing
            Dim xml = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) L.XML FROM Dokumentumok D INNER JOIN Data L ON L.Parent=D.ID AND L.RecordType='HL7Label' WHERE D.Parent=@Rec AND D.ReportName='rtf_EEILAB' ORDER BY D.ID DESC, L.ID DESC", "@Rec", recID)
            If xml Is Nothing OrElse IsDBNull(xml) Then Return Nothing
            Dim label = XmlAttr(CStr(xml), "LABEL")
            Return If(label = "", Nothing, label)
        End Function

        ''' <summary>
        ''' Sends the results of an exam sheet (its archived document files) to the patient by
        ''' e-mail through the practice's mail account (<see cref="MailFiles"/>). The password
        ''' (the patient's personal one) is not put in the message; the files go as archived.
        ''' </summary>
        ''' <param name="recID">The exam sheet.</param>
        ''' <param name="email">The patient's e-mail address.</param>
        ''' <param name="pwd">The patient's personal password.</param>
        ''' <returns>True when the message was handed to the mail server.</returns>
        Public Function SendLeletPackage(recID As Long, email As String, pwd As String) As Boolean
            Const Caption = "Lelet küldése"
            If DBConn Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(email) Then
                ShowWarrning(Caption, "A betegnek nincs megadott e-mail címe!", Nothing)
                Return False
            End If
            If ArchiveFolder = "" Then SetArchiveFile()
            Dim files = DBConn.DBClient.RunSqlToList("SELECT ArchiveFile FROM Dokumentumok WHERE Parent=@Rec AND ArchiveFile IS NOT NULL AND ArchiveFile<>''", "@Rec", recID).
                Select(Function(f) $"{ArchiveFolder}\{f}").Where(Function(f) File.Exists(f)).ToList()
            If files.Count = 0 Then
                ShowInfo(Caption, "A vizsgálathoz nincs elküldhető lelet.", Nothing)
                Return False
            End If
            If Not MailFiles(Caption, email, $"Lelet - {SzolgaltatoAdatok.Nev}",
                             $"Tisztelt Betegünk!{vbCrLf}{vbCrLf}Mellékelten küldjük vizsgálatának leleteit.{vbCrLf}{vbCrLf}{SzolgaltatoAdatok.Nev}", files) Then Return False
            AddLogEntry(0, $"Lelet elküldve ({recID}): {email}")
            ShowInfo(Caption, "A leleteket elküldtük.", Nothing)
            Return True
        End Function

#End Region

#Region "Oncocytology journal"

        ''' <summary>
        ''' The buttons of the oncocytology journal that the front-end leaves here: "BtnDel"
        ''' deletes the chosen cytology documents (brought results and requests) after asking.
        ''' The appointment and e-mail buttons have no rule in the code yet and do nothing.
        ''' </summary>
        Public Sub OnkoCytNaploFunctions(naplo As Naplo, refer As String, id As Long)
            If DBConn Is Nothing OrElse naplo Is Nothing Then Return
            Select Case refer
                Case "BtnDel"
                    Dim ids = naplo.GetSelectedIDs().Select(Function(s) CLng(s)).ToList()
                    If ids.Count = 0 OrElse Not ShowYesNoQuestion("Törlés", $"Biztos, hogy törli a kijelölt {ids.Count} cytológiai dokumentumot?", naplo) Then Return
                    For Each d In ids
                        DBConn.DBClient.RunParametricSql("DELETE FROM Dokumentumok WHERE ID=@ID AND ReportName LIKE 'rtf_cyto%'", "@ID", d)
                    Next
                    naplo.ReloadData()
            End Select
        End Sub

#End Region

    End Class

End Namespace
