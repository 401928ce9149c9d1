' A form for bulk changes to the Törzskart Kartonok of one Munktato and their Data records.
' InitFields loads the filter pick lists for Munktato and fills DolgozokList through
' UpdateDolgozoList. B_UjMtato_Click sets UjMunktato and loads the target pick lists. The B_Chg*
' and B_Uj* buttons pop those lists into the filter and target text boxes. ProcessChanges_Click
' either closes every open Törzskarton of Munktato, or rewrites the DolgMunkh and Beosztas records
' of the checked rows. DeleteDolg_Click removes checked rows that have no 'Alkalmassagi' Karton.
Imports telroZo.Nucleus
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Public Class CsoportosValt

    ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    ReadOnly SQLSTM As String = ""

    ''' <summary>
    ''' Munktato is matched against Kartonok.Extraid and used as the Data Root of the pick-list
    ''' queries. UjMunktato stays 0 until a target is picked, and ProcessChanges only moves Kartonok
    ''' when it is above 0 and differs from Munktato.
    ''' </summary>
    Dim Munktato As Long = 0
    Dim UjMunktato As Long = 0

    ''' <summary>
    ''' Filter pick lists for Munktato, reloaded by InitFields. DIVLSOLD can be Nothing when GetList
    ''' finds no XML, which is why every popup handler checks for Nothing first.
    ''' </summary>
    Dim DIVLSOLD As List(Of String)
    Dim MHELYLSOLD As List(Of String)
    Dim BEOSZTLSOLD As List(Of String)

    ''' <summary>
    ''' Target pick lists, filled only by B_UjMtato_Click. InitFields empties them, so the B_Uj*
    ''' popups do nothing until a new target is chosen.
    ''' </summary>
    Dim DIVLSNEW As List(Of String)
    Dim MHELYLSNEW As List(Of String)
    Dim BEOSZTLSNEW As List(Of String)

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Munktato = Program.CO.ActiveMunkaltatoID
        MTATO_NEV.Text = Program.CO.ActiveMunkaltatoName

        ' Widths are fractions of the control width; at 1000 px that gives 60, 0, 500, 250, 300
        ' and 300. The zero-width ID column still holds the Data Root that DeleteDolg and
        ' ProcessChanges read from SubItems(1).
        DolgozokList.Columns.Add("", CInt(DolgozokList.Width * 0.06), HorizontalAlignment.Right)
        DolgozokList.Columns.Add("ID", 0, HorizontalAlignment.Right)
        DolgozokList.Columns.Add("Név (szül.idő)", CInt(DolgozokList.Width * 0.5), HorizontalAlignment.Left)
        DolgozokList.Columns.Add("Beosztás", CInt(DolgozokList.Width * 0.25), HorizontalAlignment.Left)
        DolgozokList.Columns.Add("Telephely", CInt(DolgozokList.Width * 0.3), HorizontalAlignment.Left)
        DolgozokList.Columns.Add("Munkahely", CInt(DolgozokList.Width * 0.3), HorizontalAlignment.Left)
        DolgozokList.HeaderStyle = ColumnHeaderStyle.Clickable
        DolgozokList.EnableSortOnColumnClick()

        ' ModDate is limited to the last 30 days. Its value dates the archives, the KIJELENT_IDO
        ' attribute and DateClose.
        ModDate.MinDate = Date.Today.AddDays(-30)
        ModDate.MaxDate = Date.Today


        ' Add any initialization after the InitializeComponent() call.
        InitFields()

    End Sub

    ''' <summary>
    ''' Each result row joins a Kartonok row to its SzemAdatok, DolgMunkh and Beosztas Data records.
    ''' The Beosztás filter runs in SQL, while the Telephely and Munkahely filters run afterwards on
    ''' attributes of the DolgMunkh XML.
    ''' </summary>
    Private Sub UpdateDolgozoList()
        Cursor.Current = Cursors.WaitCursor
        Dim SQLSTR As String = "SELECT D.Root, D.RecordKey, D2.XML, D3.RecordKey, K.RecordID FROM Kartonok K INNER JOIN Data D ON K.Root=D.Root AND D.RecordType='SzemAdatok' AND K.Type Like 'Törzskart%' AND K.Extraid=" & Munktato.ToString & " INNER JOIN Data D2 ON D.Root = D2.Root AND D2.RecordType='DolgMunkh' INNER JOIN Data D3 ON D.Root = D3.Root AND D3.RecordType='Beosztas'"
        ' Quotes are doubled and a % is appended, so "Gép" becomes a prefix match like 'Gép%'.
        If BEOSZT.Text <> "" Then SQLSTR &= " AND D3.RecordKey like '" & BEOSZT.Text.Replace("'", "''") & "%'"
        If CB_Aktualis.Checked Then
            ' Keeps only Kartonok without a DateClose; the expiry path in ProcessChanges_Click
            ' sets that column.
            SQLSTR &= " AND K.DateClose is NULL"
        End If

        SQLSTR &= " ORDER BY D.RecordKey "

        Dim Kontrs As String
        Dim Munkah As String

        Dim Dolgozok As DataTable = NucleusApp.DBConn.RunSqlToTable(SQLSTR)
        DolgozokList.BeginUpdate()
        DolgozokList.Items.Clear()
        If Dolgozok IsNot Nothing Then
            Dim DTRow(5) As String
            Dim IT As ListViewItem
            For Each Dolg As DataRow In Dolgozok.Rows
                ' Query columns by position: 0 D.Root, 1 D.RecordKey, 2 D2.XML, 3 D3.RecordKey, 4
                ' K.RecordID.
                Kontrs = XmlFunctions.GetXMLAttribute(Dolg(2), "DIVIZIO")
                Munkah = XmlFunctions.GetXMLAttribute(Dolg(2), "MUNKAHELY")
                ' An empty box passes every row; otherwise this is a case-sensitive prefix test,
                ' so "Bud" keeps "Budapest 2".
                If TELEPH.Text = "" OrElse Kontrs.StartsWith(TELEPH.Text) Then
                    If MHELY.Text = "" OrElse Munkah.StartsWith(MHELY.Text) Then
                        ' DTRow is reused for every row, because the ListViewItem builds its own
                        ' subitems from the array.
                        DTRow(0) = ""
                        DTRow(1) = Dolg(0).ToString
                        DTRow(2) = CStr(Dolg(1))
                        DTRow(3) = CStr(Dolg(3))
                        DTRow(4) = Kontrs
                        DTRow(5) = Munkah
                        IT = New ListViewItem(DTRow)
                        ' Tag holds the Kartonok RecordID, which ArchiveKarton and the ExtraID
                        ' update need; the Data Root is kept separately in column 1.
                        IT.Tag = Dolg(4)
                        DolgozokList.Items.Add(IT)
                    End If
                End If
            Next
            Dolgozok.Clear()
            Dolgozok.Dispose()
        End If
        DolgozokList.EndUpdate()
        Cursor.Current = Cursors.Arrow
    End Sub


    Private Sub CB_Aktualis_CheckedChanged(sender As Object, e As EventArgs) Handles CB_Aktualis.CheckedChanged
        UpdateDolgozoList()
    End Sub

    Private Sub B_ChgMtato_Click(sender As Object, e As EventArgs) Handles B_ChgMtato.Click
        ' The dialog returns the new ID, while the shown name is read back from Program.CO
        ' afterwards. InitFields then discards any target choices made so far.
        Munktato = CType(NucleusApp.AppForms.MunkltKereso, Munkaltatok).ShowDlg(False)
        MTATO_NEV.Text = Program.CO.ActiveMunkaltatoName
        InitFields()
    End Sub

    ''' <summary>
    ''' Resets the filters, the targets and UjMunktato, and reloads only the old lists. A stale
    ''' target cannot be applied to a different source Munktato.
    ''' </summary>
    Private Sub InitFields()

        TELEPH.Text = ""
        MHELY.Text = ""
        BEOSZT.Text = ""

        UjMunktato = 0
        UjMtato.Text = ""
        UjDiv.Text = ""
        UjMhely.Text = ""
        UjBeoszt.Text = ""
        UjMuszak.Text = ""
        UjKtghely.Text = ""


        If DIVLSOLD IsNot Nothing Then DIVLSOLD.Clear()
        If MHELYLSOLD IsNot Nothing Then MHELYLSOLD.Clear()
        If BEOSZTLSOLD IsNot Nothing Then BEOSZTLSOLD.Clear()

        If DIVLSNEW IsNot Nothing Then DIVLSNEW.Clear()
        If MHELYLSNEW IsNot Nothing Then MHELYLSNEW.Clear()
        If BEOSZTLSNEW IsNot Nothing Then BEOSZTLSNEW.Clear()

        DIVLSOLD = GetList(Munktato, "Diviziok", "Telephelyek", "TELEPH")
        MHELYLSOLD = NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE Root=" & Munktato.ToString & " AND RecordType='Uzemegyseg' ORDER BY RecordKey")
        BEOSZTLSOLD = NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE Root=" & Munktato.ToString & " AND RecordType='Munkakor' ORDER BY RecordKey")

        UpdateDolgozoList()

    End Sub

    Private Sub Kereses_Click(sender As Object, e As EventArgs) Handles Kereses.Click
        UpdateDolgozoList()
    End Sub

    ''' <summary>
    ''' The same Munktato may be picked as target; ProcessChanges then skips the ExtraID move but
    ''' still applies the other changes.
    ''' </summary>
    Private Sub B_UjMtato_Click(sender As Object, e As EventArgs) Handles B_UjMtato.Click
        UjMunktato = CType(NucleusApp.AppForms.MunkltKereso, Munkaltatok).ShowDlg(True)
        UjMtato.Text = Program.CO.ActiveMunkaltatoName

        DIVLSNEW = GetList(UjMunktato, "Diviziok", "Telephelyek", "TELEPH")
        MHELYLSNEW = NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE Root=" & UjMunktato.ToString & " AND RecordType='Uzemegyseg' ORDER BY RecordKey")
        BEOSZTLSNEW = NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE Root=" & UjMunktato.ToString & " AND RecordType='Munkakor' ORDER BY RecordKey")

    End Sub

    ''' <summary>
    ''' The popup only replaces TELEPH's text. This handler does not refresh the list; Kereses does
    ''' that.
    ''' </summary>
    Private Sub B_ChgDiv_Click(sender As Object, e As EventArgs) Handles B_ChgDiv.Click
        If DIVLSOLD IsNot Nothing AndAlso DIVLSOLD.Count > 0 Then
            NucleusApplication.ShowPopup(nedPopup.ListMode.SIMPLE, DIVLSOLD, TELEPH, nedPopup.SelectionAction.REPLACE, True)
        End If
    End Sub

    ''' <summary>
    ''' Reads the XML of the RType record under MTATO and returns the items of list List, formatted
    ''' from their Field values with "{0}", so the raw values come back. Returns Nothing when no XML
    ''' is found.
    ''' </summary>
    Private Function GetList(ByVal MTATO As Long, ByVal RType As String, ByVal List As String, ByVal Field As String) As List(Of String)
        Dim Xmls As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Data WHERE Root=" & MTATO.ToString & " AND RecordType='" & RType & "'"))
        If String.IsNullOrEmpty(Xmls) Then Return Nothing
        Return XmlFunctions.GetXMLAllListItemsFormatted(Xmls, List, "{0}", Field)
    End Function

    Private Sub B_ChgMhely_Click(sender As Object, e As EventArgs) Handles B_ChgMhely.Click
        If MHELYLSOLD IsNot Nothing AndAlso MHELYLSOLD.Count > 0 Then
            NucleusApplication.ShowPopup(nedPopup.ListMode.SIMPLE, MHELYLSOLD, MHELY, nedPopup.SelectionAction.REPLACE, True)
        End If
    End Sub

    Private Sub DeleteDolg_Click(sender As Object, e As EventArgs) Handles DeleteDolg.Click
        ' With Cb_SzerzLejar checked, an empty selection passes this check, the loop does nothing
        ' and the count is 0.
        If Not Cb_SzerzLejar.Checked AndAlso DolgozokList.CheckedItems.Count = 0 Then
            MsgBox("Nincs kijelölve egy dolgozó sem!", MsgBoxStyle.Exclamation, "Csoportos változtatás")
            Exit Sub
        End If

        If MsgBox("Biztos, hogy törli a kijelölt dolgozókat? Csak olyan dolgozók törölhetők, akikhez még nem lett rögzítve ellátás.", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Cursor.Current = Cursors.WaitCursor

            Dim Count As Integer = 0
            Dim sDolgozoRoot As Long

            For Each lw As ListViewItem In DolgozokList.CheckedItems
                If Long.TryParse(lw.SubItems(1).Text, sDolgozoRoot) Then
                    ' The code treats a Nothing result as "no Alkalmassagi Karton". Rows that have
                    ' one are skipped silently and not counted: with 5 checked and 2 blocked, the
                    ' message reports 3.
                    Dim hasMuszaking As Object = NucleusApp.DBConn.RunScalarQry($"SELECT TOP(1) 1 FROM Kartonok WHERE Type='Alkalmassagi' AND Root={sDolgozoRoot}")
                    If hasMuszaking Is Nothing Then
                        'no risk -> we can delete
                        NucleusApp.DBConn.RunSqlCmd($"DELETE FROM Kartonok WHERE Root={sDolgozoRoot}")
                        Data.DeleteAll(sDolgozoRoot)
                        Count += 1
                    End If
                End If
            Next
            Cursor.Current = Cursors.Arrow

            MsgBox($"{Count} dolgozó került törlésre!", MsgBoxStyle.Information, "Csoportos változtatás")
            UpdateDolgozoList()
        End If
    End Sub

    Private Sub B_ChgBeoszt_Click(sender As Object, e As EventArgs) Handles B_ChgBeoszt.Click
        If BEOSZTLSOLD IsNot Nothing AndAlso BEOSZTLSOLD.Count > 0 Then
            NucleusApplication.ShowPopup(nedPopup.ListMode.SIMPLE, BEOSZTLSOLD, BEOSZT, nedPopup.SelectionAction.REPLACE, True)
        End If
    End Sub

    Private Sub B_UjDiv_Click(sender As Object, e As EventArgs) Handles B_UjDiv.Click
        If DIVLSNEW IsNot Nothing AndAlso DIVLSNEW.Count > 0 Then
            NucleusApplication.ShowPopup(nedPopup.ListMode.SIMPLE, DIVLSNEW, UjDiv, nedPopup.SelectionAction.REPLACE, True)
        End If
    End Sub

    Private Sub B_UjMhely_Click(sender As Object, e As EventArgs) Handles B_UjMhely.Click
        If MHELYLSNEW IsNot Nothing AndAlso MHELYLSNEW.Count > 0 Then
            NucleusApplication.ShowPopup(nedPopup.ListMode.SIMPLE, MHELYLSNEW, UjMhely, nedPopup.SelectionAction.REPLACE, True)
        End If
    End Sub

    Private Sub B_UjBeoszt_Click(sender As Object, e As EventArgs) Handles B_UjBeoszt.Click
        If BEOSZTLSNEW IsNot Nothing AndAlso BEOSZTLSNEW.Count > 0 Then
            NucleusApplication.ShowPopup(nedPopup.ListMode.SIMPLE, BEOSZTLSNEW, UjBeoszt, nedPopup.SelectionAction.REPLACE, True)
        End If
    End Sub

    Private Sub ProcessChanges_Click(sender As Object, e As EventArgs) Handles ProcessChanges.Click
        Dim sDolgozoRoot As Long
        Dim OldData As Hashtable = Nothing
        If Not Cb_SzerzLejar.Checked AndAlso DolgozokList.CheckedItems.Count = 0 Then
            MsgBox("Nincs kijelölve egy dolgozó sem!", MsgBoxStyle.Exclamation, "Csoportos változtatás")
            Exit Sub
        End If

        ' Expiry ignores the checked rows and covers all open (Status=0) Törzskarton Kartonok of
        ' Munktato. If the user answers No, execution falls through to the ordinary change prompt
        ' below.
        If Cb_SzerzLejar.Checked AndAlso MsgBox("Biztos, hogy végrehajtja a dolgozók kiléptetését?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            ' Regiszter records are matched by Data.ID against Kartonok.Root. Both Aktív and
            ' Passzív become Kijelentett.
            NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE [Data] SET XML=Replace(XML,'Aktív','Kijelentett') WHERE RecordType='Regiszter' AND ID in (SELECT Root FROM Kartonok WHERE Type like 'Törzskarton%' AND Status=0 AND ExtraID={0})", Munktato))
            NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE [Data] SET XML=Replace(XML,'Passzív','Kijelentett') WHERE RecordType='Regiszter' AND ID in (SELECT Root FROM Kartonok WHERE Type like 'Törzskarton%' AND Status=0 AND ExtraID={0})", Munktato))
            ' Inserts the leaving attributes before '/>' only where KIJELENT_IDO is not yet
            ' present. The date is written as yyyy.MM.dd.
            NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE [Data] SET XML=Replace(XML,'/>','KIJELENT_IDO=""{0:yyyy.MM.dd}"" KIJELENT_JC=""Szolg. szerződés lejárt"" />') WHERE XML not like '%KIJELENT_IDO%' AND RecordType='Regiszter' AND ID in (SELECT Root FROM Kartonok WHERE Type like 'Törzskarton%' AND Status=0 AND ExtraID={1})", ModDate.Value, Munktato))
            ' This must run last, because the three statements above select their rows by
            ' Status=0. Running it first would leave them matching nothing.
            NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE Kartonok SET Status=10, DateClose='{0:yyyyMMdd}' WHERE Type like 'Törzskarton%' AND Status=0 AND ExtraID={1}", ModDate.Value, Munktato))
            MsgBox("Az dolgozók kiléptetésre kerültek!", MsgBoxStyle.Information, "Csoportos változtatás")
            UpdateDolgozoList()
            Exit Sub
        End If

        If MsgBox("Biztos, hogy végrehajtja a kijelölt módosításokat?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Cursor.Current = Cursors.WaitCursor
            ' The Munkakor record is looked up under UjMunktato. When no XML is found, OldData
            ' stays Nothing and only BEOSZTAS is written below.
            If UjBeoszt.Text <> "" Then
                Dim BEOSZXML As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT XML FROM Data WHERE Root={UjMunktato} AND RecordType='Munkakor' AND RecordKey='{UjBeoszt.Text.Replace("'", "''")}'"))
                If Not String.IsNullOrEmpty(BEOSZXML) Then OldData = XmlFunctions.GetXMLAttributes(BEOSZXML, "Record")
            End If

            For Each DOLG As ListViewItem In DolgozokList.CheckedItems
                ' Archiving happens before any change, so the snapshot keeps the old values dated
                ' by ModDate.
                If CB_SaveOld.Checked Then Program.CO.ArchiveKarton(CLng(DOLG.Tag), False, ModDate.Value.ToString("yyyy.MM.dd"))
                If Not Munktato = UjMunktato AndAlso UjMunktato > 0 Then NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET ExtraID='" & UjMunktato.ToString & "' WHERE RecordID=" & DOLG.Tag.ToString)
                If Not Munktato = UjMunktato Or UjDiv.Text <> "" Or UjMhely.Text <> "" Then
                    If Long.TryParse(DOLG.SubItems(1).Text, sDolgozoRoot) Then

                        Dim DMdata As New DataXml(NucleusApp.DBConn.GetDataXML(sDolgozoRoot, "DolgMunkh"))
                        ' MUNKALTATO stores the target's display name, not its ID.
                        If UjMunktato > 0 Then DMdata("MUNKALTATO") = UjMtato.Text
                        If UjDiv.Text <> "" Then DMdata("DIVIZIO") = UjDiv.Text
                        If UjMhely.Text <> "" Then DMdata("MUNKAHELY") = UjMhely.Text

                        Data.Update(sDolgozoRoot, "DolgMunkh", DMdata.XML)

                    End If
                End If
                If UjBeoszt.Text <> "" Then
                    If Long.TryParse(DOLG.SubItems(1).Text, sDolgozoRoot) Then

                        Dim BESZdata As New DataXml(NucleusApp.DBConn.GetDataXML(sDolgozoRoot, "Beosztas"))
                        If OldData IsNot Nothing Then
                            BESZdata("FIZTERH") = OldData("FIZTERH")
                            BESZdata("JARV_KIEM") = OldData("JARV_KIEM")
                            BESZdata("NAPIORASZAM") = OldData("NAPIORASZAM")
                            BESZdata("_FEOR") = OldData("_FEOR")
                            BESZdata("FEOR") = OldData("FEOR")
                            BESZdata("_FIZTERH") = OldData("_FIZTERH")
                            ' BEOSZTAS takes the template's MKOR_NEV, while the record key below
                            ' takes UjBeoszt.Text.
                            BESZdata("BEOSZTAS") = OldData("MKOR_NEV")
                            BESZdata("_FOGL_E_OSZT") = OldData("_FOGL_E_OSZT")
                            BESZdata("FOGL_E_OSZT") = OldData("FOGL_E_OSZT")
                        Else
                            BESZdata("BEOSZTAS") = UjBeoszt.Text
                        End If

                        Data.Update(sDolgozoRoot, "Beosztas", BESZdata.XML)
                        ' The key is what UpdateDolgozoList shows and filters on in the Beosztás
                        ' column.
                        Data.UpdateKey(sDolgozoRoot, "Beosztas", UjBeoszt.Text)

                    End If
                End If
            Next
            Cursor.Current = Cursors.Arrow
            MsgBox("Az adatok megváltoztatásra kerültek!", MsgBoxStyle.Information, "Csoportos változtatás")
            ' Rows moved to another Munktato drop out here, since their Extraid no longer matches.
            UpdateDolgozoList()
        End If
    End Sub

End Class
