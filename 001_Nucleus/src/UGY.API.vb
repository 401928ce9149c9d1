' Connects actions on patient forms to the database and to the report engine. Opened RTF templates
' get their control words filled with collected form data. Modal panel dialogs change a patient's
' TAJ number or name. Other methods find and open the master card for a root ID and create or
' reopen report documents. Each path builds SQL text inline, runs it through NucleusApp.DBConn and
' branches on the scalar result.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports System.Data.SqlClient
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports System.Xml
Imports System.Xml.Schema
Imports DevComponents.DotNetBar.Ribbon
Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Public Class NucleusUGY
    ''' <summary>
    ''' Credentials held here are handed to TAJKonzol.ResetUserInfo by ResetOJOTEUserInfo.
    ''' </summary>
    Friend OJOTEUser As String
    Friend OJOTEPwd As String

#Region "Kinyitott RTF-ben a vezérlőszó cserék"
    ''' <summary>
    ''' The sender must be an RTFDocument, or the cast throws. Control words are read first, then
    ''' values are collected from the report panel, and then the same list is replaced.
    ''' </summary>
    Private Sub RtfSablonCallBack(sender As Object, e As System.EventArgs)
        Dim RTFDoc = CType(sender, RTFDocument)

        Dim CWList As List(Of String) = RTFDoc.GetControlWords
        Dim FormData = CollectFormData(RTFDoc.GetReportPanel, CWList, RTFDoc.Title, RTFDoc.RecordID, RTFDoc.RootID, RTFDoc.ParentID)

        RTFDoc.ReplaceControlWords(CWList, FormData)
    End Sub

#End Region

#Region "Éjszakai ügyelet"
    'Finalization Start
    Private Sub AutUpdateStarter(ByVal PreRelease As Boolean)
        ' Two checks run: the application itself, with channel "U" and the config file name cut at
        ' its first dot ("a.config" gives "a"), and then the shared libraries. Either update
        ' triggers JumpOut.
        If AutoUpdate.CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.GP.update.xml", "Nucleus GP (Ügyelet)", My.Application.Info.Version.ToString, "U", NucleusApp.AppConfigFile.Split("."c)(0)) = True Then NucleusApplication.JumpOut(MainMenu)
        If AutoUpdate.CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.GP.update.xml", "Nucleus közös könyvtárak", commonBinVersion, Nothing, Nothing) = True Then NucleusApplication.JumpOut(MainMenu)
    End Sub
    'Finalization End

#End Region

    Friend Sub ResetOJOTEUserInfo()
        NucleusApp.AppForms.TAJKonzol.ResetUserInfo(OJOTEUser, OJOTEPwd)
        ' Credentials are reset before any unfinished TAJ check is resumed, so the resumed check
        ' runs with the new ones.
        NucleusApp.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()
    End Sub

    Friend Sub ResetEJELUserInfo()
    End Sub
#Region "TAJ számok kezelése"
    ''' <summary>
    ''' Acts only on a REGISZTER form whose field still holds the placeholder "000 000 000".
    ''' </summary>
    Private Sub TAJChange(tForm As nedForm, MTB As nedTextInput)
        If tForm.RootPanel = "REGISZTER" AndAlso MTB.Text = "000 000 000" Then
            Dim PD = New PanelDialog("TAJ szám megváltoztatása", "TAJChange", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
            If PD.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim DP = PD.GetDialogPanel
                Dim NewTAJ As String = DP.GetControlValue("TAJSZAM")
                ' A length of 11 matches the spaced three-group format. The placeholder is
                ' refused.
                If NewTAJ.Length = 11 And NewTAJ <> "000 000 000" Then
                    ' A TAJ number already in the table blocks the change.
                    If NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" & NewTAJ.Replace("'", "''") & "'") IsNot Nothing Then
                        MsgBox("A megadott TAJ szám már szerepel az adatbázisban, a hozzárendelés nem lehetséges!", MsgBoxStyle.Exclamation, "TAJ változtatás")
                    Else
                        ' Numbers starting with 8, 7 or 6 get no TAJ row. They are still written
                        ' to the field, and SZEMADAT is still saved.
                        If NewTAJ(0) <> "8" And NewTAJ(0) <> "7" And NewTAJ(0) <> "6" Then
                            Dim TAJRoot = tForm.FindPanel("REGISZTER").RecordID
                            NucleusApp.DBConn.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(" & TAJRoot & ",'" & NewTAJ.Replace("'", "''") & "')")
                        End If
                        MTB.Text = NewTAJ
                        tForm.FindPanel("SZEMADAT").SavePanel()
                    End If
                End If
            End If
            ' The dialog is disposed whatever its result.
            PD.Dispose()
        End If
    End Sub
#End Region
#Region "Név változtatások kezelése"
    Private Sub NevChange(tForm As nedForm)
        ' Runs only when the card's DateClose is NULL. Because And does not short-circuit, the
        ' query runs even on other root panels.
        If tForm.RootPanel = "REGISZTER" And IsDBNull(NucleusApp.DBConn.RunScalarQry("SELECT DateClose From Kartonok WHERE RecordID=" & tForm.RecID)) Then
            Dim PD = New PanelDialog("Paciens nevének megváltoztatása", "NevChange", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
            If PD.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim newDP = PD.GetDialogPanel()
                Dim actDP = tForm.FindPanel("SZEMADAT")
                actDP.SetControlValue("CSALADI_NEV", newDP.GetControlValue("CS_NEV"))
                actDP.SetControlValue("KERESZTNEV", newDP.GetControlValue("K_NEV"))
                ' The new names are only set on the SZEMADAT panel, not saved here. Only DateMod
                ' is written, as eight digits ordered year, month, day.
                NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET DateMod='" & Today.ToString("yyyyMMdd") & "' WHERE RecordID=" & tForm.RecID)
            End If
            PD.Dispose()
        End If
    End Sub
#End Region
#Region "Törzskarton kezelése"
    Friend Sub OpenTorzsKartonByRoot(ROOTID As Int64)
        Dim KartonId As Int64 = GetTorzsKartonIDbyRoot(ROOTID)
        ' A result of zero or less means no card was found, so nothing opens.
        If KartonId > 0 Then OpenKarton(KartonId)
    End Sub

    ''' <summary>
    ''' Returns 0 for a ROOTID of zero or less. Otherwise it matches a type beginning with
    ''' "Törzskarton" or exactly "AmbulansBetegKarton".
    ''' </summary>
    Friend Function GetTorzsKartonIDbyRoot(ROOTID As Int64) As Int64
        If ROOTID > 0 Then
            GetTorzsKartonIDbyRoot = NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE ROOT=" & ROOTID & " AND (Type like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')")
        End If
    End Function
#End Region
#Region "JelentésKezelés"
    ''' <summary>
    ''' The sender may be an Int64 record ID (ParentID then 0), a nedForm, or a panel whose FindForm
    ''' gives the nedForm.
    ''' </summary>
    Friend Function NewReport(sender As Object, RName As String, RVersion As Integer, VizsglapNeeded As Boolean, ReportTitle As String) As telroZo.Common.nedReports.nedReportForm
        Dim RecordID As Int64, ParentID As Int64
        Dim RForm As telroZo.Common.nedReports.nedReportForm
        Dim Sform As nedForm = Nothing
        Dim DPanel As nedFormPanel = Nothing
        Dim tRName As String = RName
        Dim tRVersion As Integer = RVersion

        If TypeOf (sender) Is Int64 Then
            RecordID = CType(sender, Int64)
            ParentID = 0
        Else
            If TypeOf (sender) Is nedForm Then
                Sform = CType(sender, nedForm)
            Else
                Sform = CType(CType(sender, nedFormPanel).FindForm, nedForm)
            End If
            ' If the BETEGFORGNAPLO panel exists but has no saved record, the user is warned and
            ' Nothing returns. If the panel is absent, RecordID and ParentID stay 0.
            If VizsglapNeeded And Sform IsNot Nothing Then
                DPanel = Sform.FindPanel("BETEGFORGNAPLO")
                If DPanel IsNot Nothing Then
                    If DPanel.RecordID > 0 Then
                        RecordID = Sform.RecID
                        ParentID = Sform.RecID
                    Else
                        NucleusApplication.ShowWarrning("Dokumentum írása", "A dokumentum készítése előtt a vizsgálati lapot el kell menteni!", Sform)
                        Return Nothing
                    End If
                End If
            Else
                RecordID = Sform.RecID
                ParentID = Sform.RecID
            End If
        End If

        ' Version 0 means the highest version with Status above 0, or 0 when none exists.
        If tRVersion = 0 Then tRVersion = CInt(If(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Coalesce(Max(Version),0) FROM Resources WHERE ResourceType='nedReport' AND ResourceName='{0}' and Status>0", tRName.Replace("'", "''"))), 0))

        RForm = NucleusApp.LaunchReport(tRName, tRVersion, RecordID, ParentID, ReportTitle, False)

        If RForm Is Nothing Then Return Nothing

        ' Fields are filled before the form is shown and registered with FormMgr.
        Dim FormData = CollectFormData(RForm.GetReportPanel, RForm.GetFormFields, RForm.Title, RForm.RecordID, RForm.RootID, RForm.ParentID)

        If FormData IsNot Nothing Then RForm.PopulateFormFields(FormData)

        RForm.Show()
        NucleusApp.FormMgr.Add(RForm)

        Return RForm
    End Function
    Friend Function OpenDocument(ID As Int64, NewParentID As Int64) As Boolean
        ' When no row exists, RRID is Nothing. That is not DBNull and converts to 0, so the method
        ' goes to OpenKarton.
        Dim RRID = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ReportRecordID FROM Dokumentumok WHERE ID={0}", ID))
        If Not IsDBNull(RRID) Then
            If CType(RRID, Int64) > 0 Then
                Dim RF = NucleusApp.OpenReport(ID, NewParentID, False)
                If TypeOf RF Is RTFDocument Then CType(RF, RTFDocument).ConfigureMenuItems(False, True, False)
                Return True
            Else
                ' A ReportRecordID of zero or less opens the card with the negated ID, so ID 42
                ' opens -42.
                Return OpenKarton(ID * -1)
            End If
        Else
            Return NucleusApplication.GetDocument(ID, True, Nothing)
        End If
    End Function

#End Region
End Class
