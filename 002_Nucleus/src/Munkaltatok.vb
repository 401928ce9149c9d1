' Implements a reusable employer picker over the Data and Kartonok tables, with optional new and
' delete buttons. ShowDlg shows it modally and returns SELECTED: a record ID, -1 for a new
' employer, or 0 for none. On the first Load it builds the columns and fills the list, and later
' shows reuse the hidden instance until Reset is called. Selecting a row, double-clicking one, the
' search box and deletion all update SELECTED and pass the chosen or fallback employer to
' CO.SetActiveMunkaltato.
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

Public Class Munkaltatok
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    Private Initialized As Boolean = False
    ''' <summary>
    ''' Holds 0 for no choice, -1 when the new button was pressed, or the ID of the chosen employer.
    ''' </summary>
    Private SELECTED As Integer = 0

    ''' <summary>
    ''' The new and delete buttons appear only when ShowCtl is True, and the call blocks until the
    ''' dialog closes.
    ''' </summary>
    Public Function ShowDlg(Optional ShowCtl As Boolean = False) As Long
        B_TorlMunkaltato.Visible = ShowCtl
        B_UjMunkaltato.Visible = ShowCtl
        Me.ShowDialog()
        Return SELECTED
    End Function

    Private Sub Munkaltatok_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AKT_MUNK.Text = CO.ActiveMunkaltatoName
        If Not Initialized Then
            MunkaltatokList.Columns.Clear()
            ' The ID column has zero width, so it stays hidden, but every handler reads the ID
            ' back from its Text or SubItems(0).
            MunkaltatokList.Columns.Add("ID", 0, HorizontalAlignment.Right)
            ' The three visible columns take 21, 32 and 43 percent of the list width, which adds
            ' up to 96 percent.
            MunkaltatokList.Columns.Add("Rövid név", CInt(MunkaltatokList.Width * 0.21), HorizontalAlignment.Left)
            MunkaltatokList.Columns.Add("Munkáltató neve", CInt(MunkaltatokList.Width * 0.32), HorizontalAlignment.Left)
            MunkaltatokList.Columns.Add("Központi telephely címe", CInt(MunkaltatokList.Width * 0.43), HorizontalAlignment.Left)
            UpdateMunkaltatokList()
            Initialized = True
        End If
    End Sub

    Private Sub UpdateMunkaltatokList()
        ' The LEFT JOIN keeps employers with no 'Székhely' address row, leaving CIM as DBNull.
        Dim SQL = "SELECT D.ID,D.RecordKey,D.XML,K.Status,D2.XML CIM FROM Data D INNER JOIN Kartonok K ON D.ID=K.RecordID AND K.Type='Munkáltató' LEFT JOIN Data D2 ON D.ID=D2.Root AND D2.RecordType='Cim' And D2.RecordKey='Székhely'"
        If CB_ShowAll.Checked Then
            SQL &= " ORDER BY D.RecordKey"
        Else
            ' Without the show-all box, only rows with Status 0 are listed.
            SQL &= " WHERE K.Status=0 ORDER BY D.RecordKey"
        End If
        Dim DT = NucleusApp.DBConn.RunSqlToTable(SQL)
        If DT IsNot Nothing Then
            Dim Values(3) As String
            MunkaltatokList.BeginUpdate()
            MunkaltatokList.Items.Clear()
            ' Clearing the search box raises TextChanged, but the list is already empty, so that
            ' search selects nothing.
            MNKSRCH.Text = ""
            For Each DR As DataRow In DT.Rows
                Values(0) = CStr(DR(0))
                ' The short-name column takes the ROV_NEV attribute from the record's XML, and the
                ' name column takes RecordKey.
                Values(1) = XmlFunctions.GetXMLAttribute(CStr(DR(2)), "ROV_NEV")
                Values(2) = CStr(DR(1))
                If Not IsDBNull(DR(4)) Then
                    Values(3) = XmlFunctions.GetCim(CStr(DR(4)))
                Else
                    Values(3) = ""
                End If
                Dim LI As New ListViewItem(Values)
                ' Rows with Status 1 appear when show-all is checked, drawn with a dark grey
                ' background and white text.
                If DR(3) = 1 Then
                    LI.BackColor = Color.DarkGray
                    LI.ForeColor = Color.White
                End If
                MunkaltatokList.Items.Add(LI)
            Next
            MunkaltatokList.EndUpdate()
            DT.Clear()
            DT.Dispose()
        End If
    End Sub

    Public Sub Reset()
        ' Makes the next Load rebuild the columns and run the query again, and otherwise the
        ' reused instance keeps its old list.
        Initialized = False
    End Sub

    ''' <summary>
    ''' Closing with the window button or by setting DialogResult only hides the form, so the
    ''' instance and its list survive for the next ShowDlg (a dialog's own closing hides it, and
    ''' only that closing lets Mono enable again the windows the dialog disabled). Only the window
    ''' button resets the returned value to 0 and cancels (a DialogResult of OK, which Mono also
    ''' reports as the user's closing, keeps it).
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.None Then
            e.Cancel = Not Modal
            If e.CloseReason = CloseReason.UserClosing AndAlso Visible AndAlso DialogResult <> DialogResult.OK Then
                SELECTED = 0
                DialogResult = DialogResult.Cancel
            End If
            If Not Modal Then Hide()
        Else
            MyBase.OnFormClosing(e)
        End If
    End Sub

    Private Sub B_UjMunkaltato_Click(sender As Object, e As EventArgs) Handles B_UjMunkaltato.Click
        SELECTED = -1
        DialogResult = DialogResult.OK
    End Sub

    Private Sub B_TorlMunkaltato_Click(sender As Object, e As EventArgs) Handles B_TorlMunkaltato.Click
        Dim ID As Long
        If MunkaltatokList.SelectedItems.Count = 0 Then Exit Sub
        If Long.TryParse(MunkaltatokList.SelectedItems(0).SubItems(0).Text, ID) Then
            ' Deletion is refused if any Kartonok row has this ID as its ExtraID.
            If NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Top(1) 1 FROM Kartonok WHERE ExtraID={0}", ID)) IsNot Nothing Then
                MsgBox("Ehhez a munkáltatóhoz már lett munkavállaló rögzítve, így nem törölhető!", MsgBoxStyle.Information, "Munkáltatók törlése")
                Exit Sub
            End If
            If MsgBox("Biztos, hogy törölni akarja a kiválasztott munkáltatót?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                DataModel.Data.DeleteAll(ID)
                NucleusApp.DBConn.RunSqlCmd(String.Format("DELETE FROM Kartonok WHERE RecordID={0}", ID))
                UpdateMunkaltatokList()
                ' Another employer becomes active, taken from whichever 'Munkáltató' row the query
                ' returns first. When none is left, the query gives Nothing, CLng turns it into 0,
                ' and the label is cleared.
                CO.ActiveMunkaltatoID = CLng(NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM KARTONOK WHERE Type='Munkáltató'"))
                If CO.ActiveMunkaltatoID > 0 Then
                    CO.SetActiveMunkaltato(CO.ActiveMunkaltatoID, CStr(NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey From Data WHERE ID={CO.ActiveMunkaltatoID}")))
                    AKT_MUNK.Text = CO.ActiveMunkaltatoName
                Else
                    AKT_MUNK.Text = ""
                End If
            End If
        End If
    End Sub

    Private Sub B_Megnyit_Click(sender As Object, e As EventArgs) Handles MunkaltatokList.DoubleClick
        If MunkaltatokList.SelectedItems.Count > 0 Then
            Dim LI As ListViewItem = MunkaltatokList.SelectedItems.Item(0)
            ' Double-clicking a row chooses it and closes the dialog with OK.
            SELECTED = CInt(CLng(LI.Text))
            DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub MunkaltatokList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MunkaltatokList.SelectedIndexChanged
        If MunkaltatokList.SelectedItems.Count > 0 Then
            ' Each change of selection sets the active employer at once, even if the dialog is
            ' later cancelled. The window button resets only SELECTED.
            SELECTED = CInt(MunkaltatokList.SelectedItems(0).Text)
            AKT_MUNK.Text = CStr(MunkaltatokList.SelectedItems(0).SubItems(2).Text)
            CO.SetActiveMunkaltato(CLng(MunkaltatokList.SelectedItems(0).SubItems(0).Text), CStr(MunkaltatokList.SelectedItems(0).SubItems(2).Text))
        End If
    End Sub

    Private Sub B_OK_Click(sender As Object, e As EventArgs) Handles B_OK.Click
        If MunkaltatokList.SelectedItems.Count > 0 Then
            SELECTED = CInt(MunkaltatokList.SelectedItems(0).Text)
        Else
            ' OK with no selected row returns 0.
            SELECTED = 0
        End If
        DialogResult = DialogResult.OK
    End Sub

    Private Sub CB_ShowAll_CheckedChanged(sender As Object, e As EventArgs) Handles CB_ShowAll.CheckedChanged
        UpdateMunkaltatokList()
    End Sub

    Private Sub MNKSRCH_TextChanged(sender As Object, e As EventArgs) Handles MNKSRCH.TextChanged
        Dim SRCH As String = MNKSRCH.Text.ToLower
        For I As Integer = 0 To MunkaltatokList.Items.Count - 1
            ' The match is a case-insensitive prefix of the short name or the name, with double
            ' quotes removed. An empty search matches the first row.
            If MunkaltatokList.Items(I).SubItems(1).Text.ToLower.Replace("""", "").StartsWith(SRCH) OrElse MunkaltatokList.Items(I).SubItems(2).Text.ToLower.Replace("""", "").StartsWith(SRCH) Then
                ' Only the first match is selected, and selecting it raises SelectedIndexChanged,
                ' which makes that employer active.
                MunkaltatokList.Items(I).Selected = True
                MunkaltatokList.EnsureVisible(I)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The instance is reused, so each activation scrolls the selected row back into view.
    ''' </summary>
    Private Sub Munkaltatok_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        If MunkaltatokList.SelectedIndices.Count > 0 Then
            MunkaltatokList.EnsureVisible(MunkaltatokList.SelectedIndices.Item(0))
        End If
    End Sub
End Class
