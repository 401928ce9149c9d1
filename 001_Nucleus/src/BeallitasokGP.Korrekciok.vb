Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

''' <summary>
''' The corrections page of the GP and on-call settings dialog: the user's corrections, and after the
''' administrator's password (Config AdminPWD) the data corrections, of the front-end that runs; and
''' the editors of the text templates and the magistral preparations.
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
        Side(page, 5, "Dokumentumsablonok", Sub() EditTemplates("A dokumentum sablon neve:", "Sablon", "sablon", "RTFSablonok"), 10, 240).Name = "B_RTF_Sablonok"
        Side(page, 6, "Magisztrális készítmények", Sub() EditTemplates("A magisztrális készítmény neve:", "Magisztrális készítmény", "magisztrális készítmény", "Magisztrális"), 10, 240).Name = "B_MAGI_Sablonok"
        TabControl1.TabPages.Add(page)
    End Sub

    Private Sub EditTemplates(prompt As String, title As String, noun As String, listName As String)
        Using RTFS As New RTFSablon(prompt, title, noun, listName)
            RTFS.ShowDialog(Me)
        End Using
    End Sub

End Class
