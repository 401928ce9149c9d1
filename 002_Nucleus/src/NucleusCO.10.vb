' Builds the pick list for a field's F1 lookup and shows it in a popup. F1Lists first calls
' NucleusApp.Sablonok with the field's source name. If that returns False on a nedFormPanel, it
' runs a query chosen by the source name, many of them filtered by the text typed so far or by the
' selected list-view row. If no list results, it falls back to the generic LISTS table, where the
' list's ListType decides which columns come back. The XML helpers read records stored under the
' form's master card, and ReportF2 offers a fixed list for inserting into report text.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusCO

  ''' <summary>
  ''' e.Source names the list to build and e.Target is the field that gets the popup; leaving early
  ''' while a popup is open keeps a second one from stacking on it.
  ''' </summary>
  Private Sub F1Lists(tPanel As Object, tForm As Object, e As oEventArgs)
    If NucleusApplication.IsPopupVisible Then Exit Sub
    Dim datalist As List(Of String) = Nothing
    Dim datatbl As String
    Dim fcn As String = CType(e.Target, Control).Text
    Dim obj As String = e.Source

    ' The source-specific queries run only when Sablonok returns False and the panel is a
    ' nedFormPanel; otherwise datalist goes straight to the LISTS fallback below.
    If Not NucleusApp.Sablonok(obj, e.Target.Parent, fcn, datalist) AndAlso TypeOf tPanel Is nedFormPanel Then
      Select Case obj
        Case "TTT"
          ' datalist stays Nothing here, so after the F2 handler runs, the LISTS fallback is still
          ' tried for the name "TTT".
          nedReceptForm.FKeyHandler(e.Target, New KeyEventArgs(Keys.F2))
        Case "BEOSZTAS"
          ' Takes Data rows under the master card ("Törzskarton…") of the form's ExtraID; an empty
          ' result is reset to Nothing so the LISTS fallback takes over.
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE Root IN (SELECT ExtraID FROM Kartonok WHERE Root=" & CStr(tForm.ExtraID) & " AND Type LIKE 'Törzskarton%') AND RecordType='Munkakor' ORDER BY RecordKey")
          If datalist.Count = 0 Then datalist = Nothing
        Case "DIVIZIO"
          ' The master card's ExtraID is read as a scalar and handed to the XML helper as a Long.
          datalist = GetDivizioList(NucleusApp.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE Root=" & CStr(tForm.ExtraID) & " AND Type LIKE 'Törzskarton%'"))
        Case "MUNKAHELY"
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE Root IN (SELECT ExtraID FROM Kartonok WHERE Root=" & CStr(tForm.ExtraID) & " AND Type LIKE 'Törzskarton%') AND RecordType='Uzemegyseg' ORDER BY RecordKey")
        Case "MUSZAK"
          datalist = GetMuszakList(NucleusApp.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE Root=" & CStr(tForm.ExtraID) & " AND Type LIKE 'Törzskarton%'"))
        Case "KOLTSEGHELY"
          datalist = GetKtghList(NucleusApp.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE Root=" & CStr(tForm.ExtraID) & " AND Type LIKE 'Törzskarton%'"))
        Case "FOGL_MEGBET"
          ' Searching starts at 3 typed characters; shorter input leaves datalist Nothing and
          ' falls back to LISTS. Quotes are doubled for the SQL literal, so typing "abc" gives
          ' like '%abc%'.
          If Len(e.Target.Text) > 2 Then datalist = NucleusApp.DBConn.RunSqlToList("SELECT FOGLBET_KOD + ' - ' + FOGLMEGBET AS FOGLBET FROM FOGLMEGBET WHERE FOGLMEGBET like '%" & Replace(e.Target.Text, "'", "''") & "%' ORDER BY FOGLBET_KOD")
        Case "INTEZMENY"
          ' Needs at least 5 typed characters before searching on the code.
          If Len(e.Target.Text) > 4 Then datalist = NucleusApp.DBConn.RunSqlToList("SELECT KGY_KOD + ' - ' + INTEZMENY + ', ' + KGY_NEV AS INEV FROM INTEZMENYEK WHERE KGY_KOD like '%" & Replace(e.Target.Text, "'", "''") & "%' ORDER BY KGY_KOD")
        Case "KGY_KOD"
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='INTEZMENY' ORDER BY Code")

        Case "Gyógyszerallergiák"
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT ATCNEV FROM ATC WHERE ATCKOD in (SELECT Code FROM Lists WHERE Name = 'Gyógyszerallergiák') ORDER BY ATCNEV")

        Case "BNO_NEV"
          ' Needs at least 4 typed characters and leaves out rows whose JEL is FCS or ACS.
          If Len(e.Target.Text) > 3 Then datalist = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE NEV like '%" & Replace(e.Target.Text, "'", "''") & "%' AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO")
        Case "BNO", "BNO_V"
          ' With 3 or more characters the code is searched and the matches shown below. Otherwise
          ' the BNO search control opens and the sub exits.
          If Len(e.Target.Text) > 2 Then
            datalist = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE BNO like '%" & Replace(e.Target.Text, "'", "''") & "%' AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO")
          Else
            ' With 2 or fewer characters, for example "A1", the BNO search control opens, and Exit
            ' Sub skips both the fallback and the list popup.
            BNO_F1(e.Target, New KeyEventArgs(Keys.F1))
            Exit Sub
          End If
        Case "S_NEV", "S_KOD"
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT S_KOD + ' - ' + S_NEV FROM SZURESEK ORDER BY S_KOD")

        Case "OENO_NEV"
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE OENO_NEV like '%" & Replace(e.Target.Text, "'", "''") & "%' ORDER BY OENO_NEV")
        Case "OENO_KOD"
          ' Codes match as a prefix, not as a substring, and there is no length threshold, so an
          ' empty field lists every code.
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE OENO_KOD like '" & Replace(e.Target.Text, "'", "''") & "%' ORDER BY OENO_KOD")

        Case "SZUL_HELY"
          ' Requires 3 characters, matched as a prefix of the place name.
          If Len(e.Target.Text) > 2 Then datalist = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE HELYSEG like '" & Replace(e.Target.Text, "'", "''") & "%' ORDER BY HELYSEG")
        Case "HELYSEG"
          ' In a list view the postal code comes from subitem 1 of the first selected row;
          ' otherwise it comes from the panel's IR_SZAM control.
          If TypeOf e.Target.Parent Is nedListView Then
            Dim lw As nedListView = CType(e.Target.Parent, nedListView)
            datalist = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM = '" & Replace(lw.SelectedItems(0).SubItems(1).Text, "'", "''") & "' ORDER BY HELYSEG")
          Else
            datalist = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM = '" & Replace(tPanel.GetControlValue("IR_SZAM"), "'", "''") & "' ORDER BY HELYSEG")
          End If
        Case "MKORNY_PARAM"
          ' These cases cast the parent to nedListView without a check and read the first selected
          ' row, so a row must be selected; EXP_PARAM reads subitem 3, the others subitem 1.
          Dim lw As nedListView = CType(e.Target.Parent, nedListView)
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name = 'MUNKAKORNYEZET' AND Code = '" & Replace(lw.SelectedItems(0).SubItems(1).Text, "'", "''") & "' ORDER BY Value")
        Case "EXP_PARAM"
          Dim lw As nedListView = CType(e.Target.Parent, nedListView)
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name = 'EXPOZICIOK' AND Code = '" & Replace(lw.SelectedItems(0).SubItems(3).Text, "'", "''") & "' ORDER BY Value")
        Case "VEDOFELSZ_KSZ"
          Dim lw As nedListView = CType(e.Target.Parent, nedListView)
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name = 'VEDOFELSZ' AND Code = '" & Replace(lw.SelectedItems(0).SubItems(1).Text, "'", "''") & "' ORDER BY Value")
      End Select
    End If

    If datalist Is Nothing Then

      ' Aliases let several fields share one list; for example, "KORFELT" reads the list named
      ' "JOGS_KORL".
      If obj = "DOC_TYPE" Then obj = "Dok.típusok"
      If obj = "VENKORL" Or obj = "ALKVEL_KORL" Or obj = "KORFELT" Then obj = "JOGS_KORL"
      obj = Replace(obj, "'", "''")

      ' The list's ListType picks the shape: TwoLevel gives distinct codes, CodedItem gives "code
      ' - value", TextItem gives values, and any other type gives codes.
      datatbl = NucleusApp.DBConn.RunScalarQry("SELECT ListType FROM LISTS WHERE Name='" & obj & "'")

      Select Case datatbl

        Case "TwoLevel"
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT Distinct Code FROM LISTS WHERE Name='" & obj & "' ORDER BY Code")
        Case "CodedItem"
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='" & obj & "' ORDER BY Code")

        Case "TextItem", "TextItem2"
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM LISTS WHERE Name='" & obj & "' ORDER BY Value")
        Case "Xml"
          Dim xdoc As String = NucleusApp.DBConn.RunScalarQry("SELECT Value FROM LISTS WHERE Name='" & obj & "'")
        Case Else
          datalist = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM LISTS WHERE Name='" & obj & "' ORDER BY Code")

      End Select
    End If

    If datalist IsNot Nothing Then
      If datalist.Count > 0 Then
        ' The popup opens only for a non-empty list; the list is cleared after ShowPopup returns.
        NucleusApplication.ShowPopup(nedPopup.ListMode.Normal, datalist, e.Target, nedPopup.SelectionAction.Clipboard)
        datalist.Clear()
      End If
    End If
  End Sub


  ''' <summary>
  ''' Opens the BNO search control bound to the field that had focus.
  ''' </summary>
  Private Sub BNO_F1(sender As Object, e As KeyEventArgs)
    NucleusApplication.ShowPopup(New BNOKeresoCtl(sender), sender, "BNO_Nev")
  End Sub

  ''' <summary>
  ''' Loads the XML of Data records with the given RecordType under the master card, then formats
  ''' every item of the named list with the listed fields; for Műszakok, MUSZAK "A" with MUSZAK_NEV
  ''' "Morning" gives "A - Morning".
  ''' </summary>
  Private Function GetDivizioList(mid As Long) As List(Of String)
    Dim xdata As String = NucleusApp.DBConn.GetDataXML("Root=" & mid.ToString & " AND RecordType='Diviziok'")
    Return XmlFunctions.GetXMLAllListItemsFormatted(xdata, "Telephelyek", "{0}", New String() {"TELEPH"})
  End Function

  Private Function GetMuszakList(mid As Long) As List(Of String)
    Dim xdata As String = NucleusApp.DBConn.GetDataXML("Root=" & mid.ToString & " AND RecordType='Muszakok'")
    Return XmlFunctions.GetXMLAllListItemsFormatted(xdata, "Műszakok", "{0} - {1}", New String() {"MUSZAK", "MUSZAK_NEV"})
  End Function

  Private Function GetKtghList(mid As Long) As List(Of String)
    Dim xdata As String = NucleusApp.DBConn.GetDataXML("Root=" & mid.ToString & " AND RecordType='KtgHelyek'")
    Return XmlFunctions.GetXMLAllListItemsFormatted(xdata, "Költséghelyek", "{0} - {1}", New String() {"KTGH", "KTGH_NEV"})
  End Function

  ''' <summary>
  ''' Shows the RptF2List values in Code order; a chosen value is inserted into the box, and
  ''' ReportF2PopupCallback receives the selection.
  ''' </summary>
  Private Sub ReportF2(RTB As RichTextBox)
    Dim F2List As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='RptF2List' ORDER BY Code")
    NucleusApplication.ShowPopup(nedPopup.ListMode.Normal, F2List, RTB, nedPopup.SelectionAction.Insert, AddressOf ReportF2PopupCallback)
    F2List.Clear()
  End Sub


End Class
