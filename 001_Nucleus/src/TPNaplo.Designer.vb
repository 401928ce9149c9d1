<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TPNaplo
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TPNaplo))
        Me.RB_TPNLEVOK = New System.Windows.Forms.RadioButton()
        Me.RB_INTERVALL = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TolDate = New System.Windows.Forms.DateTimePicker()
        Me.IgDate = New System.Windows.Forms.DateTimePicker()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TPNaploView = New System.Windows.Forms.DataGridView()
        Me.B_LEKERDEZ = New System.Windows.Forms.Button()
        Me.B_KORR = New System.Windows.Forms.Button()
        Me.B_LEZTORL = New System.Windows.Forms.Button()
        Me.B_TORL = New System.Windows.Forms.Button()
        Me.B_Kuld = New System.Windows.Forms.Button()
        Me.B_VISSZ = New System.Windows.Forms.Button()
        Me.B_Print = New System.Windows.Forms.Button()
        Me.B_Refresh = New System.Windows.Forms.Button()
        Me.B_BETEGKERESES = New System.Windows.Forms.Button()
        Me.RB_Beteg = New System.Windows.Forms.RadioButton()
        Me.BETEGNEVE = New System.Windows.Forms.TextBox()
        Me.B_FRISSIT = New System.Windows.Forms.Button()
        CType(Me.TPNaploView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RB_TPNLEVOK
        '
        Me.RB_TPNLEVOK.AutoSize = True
        Me.RB_TPNLEVOK.Checked = True
        Me.RB_TPNLEVOK.Location = New System.Drawing.Point(7, 8)
        Me.RB_TPNLEVOK.Name = "RB_TPNLEVOK"
        Me.RB_TPNLEVOK.Size = New System.Drawing.Size(235, 17)
        Me.RB_TPNLEVOK.TabIndex = 1
        Me.RB_TPNLEVOK.TabStop = True
        Me.RB_TPNLEVOK.Text = "Csak a jelenleg is táppénzen lévők mutatása"
        Me.RB_TPNLEVOK.UseVisualStyleBackColor = True
        '
        'RB_INTERVALL
        '
        Me.RB_INTERVALL.AutoSize = True
        Me.RB_INTERVALL.Location = New System.Drawing.Point(7, 32)
        Me.RB_INTERVALL.Name = "RB_INTERVALL"
        Me.RB_INTERVALL.Size = New System.Drawing.Size(156, 17)
        Me.RB_INTERVALL.TabIndex = 2
        Me.RB_INTERVALL.Text = "Lekérdezés időintervallumra"
        Me.RB_INTERVALL.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(179, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "tól: "
        '
        'TolDate
        '
        Me.TolDate.CustomFormat = "yyyy.MM.dd"
        Me.TolDate.Enabled = False
        Me.TolDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.TolDate.Location = New System.Drawing.Point(204, 30)
        Me.TolDate.Name = "TolDate"
        Me.TolDate.Size = New System.Drawing.Size(95, 20)
        Me.TolDate.TabIndex = 4
        '
        'IgDate
        '
        Me.IgDate.CustomFormat = "yyyy.MM.dd"
        Me.IgDate.Enabled = False
        Me.IgDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.IgDate.Location = New System.Drawing.Point(344, 30)
        Me.IgDate.Name = "IgDate"
        Me.IgDate.Size = New System.Drawing.Size(95, 20)
        Me.IgDate.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(320, 34)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(21, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "ig: "
        '
        'TPNaploView
        '
        Me.TPNaploView.AllowUserToAddRows = False
        Me.TPNaploView.AllowUserToDeleteRows = False
        Me.TPNaploView.AllowUserToResizeRows = False
        Me.TPNaploView.CausesValidation = False
        Me.TPNaploView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.TPNaploView.Location = New System.Drawing.Point(5, 80)
        Me.TPNaploView.MultiSelect = False
        Me.TPNaploView.Name = "TPNaploView"
        Me.TPNaploView.ReadOnly = True
        Me.TPNaploView.RowHeadersVisible = False
        Me.TPNaploView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.TPNaploView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.TPNaploView.Size = New System.Drawing.Size(770, 335)
        Me.TPNaploView.TabIndex = 11
        '
        'B_LEKERDEZ
        '
        Me.B_LEKERDEZ.Enabled = False
        Me.B_LEKERDEZ.Location = New System.Drawing.Point(445, 29)
        Me.B_LEKERDEZ.Name = "B_LEKERDEZ"
        Me.B_LEKERDEZ.Size = New System.Drawing.Size(90, 23)
        Me.B_LEKERDEZ.TabIndex = 6
        Me.B_LEKERDEZ.Text = "Leválogatás"
        Me.B_LEKERDEZ.UseVisualStyleBackColor = True
        '
        'B_KORR
        '
        Me.B_KORR.Location = New System.Drawing.Point(5, 420)
        Me.B_KORR.Name = "B_KORR"
        Me.B_KORR.Size = New System.Drawing.Size(230, 35)
        Me.B_KORR.TabIndex = 14
        Me.B_KORR.Text = "Lejelentett táppénz naplóbejegyzés korrekciózása"
        Me.B_KORR.UseVisualStyleBackColor = True
        '
        'B_LEZTORL
        '
        Me.B_LEZTORL.Location = New System.Drawing.Point(5, 460)
        Me.B_LEZTORL.Name = "B_LEZTORL"
        Me.B_LEZTORL.Size = New System.Drawing.Size(230, 35)
        Me.B_LEZTORL.TabIndex = 17
        Me.B_LEZTORL.Text = "Táppénz naplóbejegyzés lezárásának visszavonása"
        Me.B_LEZTORL.UseVisualStyleBackColor = True
        '
        'B_TORL
        '
        Me.B_TORL.Location = New System.Drawing.Point(575, 420)
        Me.B_TORL.Name = "B_TORL"
        Me.B_TORL.Size = New System.Drawing.Size(200, 35)
        Me.B_TORL.TabIndex = 16
        Me.B_TORL.Text = "Táppénz naplóbejegyzés kijelölése törlésre"
        Me.B_TORL.UseVisualStyleBackColor = True
        '
        'B_Kuld
        '
        Me.B_Kuld.Location = New System.Drawing.Point(415, 420)
        Me.B_Kuld.Name = "B_Kuld"
        Me.B_Kuld.Size = New System.Drawing.Size(155, 35)
        Me.B_Kuld.TabIndex = 15
        Me.B_Kuld.Text = "Küldés a következő jelentéssel"
        Me.B_Kuld.UseVisualStyleBackColor = True
        '
        'B_VISSZ
        '
        Me.B_VISSZ.Location = New System.Drawing.Point(535, 460)
        Me.B_VISSZ.Name = "B_VISSZ"
        Me.B_VISSZ.Size = New System.Drawing.Size(240, 35)
        Me.B_VISSZ.TabIndex = 18
        Me.B_VISSZ.Text = """Visszamenőleges adatok küldése"" vagy ""Törlés"" megjelölések visszavonása"
        Me.B_VISSZ.UseVisualStyleBackColor = True
        '
        'B_Print
        '
        Me.B_Print.Location = New System.Drawing.Point(665, 35)
        Me.B_Print.Name = "B_Print"
        Me.B_Print.Size = New System.Drawing.Size(110, 25)
        Me.B_Print.TabIndex = 10
        Me.B_Print.Text = "Lista nyomtatása"
        Me.B_Print.UseVisualStyleBackColor = True
        '
        'B_Refresh
        '
        Me.B_Refresh.Location = New System.Drawing.Point(665, 5)
        Me.B_Refresh.Name = "B_Refresh"
        Me.B_Refresh.Size = New System.Drawing.Size(110, 25)
        Me.B_Refresh.TabIndex = 9
        Me.B_Refresh.Text = "Lista frissítése"
        Me.B_Refresh.UseVisualStyleBackColor = True
        '
        'B_BETEGKERESES
        '
        Me.B_BETEGKERESES.Enabled = False
        Me.B_BETEGKERESES.Location = New System.Drawing.Point(445, 53)
        Me.B_BETEGKERESES.Name = "B_BETEGKERESES"
        Me.B_BETEGKERESES.Size = New System.Drawing.Size(90, 23)
        Me.B_BETEGKERESES.TabIndex = 8
        Me.B_BETEGKERESES.Text = "Keresés"
        Me.B_BETEGKERESES.UseVisualStyleBackColor = True
        '
        'RB_Beteg
        '
        Me.RB_Beteg.AutoSize = True
        Me.RB_Beteg.Location = New System.Drawing.Point(7, 55)
        Me.RB_Beteg.Name = "RB_Beteg"
        Me.RB_Beteg.Size = New System.Drawing.Size(166, 17)
        Me.RB_Beteg.TabIndex = 3
        Me.RB_Beteg.Text = "Lekérdezés egy adott betegre"
        Me.RB_Beteg.UseVisualStyleBackColor = True
        '
        'BETEGNEVE
        '
        Me.BETEGNEVE.Location = New System.Drawing.Point(204, 54)
        Me.BETEGNEVE.Name = "BETEGNEVE"
        Me.BETEGNEVE.ReadOnly = True
        Me.BETEGNEVE.Size = New System.Drawing.Size(235, 20)
        Me.BETEGNEVE.TabIndex = 7
        '
        'B_FRISSIT
        '
        Me.B_FRISSIT.Location = New System.Drawing.Point(240, 420)
        Me.B_FRISSIT.Name = "B_FRISSIT"
        Me.B_FRISSIT.Size = New System.Drawing.Size(170, 35)
        Me.B_FRISSIT.TabIndex = 19
        Me.B_FRISSIT.Text = "Személyes adatok frissítése a táppénzes lapon"
        Me.B_FRISSIT.UseVisualStyleBackColor = True
        '
        'TPNaplo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(784, 501)
        Me.Controls.Add(Me.B_FRISSIT)
        Me.Controls.Add(Me.BETEGNEVE)
        Me.Controls.Add(Me.B_BETEGKERESES)
        Me.Controls.Add(Me.RB_Beteg)
        Me.Controls.Add(Me.B_Refresh)
        Me.Controls.Add(Me.B_Print)
        Me.Controls.Add(Me.B_VISSZ)
        Me.Controls.Add(Me.B_Kuld)
        Me.Controls.Add(Me.B_TORL)
        Me.Controls.Add(Me.B_LEZTORL)
        Me.Controls.Add(Me.B_KORR)
        Me.Controls.Add(Me.B_LEKERDEZ)
        Me.Controls.Add(Me.TPNaploView)
        Me.Controls.Add(Me.IgDate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TolDate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.RB_INTERVALL)
        Me.Controls.Add(Me.RB_TPNLEVOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TPNaplo"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Táppénzes napló"
        CType(Me.TPNaploView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RB_TPNLEVOK As System.Windows.Forms.RadioButton
    Friend WithEvents RB_INTERVALL As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TolDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents IgDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TPNaploView As System.Windows.Forms.DataGridView
    Friend WithEvents B_LEKERDEZ As System.Windows.Forms.Button
    Friend WithEvents B_KORR As System.Windows.Forms.Button
    Friend WithEvents B_LEZTORL As System.Windows.Forms.Button
    Friend WithEvents B_TORL As System.Windows.Forms.Button
    Friend WithEvents B_Kuld As System.Windows.Forms.Button
    Friend WithEvents B_VISSZ As System.Windows.Forms.Button
    Friend WithEvents B_Print As System.Windows.Forms.Button
    Friend WithEvents B_Refresh As System.Windows.Forms.Button
    Friend WithEvents B_BETEGKERESES As System.Windows.Forms.Button
    Friend WithEvents RB_Beteg As System.Windows.Forms.RadioButton
    Friend WithEvents BETEGNEVE As System.Windows.Forms.TextBox
    Friend WithEvents B_FRISSIT As Button
End Class
