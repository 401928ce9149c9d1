Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The appointment search (EPU v2) for a referral: lists the free slots of a specialty
    ''' (KGY code) and books the chosen one for the patient; the booking is in
    ''' <see cref="Idopont"/>, its institution code in <see cref="NEAK9"/> and its text in
    ''' <see cref="FormattedText"/>.
    ''' </summary>
    Public Class EPUv2IdoSearch
        Inherits Form

        Private ReadOnly _EESZT As EESZTService
        Private ReadOnly _Root As Long
        Private ReadOnly _RefID As Long
        Private ReadOnly _Panel As QueryPanel

        ''' <summary>The institution (NEAK 9-character code) of the booked slot; "" when none was booked.</summary>
        Public Property NEAK9 As String = ""
        ''' <summary>The booking as text for the referral; Nothing when none was booked.</summary>
        Public Property FormattedText As String
        ''' <summary>The booked slot (its XML element); Nothing when none.</summary>
        Public Property Idopont As Object

        ''' <summary>A search for patient <paramref name="root"/>; <paramref name="refID"/> is the sent referral (-1: not yet sent).</summary>
        Public Sub New(eeszt As EESZTService, root As Long, refID As Long)
            _EESZT = eeszt
            _Root = root
            _RefID = refID
            Text = "Időpontok keresése"
            Size = New Size(800, 500)
            StartPosition = FormStartPosition.CenterParent
            _Panel = New QueryPanel(eeszt, "IQ", "Szakma (KGY kód):", False)
            Dim book As New Button With {.Text = "Foglalás", .Dock = DockStyle.Bottom, .Height = 30}
            AddHandler book.Click, AddressOf BookSlot
            Controls.Add(_Panel)
            Controls.Add(book)
        End Sub

        ''' <summary>Opens the search for specialty <paramref name="kgyKod"/>.</summary>
        Public Overloads Function ShowDialog(kgyKod As String) As DialogResult
            _Panel.Term = kgyKod
            AddHandler Shown, Sub() If _Panel.Term <> "" Then _Panel.Search()
            Return ShowDialog()
        End Function

        Private Sub BookSlot(sender As Object, e As EventArgs)
            Dim slot = _Panel.Selected
            If slot Is Nothing Then Return
            Dim eid = If(_RefID > 0, EESZTService.EESZTGetEID("BS", _RefID), Nothing)
            Try
                Dim ans = _EESZT.Query("IF", "Slot", slot.Attribute("ID")?.Value, "TAJ", Person.GetTAJ(_Root), "EID", eid)
                Dim booked = If(ans.Element("Item"), slot)
                Idopont = booked
                NEAK9 = If(booked.Attribute("NEAK9")?.Value, "")
                FormattedText = $"Foglalt időpont: {booked.Attribute("Idopont")?.Value} {booked.Attribute("Intezmeny")?.Value} {booked.Attribute("Hely")?.Value}".Trim()
                DialogResult = DialogResult.OK
            Catch ex As Exception
                NucleusApplication.ShowError(Text, ex.Message, Me)
            End Try
        End Sub

        ''' <summary>Links the sent referral <paramref name="eid"/> to the booking <paramref name="idopont"/> (from the search).</summary>
        Public Shared Sub UpdtBeuID(eeszt As EESZTService, idopont As Object, eid As String)
            Dim slot = TryCast(idopont, XElement)
            If slot Is Nothing OrElse String.IsNullOrEmpty(eid) OrElse Not EESZTFunctions.IsEESZTOK(eeszt, False, Nothing, False) Then Return
            Try
                eeszt.Query("IU", "Slot", slot.Attribute("ID")?.Value, "EID", eid)
            Catch ex As Exception
                NucleusApplication.NucleusApp.AddLogEntry(2, "EESZT időpont frissítés: " & ex.Message)
            End Try
        End Sub

    End Class

End Namespace
