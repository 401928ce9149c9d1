Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The eKatalógus / eHR document search window: a tab per look-up (0 eKatalógus entries,
    ''' 1 eHR documents, 2 eRecept/dispensing) of the patient given by TAJ; the patient button
    ''' raises <see cref="SearchForPatient"/> (the handler returns the patient in the nedEventArgs).
    ''' </summary>
    Public Class eHRComm
        Inherits nedForm

        Private ReadOnly _Tabs As New TabControl With {.Dock = DockStyle.Fill}
        Private ReadOnly _Panels As New List(Of QueryPanel)

        ''' <summary>Asks the program for a patient.</summary>
        Public Event SearchForPatient As EventHandler

        ''' <summary>Opens on page <paramref name="page"/> for the patient of <paramref name="taj"/>.</summary>
        Public Sub New(eeszt As EESZTService, taj As String, page As Integer)
            MyBase.New("eHRComm", 1, "<nedForm Text=""EESZT eKatalógus és eHR dokumentum keresés"" Width=""900"" Height=""600"" />", 0, 0, True, Nothing)
            Controls.Clear()
            For Each p In {("KQ", "eKatalógus"), ("EQ", "eHR dokumentumok"), ("RQ", "eRecept kiváltások")}
                Dim qp As New QueryPanel(eeszt, p.Item1, "TAJ:", True)
                AddHandler qp.PatientClicked, AddressOf AskPatient
                AddHandler qp.List.DoubleClick, Sub() ShowItem(qp)
                _Panels.Add(qp)
                Dim tp As New TabPage(p.Item2)
                tp.Controls.Add(qp)
                _Tabs.TabPages.Add(tp)
            Next
            Controls.Add(_Tabs)
            SetTAJ(taj, page)
        End Sub

        ''' <summary>Switches to page <paramref name="page"/> and, with a TAJ (or the patient set for the search), searches.</summary>
        Public Sub SetTAJ(taj As String, page As Integer)
            If String.IsNullOrEmpty(taj) Then taj = EESZTFunctions.SearchPerson?.TAJ
            _Tabs.SelectedIndex = Math.Max(0, Math.Min(page, _Tabs.TabCount - 1))
            Dim qp = _Panels(_Tabs.SelectedIndex)
            For Each p In _Panels
                p.Term = taj
            Next
            If Not String.IsNullOrEmpty(taj) Then qp.Search()
        End Sub

        Private Sub AskPatient(sender As Object, e As EventArgs)
            Dim ne As New nedEventArgs(EventTypes.ButtonClick)
            RaiseEvent SearchForPatient(Me, ne)
            Dim p = TryCast(ne.Content, Person)
            If Not ne.Cancel AndAlso p IsNot Nothing Then SetTAJ(p.TAJ, _Tabs.SelectedIndex)
        End Sub

        Private Sub ShowItem(qp As QueryPanel)
            Dim it = qp.Selected
            If it Is Nothing Then Return
            NucleusApplication.ShowInfo(Text, String.Join("<br/>", it.Attributes().Select(Function(a) $"{a.Name.LocalName}: {a.Value}")), Me)
        End Sub

    End Class

End Namespace
