' Menu command handlers for the main application: adding an employee under the active employer,
' opening or creating employer records, showing online help and version notes, bringing up the
' network console, and opening the import dialogs. Form-based commands read a ConfigPar by key and
' launch its form only when the Version is above zero. They then prefill or hide controls and call
' Initialized last. The employee command relies on ActiveMunkaltatoID and ActiveMunkaltatoName,
' and can first pass through the employer search dialog.
#Region "Imports"
Option Strict Off
Option Explicit On
Imports System.ComponentModel
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.ExternalConnections
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.Common.FormMunkltkereso
#End Region

Partial Public Class NucleusCO
    Inherits NucleusCF
    Implements INucleusCO

#Region "INucleusCO"

#Region "Dolgozó kezelése"
    Private Sub UjDolgozo()
        ' An ID of zero means no employer is active, so adding an employee is refused.
        If ActiveMunkaltatoID = 0 Then
            MsgBox("Az adatbázisban még nincs munkáltató rögzítve!" & vbCrLf &
                   "Új dolgozó rögzítése előtt egy munkáltatót is fel kell vinnie!" _
                , MsgBoxStyle.Exclamation, "Új dolgozó")
        Else
            Dim valasztas As New ValasztasDlg
            Dim Valasz As Integer = valasztas.ShowDialog("Új dolgozó felvétele ", NucleusApp.GUI.DPIScale,
                                                         String.Format("a {0}-be", ActiveMunkaltatoName), "másik munkáltató választása")
            ' Answer 2 is the "choose another employer" option. The search dialog runs first, and
            ' the prefill below then reads whatever ActiveMunkaltatoID and ActiveMunkaltatoName
            ' hold afterwards.
            If Valasz = 2 Then
                With CType(NucleusApp.AppForms.MunkltKereso, FormMunkltkereso.Munkaltatok)
                    .ShowDlg()
                End With
            End If
            ' Answers 1 and 2 both go on to the form. Zero or below skips it but still reaches the
            ' Dispose at the end.
            If CInt(Valasz) > 0 Then
                Dim PatientCoFormSettings As New NucleusApplication.ConfigPar("UjDolgozo")
                ' A Version of zero means no form is configured under this key, so nothing is
                ' launched.
                If PatientCoFormSettings.Version > 0 Then
                    Dim PatientCoForm As nedForm = NucleusApp.LaunchForm(PatientCoFormSettings.Resource, PatientCoFormSettings.Version, 0, 0, False)
                    If PatientCoForm IsNot Nothing Then
                        PatientCoForm.HideControl("BtnPrint", True)
                        Dim MyPanel As nedFormPanel = PatientCoForm.FindPanel("REGISZTER")
                        ' The null-conditional call skips panels the form lacks. The date is
                        ' written as text in year.month.day order.
                        MyPanel?.SetControlValue("BEJELENT_IDO", Today.ToString("yyyy.MM.dd"))
                        MyPanel = PatientCoForm.FindPanel("TORZSKARTON")
                        MyPanel?.SetControlValue("TORZSKART_KITOLT", Today.ToString("yyyy.MM.dd"))
                        MyPanel = PatientCoForm.FindPanel("DOLGMUNKAHELY")
                        If MyPanel IsNot Nothing Then
                            MyPanel.SetControlValue("MUNKALTATO", ActiveMunkaltatoName)
                            ' The visible field gets only the employer name, while the ID travels
                            ' on the panel's Tag.
                            MyPanel.Tag = ActiveMunkaltatoID
                        End If
                        ' Initialized comes after every prefill step, so the form starts with
                        ' these values already set.
                        PatientCoForm.Initialized()
                    End If
                End If
            End If
            valasztas.Dispose()
        End If
    End Sub

    Private Sub Cegek()
        ' A positive result is an employer ID, which is opened through OpenKarton. -1 asks for a
        ' new employer, and any other value does nothing.
        Dim result = CType(NucleusApp.AppForms.MunkltKereso, FormMunkltkereso.Munkaltatok).ShowDlg(True)
        If result > 0 Then
            OpenKarton(result)
        ElseIf result = -1 Then
            Dim ConfigPar As New NucleusApplication.ConfigPar("Munkáltató")
            If ConfigPar.Version > 0 Then
                Dim NewCeg As nedForm = NucleusApp.LaunchForm(ConfigPar.Resource, ConfigPar.Version, 0, 0, False)
                If NewCeg IsNot Nothing Then
                    ' A Munkaltato built from 0 becomes the new form's content before Initialized
                    ' is called.
                    NewCeg.Content = New DataModel.Kartonok.Munkaltato(0)
                    NewCeg.HideControl("MUNKAHELY_INFO", True)
                    NewCeg.HideControl("MUNKAKOR_INFO", True)
                    NewCeg.Initialized()
                End If
            End If
        End If
    End Sub
#End Region

    Private Sub MainMenu_OnLineHelpClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        NucleusApp.ShowHelp(False, My.Resources.WebResources & "help/toc.html", "Nucleus felhasználói segédlet",
                            "On-line segítség", True)
    End Sub

    Private Sub MainMenu_VerzioinfoClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim VerzioString As String = My.Application.Info.Version.ToString
        NucleusApp.ShowHelp(True, My.Resources.OnlineDocs & VerzioString.Replace(".", "-"),
                            "Változások a Nucleus MD (CO) programban", VerzioString, False)
    End Sub

    Private Sub NucleusNET_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The console is shown only if it has already been created.
        If NucleusApp.AppForms.NetKonzol IsNot Nothing Then
            NucleusApp.AppForms.NetKonzol.Show()
            NucleusApp.AppForms.NetKonzol.BringToFront()
        End If
    End Sub


    Private Sub CHGREND_Click()
        RendelesValtas(Nothing)
    End Sub
    Private Sub OpenEmedWorksDialog(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The sender must be a ButtonItem, otherwise DirectCast throws. Its Name selects the
        ' dialog.
        OpenEmedWorksDialog(DirectCast(sender, DevComponents.DotNetBar.ButtonItem).Name)
    End Sub
    Private Sub DATAIMP_Click()
        Using DI As New DataImport(OrvosAdatok.PecsetSzam)
            DI.ShowDialog()
        End Using
    End Sub
    Private Sub EXCIMP_Click()
        Using TImp As New TorzsImport
            TImp.ShowDialog()
        End Using
    End Sub

    Private Sub DOKIMP_Click()
        Using DImp As New DokImport
            DImp.ShowDialog()
        End Using
    End Sub
    Private Sub Commbutton_ButtonClick()
        ' This runs only when eMedWorkSEnabled is set, and it passes the fixed name "Btn".
        If eMedWorkSEnabled Then OpenEmedWorksDialog("Btn")
    End Sub


#End Region
End Class
