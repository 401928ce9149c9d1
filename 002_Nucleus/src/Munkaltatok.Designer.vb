<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Munkaltatok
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Munkaltatok))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MunkaltatokList = New System.Windows.Forms.ListView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.B_UjMunkaltato = New System.Windows.Forms.Button()
        Me.B_TorlMunkaltato = New System.Windows.Forms.Button()
        Me.B_OK = New System.Windows.Forms.Button()
        Me.AKT_MUNK = New System.Windows.Forms.Label()
        Me.CB_ShowAll = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.MNKSRCH = New telroZo.Common.nedForms.UI.TextBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(123, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Jelenleg kiválasztva:"
        '
        'MunkaltatokList
        '
        Me.MunkaltatokList.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.MunkaltatokList.Alignment = System.Windows.Forms.ListViewAlignment.SnapToGrid
        Me.MunkaltatokList.FullRowSelect = True
        Me.MunkaltatokList.GridLines = True
        Me.MunkaltatokList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.MunkaltatokList.HideSelection = False
        Me.MunkaltatokList.Location = New System.Drawing.Point(12, 95)
        Me.MunkaltatokList.MultiSelect = False
        Me.MunkaltatokList.Name = "MunkaltatokList"
        Me.MunkaltatokList.ShowItemToolTips = True
        Me.MunkaltatokList.Size = New System.Drawing.Size(640, 245)
        Me.MunkaltatokList.TabIndex = 2
        Me.MunkaltatokList.UseCompatibleStateImageBehavior = False
        Me.MunkaltatokList.View = System.Windows.Forms.View.Details
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(82, 17)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Munkáltatók:"
        '
        'B_UjMunkaltato
        '
        Me.B_UjMunkaltato.Location = New System.Drawing.Point(12, 346)
        Me.B_UjMunkaltato.Name = "B_UjMunkaltato"
        Me.B_UjMunkaltato.Size = New System.Drawing.Size(160, 27)
        Me.B_UjMunkaltato.TabIndex = 3
        Me.B_UjMunkaltato.Text = "Új &munkáltató rögzítése"
        Me.B_UjMunkaltato.UseVisualStyleBackColor = True
        '
        'B_TorlMunkaltato
        '
        Me.B_TorlMunkaltato.Location = New System.Drawing.Point(176, 346)
        Me.B_TorlMunkaltato.Name = "B_TorlMunkaltato"
        Me.B_TorlMunkaltato.Size = New System.Drawing.Size(160, 27)
        Me.B_TorlMunkaltato.TabIndex = 4
        Me.B_TorlMunkaltato.Text = "Hibás rekord &törlése"
        Me.B_TorlMunkaltato.UseVisualStyleBackColor = True
        '
        'B_OK
        '
        Me.B_OK.Location = New System.Drawing.Point(592, 346)
        Me.B_OK.Name = "B_OK"
        Me.B_OK.Size = New System.Drawing.Size(60, 27)
        Me.B_OK.TabIndex = 6
        Me.B_OK.Text = "&Ok"
        Me.B_OK.UseVisualStyleBackColor = True
        '
        'AKT_MUNK
        '
        Me.AKT_MUNK.BackColor = System.Drawing.Color.DarkSalmon
        Me.AKT_MUNK.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.AKT_MUNK.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.AKT_MUNK.Location = New System.Drawing.Point(137, 7)
        Me.AKT_MUNK.Name = "AKT_MUNK"
        Me.AKT_MUNK.Size = New System.Drawing.Size(515, 23)
        Me.AKT_MUNK.TabIndex = 16
        Me.AKT_MUNK.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CB_ShowAll
        '
        Me.CB_ShowAll.AutoSize = True
        Me.CB_ShowAll.Location = New System.Drawing.Point(342, 350)
        Me.CB_ShowAll.Name = "CB_ShowAll"
        Me.CB_ShowAll.Size = New System.Drawing.Size(148, 21)
        Me.CB_ShowAll.TabIndex = 18
        Me.CB_ShowAll.Text = "Inaktívokat is mutatja"
        Me.CB_ShowAll.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(131, 17)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "Munkáltató keresése:"
        '
        'MNKSRCH
        '
        '
        '
        '
        Me.MNKSRCH.Border.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.MNKSRCH.Border.BorderBottomWidth = 1
        Me.MNKSRCH.Border.BorderColor = System.Drawing.SystemColors.ActiveBorder
        Me.MNKSRCH.Border.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.MNKSRCH.Border.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.MNKSRCH.Border.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.MNKSRCH.Border.Class = "TextBoxBorder"
        Me.MNKSRCH.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.MNKSRCH.Border.PaddingBottom = 1
        Me.MNKSRCH.Border.PaddingLeft = 2
        Me.MNKSRCH.Border.PaddingRight = 2
        Me.MNKSRCH.Border.PaddingTop = 4
        Me.MNKSRCH.Location = New System.Drawing.Point(151, 45)
        Me.MNKSRCH.Mandatory = False
        Me.MNKSRCH.Mask = ""
        Me.MNKSRCH.MinimumSize = New System.Drawing.Size(25, 25)
        Me.MNKSRCH.Name = "MNKSRCH"
        Me.MNKSRCH.PreventEnterBeep = True
        Me.MNKSRCH.Size = New System.Drawing.Size(242, 26)
        Me.MNKSRCH.TabIndex = 20
        Me.MNKSRCH.Value = ""
        Me.MNKSRCH.WatermarkText = "Munkáltató neve "
        '
        'Munkaltatok
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(664, 381)
        Me.Controls.Add(Me.MNKSRCH)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.CB_ShowAll)
        Me.Controls.Add(Me.AKT_MUNK)
        Me.Controls.Add(Me.B_OK)
        Me.Controls.Add(Me.B_TorlMunkaltato)
        Me.Controls.Add(Me.B_UjMunkaltato)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.MunkaltatokList)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(680, 420)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(680, 420)
        Me.Name = "Munkaltatok"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Munkáltatók"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents MunkaltatokList As ListView
    Friend WithEvents Label2 As Label
    Friend WithEvents B_UjMunkaltato As Button
    Friend WithEvents B_TorlMunkaltato As Button
    Friend WithEvents B_OK As Button
    Friend WithEvents AKT_MUNK As Label
    Friend WithEvents CB_ShowAll As CheckBox
    Friend WithEvents Label3 As Label
    Friend WithEvents MNKSRCH As telroZo.Common.nedForms.UI.TextBox
End Class
