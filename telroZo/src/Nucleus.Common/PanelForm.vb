Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' One panel (Resources 'nedPanel') opened as a window of its own over one record, such as a
    ''' card's summary.
    ''' </summary>
    Public NotInheritable Class PanelForm

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Shows the panel <paramref name="panelName"/> filled from the Data record recID (0: a new
        ''' record) and, on OK, saves it under <paramref name="root"/> (its Root and Parent). A panel
        ''' whose definition names no record type saves as the panel's name in capitals.
        ''' </summary>
        Public Shared Sub OpenPanelForm(title As String, panelName As String, recID As Long, root As Long)
            Dim app = NucleusApplication.NucleusApp
            If app.DBConn Is Nothing Then Return
            Using dlg As New PanelDialog(title, panelName, root, app.ExtCallBackHandler, True, app.GUI.KartScale, app.GUI.DPIScale)
                Dim p = dlg.GetDialogPanel()
                If p.RecordType = "" Then p.RecordType = panelName.ToUpperInvariant()
                If recID > 0 Then
                    p.RecordID = recID
                    p.PopulatePanel(app.DBConn.GetDataXML($"ID={recID}"))
                End If
                If dlg.ShowDialog() = DialogResult.OK Then app.SavePanelToDB(p, root, root)
            End Using
        End Sub

    End Class

End Namespace
