Imports telroZo.Common
Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Text macros (makrók): named texts kept as Data rows (RecordType 'Makro', RecordKey the
    ''' name, Version the bits of the sheets it is offered on: 1 master sheet, 2 exam sheet; the
    ''' text in the record's MAKRO attribute) or, in the MD front-end, in the user's dictionary
    ''' (NucleusApplication.SzotarTable, Name 'Makro', Code the name, Value the text).
    ''' </summary>
    Public Module MacroFunctions

        ''' <summary>The text of the macro called <paramref name="name"/>; "" when there is none.</summary>
        Public Function GetMakroText(name As String) As String
            Dim app = NucleusApplication.NucleusApp
            If app.DBConn Is Nothing Then Return ""
            Dim xml = app.DBConn.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE RecordType='Makro' AND RecordKey=@Key ORDER BY ID DESC", "@Key", If(name, ""))
            If xml IsNot Nothing AndAlso Not IsDBNull(xml) Then Return NucleusApplication.XmlAttr(CStr(xml), "MAKRO")
            If String.IsNullOrEmpty(app.SzotarTable) Then Return ""
            Return If(Sablonok.GetListItem("Makro", name, True), "")
        End Function

        ''' <summary>
        ''' The callback of the macro lists (a <see cref="nedPopup"/>): the texts of the picked
        ''' macros, one per line, go into the list's field (a button's: the field of its panel): at the caret (the field itself or the
        ''' text box in focus inside it), or in place of its text when the popup's action is a
        ''' filling one on a text box; then the popup closes.
        ''' </summary>
        Public Sub ProcessMakro(sender As Object, e As EventArgs)
            Dim popup = TryCast(sender, nedPopup)
            If popup Is Nothing Then Return
            Dim picks As IEnumerable(Of String) = popup.GetSelectionResult()
            Dim d = TryCast(TryCast(e, nedEventArgs)?.Details, Object())
            If Not picks.Any() AndAlso d IsNot Nothing AndAlso d.Length > 2 Then picks = {CStr(d(2))}
            Dim text = String.Join(vbCrLf, picks.Select(Function(p) GetMakroText(p)).Where(Function(t) t <> ""))
            If text <> "" Then
                Dim target = popup.GetTargetCtl()
                ' A macro button's macros go into the text box of its panel.
                Dim box = TextTarget(If(TypeOf target Is ButtonBase, target.Parent, target))
                Const inserts = nedPopup.SelectionAction.InsertToCursor Or nedPopup.SelectionAction.Insert Or nedPopup.SelectionAction.SelectisInsert
                If box Is Nothing Then
                    popup.ApplySelection(text)
                ElseIf box Is target AndAlso (popup.Action And inserts) = 0 AndAlso (popup.Action And nedPopup.SelectionAction.FillText) <> 0 Then
                    box.Text = text
                Else
                    box.SelectedText = text
                End If
            End If
            popup.SetProcessed()
        End Sub

        ''' <summary>The text box a macro goes into: the control itself, the one in focus inside it, or its first one.</summary>
        Private Function TextTarget(c As Control) As TextBoxBase
            If c Is Nothing Then Return Nothing
            If TypeOf c Is TextBoxBase Then Return CType(c, TextBoxBase)
            Dim active = TryCast(c, ContainerControl)?.ActiveControl
            While TypeOf active Is ContainerControl AndAlso Not TypeOf active Is TextBoxBase
                active = CType(active, ContainerControl).ActiveControl
            End While
            If TypeOf active Is TextBoxBase Then Return CType(active, TextBoxBase)
            For Each child As Control In c.Controls
                Dim t = TextTarget(child)
                If t IsNot Nothing Then Return t
            Next
            Return Nothing
        End Function

    End Module

End Namespace
