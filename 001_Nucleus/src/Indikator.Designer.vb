<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Indikator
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Indikator))
        Me.IndikatorList = New telroZo.Common.nedForms.nedListView()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Descr = New DevComponents.DotNetBar.LabelX()
        Me.SuspendLayout()
        '
        'IndikatorList
        '
        Me.IndikatorList.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.IndikatorList.BackColor = System.Drawing.Color.Ivory
        Me.IndikatorList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.IndikatorList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.IndikatorList.FullRowSelect = True
        Me.IndikatorList.GridLines = True
        Me.IndikatorList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.IndikatorList.HideSelection = False
        Me.IndikatorList.Location = New System.Drawing.Point(5, 5)
        Me.IndikatorList.MultiSelect = False
        Me.IndikatorList.Name = "IndikatorList"
        Me.IndikatorList.ShowItemToolTips = True
        Me.IndikatorList.Size = New System.Drawing.Size(774, 271)
        Me.IndikatorList.TabIndex = 2
        Me.IndikatorList.UseCompatibleStateImageBehavior = False
        Me.IndikatorList.View = System.Windows.Forms.View.Details
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Descr
        '
        Me.Descr.BackColor = System.Drawing.Color.SeaShell
        '
        '
        '
        Me.Descr.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Descr.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Descr.ForeColor = System.Drawing.Color.Maroon
        Me.Descr.Location = New System.Drawing.Point(5, 276)
        Me.Descr.Name = "Descr"
        Me.Descr.Size = New System.Drawing.Size(774, 80)
        Me.Descr.TabIndex = 3
        Me.Descr.TextLineAlignment = System.Drawing.StringAlignment.Near
        '
        'Indikator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(784, 361)
        Me.Controls.Add(Me.IndikatorList)
        Me.Controls.Add(Me.Descr)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(800, 320)
        Me.Name = "Indikator"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Indikátor segédlet"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents IndikatorList As telroZo.Common.nedForms.nedListView
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Descr As DevComponents.DotNetBar.LabelX
End Class
