''' <summary>
''' GP job 26 behind the licence gate: the entitlement (TAJ) check of a saved visit sheet, held back
''' while the checks are suspended, run against the NEAK stand-in once they go on, shown on the sheet
''' and in the TAJ console; and the patient's life path asked from the stand-in.
''' </summary>
Public Class GPAdminTAJTests

    <Fact>
    Public Sub GP26_TAJCheck_SuspendedThenResumed_ShowsTheEntitlement()
        Dialogs.Reset()
        Using neak As New NEAKService.NEAKService(0, "OJOTE", "titok", {"111 111 110;Z;1;2015.03.01-2023.12.31 Munkaviszony;2024.01.01- Nyugellátás"})
            Dim gp = BeginGP($"OjoteURL={neak.Url}", "OjoteUSR=OJOTE", "OjotePWD=titok")
            Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Click(gp.MainMenu, "TAJELL_OFF")
            Dim konzol As TAJCheckConsole = App.AppForms.TAJKonzol
            Assert.True(konzol.Suspended)
            Dim sheet = SheetFor(gp, "Btn03")
            sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("TERKAT", "01")
            sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
            Press(sheet, "BtnSave")
            Assert.Equal("111 111 110", App.DBConn.RunScalarQry("SELECT TAJ FROM TAJCheck WHERE Checked IS NULL"))

            Click(gp.MainMenu, "TAJELL_OFF")
            Dim label = sheet.Controls.Find("_TAJELL", True).First()
            Assert.True(Dialogs.WaitFor(Function() label.Text = "Biztosítási jogviszony rendben"))
            Assert.Equal(1L, CLng(App.DBConn.RunScalarQry("SELECT Valid FROM TAJ WHERE TAJ='111 111 110'")))
            Click(gp.MainMenu, "TAJELL_STATUS")
            Assert.True(konzol.Visible)
            Dim lines = konzol.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)()
            Assert.Contains(lines, Function(l) l.SubItems(1).Text = "111 111 110" AndAlso l.SubItems(2).Text = "Z")
            konzol.Hide()
            sheet.Close()

            ' The life path asked from NEAK (the master card's "Életút") lists the insurance periods of its table.
            Press(card, "BetegEletut")
            Dim eletut = Application.OpenForms.OfType(Of EletutForm)().Single()
            eletut.Controls.OfType(Of Button)().Single().PerformClick()
            Dim rows = eletut.Controls.OfType(Of ListView)().Single().Items
            Assert.True(Dialogs.WaitFor(Function() rows.Count = 2))
            Assert.Equal({"OEP Ellatas 2024.01.01  Nyugellátás", "OEP Ellatas 2015.03.01 2023.12.31 Munkaviszony"},
                         rows.Cast(Of ListViewItem)().Select(Function(r) String.Join(" ", r.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(5).Select(Function(s) s.Text))))
            eletut.Close()
            card.Close()
        End Using
    End Sub

End Class
