Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The search strip of the EESZT look-up windows: a search term (TAJ or text), an optional
    ''' patient-finder button, and the list the answer's &lt;Item&gt; elements fill (one column per
    ''' attribute, the item's attributes in its Tag).
    ''' </summary>
    Public Class QueryPanel
        Inherits Panel

        Private ReadOnly _EESZT As EESZTService
        Private ReadOnly _Term As New TextBox With {.Width = 160}
        Private ReadOnly _Status As New Label With {.AutoSize = True, .Padding = New Padding(8, 6, 0, 0)}

        ''' <summary>The query kind sent to EESZT.</summary>
        Public Property QueryType As String
        ''' <summary>The answer list.</summary>
        Public ReadOnly Property List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False}
        ''' <summary>Raised by the patient button.</summary>
        Public Event PatientClicked As EventHandler

        ''' <summary>A strip for query <paramref name="queryType"/>; with <paramref name="patientButton"/> a patient-finder button.</summary>
        Public Sub New(eeszt As EESZTService, queryType As String, caption As String, patientButton As Boolean)
            _EESZT = eeszt
            Me.QueryType = queryType
            Dock = DockStyle.Fill
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
            bar.Controls.Add(New Label With {.Text = caption, .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
            bar.Controls.Add(_Term)
            If patientButton Then
                Dim pb As New Button With {.Text = "Beteg...", .AutoSize = True}
                AddHandler pb.Click, Sub() RaiseEvent PatientClicked(Me, EventArgs.Empty)
                bar.Controls.Add(pb)
            End If
            Dim sb As New Button With {.Text = "Keresés", .AutoSize = True}
            AddHandler sb.Click, Sub() Search()
            bar.Controls.Add(sb)
            bar.Controls.Add(_Status)
            Controls.Add(List)
            Controls.Add(bar)
        End Sub

        ''' <summary>The search term.</summary>
        Public Property Term As String
            Get
                Return _Term.Text.Trim()
            End Get
            Set(value As String)
                _Term.Text = If(value, "")
            End Set
        End Property

        ''' <summary>The attributes of the selected answer item (Nothing when none is selected).</summary>
        Public ReadOnly Property Selected As XElement
            Get
                Return If(List.SelectedItems.Count = 0, Nothing, TryCast(List.SelectedItems(0).Tag, XElement))
            End Get
        End Property

        ''' <summary>Sends the query with the term (and the extra attribute pairs) and lists the answer; False on error.</summary>
        Public Function Search(ParamArray extra() As Object) As Boolean
            List.Items.Clear()
            If Not EESZTFunctions.IsEESZTOK(_EESZT, False, FindForm(), True) Then Return False
            Cursor = Cursors.WaitCursor
            Try
                Dim ans = _EESZT.Query(QueryType, New Object() {"Term", Term}.Concat(extra).ToArray())
                Dim items = ans.Elements("Item").ToList()
                List.Columns.Clear()
                If items.Count > 0 Then
                    For Each a In items(0).Attributes()
                        List.Columns.Add(a.Name.LocalName, 120)
                    Next
                End If
                For Each it In items
                    Dim lvi As New ListViewItem(it.Attributes().Select(Function(a) a.Value).ToArray()) With {.Tag = it}
                    List.Items.Add(lvi)
                Next
                _Status.Text = $"{items.Count} találat"
                Return True
            Catch ex As Exception
                _Status.Text = "Hiba: " & ex.Message
                Return False
            Finally
                Cursor = Cursors.Default
            End Try
        End Function

    End Class

    ''' <summary>A plain look-up window around a <see cref="QueryPanel"/>.</summary>
    Friend Class QueryListForm
        Inherits Form

        Public ReadOnly Property Panel As QueryPanel

        Public Sub New(eeszt As EESZTService, title As String, queryType As String, caption As String)
            Text = title
            Size = New Size(800, 500)
            StartPosition = FormStartPosition.CenterParent
            Panel = New QueryPanel(eeszt, queryType, caption, False)
            Controls.Add(Panel)
        End Sub

    End Class

End Namespace
