Imports telroZo.Common

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The window of a structured referral (the Data record of the OMSZ referral): its fields
    ''' and a send button that asks the program's callback (DoubleClick, Refer "send", Id = the
    ''' record) to submit it.
    ''' </summary>
    Public Class StructuredBEU
        Inherits Form

        ''' <summary>The referral's Data record.</summary>
        Public ReadOnly Property RecordID As Long

        ''' <summary>Shows referral record <paramref name="id"/>; the send button calls <paramref name="callback"/>.</summary>
        Public Sub New(id As Long, callback As EventHandler)
            RecordID = id
            Text = "Strukturált beutaló"
            Size = New Size(520, 380)
            StartPosition = FormStartPosition.CenterParent
            Dim list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
            list.Columns.Add("Mező", 150)
            list.Columns.Add("Érték", 320)
            Dim xml = NucleusApplication.NucleusApp.DBConn.GetDataXML(id)
            If Not String.IsNullOrEmpty(xml) Then
                For Each a In XElement.Parse(xml).Attributes()
                    list.Items.Add(New ListViewItem({a.Name.LocalName, a.Value}))
                Next
            End If
            Dim send As New Button With {.Text = "Beküldés az EESZT-be", .Dock = DockStyle.Bottom, .Height = 30}
            AddHandler send.Click, Sub()
                                       callback?.Invoke(Me, New nedEventArgs(EventTypes.DoubleClick, RecordID) With {.Refer = "send"})
                                       Close()
                                   End Sub
            Controls.Add(list)
            Controls.Add(send)
        End Sub

    End Class

End Namespace
