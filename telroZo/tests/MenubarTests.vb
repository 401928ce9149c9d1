' Tests in MenubarTests build NucleusMenubar and check which case name each entry click or command
' delivers through AnyButtonClicked, and that the front-end setting decides which entries exist.
' Tests in DialogRuleTests drive ValasztasDlg and CheckBoxDlg from their Shown handlers, because
' ShowDialog blocks until a button closes the dialog, and check Betegkereso.Matches.
Imports System.Windows.Forms
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports Xunit

Public Class MenubarTests

    ''' <summary>The case name as the front-ends' MainMenu_BtnClicked reads it from the sender.</summary>
    Private Shared Function CaseName(sender As Object) As String
        ' A ButtonItem's command name comes before its own name; any other sender is cast to
        ' Control and its Name is used.
        Return If(TypeOf sender Is ButtonItem, If(CType(sender, ButtonItem).Command?.Name, CType(sender, ButtonItem).Name), CType(sender, Control).Name)
    End Function

    ''' <summary>
    ''' Searches depth first through every drop-down item of the ToolStrips placed directly on the
    ''' form; the last match wins, and Nothing is returned when no menu item has the name.
    ''' </summary>
    Private Shared Function Entry(bar As Form, name As String) As ToolStripMenuItem
        Dim all = bar.Controls.OfType(Of ToolStrip)().SelectMany(Function(t) t.Items.OfType(Of ToolStripDropDownItem)())
        Dim found As ToolStripMenuItem = Nothing
        Dim walk As Action(Of IEnumerable(Of ToolStripDropDownItem)) =
            Sub(items)
                For Each it In items
                    If it.Name = name AndAlso TypeOf it Is ToolStripMenuItem Then found = CType(it, ToolStripMenuItem)
                    walk(it.DropDownItems.OfType(Of ToolStripDropDownItem)())
                Next
            End Sub
        walk(all)
        Return found
    End Function

    <Fact>
    Public Sub ClickedEntriesAndCommandsReachTheHandlerByCaseName()
        Using bar As New NucleusMenubar("Nucleus GP", "1.0")
            Dim names As New List(Of String)
            AddHandler bar.AnyButtonClicked, Sub(s, e) names.Add(CaseName(s))
            Dim sync As New ButtonItem("SYNC", "Szinkronizálás")
            Dim syncClicks = 0
            AddHandler sync.Click, Sub() syncClicks += 1
            ' The communication item becomes a menu entry named SYNC; clicking it both reaches
            ' AnyButtonClicked and raises the ButtonItem's own Click once.
            bar.AddCommItems({sync})

            Entry(bar, "Btn02").PerformClick()
            Entry(bar, "SYNC").PerformClick()
            Entry(bar, "Btn12").PerformClick()      ' EESZT entries wait for EnableEESZT
            bar.EnableEESZT(True)
            Entry(bar, "Btn12").PerformClick()
            bar.TDBtn3.Execute()
            bar.TDBtn1.Execute()                    ' "backup now" runs the backup case

            ' Btn12 is recorded only once because the first click came before EnableEESZT, and
            ' TDBtn1's command arrives as Btn13.
            Assert.Equal({"Btn02", "SYNC", "Btn12", "TDBtn3", "Btn13"}, names)
            Assert.Equal(1, syncClicks)
        End Using
    End Sub

    <Fact>
    Public Sub FrontEndDecidesTheCases()
        Dim app = NucleusApplication.NucleusApp
        Dim fe = app.FrontEnd
        ' FrontEnd is shared application state, so Finally restores it even when an assertion
        ' fails.
        Try
            app.FrontEnd = NucleusApplication.FE.CO
            Using bar As New NucleusMenubar("Nucleus MD (CO)", "1.0")
                ' Under the CO front-end, Btn0305 exists, Btn0401 is absent and Btn02 has a
                ' different caption.
                Assert.NotNull(Entry(bar, "Btn0305"))
                Assert.Null(Entry(bar, "Btn0401"))
                Assert.Equal("Munkavállaló keresés", Entry(bar, "Btn02").Text)
            End Using
        Finally
            app.FrontEnd = fe
        End Try
    End Sub

End Class

Public Class DialogRuleTests

    <Fact>
    Public Sub ChoiceNumbersKeepEmptyOptionsButShowNoButtonForThem()
        Using dlg As New ValasztasDlg
            Dim secondShown As Boolean = True
            AddHandler dlg.Shown, Sub()
                                      ' When OPT3 is missing, the handler closes the dialog, so
                                      ' the modal call cannot hang.
                                      secondShown = dlg.Controls.Find("OPT2", True).Length > 0
                                      Dim third = dlg.Controls.Find("OPT3", True)
                                      If third.Length > 0 Then CType(third(0), Button).PerformClick() Else dlg.Close()
                                  End Sub
            ' The empty second option keeps its number: choosing "Harmadik" returns 3, not 2, and
            ' no OPT2 button is created.
            Assert.Equal(3, dlg.ShowDialog("Válasszon", 1, "Első", "", "Harmadik"))
            Assert.False(secondShown)
        End Using
    End Sub

    <Fact>
    Public Sub StarredItemsStartTickedAndTheResultIsABitMask()
        Using dlg As New CheckBoxDlg
            Dim caption As String = Nothing
            AddHandler dlg.Shown, Sub()
                                      Dim first = CType(dlg.Controls.Find("CHK1", True)(0), CheckBox)
                                      ' The caption is read before the box is unticked; the
                                      ' leading star does not appear in it.
                                      caption = first.Text
                                      first.Checked = False
                                      CType(dlg.Controls.Find("OK", True)(0), Button).PerformClick()
                                  End Sub
            ' "*Első" and "*Harmadik" start ticked; unticking the first leaves bit 2 (value 4).
            Assert.Equal(4, dlg.ShowDialog("Nyomtatás", "Nyomtatandó adatok:", 1, False, "*Első", "Második", "*Harmadik"))
            Assert.Equal("Első", caption)
        End Using
    End Sub

    <Fact>
    Public Sub PatientSearchMatchesEveryWordWithoutCaseAndAccents()
        Dim row = "Kovács János (1960.01.02) 123 456 789 123456789"
        ' Each word must occur somewhere in the row regardless of order, case or accents, so
        ' "kovacs" finds "Kovács" and "kov" matches part of a word.
        Assert.True(Betegkereso.Matches(row, "kovacs 1960"))
        Assert.True(Betegkereso.Matches(row, "JÁNOS kov"))
        Assert.True(Betegkereso.Matches(row, "123456789"))
        Assert.False(Betegkereso.Matches(row, "Kiss"))
    End Sub

End Class
