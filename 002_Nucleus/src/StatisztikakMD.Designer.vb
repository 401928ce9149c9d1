<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StatisztikakMD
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(StatisztikakMD))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.EXP_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.FROM_RCPT = New System.Windows.Forms.DateTimePicker()
        Me.RB_Receptek = New System.Windows.Forms.RadioButton()
        Me.TO_RCPT = New System.Windows.Forms.DateTimePicker()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TO_ELL = New System.Windows.Forms.DateTimePicker()
        Me.FROM_ELL = New System.Windows.Forms.DateTimePicker()
        Me.RB_ELLATAS = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TO_PONT = New System.Windows.Forms.DateTimePicker()
        Me.FROM_PONT = New System.Windows.Forms.DateTimePicker()
        Me.RB_Pontok = New System.Windows.Forms.RadioButton()
        Me.RB_SzurStat = New System.Windows.Forms.RadioButton()
        Me.DATUMOK = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TO_FORG = New System.Windows.Forms.DateTimePicker()
        Me.FROM_FORG = New System.Windows.Forms.DateTimePicker()
        Me.RB_FORG = New System.Windows.Forms.RadioButton()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TO_BNO = New System.Windows.Forms.DateTimePicker()
        Me.FROM_BNO = New System.Windows.Forms.DateTimePicker()
        Me.RB_BNOStat = New System.Windows.Forms.RadioButton()
        Me.MH_BNO = New System.Windows.Forms.TextBox()
        Me.SaveExpDlg = New System.Windows.Forms.SaveFileDialog()
        Me.TO_ORVSZLA = New System.Windows.Forms.DateTimePicker()
        Me.FROM_ORVSZLA = New System.Windows.Forms.DateTimePicker()
        Me.RB_ORVSZLA = New System.Windows.Forms.RadioButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 49.18699!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.81301!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 78.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.EXP_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(378, 233)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(325, 30)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'EXP_Button
        '
        Me.EXP_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.EXP_Button.Location = New System.Drawing.Point(5, 3)
        Me.EXP_Button.Name = "EXP_Button"
        Me.EXP_Button.Size = New System.Drawing.Size(110, 23)
        Me.EXP_Button.TabIndex = 26
        Me.EXP_Button.Text = "Mentés excel fájlba"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(253, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(64, 23)
        Me.Cancel_Button.TabIndex = 25
        Me.Cancel_Button.Text = "Mégsem"
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(128, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(110, 23)
        Me.OK_Button.TabIndex = 24
        Me.OK_Button.Text = "Statisztika mutatása"
        '
        'FROM_RCPT
        '
        Me.FROM_RCPT.CustomFormat = "yyyy.MM.dd"
        Me.FROM_RCPT.Enabled = False
        Me.FROM_RCPT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FROM_RCPT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_RCPT.Location = New System.Drawing.Point(439, 8)
        Me.FROM_RCPT.Name = "FROM_RCPT"
        Me.FROM_RCPT.Size = New System.Drawing.Size(120, 21)
        Me.FROM_RCPT.TabIndex = 5
        '
        'RB_Receptek
        '
        Me.RB_Receptek.AutoSize = True
        Me.RB_Receptek.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.RB_Receptek.Location = New System.Drawing.Point(10, 12)
        Me.RB_Receptek.Name = "RB_Receptek"
        Me.RB_Receptek.Size = New System.Drawing.Size(249, 19)
        Me.RB_Receptek.TabIndex = 4
        Me.RB_Receptek.TabStop = True
        Me.RB_Receptek.Text = "Kiállított receptek száma időintervallumra"
        Me.RB_Receptek.UseVisualStyleBackColor = True
        '
        'TO_RCPT
        '
        Me.TO_RCPT.CustomFormat = "yyyy.MM.dd"
        Me.TO_RCPT.Enabled = False
        Me.TO_RCPT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TO_RCPT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_RCPT.Location = New System.Drawing.Point(581, 8)
        Me.TO_RCPT.Name = "TO_RCPT"
        Me.TO_RCPT.Size = New System.Drawing.Size(120, 21)
        Me.TO_RCPT.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.Location = New System.Drawing.Point(563, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(11, 15)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "-"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label2.Location = New System.Drawing.Point(563, 37)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(11, 15)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "-"
        '
        'TO_ELL
        '
        Me.TO_ELL.CustomFormat = "yyyy.MM.dd"
        Me.TO_ELL.Enabled = False
        Me.TO_ELL.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TO_ELL.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_ELL.Location = New System.Drawing.Point(581, 34)
        Me.TO_ELL.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_ELL.Name = "TO_ELL"
        Me.TO_ELL.Size = New System.Drawing.Size(120, 21)
        Me.TO_ELL.TabIndex = 14
        '
        'FROM_ELL
        '
        Me.FROM_ELL.CustomFormat = "yyyy.MM.dd"
        Me.FROM_ELL.Enabled = False
        Me.FROM_ELL.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FROM_ELL.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_ELL.Location = New System.Drawing.Point(439, 34)
        Me.FROM_ELL.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_ELL.Name = "FROM_ELL"
        Me.FROM_ELL.Size = New System.Drawing.Size(120, 21)
        Me.FROM_ELL.TabIndex = 13
        '
        'RB_ELLATAS
        '
        Me.RB_ELLATAS.AutoSize = True
        Me.RB_ELLATAS.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.RB_ELLATAS.Location = New System.Drawing.Point(10, 38)
        Me.RB_ELLATAS.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_ELLATAS.Name = "RB_ELLATAS"
        Me.RB_ELLATAS.Size = New System.Drawing.Size(232, 19)
        Me.RB_ELLATAS.TabIndex = 12
        Me.RB_ELLATAS.TabStop = True
        Me.RB_ELLATAS.Text = "Ellátások száma, oka időintervallumra"
        Me.RB_ELLATAS.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label3.Location = New System.Drawing.Point(563, 63)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(11, 15)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "-"
        '
        'TO_PONT
        '
        Me.TO_PONT.CustomFormat = "yyyy.MM.dd"
        Me.TO_PONT.Enabled = False
        Me.TO_PONT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TO_PONT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_PONT.Location = New System.Drawing.Point(581, 60)
        Me.TO_PONT.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_PONT.Name = "TO_PONT"
        Me.TO_PONT.Size = New System.Drawing.Size(120, 21)
        Me.TO_PONT.TabIndex = 18
        '
        'FROM_PONT
        '
        Me.FROM_PONT.CustomFormat = "yyyy.MM.dd"
        Me.FROM_PONT.Enabled = False
        Me.FROM_PONT.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FROM_PONT.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_PONT.Location = New System.Drawing.Point(439, 60)
        Me.FROM_PONT.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_PONT.Name = "FROM_PONT"
        Me.FROM_PONT.Size = New System.Drawing.Size(120, 21)
        Me.FROM_PONT.TabIndex = 17
        '
        'RB_Pontok
        '
        Me.RB_Pontok.AutoSize = True
        Me.RB_Pontok.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.RB_Pontok.Location = New System.Drawing.Point(10, 64)
        Me.RB_Pontok.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_Pontok.Name = "RB_Pontok"
        Me.RB_Pontok.Size = New System.Drawing.Size(389, 19)
        Me.RB_Pontok.TabIndex = 16
        Me.RB_Pontok.TabStop = True
        Me.RB_Pontok.Text = "Képalkotó vizsgálatok pontértéke (német pontban) időintervallumra"
        Me.RB_Pontok.UseVisualStyleBackColor = True
        '
        'RB_SzurStat
        '
        Me.RB_SzurStat.AutoSize = True
        Me.RB_SzurStat.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.RB_SzurStat.Location = New System.Drawing.Point(10, 90)
        Me.RB_SzurStat.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_SzurStat.Name = "RB_SzurStat"
        Me.RB_SzurStat.Size = New System.Drawing.Size(386, 19)
        Me.RB_SzurStat.TabIndex = 20
        Me.RB_SzurStat.TabStop = True
        Me.RB_SzurStat.Text = "Szűrés statisztika, megadott dátumokra ('ééééhhnn','ééééhhnn'...)"
        Me.RB_SzurStat.UseVisualStyleBackColor = True
        '
        'DATUMOK
        '
        Me.DATUMOK.Enabled = False
        Me.DATUMOK.Location = New System.Drawing.Point(439, 88)
        Me.DATUMOK.Name = "DATUMOK"
        Me.DATUMOK.Size = New System.Drawing.Size(262, 20)
        Me.DATUMOK.TabIndex = 21
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(564, 118)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(10, 13)
        Me.Label4.TabIndex = 25
        Me.Label4.Text = "-"
        '
        'TO_FORG
        '
        Me.TO_FORG.CustomFormat = "yyyy.MM.dd"
        Me.TO_FORG.Enabled = False
        Me.TO_FORG.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_FORG.Location = New System.Drawing.Point(582, 116)
        Me.TO_FORG.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_FORG.Name = "TO_FORG"
        Me.TO_FORG.Size = New System.Drawing.Size(120, 20)
        Me.TO_FORG.TabIndex = 24
        '
        'FROM_FORG
        '
        Me.FROM_FORG.CustomFormat = "yyyy.MM.dd"
        Me.FROM_FORG.Enabled = False
        Me.FROM_FORG.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_FORG.Location = New System.Drawing.Point(440, 116)
        Me.FROM_FORG.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_FORG.Name = "FROM_FORG"
        Me.FROM_FORG.Size = New System.Drawing.Size(120, 20)
        Me.FROM_FORG.TabIndex = 23
        '
        'RB_FORG
        '
        Me.RB_FORG.AutoSize = True
        Me.RB_FORG.Location = New System.Drawing.Point(10, 116)
        Me.RB_FORG.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_FORG.Name = "RB_FORG"
        Me.RB_FORG.Size = New System.Drawing.Size(179, 17)
        Me.RB_FORG.TabIndex = 22
        Me.RB_FORG.TabStop = True
        Me.RB_FORG.Text = "Forgalmi adatok, időintervallumra"
        Me.RB_FORG.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(564, 142)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(10, 13)
        Me.Label5.TabIndex = 29
        Me.Label5.Text = "-"
        '
        'TO_BNO
        '
        Me.TO_BNO.CustomFormat = "yyyy.MM.dd"
        Me.TO_BNO.Enabled = False
        Me.TO_BNO.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_BNO.Location = New System.Drawing.Point(582, 140)
        Me.TO_BNO.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_BNO.Name = "TO_BNO"
        Me.TO_BNO.Size = New System.Drawing.Size(120, 20)
        Me.TO_BNO.TabIndex = 28
        '
        'FROM_BNO
        '
        Me.FROM_BNO.CustomFormat = "yyyy.MM.dd"
        Me.FROM_BNO.Enabled = False
        Me.FROM_BNO.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_BNO.Location = New System.Drawing.Point(440, 140)
        Me.FROM_BNO.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_BNO.Name = "FROM_BNO"
        Me.FROM_BNO.Size = New System.Drawing.Size(120, 20)
        Me.FROM_BNO.TabIndex = 27
        '
        'RB_BNOStat
        '
        Me.RB_BNOStat.AutoSize = True
        Me.RB_BNOStat.Location = New System.Drawing.Point(10, 140)
        Me.RB_BNOStat.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_BNOStat.Name = "RB_BNOStat"
        Me.RB_BNOStat.Size = New System.Drawing.Size(239, 17)
        Me.RB_BNOStat.TabIndex = 25
        Me.RB_BNOStat.TabStop = True
        Me.RB_BNOStat.Text = "BNO statisztika, munkahely és időpont szerint"
        Me.RB_BNOStat.UseVisualStyleBackColor = True
        '
        'MH_BNO
        '
        Me.MH_BNO.Enabled = False
        Me.MH_BNO.Location = New System.Drawing.Point(317, 140)
        Me.MH_BNO.Name = "MH_BNO"
        Me.MH_BNO.Size = New System.Drawing.Size(111, 20)
        Me.MH_BNO.TabIndex = 26
        '
        'TO_ORVSZLA
        '
        Me.TO_ORVSZLA.CustomFormat = "yyyy.MM.dd"
        Me.TO_ORVSZLA.Enabled = False
        Me.TO_ORVSZLA.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.TO_ORVSZLA.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TO_ORVSZLA.Location = New System.Drawing.Point(582, 164)
        Me.TO_ORVSZLA.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TO_ORVSZLA.Name = "TO_ORVSZLA"
        Me.TO_ORVSZLA.Size = New System.Drawing.Size(120, 21)
        Me.TO_ORVSZLA.TabIndex = 32
        '
        'FROM_ORVSZLA
        '
        Me.FROM_ORVSZLA.CustomFormat = "yyyy.MM.dd"
        Me.FROM_ORVSZLA.Enabled = False
        Me.FROM_ORVSZLA.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FROM_ORVSZLA.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.FROM_ORVSZLA.Location = New System.Drawing.Point(440, 164)
        Me.FROM_ORVSZLA.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.FROM_ORVSZLA.Name = "FROM_ORVSZLA"
        Me.FROM_ORVSZLA.Size = New System.Drawing.Size(120, 21)
        Me.FROM_ORVSZLA.TabIndex = 31
        '
        'RB_ORVSZLA
        '
        Me.RB_ORVSZLA.AutoSize = True
        Me.RB_ORVSZLA.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.RB_ORVSZLA.Location = New System.Drawing.Point(10, 164)
        Me.RB_ORVSZLA.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.RB_ORVSZLA.Name = "RB_ORVSZLA"
        Me.RB_ORVSZLA.Size = New System.Drawing.Size(224, 19)
        Me.RB_ORVSZLA.TabIndex = 30
        Me.RB_ORVSZLA.TabStop = True
        Me.RB_ORVSZLA.Text = "Ellátások és számlák orvosok szerint"
        Me.RB_ORVSZLA.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(564, 166)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(10, 13)
        Me.Label6.TabIndex = 33
        Me.Label6.Text = "-"
        '
        'StatisztikakMD
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(712, 274)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TO_ORVSZLA)
        Me.Controls.Add(Me.FROM_ORVSZLA)
        Me.Controls.Add(Me.RB_ORVSZLA)
        Me.Controls.Add(Me.MH_BNO)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TO_BNO)
        Me.Controls.Add(Me.FROM_BNO)
        Me.Controls.Add(Me.RB_BNOStat)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TO_FORG)
        Me.Controls.Add(Me.FROM_FORG)
        Me.Controls.Add(Me.RB_FORG)
        Me.Controls.Add(Me.DATUMOK)
        Me.Controls.Add(Me.RB_SzurStat)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TO_PONT)
        Me.Controls.Add(Me.FROM_PONT)
        Me.Controls.Add(Me.RB_Pontok)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TO_ELL)
        Me.Controls.Add(Me.FROM_ELL)
        Me.Controls.Add(Me.RB_ELLATAS)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TO_RCPT)
        Me.Controls.Add(Me.FROM_RCPT)
        Me.Controls.Add(Me.RB_Receptek)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "StatisztikakMD"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Statisztikák"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents FROM_RCPT As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_Receptek As System.Windows.Forms.RadioButton
    Friend WithEvents TO_RCPT As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TO_ELL As System.Windows.Forms.DateTimePicker
    Friend WithEvents FROM_ELL As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_ELLATAS As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TO_PONT As System.Windows.Forms.DateTimePicker
    Friend WithEvents FROM_PONT As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_Pontok As System.Windows.Forms.RadioButton
    Friend WithEvents RB_SzurStat As System.Windows.Forms.RadioButton
    Friend WithEvents DATUMOK As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TO_FORG As System.Windows.Forms.DateTimePicker
    Friend WithEvents FROM_FORG As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_FORG As System.Windows.Forms.RadioButton
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TO_BNO As System.Windows.Forms.DateTimePicker
    Friend WithEvents FROM_BNO As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_BNOStat As System.Windows.Forms.RadioButton
    Friend WithEvents MH_BNO As System.Windows.Forms.TextBox
    Friend WithEvents EXP_Button As System.Windows.Forms.Button
    Friend WithEvents SaveExpDlg As System.Windows.Forms.SaveFileDialog
    Friend WithEvents TO_ORVSZLA As System.Windows.Forms.DateTimePicker
    Friend WithEvents FROM_ORVSZLA As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_ORVSZLA As System.Windows.Forms.RadioButton
    Friend WithEvents Label6 As System.Windows.Forms.Label

End Class
