' Sets up a form of practice statistics: the load handler lays out a population table and four
' disease-count tables, fills the disease rows from two stored lists, and prefills provider, user
' and version fields. The other handlers copy a typed value or a combo-box choice into a coded
' text field, writing the selected index plus one. The practice-type choice also shows or hides
' two groups of controls. These codes only come out right if each combo box lists its items in
' code order starting from 1.
Imports telroZo.Nucleus.Common

Partial Public Class OSAP1021
    Inherits System.Windows.Forms.Form

    Private Sub OSAP1021_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' Column widths are fractions of each list's width at the moment the form loads.
        BEJLAKOS.Columns.Add("Sorsz.", CInt(BEJLAKOS.Width * 0.1), HorizontalAlignment.Left)
        BEJLAKOS.Columns.Add("Korcsoport", CInt(BEJLAKOS.Width * 0.5), HorizontalAlignment.Left)
        BEJLAKOS.Columns.Add("Férfi", CInt(BEJLAKOS.Width * 0.12), HorizontalAlignment.Right)
        BEJLAKOS.Columns.Add("Nő", CInt(BEJLAKOS.Width * 0.12), HorizontalAlignment.Right)
        BEJLAKOS.Columns.Add("Összesen", CInt(BEJLAKOS.Width * 0.15), HorizontalAlignment.Right)
        InitLakosTabla()

        BETFIUK.Columns.Add("Sorsz.", CInt(BETFIUK.Width * 0.07), HorizontalAlignment.Left)
        BETFIUK.Columns.Add("Betegség megnevezése", CInt(BETFIUK.Width * 0.5), HorizontalAlignment.Left)
        BETFIUK.Columns.Add("0-11 hó", CInt(BETFIUK.Width * 0.1), HorizontalAlignment.Right)
        BETFIUK.Columns.Add("1-4 év", CInt(BETFIUK.Width * 0.1), HorizontalAlignment.Right)
        BETFIUK.Columns.Add("5-14 év", CInt(BETFIUK.Width * 0.1), HorizontalAlignment.Right)
        BETFIUK.Columns.Add("15-18 év", CInt(BETFIUK.Width * 0.1), HorizontalAlignment.Right)
        ' The zero-width "ossz" column is hidden on screen but still holds the seventh sub-item
        ' that each row below supplies.
        BETFIUK.Columns.Add("ossz", 0, HorizontalAlignment.Right)

        BETLANYOK.Columns.Add("Sorsz.", CInt(BETLANYOK.Width * 0.07), HorizontalAlignment.Left)
        BETLANYOK.Columns.Add("Betegség megnevezése", CInt(BETLANYOK.Width * 0.5), HorizontalAlignment.Left)
        BETLANYOK.Columns.Add("0-11 hó", CInt(BETLANYOK.Width * 0.1), HorizontalAlignment.Right)
        BETLANYOK.Columns.Add("1-4 év", CInt(BETLANYOK.Width * 0.1), HorizontalAlignment.Right)
        BETLANYOK.Columns.Add("5-14 év", CInt(BETLANYOK.Width * 0.1), HorizontalAlignment.Right)
        BETLANYOK.Columns.Add("15-18 év", CInt(BETLANYOK.Width * 0.1), HorizontalAlignment.Right)
        BETLANYOK.Columns.Add("ossz", 0, HorizontalAlignment.Right)

        Dim sor As Integer = 0
        ' The Version=1 list fills both child tables with identical rows, each formatted as
        ' "BETEGSEG (KEZD_BNO-VEG_BNO)".
        For Each item As String In XmlFunctions.GetXMLAllListItemsFormatted(NucleusApp.DBConn.GetDataXML("RecordType='BNOSTAT' AND Version=1"), "BNO_LISTA", "{0} ({1}-{2})", "BETEGSEG", "KEZD_BNO", "VEG_BNO")
            ' When VEG_BNO is empty the format gives "Name (X10-)", and this replace turns it into
            ' "Name (X10)". A full range such as "Name (X10-X19)" is left unchanged.
            Dim newitem As String = item.Replace("-)", ")")
            ' One counter numbers both tables from 1, so the boys' and girls' rows share the same
            ' serial numbers.
            sor += 1
            BETFIUK.Items.Add(New ListViewItem(New String() {sor.ToString, newitem, "0", "0", "0", "0", "0"}))
            BETLANYOK.Items.Add(New ListViewItem(New String() {sor.ToString, newitem, "0", "0", "0", "0", "0"}))
        Next

        ' The adult tables have ten columns in all: serial, name, seven age bands and the hidden
        ' "ossz" total, matching the ten values per row added below.
        BETFFIAK.Columns.Add("Sorsz.", CInt(BETFFIAK.Width * 0.07), HorizontalAlignment.Left)
        BETFFIAK.Columns.Add("Betegség megnevezése", CInt(BETFFIAK.Width * 0.4), HorizontalAlignment.Left)
        BETFFIAK.Columns.Add("19-24", CInt(BETFFIAK.Width * 0.07), HorizontalAlignment.Right)
        BETFFIAK.Columns.Add("25-34", CInt(BETFFIAK.Width * 0.07), HorizontalAlignment.Right)
        BETFFIAK.Columns.Add("35-44", CInt(BETFFIAK.Width * 0.07), HorizontalAlignment.Right)
        BETFFIAK.Columns.Add("45-54", CInt(BETFFIAK.Width * 0.07), HorizontalAlignment.Right)
        BETFFIAK.Columns.Add("55-64", CInt(BETFFIAK.Width * 0.07), HorizontalAlignment.Right)
        BETFFIAK.Columns.Add("65-74", CInt(BETFFIAK.Width * 0.07), HorizontalAlignment.Right)
        BETFFIAK.Columns.Add("75-  ", CInt(BETFFIAK.Width * 0.07), HorizontalAlignment.Right)
        BETFFIAK.Columns.Add("ossz", 0, HorizontalAlignment.Right)

        BETNOK.Columns.Add("Sorsz.", CInt(BETNOK.Width * 0.07), HorizontalAlignment.Left)
        BETNOK.Columns.Add("Betegség megnevezése", CInt(BETNOK.Width * 0.4), HorizontalAlignment.Left)
        BETNOK.Columns.Add("19-24", CInt(BETNOK.Width * 0.07), HorizontalAlignment.Right)
        BETNOK.Columns.Add("25-34", CInt(BETNOK.Width * 0.07), HorizontalAlignment.Right)
        BETNOK.Columns.Add("35-44", CInt(BETNOK.Width * 0.07), HorizontalAlignment.Right)
        BETNOK.Columns.Add("45-54", CInt(BETNOK.Width * 0.07), HorizontalAlignment.Right)
        BETNOK.Columns.Add("55-64", CInt(BETNOK.Width * 0.07), HorizontalAlignment.Right)
        BETNOK.Columns.Add("65-74", CInt(BETNOK.Width * 0.07), HorizontalAlignment.Right)
        BETNOK.Columns.Add("75-  ", CInt(BETNOK.Width * 0.07), HorizontalAlignment.Right)
        BETNOK.Columns.Add("ossz", 0, HorizontalAlignment.Right)

        ' The counter is reset so that the adult lists, built from Version=2, are also numbered
        ' from 1.
        sor = 0
        For Each item As String In XmlFunctions.GetXMLAllListItemsFormatted(NucleusApp.DBConn.GetDataXML("RecordType='BNOSTAT' AND Version=2"), "BNO_LISTA", "{0} ({1}-{2})", "BETEGSEG", "KEZD_BNO", "VEG_BNO")
            Dim newitem As String = item.Replace("-)", ")")
            sor += 1
            BETFFIAK.Items.Add(New ListViewItem(New String() {sor.ToString, newitem, "0", "0", "0", "0", "0", "0", "0", "0"}))
            BETNOK.Items.Add(New ListViewItem(New String() {sor.ToString, newitem, "0", "0", "0", "0", "0", "0", "0", "0"}))
        Next

        ' NyilvTartSzam needs at least two characters, otherwise Substring throws. Setting this
        ' text triggers M005_TextChanged, which fills in the county name.
        M005.Text = NucleusApp.SzolgaltatoAdatok.NyilvTartSzam.Substring(0, 2)
        NEV_G.Text = NucleusApp.SzolgaltatoAdatok.Nev
        IRSZ.Text = NucleusApp.SzolgaltatoAdatok.Irszam
        MF080.Text = NucleusApp.SzolgaltatoAdatok.Azonosito
        MF265.Text = NucleusApp.SzolgaltatoAdatok.Azonosito
        MV42.Text = NucleusApp.SzolgaltatoAdatok.Azonosito

        SZCIM.Text = NucleusApp.SzolgaltatoAdatok.Telepules + ", " + NucleusApp.SzolgaltatoAdatok.Cimsor
        JHNEV.Text = NucleusApp.LoggedInUser.Nev
        JBEOSZTAS.Text = "háziorvos"
        JTELEFON.Text = NucleusApp.SzolgaltatoAdatok.Telefon
        KNEV.Text = NucleusApp.LoggedInUser.Nev
        KTELEFON.Text = NucleusApp.SzolgaltatoAdatok.Telefon
        MF282.Text = NucleusApp.LoggedInUser.Nev
        MF101.Text = NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam

        MF283.Text = NucleusApp.SzolgaltatoAdatok.Irszam
        MF284.Text = NucleusApp.SzolgaltatoAdatok.Telepules
        MF285.Text = NucleusApp.SzolgaltatoAdatok.Cimsor

        MEGJEGYZES.Text = NucleusApp.Banner

        ' This shows the version of the running application assembly.
        FECA006.Text = My.Application.Info.Version.ToString

        ' The new link's LinkData holds the label's own text.
        Dim linkElem As New LinkLabel.Link()
        linkElem.LinkData = KSHLink.Text
        KSHLink.Links.Add(linkElem)

    End Sub

    Private Sub M003_G_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M003_G.TextChanged
        ' Copies M003_G into M003 on every edit, so the two fields stay identical.
        M003.Text = M003_G.Text
    End Sub

    Private Sub M005_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles M005.TextChanged

        ' The lookup runs only for an exactly two-character code, with any single quote doubled
        ' for the SQL literal. Any other length clears the county name.
        If (M005.Text.Length = 2) Then
            MEGYE.Text = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='MEGYE' AND Code='" + M005.Text.Replace("'", "''") + "'"))
        Else
            MEGYE.Text = ""
        End If

    End Sub

    Private Sub NEME_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles NEME.SelectedIndexChanged
        ' Each index-to-code handler works this way: the first item gives "1", and an empty
        ' selection (index -1) gives "0".
        MF082.Text = (NEME.SelectedIndex + 1).ToString
    End Sub

    Private Sub PRAXTIP_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles PRAXTIP.SelectedIndexChanged

        ' Type 3 shows the four PREV/PRHO/PRNAP controls and type 2 shows the substitute controls.
        ' Any other value, including 0 when nothing is selected, hides both groups.
        Dim tip As Integer = PRAXTIP.SelectedIndex + 1
        MF028.Text = tip.ToString

        LHONELKULI.Visible = (tip = 3)
        PREV.Visible = (tip = 3)
        PRHO.Visible = (tip = 3)
        PRNAP.Visible = (tip = 3)

        LHELYETT.Visible = (tip = 2)
        HELYETT.Visible = (tip = 2)
        MF289.Visible = (tip = 2)

        ' Outside type 2 the substitute code is cleared. Inside type 2 it is taken from HELYETT,
        ' and an empty HELYETT selection (-1 + 1 = "0") is turned into a blank.
        If Not tip = 2 Then
            MF289.Text = ""
        Else
            MF289.Text = (HELYETT.SelectedIndex + 1).ToString
            If MF289.Text = "0" Then
                MF289.Text = ""
            End If
        End If


    End Sub

    Private Sub HELYETT_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles HELYETT.SelectedIndexChanged
        ' Unlike the practice-type branch, this writes "0" when the selection is cleared, and it
        ' also writes while MF289 is hidden.
        MF289.Text = (HELYETT.SelectedIndex + 1).ToString
    End Sub

    Private Sub KORZET_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles KORZET.SelectedIndexChanged
        ' The district code is the selected position plus one, for example the third item gives
        ' "3".
        MF026.Text = (KORZET.SelectedIndex + 1).ToString
    End Sub

    Private Sub MVISZONY_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles MVISZONY.SelectedIndexChanged
        ' The employment-relationship code follows the same rule, with an empty selection giving
        ' "0".
        MF288.Text = (MVISZONY.SelectedIndex + 1).ToString
    End Sub

End Class
