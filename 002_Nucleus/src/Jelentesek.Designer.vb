<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Jelentesek
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()>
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
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Jelentesek))
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.OK_Button = New System.Windows.Forms.Button()
    Me.Cancel_Button = New System.Windows.Forms.Button()
    Me.MOJJEL = New System.Windows.Forms.CheckBox()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.MOJEV = New System.Windows.Forms.MaskedTextBox()
    Me.MOJHO = New System.Windows.Forms.MaskedTextBox()
    Me.Label6 = New System.Windows.Forms.Label()
    Me.KimenetiFolder = New System.Windows.Forms.TextBox()
    Me.B_KimenetiFolder = New System.Windows.Forms.Button()
    Me.JelentesProgress = New System.Windows.Forms.ProgressBar()
    Me.ProgressLabel = New System.Windows.Forms.Label()
    Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
    Me.CTMRHO = New System.Windows.Forms.MaskedTextBox()
    Me.CTMREV = New System.Windows.Forms.MaskedTextBox()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.CTMRJEL = New System.Windows.Forms.CheckBox()
    Me.CTMRKORR = New System.Windows.Forms.CheckBox()
    Me.Szolgaltato = New System.Windows.Forms.ComboBox()
    Me.EUHO = New System.Windows.Forms.MaskedTextBox()
    Me.EUEV = New System.Windows.Forms.MaskedTextBox()
    Me.Label7 = New System.Windows.Forms.Label()
    Me.EUJEL = New System.Windows.Forms.CheckBox()
    Me.BFHO = New System.Windows.Forms.MaskedTextBox()
    Me.BFEV = New System.Windows.Forms.MaskedTextBox()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.BFLIST = New System.Windows.Forms.CheckBox()
    Me.Lista_Button = New System.Windows.Forms.Button()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.TableLayoutPanel1.ColumnCount = 3
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 36.28318!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 63.71682!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 65.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.Lista_Button, 0, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 2, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 1, 0)
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(365, 233)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 1
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(292, 29)
    Me.TableLayoutPanel1.TabIndex = 0
    '
    'OK_Button
    '
    Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
    Me.OK_Button.Location = New System.Drawing.Point(85, 3)
    Me.OK_Button.Name = "OK_Button"
    Me.OK_Button.Size = New System.Drawing.Size(138, 23)
    Me.OK_Button.TabIndex = 24
    Me.OK_Button.Text = "Jelentéskészítés indítása"
    '
    'Cancel_Button
    '
    Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
    Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Cancel_Button.Location = New System.Drawing.Point(229, 3)
    Me.Cancel_Button.Name = "Cancel_Button"
    Me.Cancel_Button.Size = New System.Drawing.Size(60, 23)
    Me.Cancel_Button.TabIndex = 25
    Me.Cancel_Button.Text = "Mégsem"
    '
    'MOJJEL
    '
    Me.MOJJEL.AutoSize = True
    Me.MOJJEL.Enabled = False
    Me.MOJJEL.ForeColor = System.Drawing.Color.Maroon
    Me.MOJJEL.Location = New System.Drawing.Point(12, 40)
    Me.MOJJEL.Name = "MOJJEL"
    Me.MOJJEL.Size = New System.Drawing.Size(203, 17)
    Me.MOJJEL.TabIndex = 2
    Me.MOJJEL.Text = "Magánorvosi vényjelentés (MOJ) havi"
    Me.MOJJEL.UseVisualStyleBackColor = True
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(362, 41)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(101, 13)
    Me.Label1.TabIndex = 4
    Me.Label1.Text = "Időszak (év,hónap):"
    '
    'MOJEV
    '
    Me.MOJEV.Enabled = False
    Me.MOJEV.Location = New System.Drawing.Point(470, 38)
    Me.MOJEV.Mask = "0000"
    Me.MOJEV.Name = "MOJEV"
    Me.MOJEV.Size = New System.Drawing.Size(32, 20)
    Me.MOJEV.TabIndex = 9
    '
    'MOJHO
    '
    Me.MOJHO.Enabled = False
    Me.MOJHO.Location = New System.Drawing.Point(503, 38)
    Me.MOJHO.Mask = "00"
    Me.MOJHO.Name = "MOJHO"
    Me.MOJHO.Size = New System.Drawing.Size(21, 20)
    Me.MOJHO.TabIndex = 10
    '
    'Label6
    '
    Me.Label6.AutoSize = True
    Me.Label6.Location = New System.Drawing.Point(10, 158)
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
    Me.KimenetiFolder.Size = New System.Drawing.Size(426, 20)
    Me.KimenetiFolder.TabIndex = 21
    '
    'B_KimenetiFolder
    '
    Me.B_KimenetiFolder.Location = New System.Drawing.Point(590, 155)
    Me.B_KimenetiFolder.Name = "B_KimenetiFolder"
    Me.B_KimenetiFolder.Size = New System.Drawing.Size(63, 20)
    Me.B_KimenetiFolder.TabIndex = 22
    Me.B_KimenetiFolder.Text = "Tallóz"
    Me.B_KimenetiFolder.UseVisualStyleBackColor = True
    '
    'JelentesProgress
    '
    Me.JelentesProgress.Location = New System.Drawing.Point(13, 202)
    Me.JelentesProgress.Name = "JelentesProgress"
    Me.JelentesProgress.Size = New System.Drawing.Size(640, 23)
    Me.JelentesProgress.TabIndex = 23
    Me.JelentesProgress.Visible = False
    '
    'ProgressLabel
    '
    Me.ProgressLabel.AutoSize = True
    Me.ProgressLabel.Location = New System.Drawing.Point(10, 186)
    Me.ProgressLabel.Name = "ProgressLabel"
    Me.ProgressLabel.Size = New System.Drawing.Size(116, 13)
    Me.ProgressLabel.TabIndex = 24
    Me.ProgressLabel.Text = "Jelentések készítése..."
    Me.ProgressLabel.Visible = False
    '
    'CTMRHO
    '
    Me.CTMRHO.Enabled = False
    Me.CTMRHO.Location = New System.Drawing.Point(503, 62)
    Me.CTMRHO.Mask = "00"
    Me.CTMRHO.Name = "CTMRHO"
    Me.CTMRHO.Size = New System.Drawing.Size(21, 20)
    Me.CTMRHO.TabIndex = 28
    '
    'CTMREV
    '
    Me.CTMREV.Enabled = False
    Me.CTMREV.Location = New System.Drawing.Point(470, 62)
    Me.CTMREV.Mask = "0000"
    Me.CTMREV.Name = "CTMREV"
    Me.CTMREV.Size = New System.Drawing.Size(32, 20)
    Me.CTMREV.TabIndex = 27
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(362, 65)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(101, 13)
    Me.Label2.TabIndex = 26
    Me.Label2.Text = "Időszak (év,hónap):"
    '
    'CTMRJEL
    '
    Me.CTMRJEL.AutoSize = True
    Me.CTMRJEL.ForeColor = System.Drawing.Color.Maroon
    Me.CTMRJEL.Location = New System.Drawing.Point(12, 64)
    Me.CTMRJEL.Name = "CTMRJEL"
    Me.CTMRJEL.Size = New System.Drawing.Size(127, 17)
    Me.CTMRJEL.TabIndex = 25
    Me.CTMRJEL.Text = "CT/MRI  havijelentés"
    Me.CTMRJEL.UseVisualStyleBackColor = True
    '
    'CTMRKORR
    '
    Me.CTMRKORR.AutoSize = True
    Me.CTMRKORR.Enabled = False
    Me.CTMRKORR.ForeColor = System.Drawing.Color.Maroon
    Me.CTMRKORR.Location = New System.Drawing.Point(546, 65)
    Me.CTMRKORR.Name = "CTMRKORR"
    Me.CTMRKORR.Size = New System.Drawing.Size(115, 17)
    Me.CTMRKORR.TabIndex = 29
    Me.CTMRKORR.Text = "Korrekciós jelentés"
    Me.CTMRKORR.UseVisualStyleBackColor = True
    '
    'Szolgaltato
    '
    Me.Szolgaltato.Enabled = False
    Me.Szolgaltato.FormattingEnabled = True
    Me.Szolgaltato.Location = New System.Drawing.Point(145, 61)
    Me.Szolgaltato.Name = "Szolgaltato"
    Me.Szolgaltato.Size = New System.Drawing.Size(210, 21)
    Me.Szolgaltato.TabIndex = 30
    '
    'EUHO
    '
    Me.EUHO.Enabled = False
    Me.EUHO.Location = New System.Drawing.Point(503, 86)
    Me.EUHO.Mask = "00"
    Me.EUHO.Name = "EUHO"
    Me.EUHO.Size = New System.Drawing.Size(21, 20)
    Me.EUHO.TabIndex = 33
    '
    'EUEV
    '
    Me.EUEV.Enabled = False
    Me.EUEV.Location = New System.Drawing.Point(470, 86)
    Me.EUEV.Mask = "0000"
    Me.EUEV.Name = "EUEV"
    Me.EUEV.Size = New System.Drawing.Size(32, 20)
    Me.EUEV.TabIndex = 32
    '
    'Label7
    '
    Me.Label7.AutoSize = True
    Me.Label7.Location = New System.Drawing.Point(362, 89)
    Me.Label7.Name = "Label7"
    Me.Label7.Size = New System.Drawing.Size(101, 13)
    Me.Label7.TabIndex = 34
    Me.Label7.Text = "Időszak (év,hónap):"
    '
    'EUJEL
    '
    Me.EUJEL.AutoSize = True
    Me.EUJEL.ForeColor = System.Drawing.Color.Maroon
    Me.EUJEL.Location = New System.Drawing.Point(12, 88)
    Me.EUJEL.Name = "EUJEL"
    Me.EUJEL.Size = New System.Drawing.Size(298, 17)
    Me.EUJEL.TabIndex = 31
    Me.EUJEL.Text = "Elszámoláson alapuló ellátások (EU kártyás) havijelentése"
    Me.EUJEL.UseVisualStyleBackColor = True
    '
    'BFHO
    '
    Me.BFHO.Enabled = False
    Me.BFHO.Location = New System.Drawing.Point(503, 109)
    Me.BFHO.Mask = "00"
    Me.BFHO.Name = "BFHO"
    Me.BFHO.Size = New System.Drawing.Size(21, 20)
    Me.BFHO.TabIndex = 37
    '
    'BFEV
    '
    Me.BFEV.Enabled = False
    Me.BFEV.Location = New System.Drawing.Point(470, 109)
    Me.BFEV.Mask = "0000"
    Me.BFEV.Name = "BFEV"
    Me.BFEV.Size = New System.Drawing.Size(32, 20)
    Me.BFEV.TabIndex = 36
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(362, 112)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(101, 13)
    Me.Label3.TabIndex = 38
    Me.Label3.Text = "Időszak (év,hónap):"
    '
    'BFLIST
    '
    Me.BFLIST.AutoSize = True
    Me.BFLIST.Enabled = False
    Me.BFLIST.ForeColor = System.Drawing.Color.Maroon
    Me.BFLIST.Location = New System.Drawing.Point(12, 111)
    Me.BFLIST.Name = "BFLIST"
    Me.BFLIST.Size = New System.Drawing.Size(143, 17)
    Me.BFLIST.TabIndex = 35
    Me.BFLIST.Text = """Betegfogadási lista"" xml"
    Me.BFLIST.UseVisualStyleBackColor = True
    '
    'Lista_Button
    '
    Me.Lista_Button.Anchor = System.Windows.Forms.AnchorStyles.None
    Me.Lista_Button.Location = New System.Drawing.Point(3, 3)
    Me.Lista_Button.Name = "Lista_Button"
    Me.Lista_Button.Size = New System.Drawing.Size(76, 23)
    Me.Lista_Button.TabIndex = 26
    Me.Lista_Button.Text = "Beteglista"
    '
    'Jelentesek
    '
    Me.AcceptButton = Me.OK_Button
    Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    Me.CancelButton = Me.Cancel_Button
    Me.ClientSize = New System.Drawing.Size(664, 274)
    Me.Controls.Add(Me.BFHO)
    Me.Controls.Add(Me.BFEV)
    Me.Controls.Add(Me.Label3)
    Me.Controls.Add(Me.BFLIST)
    Me.Controls.Add(Me.EUHO)
    Me.Controls.Add(Me.EUEV)
    Me.Controls.Add(Me.Label7)
    Me.Controls.Add(Me.EUJEL)
    Me.Controls.Add(Me.Szolgaltato)
    Me.Controls.Add(Me.CTMRKORR)
    Me.Controls.Add(Me.CTMRHO)
    Me.Controls.Add(Me.CTMREV)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.CTMRJEL)
    Me.Controls.Add(Me.ProgressLabel)
    Me.Controls.Add(Me.JelentesProgress)
    Me.Controls.Add(Me.B_KimenetiFolder)
    Me.Controls.Add(Me.KimenetiFolder)
    Me.Controls.Add(Me.Label6)
    Me.Controls.Add(Me.MOJHO)
    Me.Controls.Add(Me.MOJEV)
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.MOJJEL)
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
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents OK_Button As System.Windows.Forms.Button
  Friend WithEvents Cancel_Button As System.Windows.Forms.Button
  Friend WithEvents MOJJEL As System.Windows.Forms.CheckBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents MOJEV As System.Windows.Forms.MaskedTextBox
  Friend WithEvents MOJHO As System.Windows.Forms.MaskedTextBox
  Friend WithEvents Label6 As System.Windows.Forms.Label
  Friend WithEvents KimenetiFolder As System.Windows.Forms.TextBox
  Friend WithEvents B_KimenetiFolder As System.Windows.Forms.Button
  Friend WithEvents JelentesProgress As System.Windows.Forms.ProgressBar
  Friend WithEvents ProgressLabel As System.Windows.Forms.Label
  Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
  Friend WithEvents CTMRHO As Windows.Forms.MaskedTextBox
  Friend WithEvents CTMREV As Windows.Forms.MaskedTextBox
  Friend WithEvents Label2 As Windows.Forms.Label
  Friend WithEvents CTMRJEL As Windows.Forms.CheckBox
  Friend WithEvents CTMRKORR As Windows.Forms.CheckBox
  Friend WithEvents Szolgaltato As Windows.Forms.ComboBox
  Friend WithEvents EUHO As Windows.Forms.MaskedTextBox
  Friend WithEvents EUEV As Windows.Forms.MaskedTextBox
  Friend WithEvents Label7 As Windows.Forms.Label
  Friend WithEvents EUJEL As Windows.Forms.CheckBox
  Friend WithEvents BFHO As Windows.Forms.MaskedTextBox
  Friend WithEvents BFEV As Windows.Forms.MaskedTextBox
  Friend WithEvents Label3 As Windows.Forms.Label
  Friend WithEvents BFLIST As Windows.Forms.CheckBox
  Friend WithEvents Lista_Button As Windows.Forms.Button
End Class
