<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Jelentesek
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            FolderBrowserDialog1.Dispose()
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Jelentesek))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.B_EJEL = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.BKJEL = New System.Windows.Forms.CheckBox()
        Me.B300JEL = New System.Windows.Forms.CheckBox()
        Me.TPJEL = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TPEV = New System.Windows.Forms.MaskedTextBox()
        Me.B300TOLEV = New System.Windows.Forms.MaskedTextBox()
        Me.BKEV = New System.Windows.Forms.MaskedTextBox()
        Me.BKHO = New System.Windows.Forms.MaskedTextBox()
        Me.B300TOLHO = New System.Windows.Forms.MaskedTextBox()
        Me.TPHET = New System.Windows.Forms.MaskedTextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.B300IGNAP = New System.Windows.Forms.MaskedTextBox()
        Me.B300IGHO = New System.Windows.Forms.MaskedTextBox()
        Me.B300IGEV = New System.Windows.Forms.MaskedTextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.KimenetiFolder = New System.Windows.Forms.TextBox()
        Me.B_KimenetiFolder = New System.Windows.Forms.Button()
        Me.JelentesProgress = New System.Windows.Forms.ProgressBar()
        Me.ProgressLabel = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.EUHO = New System.Windows.Forms.MaskedTextBox()
        Me.EUEV = New System.Windows.Forms.MaskedTextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.EUJEL = New System.Windows.Forms.CheckBox()
        Me.AMBHO = New System.Windows.Forms.MaskedTextBox()
        Me.AMBEV = New System.Windows.Forms.MaskedTextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.AMBJEL = New System.Windows.Forms.CheckBox()
        Me.P_Jelentesek = New System.Windows.Forms.Panel()
        Me.BKPanel = New System.Windows.Forms.Panel()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.HELYKEZD = New System.Windows.Forms.MaskedTextBox()
        Me.HELYORV = New System.Windows.Forms.MaskedTextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.HELYPRAX = New System.Windows.Forms.CheckBox()
        Me.MOD_KULD = New System.Windows.Forms.CheckBox()
        Me.TP_ELL = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.OptionalLabel = New System.Windows.Forms.Label()
        Me.OptionalLabel2 = New System.Windows.Forms.Label()
        Me.TAJLIST_DT = New System.Windows.Forms.MaskedTextBox()
        Me.CB_TTAJ = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.P_Jelentesek.SuspendLayout()
        Me.BKPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 62.37624!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 37.62376!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 76.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.B_EJEL, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(235, 235)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(480, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(406, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(70, 23)
        Me.Cancel_Button.TabIndex = 25
        Me.Cancel_Button.Text = "Mégsem"
        '
        'B_EJEL
        '
        Me.B_EJEL.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.B_EJEL.Location = New System.Drawing.Point(3, 3)
        Me.B_EJEL.Name = "B_EJEL"
        Me.B_EJEL.Size = New System.Drawing.Size(245, 23)
        Me.B_EJEL.TabIndex = 26
        Me.B_EJEL.Text = "Belépés az eJelentés rendszerbe"
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(255, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(145, 23)
        Me.OK_Button.TabIndex = 24
        Me.OK_Button.Text = "Jelentéskészítés lemezre"
        '
        'BKJEL
        '
        Me.BKJEL.AutoSize = True
        Me.BKJEL.ForeColor = System.Drawing.Color.Maroon
        Me.BKJEL.Location = New System.Drawing.Point(4, 28)
        Me.BKJEL.Name = "BKJEL"
        Me.BKJEL.Size = New System.Drawing.Size(247, 17)
        Me.BKJEL.TabIndex = 2
        Me.BKJEL.Text = "Be- és kijelentkezett biztosítottak havijelentése"
        Me.BKJEL.UseVisualStyleBackColor = True
        '
        'B300JEL
        '
        Me.B300JEL.AutoSize = True
        Me.B300JEL.ForeColor = System.Drawing.Color.Maroon
        Me.B300JEL.Location = New System.Drawing.Point(4, 97)
        Me.B300JEL.Name = "B300JEL"
        Me.B300JEL.Size = New System.Drawing.Size(216, 17)
        Me.B300JEL.TabIndex = 5
        Me.B300JEL.Text = "B300-as jelentés (Betegforgalmi jelentés)"
        Me.B300JEL.UseVisualStyleBackColor = True
        '
        'TPJEL
        '
        Me.TPJEL.AutoSize = True
        Me.TPJEL.ForeColor = System.Drawing.Color.Maroon
        Me.TPJEL.Location = New System.Drawing.Point(4, 5)
        Me.TPJEL.Name = "TPJEL"
        Me.TPJEL.Size = New System.Drawing.Size(274, 17)
        Me.TPJEL.TabIndex = 1
        Me.TPJEL.Text = "Heti jelentés a keresőképtelen állomány változásairól"
        Me.TPJEL.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(300, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(101, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Időszak (év,hónap):"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(300, 98)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(101, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Időszak (év,hónap):"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(300, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(86, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Időszak (év,hét):"
        '
        'TPEV
        '
        Me.TPEV.Enabled = False
        Me.TPEV.Location = New System.Drawing.Point(395, 3)
        Me.TPEV.Mask = "0000"
        Me.TPEV.Name = "TPEV"
        Me.TPEV.Size = New System.Drawing.Size(32, 20)
        Me.TPEV.TabIndex = 6
        '
        'B300TOLEV
        '
        Me.B300TOLEV.Enabled = False
        Me.B300TOLEV.Location = New System.Drawing.Point(410, 95)
        Me.B300TOLEV.Mask = "0000"
        Me.B300TOLEV.Name = "B300TOLEV"
        Me.B300TOLEV.Size = New System.Drawing.Size(32, 20)
        Me.B300TOLEV.TabIndex = 15
        '
        'BKEV
        '
        Me.BKEV.Enabled = False
        Me.BKEV.Location = New System.Drawing.Point(410, 26)
        Me.BKEV.Mask = "0000"
        Me.BKEV.Name = "BKEV"
        Me.BKEV.Size = New System.Drawing.Size(32, 20)
        Me.BKEV.TabIndex = 9
        '
        'BKHO
        '
        Me.BKHO.Enabled = False
        Me.BKHO.Location = New System.Drawing.Point(443, 26)
        Me.BKHO.Mask = "00"
        Me.BKHO.Name = "BKHO"
        Me.BKHO.Size = New System.Drawing.Size(21, 20)
        Me.BKHO.TabIndex = 10
        '
        'B300TOLHO
        '
        Me.B300TOLHO.Enabled = False
        Me.B300TOLHO.Location = New System.Drawing.Point(443, 95)
        Me.B300TOLHO.Mask = "00"
        Me.B300TOLHO.Name = "B300TOLHO"
        Me.B300TOLHO.Size = New System.Drawing.Size(21, 20)
        Me.B300TOLHO.TabIndex = 16
        '
        'TPHET
        '
        Me.TPHET.Enabled = False
        Me.TPHET.Location = New System.Drawing.Point(428, 3)
        Me.TPHET.Mask = "00"
        Me.TPHET.Name = "TPHET"
        Me.TPHET.Size = New System.Drawing.Size(21, 20)
        Me.TPHET.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(492, 99)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(30, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "-tól  -"
        Me.Label4.Visible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(605, 99)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(21, 13)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "-ig."
        Me.Label5.Visible = False
        '
        'B300IGNAP
        '
        Me.B300IGNAP.Enabled = False
        Me.B300IGNAP.Location = New System.Drawing.Point(578, 95)
        Me.B300IGNAP.Mask = "00"
        Me.B300IGNAP.Name = "B300IGNAP"
        Me.B300IGNAP.Size = New System.Drawing.Size(21, 20)
        Me.B300IGNAP.TabIndex = 20
        Me.B300IGNAP.Visible = False
        '
        'B300IGHO
        '
        Me.B300IGHO.Enabled = False
        Me.B300IGHO.Location = New System.Drawing.Point(556, 95)
        Me.B300IGHO.Mask = "00"
        Me.B300IGHO.Name = "B300IGHO"
        Me.B300IGHO.Size = New System.Drawing.Size(21, 20)
        Me.B300IGHO.TabIndex = 19
        Me.B300IGHO.Visible = False
        '
        'B300IGEV
        '
        Me.B300IGEV.Enabled = False
        Me.B300IGEV.Location = New System.Drawing.Point(523, 95)
        Me.B300IGEV.Mask = "0000"
        Me.B300IGEV.Name = "B300IGEV"
        Me.B300IGEV.Size = New System.Drawing.Size(32, 20)
        Me.B300IGEV.TabIndex = 18
        Me.B300IGEV.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 158)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(134, 13)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "Kimeneti állományok helye:"
        '
        'KimenetiFolder
        '
        Me.KimenetiFolder.BackColor = System.Drawing.Color.White
        Me.KimenetiFolder.Location = New System.Drawing.Point(150, 155)
        Me.KimenetiFolder.Name = "KimenetiFolder"
        Me.KimenetiFolder.ReadOnly = True
        Me.KimenetiFolder.Size = New System.Drawing.Size(479, 20)
        Me.KimenetiFolder.TabIndex = 21
        '
        'B_KimenetiFolder
        '
        Me.B_KimenetiFolder.Location = New System.Drawing.Point(639, 155)
        Me.B_KimenetiFolder.Name = "B_KimenetiFolder"
        Me.B_KimenetiFolder.Size = New System.Drawing.Size(72, 20)
        Me.B_KimenetiFolder.TabIndex = 22
        Me.B_KimenetiFolder.Text = "Tallóz"
        Me.B_KimenetiFolder.UseVisualStyleBackColor = True
        '
        'JelentesProgress
        '
        Me.JelentesProgress.Location = New System.Drawing.Point(9, 202)
        Me.JelentesProgress.Name = "JelentesProgress"
        Me.JelentesProgress.Size = New System.Drawing.Size(702, 23)
        Me.JelentesProgress.TabIndex = 23
        Me.JelentesProgress.Visible = False
        '
        'ProgressLabel
        '
        Me.ProgressLabel.AutoSize = True
        Me.ProgressLabel.Location = New System.Drawing.Point(8, 186)
        Me.ProgressLabel.Name = "ProgressLabel"
        Me.ProgressLabel.Size = New System.Drawing.Size(116, 13)
        Me.ProgressLabel.TabIndex = 24
        Me.ProgressLabel.Text = "Jelentések készítése..."
        Me.ProgressLabel.Visible = False
        '
        'EUHO
        '
        Me.EUHO.Enabled = False
        Me.EUHO.Location = New System.Drawing.Point(443, 72)
        Me.EUHO.Mask = "00"
        Me.EUHO.Name = "EUHO"
        Me.EUHO.Size = New System.Drawing.Size(21, 20)
        Me.EUHO.TabIndex = 14
        '
        'EUEV
        '
        Me.EUEV.Enabled = False
        Me.EUEV.Location = New System.Drawing.Point(410, 72)
        Me.EUEV.Mask = "0000"
        Me.EUEV.Name = "EUEV"
        Me.EUEV.Size = New System.Drawing.Size(32, 20)
        Me.EUEV.TabIndex = 13
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(300, 75)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(101, 13)
        Me.Label7.TabIndex = 26
        Me.Label7.Text = "Időszak (év,hónap):"
        '
        'EUJEL
        '
        Me.EUJEL.AutoSize = True
        Me.EUJEL.ForeColor = System.Drawing.Color.Maroon
        Me.EUJEL.Location = New System.Drawing.Point(4, 74)
        Me.EUJEL.Name = "EUJEL"
        Me.EUJEL.Size = New System.Drawing.Size(298, 17)
        Me.EUJEL.TabIndex = 4
        Me.EUJEL.Text = "Elszámoláson alapuló ellátások (EU kártyás) havijelentése"
        Me.EUJEL.UseVisualStyleBackColor = True
        '
        'AMBHO
        '
        Me.AMBHO.Enabled = False
        Me.AMBHO.Location = New System.Drawing.Point(443, 49)
        Me.AMBHO.Mask = "00"
        Me.AMBHO.Name = "AMBHO"
        Me.AMBHO.Size = New System.Drawing.Size(21, 20)
        Me.AMBHO.TabIndex = 12
        '
        'AMBEV
        '
        Me.AMBEV.Enabled = False
        Me.AMBEV.Location = New System.Drawing.Point(410, 49)
        Me.AMBEV.Mask = "0000"
        Me.AMBEV.Name = "AMBEV"
        Me.AMBEV.Size = New System.Drawing.Size(32, 20)
        Me.AMBEV.TabIndex = 11
        Me.AMBEV.TabStop = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(300, 52)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(101, 13)
        Me.Label8.TabIndex = 28
        Me.Label8.Text = "Időszak (év,hónap):"
        '
        'AMBJEL
        '
        Me.AMBJEL.AutoSize = True
        Me.AMBJEL.ForeColor = System.Drawing.Color.Maroon
        Me.AMBJEL.Location = New System.Drawing.Point(4, 51)
        Me.AMBJEL.Name = "AMBJEL"
        Me.AMBJEL.Size = New System.Drawing.Size(166, 17)
        Me.AMBJEL.TabIndex = 3
        Me.AMBJEL.Text = "Ambuláns napló havijelentése"
        Me.AMBJEL.UseVisualStyleBackColor = True
        '
        'P_Jelentesek
        '
        Me.P_Jelentesek.Controls.Add(Me.BKPanel)
        Me.P_Jelentesek.Controls.Add(Me.Label1)
        Me.P_Jelentesek.Controls.Add(Me.AMBHO)
        Me.P_Jelentesek.Controls.Add(Me.BKJEL)
        Me.P_Jelentesek.Controls.Add(Me.AMBEV)
        Me.P_Jelentesek.Controls.Add(Me.B300JEL)
        Me.P_Jelentesek.Controls.Add(Me.Label8)
        Me.P_Jelentesek.Controls.Add(Me.TPJEL)
        Me.P_Jelentesek.Controls.Add(Me.AMBJEL)
        Me.P_Jelentesek.Controls.Add(Me.Label2)
        Me.P_Jelentesek.Controls.Add(Me.EUHO)
        Me.P_Jelentesek.Controls.Add(Me.Label3)
        Me.P_Jelentesek.Controls.Add(Me.EUEV)
        Me.P_Jelentesek.Controls.Add(Me.TPEV)
        Me.P_Jelentesek.Controls.Add(Me.Label7)
        Me.P_Jelentesek.Controls.Add(Me.B300TOLEV)
        Me.P_Jelentesek.Controls.Add(Me.EUJEL)
        Me.P_Jelentesek.Controls.Add(Me.BKEV)
        Me.P_Jelentesek.Controls.Add(Me.BKHO)
        Me.P_Jelentesek.Controls.Add(Me.B300TOLHO)
        Me.P_Jelentesek.Controls.Add(Me.TPHET)
        Me.P_Jelentesek.Controls.Add(Me.Label4)
        Me.P_Jelentesek.Controls.Add(Me.TP_ELL)
        Me.P_Jelentesek.Controls.Add(Me.B300IGEV)
        Me.P_Jelentesek.Controls.Add(Me.Label5)
        Me.P_Jelentesek.Controls.Add(Me.B300IGHO)
        Me.P_Jelentesek.Controls.Add(Me.B300IGNAP)
        Me.P_Jelentesek.Controls.Add(Me.Label11)
        Me.P_Jelentesek.Controls.Add(Me.Label12)
        Me.P_Jelentesek.Location = New System.Drawing.Point(5, 3)
        Me.P_Jelentesek.Name = "P_Jelentesek"
        Me.P_Jelentesek.Size = New System.Drawing.Size(713, 125)
        Me.P_Jelentesek.TabIndex = 29
        '
        'BKPanel
        '
        Me.BKPanel.BackColor = System.Drawing.SystemColors.ControlLight
        Me.BKPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.BKPanel.Controls.Add(Me.Label10)
        Me.BKPanel.Controls.Add(Me.HELYKEZD)
        Me.BKPanel.Controls.Add(Me.HELYORV)
        Me.BKPanel.Controls.Add(Me.Label9)
        Me.BKPanel.Controls.Add(Me.HELYPRAX)
        Me.BKPanel.Controls.Add(Me.MOD_KULD)
        Me.BKPanel.Enabled = False
        Me.BKPanel.Location = New System.Drawing.Point(470, 26)
        Me.BKPanel.Name = "BKPanel"
        Me.BKPanel.Size = New System.Drawing.Size(237, 90)
        Me.BKPanel.TabIndex = 30
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(3, 67)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(170, 13)
        Me.Label10.TabIndex = 34
        Me.Label10.Text = "Helyettesítés kezdete (ééééhhnn):"
        '
        'HELYKEZD
        '
        Me.HELYKEZD.Enabled = False
        Me.HELYKEZD.Location = New System.Drawing.Point(174, 64)
        Me.HELYKEZD.Mask = "00000000"
        Me.HELYKEZD.Name = "HELYKEZD"
        Me.HELYKEZD.Size = New System.Drawing.Size(56, 20)
        Me.HELYKEZD.TabIndex = 35
        '
        'HELYORV
        '
        Me.HELYORV.Enabled = False
        Me.HELYORV.Location = New System.Drawing.Point(114, 40)
        Me.HELYORV.Mask = "00000"
        Me.HELYORV.Name = "HELYORV"
        Me.HELYORV.Size = New System.Drawing.Size(39, 20)
        Me.HELYORV.TabIndex = 33
        Me.HELYORV.Text = "00000"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(2, 43)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(112, 13)
        Me.Label9.TabIndex = 31
        Me.Label9.Text = "Helyettes orvos kódja:"
        '
        'HELYPRAX
        '
        Me.HELYPRAX.AutoSize = True
        Me.HELYPRAX.Location = New System.Drawing.Point(5, 22)
        Me.HELYPRAX.Name = "HELYPRAX"
        Me.HELYPRAX.Size = New System.Drawing.Size(165, 17)
        Me.HELYPRAX.TabIndex = 30
        Me.HELYPRAX.Text = "Helyettesítéssel ellátott praxis"
        Me.HELYPRAX.UseVisualStyleBackColor = True
        '
        'MOD_KULD
        '
        Me.MOD_KULD.AutoSize = True
        Me.MOD_KULD.Checked = True
        Me.MOD_KULD.CheckState = System.Windows.Forms.CheckState.Checked
        Me.MOD_KULD.Location = New System.Drawing.Point(5, 5)
        Me.MOD_KULD.Name = "MOD_KULD"
        Me.MOD_KULD.Size = New System.Drawing.Size(218, 17)
        Me.MOD_KULD.TabIndex = 29
        Me.MOD_KULD.Text = "Adategyeztető küldése a módosításokról"
        Me.MOD_KULD.UseVisualStyleBackColor = True
        '
        'TP_ELL
        '
        Me.TP_ELL.AutoSize = True
        Me.TP_ELL.Enabled = False
        Me.TP_ELL.Location = New System.Drawing.Point(476, 5)
        Me.TP_ELL.Name = "TP_ELL"
        Me.TP_ELL.Size = New System.Drawing.Size(162, 17)
        Me.TP_ELL.TabIndex = 8
        Me.TP_ELL.Text = "Csak ellenőrző lista mutatása"
        Me.TP_ELL.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label11.Location = New System.Drawing.Point(447, 12)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Label11.Size = New System.Drawing.Size(32, 2)
        Me.Label11.TabIndex = 31
        '
        'Label12
        '
        Me.Label12.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label12.Location = New System.Drawing.Point(460, 37)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.Label12.Size = New System.Drawing.Size(12, 2)
        Me.Label12.TabIndex = 32
        '
        'OptionalLabel
        '
        Me.OptionalLabel.AutoSize = True
        Me.OptionalLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.OptionalLabel.Location = New System.Drawing.Point(8, 134)
        Me.OptionalLabel.Name = "OptionalLabel"
        Me.OptionalLabel.Size = New System.Drawing.Size(257, 13)
        Me.OptionalLabel.TabIndex = 30
        Me.OptionalLabel.Text = "evdaVel / Teljes TAJ állomány készítése"
        Me.OptionalLabel.Visible = False
        '
        'OptionalLabel2
        '
        Me.OptionalLabel2.AutoSize = True
        Me.OptionalLabel2.Location = New System.Drawing.Point(305, 134)
        Me.OptionalLabel2.Name = "OptionalLabel2"
        Me.OptionalLabel2.Size = New System.Drawing.Size(129, 13)
        Me.OptionalLabel2.TabIndex = 31
        Me.OptionalLabel2.Text = "Kezdő dátum (ééééhhnn):"
        Me.OptionalLabel2.Visible = False
        '
        'TAJLIST_DT
        '
        Me.TAJLIST_DT.Location = New System.Drawing.Point(437, 131)
        Me.TAJLIST_DT.Mask = "00000000"
        Me.TAJLIST_DT.Name = "TAJLIST_DT"
        Me.TAJLIST_DT.Size = New System.Drawing.Size(60, 20)
        Me.TAJLIST_DT.TabIndex = 32
        Me.TAJLIST_DT.Visible = False
        '
        'CB_TTAJ
        '
        Me.CB_TTAJ.AutoSize = True
        Me.CB_TTAJ.Checked = True
        Me.CB_TTAJ.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB_TTAJ.Location = New System.Drawing.Point(522, 134)
        Me.CB_TTAJ.Name = "CB_TTAJ"
        Me.CB_TTAJ.Size = New System.Drawing.Size(97, 17)
        Me.CB_TTAJ.TabIndex = 33
        Me.CB_TTAJ.TabStop = False
        Me.CB_TTAJ.Text = "Teljes TAJ lista"
        Me.CB_TTAJ.UseVisualStyleBackColor = True
        Me.CB_TTAJ.Visible = False
        '
        'Jelentesek
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(719, 271)
        Me.Controls.Add(Me.CB_TTAJ)
        Me.Controls.Add(Me.TAJLIST_DT)
        Me.Controls.Add(Me.OptionalLabel2)
        Me.Controls.Add(Me.OptionalLabel)
        Me.Controls.Add(Me.P_Jelentesek)
        Me.Controls.Add(Me.ProgressLabel)
        Me.Controls.Add(Me.JelentesProgress)
        Me.Controls.Add(Me.B_KimenetiFolder)
        Me.Controls.Add(Me.KimenetiFolder)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Jelentesek"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Jelentések készítése"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.P_Jelentesek.ResumeLayout(False)
        Me.P_Jelentesek.PerformLayout()
        Me.BKPanel.ResumeLayout(False)
        Me.BKPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents BKJEL As System.Windows.Forms.CheckBox
    Friend WithEvents B300JEL As System.Windows.Forms.CheckBox
    Friend WithEvents TPJEL As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TPEV As System.Windows.Forms.MaskedTextBox
    Friend WithEvents B300TOLEV As System.Windows.Forms.MaskedTextBox
    Friend WithEvents BKEV As System.Windows.Forms.MaskedTextBox
    Friend WithEvents BKHO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents B300TOLHO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents TPHET As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents B300IGNAP As System.Windows.Forms.MaskedTextBox
    Friend WithEvents B300IGHO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents B300IGEV As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents KimenetiFolder As System.Windows.Forms.TextBox
    Friend WithEvents B_KimenetiFolder As System.Windows.Forms.Button
    Friend WithEvents JelentesProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressLabel As System.Windows.Forms.Label
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents EUHO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents EUEV As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents EUJEL As System.Windows.Forms.CheckBox
    Friend WithEvents AMBHO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents AMBEV As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents AMBJEL As System.Windows.Forms.CheckBox
    Friend WithEvents B_EJEL As System.Windows.Forms.Button
    Friend WithEvents P_Jelentesek As System.Windows.Forms.Panel
    Friend WithEvents OptionalLabel As System.Windows.Forms.Label
    Friend WithEvents OptionalLabel2 As System.Windows.Forms.Label
    Friend WithEvents TAJLIST_DT As System.Windows.Forms.MaskedTextBox
    Friend WithEvents TP_ELL As System.Windows.Forms.CheckBox
    Friend WithEvents MOD_KULD As System.Windows.Forms.CheckBox
    Friend WithEvents CB_TTAJ As System.Windows.Forms.CheckBox
    Friend WithEvents BKPanel As System.Windows.Forms.Panel
    Friend WithEvents HELYPRAX As System.Windows.Forms.CheckBox
    Friend WithEvents HELYORV As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents HELYKEZD As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
End Class
