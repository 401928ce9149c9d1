Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' The drug finder: searches the drug table (GYOGYSZ) by name, TTT or ATC code. With a
    ''' target field (<see cref="TargetTB"/>, set from a prescription window) the
    ''' <see cref="B_Receptre"/> button or a double-click writes the chosen drug's TTT into it.
    ''' </summary>
    Partial Public Class GyogyszerKereso
        Inherits Form

        ''' <summary>The "to prescription" button (visible while a prescription field is the target).</summary>
        Public ReadOnly Property B_Receptre As New Button With {.Text = "Receptre", .Visible = False, .Dock = DockStyle.Right, .Width = 90}
        ''' <summary>The field that gets the chosen TTT code (Nothing = none).</summary>
        Public Property TargetTB As TextBox

        Private ReadOnly _Search As New TextBox With {.Dock = DockStyle.Fill}
        Private ReadOnly _List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False}

        ''' <summary>An empty finder.</summary>
        Public Sub New()
            Text = "Gyógyszer kereső"
            Size = New Size(760, 480)
            StartPosition = FormStartPosition.CenterScreen
            For Each c In {"TTT", "Név", "Kiszerelés", "ATC"}
                _List.Columns.Add(c, If(c = "Név", 330, 120))
            Next
            Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 26}
            Dim bKeres As New Button With {.Text = "Keresés", .Dock = DockStyle.Right, .Width = 90}
            top.Controls.AddRange({_Search, bKeres, B_Receptre})
            Controls.AddRange({_List, top})
            AddHandler bKeres.Click, Sub() Search(_Search.Text)
            AddHandler _Search.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Search(_Search.Text)
            AddHandler B_Receptre.Click, Sub() ToTarget()
            AddHandler _List.DoubleClick, Sub() ToTarget()
        End Sub

        ''' <summary>Lists the drugs whose name starts with, or whose TTT/ATC code is, <paramref name="text"/> (at most 500).</summary>
        Public Function Search(text As String) As Integer
            _List.Items.Clear()
            Dim t = If(text, "").Trim()
            If t = "" Then Return 0
            Dim rows = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable(
                "SELECT TOP (500) OEP_TTT, OEP_NEV, OEP_KSZ, OEP_ATC FROM GYOGYSZ WHERE OEP_NEV LIKE @Nev OR OEP_TTT=@Kod OR OEP_ATC LIKE @Atc ORDER BY OEP_NEV",
                "@Nev", t & "%", "@Kod", t, "@Atc", t & "%")
            If rows Is Nothing Then Return 0
            For Each r As DataRow In rows.Rows
                _List.Items.Add(New ListViewItem(r.ItemArray.Select(Function(v) If(IsDBNull(v), "", CStr(v))).ToArray()))
            Next
            Return _List.Items.Count
        End Function

        Private Sub ToTarget()
            If TargetTB Is Nothing OrElse TargetTB.IsDisposed OrElse _List.SelectedItems.Count = 0 Then Return
            TargetTB.Text = _List.SelectedItems(0).Text
            TargetTB.Focus()
            TargetTB.FindForm()?.Activate()
        End Sub

    End Class

End Namespace
