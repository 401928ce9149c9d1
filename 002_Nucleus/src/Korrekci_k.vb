' Dialog that applies one of four corrections to an employee's records: writing a KIJELENT_IDO
' date, reverting that to an active status, moving the employee to another employer, or merging
' two employee cards by TAJ number. The employee is picked through the shared search dialog, which
' fills RootID and shows the SzemAdatok RecordKey. The merge option picks a second card the same
' way into Root2. Load fills the employer combo and hands the active employer ID to the search
' dialog. Button1 runs only the first checked option and reports success only when a write path
' set Done.
Option Explicit On

Imports System.Windows.Forms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Common.nedForms.nedFormPanel

Public Class Korrekciók

#Region "Private data"
    ''' <summary>
    ''' Shared application instance that gives access to the database connection, the search dialog
    ''' and the message boxes.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp

    ''' <summary>
    ''' Root of the employee chosen with B_DolgSel, or 0 when the search returns nothing. Button1
    ''' tests DolgName.Text, not this value, to decide whether an employee is selected.
    ''' </summary>
    Private RootID As Long = 0
    ''' <summary>
    ''' Root of the second card for the OP4 merge, set by B_DolgSel2. A value of 0 blocks the merge.
    ''' </summary>
    Private Root2 As Long = 0
#End Region

#Region "OK/Mégse"
    Private Sub OK_Button_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
#End Region

#Region "Dolgozó keresése választás"
    Private Sub B_DolgSel_Click(sender As Object, e As EventArgs) Handles B_DolgSel.Click
        ' ShowDlg returns a root ID, and any value of 0 or less counts as no selection, which
        ' clears both the field and the label.
        Dim RID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        If RID > 0 Then
            RootID = RID
            DolgName.Text = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE RecordType='SzemAdatok' AND Root=" & RootID.ToString))
        Else
            RootID = 0
            DolgName.Text = ""
        End If
    End Sub
#End Region

#Region "Javítási opciók kezelése"
    Private Sub OP3_CheckedChanged(sender As Object, e As EventArgs) Handles OP3.CheckedChanged
        ' The new-employer combo is usable only while OP3 is checked.
        NewMunktato.Enabled = OP3.Checked
    End Sub
#End Region

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim Done As Boolean = False
        ' The options are tested in the order OP1 to OP4 and only the first checked one runs. With
        ' none checked, the final warning is shown.
        If OP1.Checked Or OP2.Checked Or OP3.Checked Or OP4.Checked Then
            If DolgName.Text = "" Then
                NucleusApplication.ShowWarrning("Korrekciók", "Nincs kiválasztva dolgozó.", Me)
                Exit Sub
            End If
            If OP1.Checked Then
                'Korrekció kilépés
                Dim tmpData() As Object = NucleusApp.DBConn.RunSqlToRow("SELECT Status, DateClose FROM Kartonok WHERE Type LIKE 'Törzskarton%' AND ROOT=" & RootID.ToString)
                ' Only cards with Status 10 are changed. For any other status OP1 writes nothing
                ' and shows no message.
                If tmpData(0) = 10 Then
                    'Ha nincs KIJELENT_IDO, betesszük
                    Dim tmpXml As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Data WHERE ID=" & RootID.ToString))
                    ' If KIJELENT_IDO already exists, the XML is cut there, so that attribute and
                    ' everything after it are replaced. Otherwise the cut is made at the first
                    ' "/>", so the new attributes land just before the element closes.
                    Dim PoZ As Integer = tmpXml.IndexOf("KIJELENT_IDO")
                    Dim tmpDate As String = CStr(tmpData(1))
                    ' DateClose must hold at least eight characters in yyyyMMdd form; for example
                    ' "12345678" becomes "1234.56.78".
                    tmpDate = tmpDate.Substring(0, 4) & "." & tmpDate.Substring(4, 2) & "." & tmpDate.Substring(6, 2)
                    If PoZ = -1 Then
                        PoZ = tmpXml.IndexOf("/>")
                    End If
                    If PoZ > -1 Then
                        tmpXml = String.Format("{0}KIJELENT_IDO=""{1}"" KIJELENT_JC=""Munkaviszonya megszűnt"" _KIJELENT_JC=""1"" />", tmpXml.Substring(0, PoZ), tmpDate)
                        DataModel.Data.Update(RootID, tmpXml)
                        Done = True
                    End If
                End If
            ElseIf OP2.Checked Then
                'Korrekció vissza
                Dim tmpData() As Object = NucleusApp.DBConn.RunSqlToRow("SELECT Status, DateOpen FROM Kartonok WHERE Type LIKE 'Törzskarton%' AND ROOT=" & RootID.ToString)
                ' Reverting requires Status 10, and any other status only produces a warning.
                If tmpData(0) = 10 Then
                    Dim tmpXml As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Data WHERE ID=" & RootID.ToString))
                    Dim PoZ As Integer = tmpXml.IndexOf("STATUSZ")
                    If PoZ > -1 Then
                        Dim tmpDate As String = CStr(tmpData(1))
                        tmpDate = tmpDate.Substring(0, 4) & "." & tmpDate.Substring(4, 2) & "." & tmpDate.Substring(6, 2)
                        ' Everything from STATUSZ onward is replaced by an active status and a
                        ' BEJELENT_IDO date taken from DateOpen, so any attributes after STATUSZ
                        ' are dropped.
                        tmpXml = String.Format("{0}STATUSZ=""Aktív dolgozó"" BEJELENT_IDO=""{1}"" />", tmpXml.Substring(0, PoZ), tmpDate)
                        DataModel.Data.Update(RootID, tmpXml)
                        ' The card is reopened only after the XML write: its status becomes 0 and
                        ' its close date is cleared.
                        NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET STATUS=0, DateClose=null WHERE Type LIKE 'Törzskarton%' AND ROOT=" & RootID.ToString)
                        Done = True
                    End If
                Else
                    NucleusApplication.ShowWarrning("Korrekciók", "A dolgozó nincs kijelentve.", Me)
                End If
            ElseIf OP3.Checked Then
                'Korrekció másik munkáltató
                If NewMunktato.Text = "" Then
                    NucleusApplication.ShowWarrning("Korrekciók", "Nincs kiválasztva új munkáltató.", Me)
                Else
                    ' Works on the DolgMunkh record under the root, not on the root's own record.
                    Dim tmpXml As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Data WHERE RecordType='DolgMunkh' AND Root=" & RootID.ToString))
                    Dim PoZ As Integer = tmpXml.IndexOf("DIVIZIO=")
                    If PoZ > -1 Then
                        Dim tmpCombo As ComboItem = CType(NewMunktato.SelectedItem, ComboItem)
                        ' A fresh header and Record element start with the escaped employer name
                        ' as MUNKALTATO. Only the text from DIVIZIO= onward is kept, so attributes
                        ' before it are lost. If DIVIZIO= is missing, nothing is written.
                        tmpXml = "<?xml version=""1.0"" encoding=""utf-8""?><Record MUNKALTATO=""" & XmlFunctions.StrToXmlStr(tmpCombo.Text) & """ " & tmpXml.Substring(PoZ)
                        DataModel.Data.Update(RootID, "DolgMunkh", tmpXml)
                        ' The card's ExtraID receives the combo item's Value, keeping it in step
                        ' with the name written into the XML.
                        NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE Kartonok SET ExtraID={0} WHERE Type LIKE 'Törzskarton%' AND ROOT={1}", tmpCombo.Value, RootID))
                        Done = True
                    End If
                End If
            ElseIf OP4.Checked Then
                'Kartonok összerendelése
                If Root2 = 0 Then
                    NucleusApplication.ShowWarrning("Korrekciók", "Nincs kiválasztva második dolgozói karton.", Me)
                Else
                    ' Each query returns the SzemKarton SZID, the TAJ number and the TAJ root for
                    ' a card, or Nothing when the card has no linked row.
                    Dim tmpData As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT SZ.SZID, TAJ, T.ROOT FROM TAJ T INNER JOIN SzemKarton SZ ON T.ID=SZ.SZID WHERE KID=" & RootID.ToString())
                    Dim tmpData2 As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT SZ.SZID, TAJ, T.ROOT FROM TAJ T INNER JOIN SzemKarton SZ ON T.ID=SZ.SZID WHERE KID=" & Root2.ToString())
                    If tmpData Is Nothing AndAlso tmpData2 Is Nothing Then
                        NucleusApplication.ShowWarrning("Korrekciók", "Az adatok hiányosak, az összerendelés nem hajtható végre.", Me)
                    ElseIf tmpData IsNot Nothing AndAlso tmpData2 IsNot Nothing AndAlso tmpData(0) = tmpData2(0) Then
                        NucleusApplication.ShowWarrning("Korrekciók", "Az kartonok már össze vannak rendelve.", Me)
                    Else
                        Dim TAJ1 As String = ""
                        Dim TAJ2 As String = ""
                        ' A TAJ counts only when TAJCheckCDV returns True. A missing or failing
                        ' number stays empty.
                        If tmpData IsNot Nothing AndAlso Person.TAJCheckCDV(tmpData(1).ToString, False) Then
                            TAJ1 = CStr(tmpData(1))
                        End If
                        If tmpData2 IsNot Nothing AndAlso Person.TAJCheckCDV(tmpData2(1).ToString, False) Then
                            TAJ2 = CStr(tmpData2(1))
                        End If
                        If TAJ1 = "" AndAlso TAJ2 = "" Then
                            NucleusApplication.ShowWarrning("Korrekciók", "Az egyik TAJ sem megfelelő, az összerendelés nem hajtható végre.", Me)
                        ElseIf TAJ1 <> "" AndAlso TAJ2 <> "" AndAlso TAJ1 <> TAJ2 Then
                            NucleusApplication.ShowWarrning("Korrekciók", "A TAJ számok érvényesek és különbözőek, az összerendelés nem hajtható végre.", Me)
                        Else
                            'OK, össze lehet rendelni
                            If TAJ1 = "" Then
                                'Az elsőt kell felülírni
                                If tmpData IsNot Nothing Then
                                    ' Replace swaps the exact TAJSZAM attribute text in the
                                    ' SzemAdatok XML. This step is skipped when the card had no
                                    ' TAJ row, because there is no old value to match.
                                    NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE [Data] SET XML=Replace(XML,'TAJSZAM=""{0}""','TAJSZAM=""{1}""') WHERE RecordType='SzemAdatok' AND Root={2}", tmpData(1), TAJ2, RootID))
                                End If
                                '--->TAJ számok törlése
                                NucleusApp.DBConn.RunSqlCmd("DELETE FROM TAJ WHERE Root=" & RootID.ToString)
                                NucleusApp.DBConn.RunSqlCmd("DELETE FROM SzemKarton WHERE KID=" & RootID.ToString)
                                Person.AddTAJ(RootID, TAJ2, True)
                            Else
                                'A másodikat kell felülírni
                                If tmpData2 IsNot Nothing Then
                                    NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE [Data] SET XML=Replace(XML,'TAJSZAM=""{0}""','TAJSZAM=""{1}""') WHERE RecordType='SzemAdatok' AND Root={2}", tmpData2(1), TAJ1, Root2))
                                End If
                                '--->TAJ számok törlése
                                NucleusApp.DBConn.RunSqlCmd("DELETE FROM TAJ WHERE Root=" & Root2.ToString)
                                NucleusApp.DBConn.RunSqlCmd("DELETE FROM SzemKarton WHERE KID=" & Root2.ToString)
                                Person.AddTAJ(Root2, TAJ1, True)
                            End If
                            Done = True
                        End If
                    End If
                End If
            End If
        Else
            NucleusApplication.ShowWarrning("Korrekciók", "Nincs kiválasztva feladat.", Me)
        End If
        ' Done is set only on paths that wrote data. Warnings and the silent OP1 case leave it
        ' False.
        If Done Then
            NucleusApplication.ShowInfo("Korrekciók", "A korrekció végrehajtva.", Me)
        End If
    End Sub

    Private Sub Korrekciók_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Lists the Data records of employer cards with Status 0, sorted by RecordKey.
        Dim tmpTable As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID, RecordKey FROM Data WHERE ID in (SELECT RecordID FROM KARTONOK WHERE Type='Munkáltató' AND Status=0) ORDER BY RecordKey")
        If Not tmpTable Is Nothing Then
            NewMunktato.BeginUpdate()
            For Each tmpRow As DataRow In tmpTable.Rows
                ' Each item is built from the ID and the RecordKey, and OP3 later reads the item's
                ' Text and Value.
                NewMunktato.Items.Add(New ComboItem(CStr(tmpRow("ID")), CStr(tmpRow("RecordKey"))))
            Next
            NewMunktato.EndUpdate()
            tmpTable.Clear()
            tmpTable.Dispose()
        End If
        ' The search dialog receives the active employer ID before either search button is used.
        NucleusApp.AppForms.BetegKereso.SetID = Program.CO.ActiveMunkaltatoID
    End Sub

    Private Sub OP4_CheckedChanged(sender As Object, e As EventArgs) Handles OP4.CheckedChanged
        ' The second-card controls are enabled only for OP4.
        Kart2.Enabled = OP4.Checked
        B_DolgSel2.Enabled = OP4.Checked
    End Sub

    Private Sub B_DolgSel2_Click(sender As Object, e As EventArgs) Handles B_DolgSel2.Click
        ' Same selection rule as B_DolgSel, but it fills Root2 and Kart2.
        Dim RID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        If RID > 0 Then
            Root2 = RID
            Kart2.Text = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE RecordType='SzemAdatok' AND Root=" & Root2.ToString))
        Else
            Root2 = 0
            Kart2.Text = ""
        End If
    End Sub
End Class
