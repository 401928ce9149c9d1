<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CsoportosValt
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CsoportosValt))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DolgozokList = New telroZo.Common.nedForms.nedListView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CB_Aktualis = New System.Windows.Forms.CheckBox()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.MTATO_NEV = New System.Windows.Forms.Label()
        Me.B_ChgMtato = New System.Windows.Forms.Button()
        Me.B_ChgDiv = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TELEPH = New System.Windows.Forms.TextBox()
        Me.MHELY = New System.Windows.Forms.TextBox()
        Me.B_ChgMhely = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.BEOSZT = New System.Windows.Forms.TextBox()
        Me.B_ChgBeoszt = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Kereses = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.UjMtato = New System.Windows.Forms.Label()
        Me.B_UjMtato = New System.Windows.Forms.Button()
        Me.B_UjDiv = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.UjDiv = New System.Windows.Forms.TextBox()
        Me.UjMhely = New System.Windows.Forms.TextBox()
        Me.B_UjMhely = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.UjMuszak = New System.Windows.Forms.TextBox()
        Me.B_UjMuszak = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.UjKtghely = New System.Windows.Forms.TextBox()
        Me.B_UjKtghely = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.UjBeoszt = New System.Windows.Forms.TextBox()
        Me.B_UjBeoszt = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.ProcessChanges = New System.Windows.Forms.Button()
        Me.CB_SaveOld = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.ModDate = New System.Windows.Forms.DateTimePicker()
        Me.Cb_SzerzLejar = New System.Windows.Forms.CheckBox()
        Me.DeleteDolg = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(7, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Munkáltató:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DolgozokList
        '
        Me.DolgozokList.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.DolgozokList.Alignment = System.Windows.Forms.ListViewAlignment.SnapToGrid
        Me.DolgozokList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DolgozokList.CheckBoxes = True
        Me.DolgozokList.FullRowSelect = True
        Me.DolgozokList.GridLines = True
        Me.DolgozokList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.DolgozokList.HideSelection = False
        Me.DolgozokList.Location = New System.Drawing.Point(10, 116)
        Me.DolgozokList.MultiSelect = False
        Me.DolgozokList.Name = "DolgozokList"
        Me.DolgozokList.ShowItemToolTips = True
        Me.DolgozokList.Size = New System.Drawing.Size(490, 340)
        Me.DolgozokList.TabIndex = 2
        Me.DolgozokList.UseCompatibleStateImageBehavior = False
        Me.DolgozokList.View = System.Windows.Forms.View.Details
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 100)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Dolgozók:"
        '
        'CB_Aktualis
        '
        Me.CB_Aktualis.AutoSize = True
        Me.CB_Aktualis.Checked = True
        Me.CB_Aktualis.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB_Aktualis.Location = New System.Drawing.Point(10, 469)
        Me.CB_Aktualis.Name = "CB_Aktualis"
        Me.CB_Aktualis.Size = New System.Drawing.Size(192, 17)
        Me.CB_Aktualis.TabIndex = 8
        Me.CB_Aktualis.Text = "Csak a jelenlegi dolgozók mutatása"
        Me.CB_Aktualis.UseVisualStyleBackColor = True
        '
        'MTATO_NEV
        '
        Me.MTATO_NEV.BackColor = System.Drawing.Color.AntiqueWhite
        Me.MTATO_NEV.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.MTATO_NEV.Location = New System.Drawing.Point(75, 13)
        Me.MTATO_NEV.Name = "MTATO_NEV"
        Me.MTATO_NEV.Size = New System.Drawing.Size(400, 20)
        Me.MTATO_NEV.TabIndex = 9
        Me.MTATO_NEV.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'B_ChgMtato
        '
        Me.B_ChgMtato.Location = New System.Drawing.Point(480, 11)
        Me.B_ChgMtato.Name = "B_ChgMtato"
        Me.B_ChgMtato.Size = New System.Drawing.Size(26, 23)
        Me.B_ChgMtato.TabIndex = 10
        Me.B_ChgMtato.Text = "..."
        Me.B_ChgMtato.UseVisualStyleBackColor = True
        '
        'B_ChgDiv
        '
        Me.B_ChgDiv.Location = New System.Drawing.Point(480, 39)
        Me.B_ChgDiv.Name = "B_ChgDiv"
        Me.B_ChgDiv.Size = New System.Drawing.Size(26, 23)
        Me.B_ChgDiv.TabIndex = 13
        Me.B_ChgDiv.Text = "..."
        Me.B_ChgDiv.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(7, 40)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(104, 20)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "Telephely / divízió:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TELEPH
        '
        Me.TELEPH.Location = New System.Drawing.Point(110, 41)
        Me.TELEPH.Name = "TELEPH"
        Me.TELEPH.Size = New System.Drawing.Size(365, 20)
        Me.TELEPH.TabIndex = 14
        '
        'MHELY
        '
        Me.MHELY.Location = New System.Drawing.Point(75, 67)
        Me.MHELY.Name = "MHELY"
        Me.MHELY.Size = New System.Drawing.Size(280, 20)
        Me.MHELY.TabIndex = 17
        '
        'B_ChgMhely
        '
        Me.B_ChgMhely.Location = New System.Drawing.Point(360, 65)
        Me.B_ChgMhely.Name = "B_ChgMhely"
        Me.B_ChgMhely.Size = New System.Drawing.Size(26, 23)
        Me.B_ChgMhely.TabIndex = 16
        Me.B_ChgMhely.Text = "..."
        Me.B_ChgMhely.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(7, 66)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(63, 20)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Munkahely:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BEOSZT
        '
        Me.BEOSZT.Location = New System.Drawing.Point(465, 67)
        Me.BEOSZT.Name = "BEOSZT"
        Me.BEOSZT.Size = New System.Drawing.Size(280, 20)
        Me.BEOSZT.TabIndex = 20
        '
        'B_ChgBeoszt
        '
        Me.B_ChgBeoszt.Location = New System.Drawing.Point(750, 63)
        Me.B_ChgBeoszt.Name = "B_ChgBeoszt"
        Me.B_ChgBeoszt.Size = New System.Drawing.Size(26, 23)
        Me.B_ChgBeoszt.TabIndex = 19
        Me.B_ChgBeoszt.Text = "..."
        Me.B_ChgBeoszt.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(410, 66)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(59, 20)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "Beosztás:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Kereses
        '
        Me.Kereses.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Kereses.Location = New System.Drawing.Point(530, 20)
        Me.Kereses.Name = "Kereses"
        Me.Kereses.Size = New System.Drawing.Size(215, 32)
        Me.Kereses.TabIndex = 21
        Me.Kereses.Text = "Leválogatás"
        Me.Kereses.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(505, 152)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(99, 20)
        Me.Label6.TabIndex = 22
        Me.Label6.Text = "Új munkáltató:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UjMtato
        '
        Me.UjMtato.BackColor = System.Drawing.Color.AntiqueWhite
        Me.UjMtato.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.UjMtato.Location = New System.Drawing.Point(510, 172)
        Me.UjMtato.Name = "UjMtato"
        Me.UjMtato.Size = New System.Drawing.Size(235, 20)
        Me.UjMtato.TabIndex = 23
        Me.UjMtato.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'B_UjMtato
        '
        Me.B_UjMtato.Location = New System.Drawing.Point(750, 170)
        Me.B_UjMtato.Name = "B_UjMtato"
        Me.B_UjMtato.Size = New System.Drawing.Size(26, 23)
        Me.B_UjMtato.TabIndex = 24
        Me.B_UjMtato.Text = "..."
        Me.B_UjMtato.UseVisualStyleBackColor = True
        '
        'B_UjDiv
        '
        Me.B_UjDiv.Location = New System.Drawing.Point(750, 221)
        Me.B_UjDiv.Name = "B_UjDiv"
        Me.B_UjDiv.Size = New System.Drawing.Size(26, 23)
        Me.B_UjDiv.TabIndex = 27
        Me.B_UjDiv.Text = "..."
        Me.B_UjDiv.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(505, 202)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(99, 20)
        Me.Label8.TabIndex = 25
        Me.Label8.Text = "Új telephely divízió:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UjDiv
        '
        Me.UjDiv.Location = New System.Drawing.Point(510, 223)
        Me.UjDiv.Name = "UjDiv"
        Me.UjDiv.Size = New System.Drawing.Size(235, 20)
        Me.UjDiv.TabIndex = 28
        '
        'UjMhely
        '
        Me.UjMhely.Location = New System.Drawing.Point(510, 273)
        Me.UjMhely.Name = "UjMhely"
        Me.UjMhely.Size = New System.Drawing.Size(235, 20)
        Me.UjMhely.TabIndex = 31
        '
        'B_UjMhely
        '
        Me.B_UjMhely.Location = New System.Drawing.Point(750, 271)
        Me.B_UjMhely.Name = "B_UjMhely"
        Me.B_UjMhely.Size = New System.Drawing.Size(26, 23)
        Me.B_UjMhely.TabIndex = 30
        Me.B_UjMhely.Text = "..."
        Me.B_UjMhely.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(505, 252)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(99, 20)
        Me.Label7.TabIndex = 29
        Me.Label7.Text = "Új Munkahely:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UjMuszak
        '
        Me.UjMuszak.Enabled = False
        Me.UjMuszak.Location = New System.Drawing.Point(510, 323)
        Me.UjMuszak.Name = "UjMuszak"
        Me.UjMuszak.Size = New System.Drawing.Size(235, 20)
        Me.UjMuszak.TabIndex = 34
        '
        'B_UjMuszak
        '
        Me.B_UjMuszak.Enabled = False
        Me.B_UjMuszak.Location = New System.Drawing.Point(750, 321)
        Me.B_UjMuszak.Name = "B_UjMuszak"
        Me.B_UjMuszak.Size = New System.Drawing.Size(26, 23)
        Me.B_UjMuszak.TabIndex = 33
        Me.B_UjMuszak.Text = "..."
        Me.B_UjMuszak.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(505, 302)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(99, 20)
        Me.Label9.TabIndex = 32
        Me.Label9.Text = "Új Műszak:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UjKtghely
        '
        Me.UjKtghely.Enabled = False
        Me.UjKtghely.Location = New System.Drawing.Point(510, 373)
        Me.UjKtghely.Name = "UjKtghely"
        Me.UjKtghely.Size = New System.Drawing.Size(235, 20)
        Me.UjKtghely.TabIndex = 37
        '
        'B_UjKtghely
        '
        Me.B_UjKtghely.Enabled = False
        Me.B_UjKtghely.Location = New System.Drawing.Point(750, 371)
        Me.B_UjKtghely.Name = "B_UjKtghely"
        Me.B_UjKtghely.Size = New System.Drawing.Size(26, 23)
        Me.B_UjKtghely.TabIndex = 36
        Me.B_UjKtghely.Text = "..."
        Me.B_UjKtghely.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(505, 352)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(99, 20)
        Me.Label10.TabIndex = 35
        Me.Label10.Text = "Új költséghely:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UjBeoszt
        '
        Me.UjBeoszt.Location = New System.Drawing.Point(510, 423)
        Me.UjBeoszt.Name = "UjBeoszt"
        Me.UjBeoszt.Size = New System.Drawing.Size(235, 20)
        Me.UjBeoszt.TabIndex = 40
        '
        'B_UjBeoszt
        '
        Me.B_UjBeoszt.Location = New System.Drawing.Point(750, 421)
        Me.B_UjBeoszt.Name = "B_UjBeoszt"
        Me.B_UjBeoszt.Size = New System.Drawing.Size(26, 23)
        Me.B_UjBeoszt.TabIndex = 39
        Me.B_UjBeoszt.Text = "..."
        Me.B_UjBeoszt.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(505, 402)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(99, 20)
        Me.Label11.TabIndex = 38
        Me.Label11.Text = "Új beosztás:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProcessChanges
        '
        Me.ProcessChanges.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.ProcessChanges.Location = New System.Drawing.Point(636, 458)
        Me.ProcessChanges.Name = "ProcessChanges"
        Me.ProcessChanges.Size = New System.Drawing.Size(140, 38)
        Me.ProcessChanges.TabIndex = 41
        Me.ProcessChanges.Text = "Csoportos módosítás végrehajtása"
        Me.ProcessChanges.UseVisualStyleBackColor = True
        '
        'CB_SaveOld
        '
        Me.CB_SaveOld.AutoSize = True
        Me.CB_SaveOld.Location = New System.Drawing.Point(510, 462)
        Me.CB_SaveOld.Name = "CB_SaveOld"
        Me.CB_SaveOld.Size = New System.Drawing.Size(122, 30)
        Me.CB_SaveOld.TabIndex = 42
        Me.CB_SaveOld.Text = "Kartonok arhíválása" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "a módosítás előtt"
        Me.CB_SaveOld.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(505, 100)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(98, 13)
        Me.Label12.TabIndex = 43
        Me.Label12.Text = "Módosítás dátuma:"
        '
        'ModDate
        '
        Me.ModDate.CustomFormat = "yyyy.MM.dd"
        Me.ModDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.ModDate.Location = New System.Drawing.Point(609, 96)
        Me.ModDate.Name = "ModDate"
        Me.ModDate.Size = New System.Drawing.Size(95, 20)
        Me.ModDate.TabIndex = 44
        '
        'Cb_SzerzLejar
        '
        Me.Cb_SzerzLejar.AutoSize = True
        Me.Cb_SzerzLejar.Location = New System.Drawing.Point(510, 124)
        Me.Cb_SzerzLejar.Name = "Cb_SzerzLejar"
        Me.Cb_SzerzLejar.Size = New System.Drawing.Size(234, 17)
        Me.Cb_SzerzLejar.TabIndex = 45
        Me.Cb_SzerzLejar.Text = "Dolgozók kiléptetése, szerződés lejárat miatt"
        Me.Cb_SzerzLejar.UseVisualStyleBackColor = True
        '
        'DeleteDolg
        '
        Me.DeleteDolg.Location = New System.Drawing.Point(380, 461)
        Me.DeleteDolg.Name = "DeleteDolg"
        Me.DeleteDolg.Size = New System.Drawing.Size(120, 32)
        Me.DeleteDolg.TabIndex = 46
        Me.DeleteDolg.Text = "Dolgozó(k) törlése"
        Me.DeleteDolg.UseVisualStyleBackColor = True
        '
        'CsoportosValt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(784, 501)
        Me.Controls.Add(Me.DeleteDolg)
        Me.Controls.Add(Me.Cb_SzerzLejar)
        Me.Controls.Add(Me.ModDate)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.CB_SaveOld)
        Me.Controls.Add(Me.ProcessChanges)
        Me.Controls.Add(Me.UjBeoszt)
        Me.Controls.Add(Me.B_UjBeoszt)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.UjKtghely)
        Me.Controls.Add(Me.B_UjKtghely)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.UjMuszak)
        Me.Controls.Add(Me.B_UjMuszak)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.UjMhely)
        Me.Controls.Add(Me.B_UjMhely)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.UjDiv)
        Me.Controls.Add(Me.B_UjDiv)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.B_UjMtato)
        Me.Controls.Add(Me.UjMtato)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Kereses)
        Me.Controls.Add(Me.BEOSZT)
        Me.Controls.Add(Me.B_ChgBeoszt)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.MHELY)
        Me.Controls.Add(Me.B_ChgMhely)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TELEPH)
        Me.Controls.Add(Me.B_ChgDiv)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.B_ChgMtato)
        Me.Controls.Add(Me.MTATO_NEV)
        Me.Controls.Add(Me.CB_Aktualis)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.DolgozokList)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(800, 540)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(800, 540)
        Me.Name = "CsoportosValt"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Dolgozók csoportos kezelése"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DolgozokList As telroZo.Common.nedForms.nedListView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CB_Aktualis As System.Windows.Forms.CheckBox
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents MTATO_NEV As System.Windows.Forms.Label
    Friend WithEvents B_ChgMtato As System.Windows.Forms.Button
    Friend WithEvents B_ChgDiv As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TELEPH As System.Windows.Forms.TextBox
    Friend WithEvents MHELY As System.Windows.Forms.TextBox
    Friend WithEvents B_ChgMhely As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents BEOSZT As System.Windows.Forms.TextBox
    Friend WithEvents B_ChgBeoszt As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Kereses As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents UjMtato As System.Windows.Forms.Label
    Friend WithEvents B_UjMtato As System.Windows.Forms.Button
    Friend WithEvents B_UjDiv As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents UjDiv As System.Windows.Forms.TextBox
    Friend WithEvents UjMhely As System.Windows.Forms.TextBox
    Friend WithEvents B_UjMhely As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents UjMuszak As System.Windows.Forms.TextBox
    Friend WithEvents B_UjMuszak As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents UjKtghely As System.Windows.Forms.TextBox
    Friend WithEvents B_UjKtghely As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents UjBeoszt As System.Windows.Forms.TextBox
    Friend WithEvents B_UjBeoszt As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents ProcessChanges As System.Windows.Forms.Button
    Friend WithEvents CB_SaveOld As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents ModDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents Cb_SzerzLejar As System.Windows.Forms.CheckBox
    Friend WithEvents DeleteDolg As System.Windows.Forms.Button
End Class
