<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class EllNaplo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EllNaplo))
        Me.EllNaploView = New System.Windows.Forms.DataGridView()
        Me.B_KORR = New System.Windows.Forms.Button()
        Me.B_Print = New System.Windows.Forms.Button()
        Me.B_Refresh = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        CType(Me.EllNaploView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'EllNaploView
        '
        Me.EllNaploView.AllowUserToAddRows = False
        Me.EllNaploView.AllowUserToDeleteRows = False
        Me.EllNaploView.AllowUserToResizeRows = False
        Me.EllNaploView.CausesValidation = False
        Me.EllNaploView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.EllNaploView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EllNaploView.Location = New System.Drawing.Point(5, 38)
        Me.EllNaploView.MultiSelect = False
        Me.EllNaploView.Name = "EllNaploView"
        Me.EllNaploView.ReadOnly = True
        Me.EllNaploView.RowHeadersVisible = False
        Me.EllNaploView.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.EllNaploView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.EllNaploView.Size = New System.Drawing.Size(774, 393)
        Me.EllNaploView.TabIndex = 11
        '
        'B_KORR
        '
        Me.B_KORR.Dock = System.Windows.Forms.DockStyle.Left
        Me.B_KORR.Enabled = False
        Me.B_KORR.Location = New System.Drawing.Point(3, 3)
        Me.B_KORR.Name = "B_KORR"
        Me.B_KORR.Size = New System.Drawing.Size(105, 27)
        Me.B_KORR.TabIndex = 14
        Me.B_KORR.Text = "Adatkorrekciók"
        Me.B_KORR.UseVisualStyleBackColor = True
        '
        'B_Print
        '
        Me.B_Print.Dock = System.Windows.Forms.DockStyle.Right
        Me.B_Print.Enabled = False
        Me.B_Print.Location = New System.Drawing.Point(561, 3)
        Me.B_Print.Name = "B_Print"
        Me.B_Print.Size = New System.Drawing.Size(105, 27)
        Me.B_Print.TabIndex = 10
        Me.B_Print.Text = "Lista nyomtatása"
        Me.B_Print.UseVisualStyleBackColor = True
        '
        'B_Refresh
        '
        Me.B_Refresh.Dock = System.Windows.Forms.DockStyle.Right
        Me.B_Refresh.Location = New System.Drawing.Point(666, 3)
        Me.B_Refresh.Name = "B_Refresh"
        Me.B_Refresh.Size = New System.Drawing.Size(105, 27)
        Me.B_Refresh.TabIndex = 9
        Me.B_Refresh.Text = "Lista frissítése"
        Me.B_Refresh.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.B_Print)
        Me.Panel1.Controls.Add(Me.B_Refresh)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(5, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(3)
        Me.Panel1.Size = New System.Drawing.Size(774, 33)
        Me.Panel1.TabIndex = 15
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.B_KORR)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(5, 431)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Padding = New System.Windows.Forms.Padding(3)
        Me.Panel2.Size = New System.Drawing.Size(774, 33)
        Me.Panel2.TabIndex = 0
        '
        'EllNaplo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(784, 469)
        Me.Controls.Add(Me.EllNaploView)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel2)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EllNaplo"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ellátás napló"
        CType(Me.EllNaploView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents EllNaploView As DataGridView
    Friend WithEvents B_KORR As Button
    Friend WithEvents B_Print As Button
    Friend WithEvents B_Refresh As Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
End Class
