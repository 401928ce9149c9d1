Imports telroZo.Common.nedForms
Imports SablonLista = telroZo.Nucleus.Common.Sablonok
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' The settings window of the prescription templates: named prescriptions (drug, dosage,
    ''' legal title, BNO …) kept as the Lists items of "ReceptSablon" (Code the name, Value the
    ''' prescription's XML), made, edited in the prescription window and deleted here.
    ''' </summary>
    Partial Public Class ReceptSablon
        Inherits Form

        ''' <summary>The Lists name of the prescription templates.</summary>
        Public Const ListName As String = "ReceptSablon"

        Private ReadOnly _Callback As EventHandler
        Private ReadOnly _List As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}

        ''' <summary>
        ''' The window; <paramref name="f2Callback"/> receives the picks of the F2 popups of the
        ''' prescription window (the BNO options, Lists "ReceptBNOOpciok").
        ''' </summary>
        Public Sub New(f2Callback As EventHandler)
            _Callback = f2Callback
            Text = "Recept sablonok"
            Size = New Size(420, 360)
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False : MaximizeBox = False
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 120, .FlowDirection = FlowDirection.TopDown}
            Dim bNew As New Button With {.Text = "Új sablon", .Width = 110}
            Dim bEdit As New Button With {.Text = "Módosítás", .Width = 110}
            Dim bDel As New Button With {.Text = "Törlés", .Width = 110}
            Dim bClose As New Button With {.Text = "Bezárás", .Width = 110, .DialogResult = DialogResult.Cancel}
            bar.Controls.AddRange({bNew, bEdit, bDel, bClose})
            Controls.AddRange({_List, bar})
            CancelButton = bClose
            AddHandler bNew.Click, Sub() NewSablon()
            AddHandler bEdit.Click, Sub() EditSablon(TryCast(_List.SelectedItem, String))
            AddHandler _List.DoubleClick, Sub() EditSablon(TryCast(_List.SelectedItem, String))
            AddHandler bDel.Click, Sub() DeleteSablon(TryCast(_List.SelectedItem, String))
            LoadList()
        End Sub

        Private Sub LoadList()
            _List.Items.Clear()
            _List.Items.AddRange(SablonLista.GetList(ListName).ToArray())
        End Sub

        Private Sub NewSablon()
            Dim name = New TextBoxDlg().ShowDialog("Új recept sablon", "Kérem adja meg a sablon nevét:", "CCCCCCCCCCCCCCCCCCCCCCCCC", "")
            If String.IsNullOrEmpty(name) Then Return
            If SablonLista.GetListItem(ListName, name) IsNot Nothing Then
                NucleusApplication.ShowWarrning(Text, "Ilyen nevű sablon már van.", Me)
                Return
            End If
            Edit(name, Nothing)
        End Sub

        Private Sub EditSablon(name As String)
            If name IsNot Nothing Then Edit(name, SablonLista.GetListItem(ListName, name))
        End Sub

        ''' <summary>Edits template <paramref name="name"/> (<paramref name="xml"/> Nothing: a new one) in the prescription window and stores it when saved.</summary>
        Private Sub Edit(name As String, xml As String)
            Dim app = NucleusApplication.NucleusApp
            Dim r As New nedRecept(0, 0, 0, Nothing, xml, Today.ToString("yyyyMMdd"), "", app.PuphaDBDate)
            Using dlg As New nedReceptForm($"Recept sablon: {name}", app.GUI.DPIScale, True, r, Nothing, True)
                dlg.PopulateData()
                AddHandler dlg.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
                AddHandler dlg.BNO_F2Pressed, AddressOf BNOOptions
                Dim res = dlg.ShowDialog(Me)
                RemoveHandler dlg.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
                RemoveHandler dlg.BNO_F2Pressed, AddressOf BNOOptions
                If res <> DialogResult.OK Then Return
            End Using
            SablonLista.AddOrUpdateSablonItem(0, ListName, "CodedItem", name, r.CreateXML())
            LoadList()
            _List.SelectedItem = name
        End Sub

        Private Sub DeleteSablon(name As String)
            If name Is Nothing OrElse Not NucleusApplication.ShowYesNoQuestion(Text, $"Törli a(z) {name} sablont?", Me) Then Return
            NucleusApplication.NucleusApp.DBConn?.DBClient.RunParametricSql("DELETE FROM Lists WHERE Name=@N AND Code=@C", "@N", ListName, "@C", name)
            LoadList()
        End Sub

        ''' <summary>F2 in the BNO field: the BNO options (Lists "ReceptBNOOpciok") as a popup whose pick goes into the field.</summary>
        Private Sub BNOOptions(sender As Object, e As KeyEventArgs)
            Dim lst = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToList("SELECT Code FROM Lists WHERE Name=@N ORDER BY Code", "@N", "ReceptBNOOpciok")
            If lst IsNot Nothing AndAlso lst.Count > 0 Then
                NucleusApplication.ShowPopup(nedPopup.ListMode.SimpleList, lst, CType(sender, Control), nedPopup.SelectionAction.SetTextField, _Callback)
            End If
        End Sub

    End Class

End Namespace
