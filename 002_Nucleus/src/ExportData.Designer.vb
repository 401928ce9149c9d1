<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExportData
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExportData))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DolgozokList = New System.Windows.Forms.ListView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.B_Mindenki = New System.Windows.Forms.Button()
        Me.B_Export = New System.Windows.Forms.Button()
        Me.Munkaltatok = New System.Windows.Forms.ComboBox()
        Me.CB_Aktualis = New System.Windows.Forms.CheckBox()
        Me.CB_Megjelent = New System.Windows.Forms.CheckBox()
        Me.B_CreateTevDoc = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.DTFrom = New System.Windows.Forms.DateTimePicker()
        Me.DTTo = New System.Windows.Forms.DateTimePicker()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.L_Kiv = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Munkáltató:"
        '
        'DolgozokList
        '
        Me.DolgozokList.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.DolgozokList.Alignment = System.Windows.Forms.ListViewAlignment.SnapToGrid
        Me.DolgozokList.CheckBoxes = True
        Me.DolgozokList.FullRowSelect = True
        Me.DolgozokList.GridLines = True
        Me.DolgozokList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.DolgozokList.HideSelection = False
        Me.DolgozokList.Location = New System.Drawing.Point(10, 55)
        Me.DolgozokList.MultiSelect = False
        Me.DolgozokList.Name = "DolgozokList"
        Me.DolgozokList.ShowItemToolTips = True
        Me.DolgozokList.Size = New System.Drawing.Size(395, 175)
        Me.DolgozokList.TabIndex = 2
        Me.DolgozokList.UseCompatibleStateImageBehavior = False
        Me.DolgozokList.View = System.Windows.Forms.View.Details
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 39)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Dolgozók:"
        '
        'B_Mindenki
        '
        Me.B_Mindenki.Location = New System.Drawing.Point(410, 55)
        Me.B_Mindenki.Name = "B_Mindenki"
        Me.B_Mindenki.Size = New System.Drawing.Size(100, 40)
        Me.B_Mindenki.TabIndex = 3
        Me.B_Mindenki.Text = "Minden dolgozó kiválasztva"
        Me.B_Mindenki.UseVisualStyleBackColor = True
        '
        'B_Export
        '
        Me.B_Export.Enabled = False
        Me.B_Export.Location = New System.Drawing.Point(410, 190)
        Me.B_Export.Name = "B_Export"
        Me.B_Export.Size = New System.Drawing.Size(100, 40)
        Me.B_Export.TabIndex = 5
        Me.B_Export.Text = "&Export"
        Me.B_Export.UseVisualStyleBackColor = True
        '
        'Munkaltatok
        '
        Me.Munkaltatok.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Munkaltatok.FormattingEnabled = True
        Me.Munkaltatok.Location = New System.Drawing.Point(70, 10)
        Me.Munkaltatok.Name = "Munkaltatok"
        Me.Munkaltatok.Size = New System.Drawing.Size(432, 21)
        Me.Munkaltatok.TabIndex = 7
        '
        'CB_Aktualis
        '
        Me.CB_Aktualis.AutoSize = True
        Me.CB_Aktualis.Location = New System.Drawing.Point(10, 241)
        Me.CB_Aktualis.Name = "CB_Aktualis"
        Me.CB_Aktualis.Size = New System.Drawing.Size(192, 17)
        Me.CB_Aktualis.TabIndex = 8
        Me.CB_Aktualis.Text = "Csak a jelenlegi dolgozók mutatása"
        Me.CB_Aktualis.UseVisualStyleBackColor = True
        '
        'CB_Megjelent
        '
        Me.CB_Megjelent.AutoSize = True
        Me.CB_Megjelent.Location = New System.Drawing.Point(10, 266)
        Me.CB_Megjelent.Name = "CB_Megjelent"
        Me.CB_Megjelent.Size = New System.Drawing.Size(202, 17)
        Me.CB_Megjelent.TabIndex = 9
        Me.CB_Megjelent.Text = "Adott időszakban megjelent dolgozók"
        Me.CB_Megjelent.UseVisualStyleBackColor = True
        '
        'B_CreateTevDoc
        '
        Me.B_CreateTevDoc.Location = New System.Drawing.Point(410, 270)
        Me.B_CreateTevDoc.Name = "B_CreateTevDoc"
        Me.B_CreateTevDoc.Size = New System.Drawing.Size(100, 40)
        Me.B_CreateTevDoc.TabIndex = 6
        Me.B_CreateTevDoc.Text = "&Dokumentum készítése"
        Me.B_CreateTevDoc.UseVisualStyleBackColor = True
        '
        'DTFrom
        '
        Me.DTFrom.CustomFormat = "yyyy.MM.dd"
        Me.DTFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DTFrom.Location = New System.Drawing.Point(10, 290)
        Me.DTFrom.Name = "DTFrom"
        Me.DTFrom.Size = New System.Drawing.Size(95, 20)
        Me.DTFrom.TabIndex = 10
        '
        'DTTo
        '
        Me.DTTo.CustomFormat = "yyyy.MM.dd"
        Me.DTTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DTTo.Location = New System.Drawing.Point(119, 290)
        Me.DTTo.Name = "DTTo"
        Me.DTTo.Size = New System.Drawing.Size(95, 20)
        Me.DTTo.TabIndex = 11
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(107, 293)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(10, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "-"
        '
        'L_Kiv
        '
        Me.L_Kiv.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.L_Kiv.Location = New System.Drawing.Point(287, 232)
        Me.L_Kiv.Name = "L_Kiv"
        Me.L_Kiv.Size = New System.Drawing.Size(113, 17)
        Me.L_Kiv.TabIndex = 13
        Me.L_Kiv.Text = "Kiválasztva:"
        '
        'ExportData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(514, 316)
        Me.Controls.Add(Me.L_Kiv)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.DTTo)
        Me.Controls.Add(Me.DTFrom)
        Me.Controls.Add(Me.CB_Megjelent)
        Me.Controls.Add(Me.CB_Aktualis)
        Me.Controls.Add(Me.Munkaltatok)
        Me.Controls.Add(Me.B_CreateTevDoc)
        Me.Controls.Add(Me.B_Export)
        Me.Controls.Add(Me.B_Mindenki)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.DolgozokList)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(530, 350)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(530, 350)
        Me.Name = "ExportData"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Dolgozói adatok exportálása"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents DolgozokList As ListView
    Friend WithEvents Label2 As Label
    Friend WithEvents B_Mindenki As Button
    Friend WithEvents B_Export As Button
    Friend WithEvents Munkaltatok As ComboBox
    Friend WithEvents CB_Aktualis As CheckBox
    Friend WithEvents CB_Megjelent As CheckBox
    Friend WithEvents B_CreateTevDoc As Button
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents DTFrom As DateTimePicker
    Friend WithEvents DTTo As DateTimePicker
    Friend WithEvents Label3 As Label
    Friend WithEvents L_Kiv As Label
End Class
