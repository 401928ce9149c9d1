' Fills four list views with statistics from NucleusApp.GetBNOStat when the refresh button is
' clicked, and writes column totals into read-only style text boxes. Each statistics set holds
' pairs of rows per list item: the even row feeds one list view and the odd row feeds its partner.
' Set 1 fills BETFIUK and BETLANYOK from columns 4–8, and set 2 fills BETFFIAK and BETNOK from
' columns 9–16. A separate handler keeps FECA235 equal to the sum of FECA236 and FECA237.
Partial Public Class OSAP1021
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The item count of BETFIUK, then BETFFIAK, fixes how many row pairs are read. The fetched
    ''' table must have at least twice that many rows, or the row lookup throws. Each cell shown is
    ''' also parsed and added to a running total, so every cell must hold integer text or
    ''' Integer.Parse throws.
    ''' </summary>
    Private Sub BREFRESH2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BREFRESH2.Click
        Dim BNOStat As DataTable
        Dim F301, F302, F303, F304, F305, L301, L302, L303, L304, L305 As Integer
        Dim F401, F402, F403, F404, F405, F406, F407, F408 As Integer
        Dim L401, L402, L403, L404, L405, L406, L407, L408 As Integer
        ' Set 1 supplies the first pair of lists. Only its columns 4–8 are read.
        BNOStat = NucleusApp.GetBNOStat(1)
        F301 = 0 : F302 = 0 : F303 = 0 : F304 = 0 : F305 = 0 : L301 = 0 : L302 = 0 : L303 = 0 : L304 = 0 : L305 = 0
        F401 = 0 : F402 = 0 : F403 = 0 : F404 = 0 : F405 = 0 : F406 = 0 : F407 = 0 : F408 = 0
        L401 = 0 : L402 = 0 : L403 = 0 : L404 = 0 : L405 = 0 : L406 = 0 : L407 = 0 : L408 = 0
        ' Item i reads rows 2*i and 2*i+1, so i = 2 reads rows 4 and 5. BETLANYOK needs at least
        ' as many items as BETFIUK, because it is indexed with the same i.
        For i As Integer = 0 To (BETFIUK.Items.Count - 1)
            ' Columns 4–8 go to subitems 2–6, an offset of two. Subitems 0 and 1 keep the labels
            ' already in the list.
            BETFIUK.Items(i).SubItems(2).Text = BNOStat.Rows(2 * i)(4)
            BETFIUK.Items(i).SubItems(3).Text = BNOStat.Rows(2 * i)(5)
            BETFIUK.Items(i).SubItems(4).Text = BNOStat.Rows(2 * i)(6)
            BETFIUK.Items(i).SubItems(5).Text = BNOStat.Rows(2 * i)(7)
            BETFIUK.Items(i).SubItems(6).Text = BNOStat.Rows(2 * i)(8)
            ' A FormatException here stops the handler after some subitems have already been
            ' overwritten. The total boxes then keep their earlier values, because they are
            ' written only after both loops.
            F301 = F301 + Integer.Parse(BNOStat.Rows(2 * i).Item(4))
            F302 = F302 + Integer.Parse(BNOStat.Rows(2 * i).Item(5))
            F303 = F303 + Integer.Parse(BNOStat.Rows(2 * i).Item(6))
            F304 = F304 + Integer.Parse(BNOStat.Rows(2 * i).Item(7))
            F305 = F305 + Integer.Parse(BNOStat.Rows(2 * i).Item(8))
            BETLANYOK.Items(i).SubItems(2).Text = BNOStat.Rows(2 * i + 1)(4)
            BETLANYOK.Items(i).SubItems(3).Text = BNOStat.Rows(2 * i + 1)(5)
            BETLANYOK.Items(i).SubItems(4).Text = BNOStat.Rows(2 * i + 1)(6)
            BETLANYOK.Items(i).SubItems(5).Text = BNOStat.Rows(2 * i + 1)(7)
            BETLANYOK.Items(i).SubItems(6).Text = BNOStat.Rows(2 * i + 1)(8)
            L301 = L301 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(4))
            L302 = L302 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(5))
            L303 = L303 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(6))
            L304 = L304 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(7))
            L305 = L305 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(8))
        Next
        ' The same variable is reused for set 2. From here on, set 1 is no longer reachable.
        BNOStat = NucleusApp.GetBNOStat(2)
        ' BETNOK is indexed with BETFFIAK's i, so it needs at least as many items. Columns 9–16
        ' map to subitems 2–9, an offset of seven.
        For i As Integer = 0 To (BETFFIAK.Items.Count - 1)
            BETFFIAK.Items(i).SubItems(2).Text = BNOStat.Rows(2 * i)(9)
            BETFFIAK.Items(i).SubItems(3).Text = BNOStat.Rows(2 * i)(10)
            BETFFIAK.Items(i).SubItems(4).Text = BNOStat.Rows(2 * i)(11)
            BETFFIAK.Items(i).SubItems(5).Text = BNOStat.Rows(2 * i)(12)
            BETFFIAK.Items(i).SubItems(6).Text = BNOStat.Rows(2 * i)(13)
            BETFFIAK.Items(i).SubItems(7).Text = BNOStat.Rows(2 * i)(14)
            BETFFIAK.Items(i).SubItems(8).Text = BNOStat.Rows(2 * i)(15)
            BETFFIAK.Items(i).SubItems(9).Text = BNOStat.Rows(2 * i)(16)
            F401 = F401 + Integer.Parse(BNOStat.Rows(2 * i).Item(9))
            F402 = F402 + Integer.Parse(BNOStat.Rows(2 * i).Item(10))
            F403 = F403 + Integer.Parse(BNOStat.Rows(2 * i).Item(11))
            F404 = F404 + Integer.Parse(BNOStat.Rows(2 * i).Item(12))
            F405 = F405 + Integer.Parse(BNOStat.Rows(2 * i).Item(13))
            F406 = F406 + Integer.Parse(BNOStat.Rows(2 * i).Item(14))
            F407 = F407 + Integer.Parse(BNOStat.Rows(2 * i).Item(15))
            F408 = F408 + Integer.Parse(BNOStat.Rows(2 * i).Item(16))
            BETNOK.Items(i).SubItems(2).Text = BNOStat.Rows(2 * i + 1)(9)
            BETNOK.Items(i).SubItems(3).Text = BNOStat.Rows(2 * i + 1)(10)
            BETNOK.Items(i).SubItems(4).Text = BNOStat.Rows(2 * i + 1)(11)
            BETNOK.Items(i).SubItems(5).Text = BNOStat.Rows(2 * i + 1)(12)
            BETNOK.Items(i).SubItems(6).Text = BNOStat.Rows(2 * i + 1)(13)
            BETNOK.Items(i).SubItems(7).Text = BNOStat.Rows(2 * i + 1)(14)
            BETNOK.Items(i).SubItems(8).Text = BNOStat.Rows(2 * i + 1)(15)
            BETNOK.Items(i).SubItems(9).Text = BNOStat.Rows(2 * i + 1)(16)
            L401 = L401 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(9))
            L402 = L402 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(10))
            L403 = L403 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(11))
            L404 = L404 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(12))
            L405 = L405 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(13))
            L406 = L406 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(14))
            L407 = L407 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(15))
            L408 = L408 + Integer.Parse(BNOStat.Rows(2 * i + 1).Item(16))
        Next
        ' Totals are written only after both loops finish, so all boxes change together when no
        ' exception occurs. F-values come from the even rows and L-values from the odd rows.
        FECA301F_OSSZ.Text = F301.ToString
        FECA302F_OSSZ.Text = F302.ToString
        FECA303F_OSSZ.Text = F303.ToString
        FECA304F_OSSZ.Text = F304.ToString
        FECA305F_OSSZ.Text = F305.ToString
        FECA301L_OSSZ.Text = L301.ToString
        FECA302L_OSSZ.Text = L302.ToString
        FECA303L_OSSZ.Text = L303.ToString
        FECA304L_OSSZ.Text = L304.ToString
        FECA305L_OSSZ.Text = L305.ToString
        FECA401F_OSSZ.Text = F401.ToString
        FECA402F_OSSZ.Text = F402.ToString
        FECA403F_OSSZ.Text = F403.ToString
        FECA404F_OSSZ.Text = F404.ToString
        FECA405F_OSSZ.Text = F405.ToString
        FECA406F_OSSZ.Text = F406.ToString
        FECA407F_OSSZ.Text = F407.ToString
        FECA408F_OSSZ.Text = F408.ToString
        ' The odd-row totals of set 2 go to the N-suffixed boxes, not to L-suffixed ones.
        FECA401N_OSSZ.Text = L401.ToString
        FECA402N_OSSZ.Text = L402.ToString
        FECA403N_OSSZ.Text = L403.ToString
        FECA404N_OSSZ.Text = L404.ToString
        FECA405N_OSSZ.Text = L405.ToString
        FECA406N_OSSZ.Text = L406.ToString
        FECA407N_OSSZ.Text = L407.ToString
        FECA408N_OSSZ.Text = L408.ToString
    End Sub
    ''' <summary>
    ''' One handler serves both inputs, so editing either box recomputes the sum.
    ''' </summary>
    Private Sub NOVR_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FECA236.TextChanged, FECA237.TextChanged
        Dim nvr As Integer
        Dim vvr As Integer

        ' Empty or non-numeric text counts as zero, so the sum still updates while one box is
        ' blank. For example, "12" and "abc" give 12.
        If Not Integer.TryParse(Me.FECA236.Text, nvr) Then
            nvr = 0
        End If
        If Not Integer.TryParse(Me.FECA237.Text, vvr) Then
            vvr = 0
        End If

        ' Adding two values near Integer.MaxValue raises an OverflowException, because the sum
        ' stays an Integer.
        Me.FECA235.Text = (nvr + vvr).ToString
    End Sub

#Region "Kapcsolat"

#End Region

End Class
