Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The choice of a document template (iratminta) in a tree: the templates of the given
    ''' Resources types (<see cref="ResourceList.Templates"/>) under a node per type. <see cref="ShowDlg"/>
    ''' gives the chosen template's name and version.
    ''' </summary>
    Partial Public Class TreeViewDlg
        Inherits Form

        Private ReadOnly _tree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False, .FullRowSelect = True}
        Private _result As Tuple(Of String, Integer)

        ''' <summary>
        ''' Builds the tree.
        ''' </summary>
        ''' <param name="title">The window title.</param>
        ''' <param name="prompt">The text above the tree (HTML: &lt;b&gt; makes it bold).</param>
        ''' <param name="size">The window size.</param>
        ''' <param name="types">The ResourceTypes, joined by "','" (e.g. "nedReport','RTFDoc").</param>
        ''' <param name="onlySheet">Only the templates written on an exam sheet (Resources Status 1), as for referrals.</param>
        ''' <param name="withSheet">The templates written on an exam sheet are listed too (the dialog is opened from a sheet).</param>
        Public Sub New(title As String, prompt As String, size As Size, types As String, onlySheet As Boolean, withSheet As Boolean)
            Text = title
            Me.Size = size
            StartPosition = FormStartPosition.CenterScreen
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            Dim bold = If(prompt, "").IndexOf("<b>", StringComparison.OrdinalIgnoreCase) >= 0
            Dim lbl As New Label With {.Text = NucleusApplication.HtmlToText(If(prompt, "")), .Dock = DockStyle.Top, .Height = 24}
            If bold Then lbl.Font = New Font(Font, FontStyle.Bold)
            For Each r As DataRow In ResourceList.Templates(types, onlySheet, withSheet OrElse onlySheet).Rows
                Dim type = CStr(r("ResourceType"))
                Dim node = If(_tree.Nodes(type), _tree.Nodes.Add(type, If(type = "nedReport", "Nyomtatványok", If(type = "RTFDoc", "Dokumentumok", type))))
                node.Nodes.Add(New TreeNode(CStr(r("Title"))) With {.Tag = Tuple.Create(CStr(r("ResourceName")), CInt(r("Version")))})
            Next
            _tree.ExpandAll()
            AddHandler _tree.NodeMouseDoubleClick, Sub() Choose()
            AddHandler _tree.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then Choose()
                                      End Sub
            Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
            Dim ok As New Button With {.Text = "Kiválaszt", .Width = 100}
            Dim cancel As New Button With {.Text = "Mégsem", .Width = 100, .DialogResult = DialogResult.Cancel}
            AddHandler ok.Click, Sub() Choose()
            bottom.Controls.AddRange({cancel, ok})
            CancelButton = cancel
            Controls.Add(_tree)
            Controls.Add(bottom)
            Controls.Add(lbl)
        End Sub

        Private Sub Choose()
            Dim t = TryCast(_tree.SelectedNode?.Tag, Tuple(Of String, Integer))
            If t Is Nothing Then Return
            _result = t
            DialogResult = DialogResult.OK
        End Sub

        ''' <summary>Shows the tree; the chosen template's (ResourceName, Version), Nothing when cancelled.</summary>
        Public Function ShowDlg() As Tuple(Of String, Integer)
            _result = Nothing
            If ShowDialog() <> DialogResult.OK Then Return Nothing
            Return _result
        End Function

    End Class

End Namespace
