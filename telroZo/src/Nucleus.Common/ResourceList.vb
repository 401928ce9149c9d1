Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The choice of a document template (iratminta): the active latest version of each
    ''' Resources row of the given types, listed by title, with up to three extra buttons of the
    ''' caller's own. <see cref="ShowDlg"/> gives the chosen ResourceName, "SpecBtn1".."SpecBtn3"
    ''' for an extra button, "" when cancelled.
    ''' </summary>
    Partial Public Class ResourceList
        Inherits Form

        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False,
            .HideSelection = False, .HeaderStyle = ColumnHeaderStyle.None}
        Private ReadOnly _owner As Form
        Private _result As String = ""

        ''' <summary>
        ''' Builds the list.
        ''' </summary>
        ''' <param name="title">The window title.</param>
        ''' <param name="prompt">The text above the list.</param>
        ''' <param name="owner">The window the dialog belongs to (Nothing: none).</param>
        ''' <param name="types">The ResourceTypes, joined by "','" (e.g. "nedReport','RTFDoc").</param>
        ''' <param name="kind">1: only the templates written on an exam sheet (Status 1); 2: all active ones.</param>
        ''' <param name="specBtn1">Label of extra button 1 ("" or Nothing: none).</param>
        ''' <param name="specBtn2">Label of extra button 2.</param>
        ''' <param name="specBtn3">Label of extra button 3.</param>
        Public Sub New(title As String, prompt As String, owner As Form, types As String, kind As Integer,
                       Optional specBtn1 As String = "", Optional specBtn2 As String = "", Optional specBtn3 As String = "")
            Text = title
            _owner = owner
            Size = New Size(460, 520)
            StartPosition = If(owner Is Nothing, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            _list.Columns.Add("", 400)
            For Each r As DataRow In Templates(types, kind = 1, True).Rows
                _list.Items.Add(New ListViewItem(CStr(r("Title"))) With {.Tag = CStr(r("ResourceName"))})
            Next
            AddHandler _list.ItemActivate, Sub() Choose()
            Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
            Dim ok As New Button With {.Text = "Kiválaszt", .Width = 100}
            Dim cancel As New Button With {.Text = "Mégsem", .Width = 100, .DialogResult = DialogResult.Cancel}
            AddHandler ok.Click, Sub() Choose()
            bottom.Controls.AddRange({cancel, ok})
            Dim specs = {specBtn1, specBtn2, specBtn3}
            For i = specs.Length - 1 To 0 Step -1
                If String.IsNullOrEmpty(specs(i)) Then Continue For
                Dim name = "SpecBtn" & (i + 1)
                Dim b As New Button With {.Text = specs(i), .AutoSize = True, .Name = name}
                AddHandler b.Click, Sub()
                                        _result = name
                                        DialogResult = DialogResult.OK
                                    End Sub
                bottom.Controls.Add(b)
            Next
            CancelButton = cancel
            Controls.Add(_list)
            Controls.Add(bottom)
            Controls.Add(New Label With {.Text = prompt, .Dock = DockStyle.Top, .Height = 24, .Font = New Font(Font, FontStyle.Bold)})
        End Sub

        Private Sub Choose()
            If _list.SelectedItems.Count = 0 Then Return
            _result = CStr(_list.SelectedItems(0).Tag)
            DialogResult = DialogResult.OK
        End Sub

        ''' <summary>Shows the list; the chosen ResourceName, "SpecBtnN" for extra button N, "" when cancelled.</summary>
        Public Function ShowDlg() As String
            _result = ""
            If ShowDialog(_owner) <> DialogResult.OK Then Return ""
            Return _result
        End Function

        ''' <summary>
        ''' The templates of the types (joined by "','"): the latest active (Status &gt; 0) version
        ''' of each name, with its title (the XML's Title, else the name without "rtf_"), ordered by
        ''' title. Columns ResourceType, ResourceName, Version, Status, Title.
        ''' </summary>
        ''' <param name="onlySheet">Only the templates written on an exam sheet (Status 1).</param>
        ''' <param name="withSheet">The templates written on an exam sheet are listed as well.</param>
        Friend Shared Function Templates(types As String, onlySheet As Boolean, withSheet As Boolean) As DataTable
            Dim t As New DataTable
            For Each c In {"ResourceType", "ResourceName", "Title"}
                t.Columns.Add(c, GetType(String))
            Next
            t.Columns.Add("Version", GetType(Integer))
            t.Columns.Add("Status", GetType(Integer))
            Dim db = NucleusApplication.NucleusApp.DBConn?.DBClient
            If db Is Nothing Then Return t
            Dim names = If(types, "").Split({"','"}, StringSplitOptions.RemoveEmptyEntries)
            Dim args As New List(Of Object)
            For i = 0 To names.Length - 1
                args.Add("@T" & i) : args.Add(names(i))
            Next
            If names.Length = 0 Then Return t
            Dim rows = db.RunSqlToTable("SELECT R.ResourceType, R.ResourceName, R.Version, R.Status, R.XML FROM Resources R WHERE R.ResourceType IN (" &
                String.Join(",", Enumerable.Range(0, names.Length).Select(Function(i) "@T" & i)) & ") AND R.Status>0 AND R.Version=" &
                "(SELECT MAX(X.Version) FROM Resources X WHERE X.ResourceType=R.ResourceType AND X.ResourceName=R.ResourceName AND X.Status>0)", args.ToArray())
            If rows Is Nothing Then Return t
            For Each r As DataRow In rows.Rows
                Dim status = CInt(r("Status"))
                If onlySheet AndAlso status <> 1 Then Continue For
                If Not withSheet AndAlso status = 1 Then Continue For
                Dim name = CStr(r("ResourceName"))
                t.Rows.Add(CStr(r("ResourceType")), name, TemplateTitle(name, If(IsDBNull(r("XML")), "", CStr(r("XML")))), CInt(r("Version")), status)
            Next
            t.DefaultView.Sort = "Title"
            Return t.DefaultView.ToTable()
        End Function

        ''' <summary>The title of a template: its XML root's Title attribute, else its name without the "rtf_" prefix.</summary>
        Friend Shared Function TemplateTitle(name As String, xml As String) As String
            If xml.TrimStart().StartsWith("<") Then
                Try
                    Dim title = XElement.Parse(xml).Attribute("Title")?.Value
                    If Not String.IsNullOrEmpty(title) Then Return title
                Catch ex As System.Xml.XmlException
                End Try
            End If
            Return If(name.StartsWith("rtf_", StringComparison.OrdinalIgnoreCase), name.Substring(4), name)
        End Function

    End Class

End Namespace
