Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The eBeutaló (electronic referral) search window: lists the referrals of the patient given
    ''' by TAJ; opening one raises <see cref="ShowRef"/> with its data in <see cref="SelectedBeut"/>,
    ''' <see cref="Bekuldo"/>, <see cref="BeutAdat"/>, <see cref="PacID"/> and <see cref="RefID"/>.
    ''' </summary>
    Public Class eBeutSearch
        Inherits nedForm

        Private ReadOnly _Panel As QueryPanel

        ''' <summary>Asks the program for a patient.</summary>
        Public Event SearchForPatient As EventHandler
        ''' <summary>A referral was chosen to be opened.</summary>
        Public Event ShowRef As EventHandler

        ''' <summary>Opens for the patient of <paramref name="taj"/> (searching when given).</summary>
        Public Sub New(eeszt As EESZTService, taj As String)
            MyBase.New("eBeutSearch", 1, "<nedForm Text=""EESZT eBeutaló keresés"" Width=""900"" Height=""600"" />", 0, 0, True, Nothing)
            Controls.Clear()
            _Panel = New QueryPanel(eeszt, "BQ", "TAJ:", True)
            AddHandler _Panel.PatientClicked, AddressOf AskPatient
            AddHandler _Panel.List.DoubleClick, Sub() If _Panel.Selected IsNot Nothing Then RaiseEvent ShowRef(Me, EventArgs.Empty)
            Controls.Add(_Panel)
            SetTAJ(taj, True)
        End Sub

        ''' <summary>Sets the TAJ searched for; with <paramref name="search"/> (and a TAJ) the search runs.</summary>
        Public Sub SetTAJ(taj As String, search As Boolean)
            If String.IsNullOrEmpty(taj) Then taj = EESZTFunctions.SearchPerson?.TAJ
            _Panel.Term = taj
            If search AndAlso Not String.IsNullOrEmpty(taj) Then _Panel.Search()
        End Sub

        ''' <summary>The EESZT identifier of the chosen referral ("" when none).</summary>
        Public ReadOnly Property SelectedBeut As String
            Get
                Return If(_Panel.Selected?.Attribute("EID")?.Value, "")
            End Get
        End Property

        ''' <summary>The referring doctor/institution of the chosen referral.</summary>
        Public ReadOnly Property Bekuldo As String
            Get
                Return If(_Panel.Selected?.Attribute("Bekuldo")?.Value, "")
            End Get
        End Property

        ''' <summary>The chosen referral's data (XML).</summary>
        Public ReadOnly Property BeutAdat As String
            Get
                Return If(_Panel.Selected?.ToString(), "")
            End Get
        End Property

        ''' <summary>The patient (root) of the searched TAJ; 0 when not known here.</summary>
        Public ReadOnly Property PacID As Long
            Get
                Return Person.GetID(If(_Panel.Selected?.Attribute("TAJ")?.Value, _Panel.Term))
            End Get
        End Property

        ''' <summary>The own record that sent or received the chosen referral; 0 when none.</summary>
        Public ReadOnly Property RefID As Long
            Get
                If SelectedBeut = "" Then Return 0
                Dim v = NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricScalar("SELECT RefID FROM EESZTTasks WHERE EID=@EID AND TaskType IN ('BS','BG') ORDER BY ID DESC", "@EID", SelectedBeut)
                Return If(v Is Nothing OrElse IsDBNull(v), 0L, Math.Abs(CLng(v)))
            End Get
        End Property

        Private Sub AskPatient(sender As Object, e As EventArgs)
            Dim ne As New nedEventArgs(EventTypes.ButtonClick)
            RaiseEvent SearchForPatient(Me, ne)
            Dim p = TryCast(ne.Content, Person)
            If Not ne.Cancel AndAlso p IsNot Nothing Then SetTAJ(p.TAJ, True)
        End Sub

    End Class

End Namespace
