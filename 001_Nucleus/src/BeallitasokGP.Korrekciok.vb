Imports telroZo.Nucleus

''' <summary>
''' The corrections page of the GP and on-call settings dialog: the user's corrections, and after the
''' administrator's password (Config AdminPWD) the data corrections, of the front-end that runs.
''' </summary>
Partial Public Class BeallitasokGP

    Private Sub AddCorrections()
        Dim page As New TabPage("Karbantartás")
        Dim adminPwd As New TextBox With {.Name = "AdminPWD", .UseSystemPasswordChar = True}
        Dim korrAdmin As Button = Nothing
        Dim ugy = NucleusApp.FrontEnd = NucleusApplication.FE.UGY
        Side(page, 0, "Korrekciók", Sub() If ugy Then Program.UGY.UserKorrekciok() Else Program.GP.UserKorrekciok(), 10, 240).Name = "B_KORR"
        Row(page, 2, "Rendszergazda jelszó:", adminPwd, 160)
        Side(page, 2, "Belépés", Sub()
                                     korrAdmin.Enabled = NucleusApplication.Security.ValidateAdminPwd(adminPwd.Text)
                                     If Not korrAdmin.Enabled Then MsgBox("Hibás jelszó!", MsgBoxStyle.Exclamation, "Rendszergazda belépés")
                                 End Sub, 370).Name = "B_AdminLogin"
        korrAdmin = Side(page, 3, "Adatkorrekciók", Sub() If ugy Then Program.UGY.AdminKorrekciok() Else Program.GP.AdminKorrekciok(), 10, 240)
        korrAdmin.Name = "B_KorrAdmin"
        korrAdmin.Enabled = False
        TabControl1.TabPages.Add(page)
    End Sub

End Class
