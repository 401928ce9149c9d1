Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The EESZT helpers the front-ends share: whether EESZT is in use, whether the connection is
    ''' ready, and the sends started from the menus and tables.
    ''' </summary>
    Partial Public NotInheritable Class EESZTFunctions

        Friend Shared ReadOnly Instance As New EESZTFunctions

        Private Sub New()
        End Sub

        ''' <summary>The patient the next EESZT search is run for (set before the search windows open).</summary>
        Public Shared Property SearchPerson As Person

        ''' <summary>
        ''' EESZT is in use in this practice (its OTH identifier has six characters); with
        ''' <paramref name="showMessage"/> the user is told when not.
        ''' </summary>
        Public Shared Function EESZTEnabled(Optional showMessage As Boolean = False) As Boolean
            Dim oth = If(NucleusApplication.NucleusApp.SzolgaltatoAdatok?.OTHAzon, "")
            If oth.Length = 6 Then Return True
            If showMessage Then NucleusApplication.ShowWarrning("EESZT", "Az EESZT kapcsolat ebben a praxisban nincs beállítva (OTH azonosító).", Nothing)
            Return False
        End Function

        ''' <summary>
        ''' The connection has a valid login (with <paramref name="orvos"/> one of a doctor, as
        ''' the logged-in user must be: the practice's doctor (level 1) or a doctor, not an assistant); with
        ''' <paramref name="showMessage"/> the user is told why not.
        ''' </summary>
        Public Shared Function IsEESZTOK(eeszt As EESZTService, orvos As Boolean, owner As Object, showMessage As Boolean) As Boolean
            Dim msg As String = Nothing
            If eeszt Is Nothing OrElse Not eeszt.HasValidSAML Then
                msg = "Ehhez a művelethez be kell jelentkezni az EESZT rendszerbe."
            ElseIf orvos AndAlso NucleusApplication.NucleusApp.LoggedInUser?.UserLevel = Common.UserLevels.Asszisztens Then
                msg = "Ezt a műveletet csak orvos végezheti."
            ElseIf eeszt.BCPMode Then
                msg = "Az EESZT üzletmenet-folytonossági (BCP) módban működik; a művelet később hajtható végre."
            End If
            If msg IsNot Nothing AndAlso showMessage Then NucleusApplication.ShowWarrning("EESZT", msg, owner)
            If msg Is Nothing AndAlso showMessage AndAlso eeszt.SAMLExpirationWarrning Then
                NucleusApplication.ShowToast(TryCast(owner, Control), "Az EESZT bejelentkezés hamarosan lejár.", Nothing)
            End If
            Return msg Is Nothing
        End Function

        ''' <summary>Sets the patient the EESZT search windows look for.</summary>
        Public Shared Sub SetAzonForEESZTSearch(person As Person)
            SearchPerson = person
        End Sub

        ''' <summary>
        ''' Handler of the group prescription sender: queues the prescription (the sender list
        ''' item's Tag) for sending (task RS) and starts the queue.
        ''' </summary>
        Public Shared Sub SendEReceptEvnt(sender As Object, e As EventArgs)
            Dim id = CLng(If(TryCast(sender, ListViewItem)?.Tag, 0L))
            If id = 0 Then Return
            If Not EESZTService.QueueTask("RS", id, NucleusApplication.NucleusApp.LoggedInUser.Praxis) Then EESZTService.ReStartFailedTask("RS", id)
            EESZTService.Active?.ProcessTasks()
        End Sub

        ''' <summary>Starts the delete (BD) of the sent eReferral of the table's selected row.</summary>
        Public Shared Sub StartBeuDelete(eeszt As EESZTService, table As Control)
            Dim id = CLng(CallByName(table, "SelectedID", CallType.Get))
            Dim eid = EESZTService.EESZTGetEID("BS", id)
            If eid Is Nothing Then
                NucleusApplication.ShowWarrning("eBeutaló törlése", "A beutaló nincs beküldve az EESZT-be.", table)
            ElseIf IsEESZTOK(eeszt, True, table, True) Then
                eeszt.StartAsyncTask("BD", eid, id, table, False)
            End If
        End Sub

    End Class

End Namespace
