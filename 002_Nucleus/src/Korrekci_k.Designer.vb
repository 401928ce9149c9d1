<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Korrekciók
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DolgName = New System.Windows.Forms.TextBox()
        Me.B_DolgSel = New System.Windows.Forms.Button()
        Me.OP1 = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.OP2 = New System.Windows.Forms.RadioButton()
        Me.OP3 = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.NewMunktato = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.OP4 = New System.Windows.Forms.RadioButton()
        Me.B_DolgSel2 = New System.Windows.Forms.Button()
        Me.Kart2 = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Dolgozó:"
        '
        'DolgName
        '
        Me.DolgName.BackColor = System.Drawing.Color.White
        Me.DolgName.Location = New System.Drawing.Point(62, 10)
        Me.DolgName.Name = "DolgName"
        Me.DolgName.ReadOnly = True
        Me.DolgName.Size = New System.Drawing.Size(233, 20)
        Me.DolgName.TabIndex = 2
        '
        'B_DolgSel
        '
        Me.B_DolgSel.Location = New System.Drawing.Point(301, 8)
        Me.B_DolgSel.Name = "B_DolgSel"
        Me.B_DolgSel.Size = New System.Drawing.Size(75, 23)
        Me.B_DolgSel.TabIndex = 4
        Me.B_DolgSel.Text = "Választás"
        Me.B_DolgSel.UseVisualStyleBackColor = True
        '
        'OP1
        '
        Me.OP1.AutoSize = True
        Me.OP1.Enabled = False
        Me.OP1.Location = New System.Drawing.Point(10, 74)
        Me.OP1.Name = "OP1"
        Me.OP1.Size = New System.Drawing.Size(232, 17)
        Me.OP1.TabIndex = 5
        Me.OP1.TabStop = True
        Me.OP1.Text = "Kiléptetés korrigálása (hibás konverzió után)"
        Me.OP1.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label2.Location = New System.Drawing.Point(7, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(129, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Javítási lehetőségek:"
        '
        'OP2
        '
        Me.OP2.AutoSize = True
        Me.OP2.Location = New System.Drawing.Point(10, 97)
        Me.OP2.Name = "OP2"
        Me.OP2.Size = New System.Drawing.Size(138, 17)
        Me.OP2.TabIndex = 7
        Me.OP2.TabStop = True
        Me.OP2.Text = "Kiléptetés visszavonása"
        Me.OP2.UseVisualStyleBackColor = True
        '
        'OP3
        '
        Me.OP3.AutoSize = True
        Me.OP3.Location = New System.Drawing.Point(10, 120)
        Me.OP3.Name = "OP3"
        Me.OP3.Size = New System.Drawing.Size(163, 17)
        Me.OP3.TabIndex = 8
        Me.OP3.TabStop = True
        Me.OP3.Text = "Átrakás másik munkáltatóhoz"
        Me.OP3.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(38, 140)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Új munkáltató:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(142, 219)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(153, 23)
        Me.Button1.TabIndex = 11
        Me.Button1.Text = "Feladat végrehajtása"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'NewMunktato
        '
        Me.NewMunktato.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.NewMunktato.Enabled = False
        Me.NewMunktato.FormattingEnabled = True
        Me.NewMunktato.Location = New System.Drawing.Point(119, 137)
        Me.NewMunktato.Name = "NewMunktato"
        Me.NewMunktato.Size = New System.Drawing.Size(307, 21)
        Me.NewMunktato.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(38, 184)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(71, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Másik karton:"
        '
        'OP4
        '
        Me.OP4.AutoSize = True
        Me.OP4.Location = New System.Drawing.Point(10, 164)
        Me.OP4.Name = "OP4"
        Me.OP4.Size = New System.Drawing.Size(144, 17)
        Me.OP4.TabIndex = 12
        Me.OP4.TabStop = True
        Me.OP4.Text = "Kartonok összerendelése"
        Me.OP4.UseVisualStyleBackColor = True
        '
        'B_DolgSel2
        '
        Me.B_DolgSel2.Enabled = False
        Me.B_DolgSel2.Location = New System.Drawing.Point(358, 179)
        Me.B_DolgSel2.Name = "B_DolgSel2"
        Me.B_DolgSel2.Size = New System.Drawing.Size(68, 23)
        Me.B_DolgSel2.TabIndex = 16
        Me.B_DolgSel2.Text = "Választás"
        Me.B_DolgSel2.UseVisualStyleBackColor = True
        '
        'Kart2
        '
        Me.Kart2.BackColor = System.Drawing.Color.White
        Me.Kart2.Enabled = False
        Me.Kart2.Location = New System.Drawing.Point(119, 181)
        Me.Kart2.Name = "Kart2"
        Me.Kart2.ReadOnly = True
        Me.Kart2.Size = New System.Drawing.Size(233, 20)
        Me.Kart2.TabIndex = 15
        '
        'Korrekciók
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(434, 251)
        Me.Controls.Add(Me.B_DolgSel2)
        Me.Controls.Add(Me.Kart2)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.OP4)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.NewMunktato)
        Me.Controls.Add(Me.OP3)
        Me.Controls.Add(Me.OP2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.OP1)
        Me.Controls.Add(Me.B_DolgSel)
        Me.Controls.Add(Me.DolgName)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Korrekciók"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Korrekciók"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents DolgName As TextBox
    Friend WithEvents B_DolgSel As Button
    Friend WithEvents OP1 As RadioButton
    Friend WithEvents Label2 As Label
    Friend WithEvents OP2 As RadioButton
    Friend WithEvents OP3 As RadioButton
    Friend WithEvents Label3 As Label
    Friend WithEvents Button1 As Button
    Friend WithEvents NewMunktato As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents OP4 As RadioButton
    Friend WithEvents B_DolgSel2 As Button
    Friend WithEvents Kart2 As TextBox
End Class
