' PostitCtl is the note kept for patient root 55, sized from an anchor label. Expand shows a text
' box and a priority check box. Collapse stores the text as a Postit row under the patient,
' shrinks the note back to the anchor's size, and deletes the row when the text is empty.
Imports System.Windows.Forms
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>The small pickers and dialogs: the patient note kept under the patient.</summary>
<Collection("NucleusApp")>
Public Class PickersTests

    <Fact>
    Public Sub PostitNoteIsStoredUnderThePatientWithItsPriority()
        Dim app = NewTestDatabase()
        Dim anchor As New Label With {.Left = 2, .Top = 40, .Width = 16, .Height = 24}
        Using note As New PostitCtl(55, anchor)
            Assert.Equal("", note.GetPrio())
            note.Expand()
            note.Controls.OfType(Of TextBox)().Single().Text = "Penicillin allergia"
            ' Ticking the only check box in the flow panel stores the note's RecordKey as "A",
            ' which GetPrio then reports.
            note.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of CheckBox)().Single().Checked = True
            note.Collapse()
            Assert.Equal(anchor.Size, note.Size)
        End Using
        Dim row = app.DBConn.DBClient.RunSqlToRow("SELECT Parent, RecordKey, XML FROM Data WHERE Root=55 AND RecordType='Postit'")
        Assert.Equal(55L, CLng(row(0)))
        Assert.Equal("A", CStr(row(1)))
        Assert.Contains("Penicillin allergia", CStr(row(2)))

        ' Reopened, the note is urgent; emptied, it is deleted.
        Using note As New PostitCtl(55, anchor, 3.5D)
            Assert.Equal("A", note.GetPrio())
            note.Expand()
            note.Controls.OfType(Of TextBox)().Single().Text = ""
            note.Collapse()
            Assert.Equal("", note.GetPrio())
        End Using
        ' Collapsing the emptied note deleted its row, so no Postit rows remain.
        Assert.Equal(0L, Convert.ToInt64(app.DBConn.RunScalarQry("SELECT COUNT(*) FROM Data WHERE RecordType='Postit'")))
    End Sub

End Class
