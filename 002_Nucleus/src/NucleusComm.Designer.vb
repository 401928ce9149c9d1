<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NucleusComm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NucleusComm))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.CommProgress = New System.Windows.Forms.ToolStripProgressBar()
        Me.CommStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.B_AddToPac = New System.Windows.Forms.Button()
        Me.B_Refresh = New System.Windows.Forms.Button()
        Me.ReceivedDocs = New telroZo.Common.nedForms.nedListView()
        Me.B_DelDoc = New System.Windows.Forms.Button()
        Me.B_SelectAllDocs = New System.Windows.Forms.Button()
        Me.B_ProcDoc = New System.Windows.Forms.Button()
        Me.DocPanel = New System.Windows.Forms.TabControl()
        Me.B_GetDocs = New System.Windows.Forms.Button()
        Me.StatusStrip1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.DocPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CommProgress, Me.CommStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 421)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(669, 26)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'CommProgress
        '
        Me.CommProgress.Margin = New System.Windows.Forms.Padding(10, 2, 10, 2)
        Me.CommProgress.Name = "CommProgress"
        Me.CommProgress.Size = New System.Drawing.Size(200, 22)
        '
        'CommStatus
        '
        Me.CommStatus.Name = "CommStatus"
        Me.CommStatus.Size = New System.Drawing.Size(0, 21)
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.B_AddToPac)
        Me.TabPage1.Controls.Add(Me.B_Refresh)
        Me.TabPage1.Controls.Add(Me.ReceivedDocs)
        Me.TabPage1.Controls.Add(Me.B_DelDoc)
        Me.TabPage1.Controls.Add(Me.B_SelectAllDocs)
        Me.TabPage1.Controls.Add(Me.B_ProcDoc)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(652, 384)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Érkezett adatok"
        '
        'B_AddToPac
        '
        Me.B_AddToPac.Location = New System.Drawing.Point(563, 102)
        Me.B_AddToPac.Name = "B_AddToPac"
        Me.B_AddToPac.Size = New System.Drawing.Size(85, 35)
        Me.B_AddToPac.TabIndex = 4
        Me.B_AddToPac.Text = "Hozzáadás beteghez"
        Me.B_AddToPac.UseVisualStyleBackColor = True
        '
        'B_Refresh
        '
        Me.B_Refresh.Location = New System.Drawing.Point(563, 215)
        Me.B_Refresh.Name = "B_Refresh"
        Me.B_Refresh.Size = New System.Drawing.Size(85, 35)
        Me.B_Refresh.TabIndex = 6
        Me.B_Refresh.Text = "Lista frissítése"
        Me.B_Refresh.UseVisualStyleBackColor = True
        '
        'ReceivedDocs
        '
        Me.ReceivedDocs.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ReceivedDocs.CheckBoxes = True
        Me.ReceivedDocs.FullRowSelect = True
        Me.ReceivedDocs.GridLines = True
        Me.ReceivedDocs.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ReceivedDocs.HideSelection = False
        Me.ReceivedDocs.Location = New System.Drawing.Point(5, 5)
        Me.ReceivedDocs.MultiSelect = False
        Me.ReceivedDocs.Name = "ReceivedDocs"
        Me.ReceivedDocs.ShowItemToolTips = True
        Me.ReceivedDocs.Size = New System.Drawing.Size(550, 378)
        Me.ReceivedDocs.TabIndex = 1
        Me.ReceivedDocs.UseCompatibleStateImageBehavior = False
        Me.ReceivedDocs.View = System.Windows.Forms.View.Details
        '
        'B_DelDoc
        '
        Me.B_DelDoc.BackColor = System.Drawing.Color.Red
        Me.B_DelDoc.ForeColor = System.Drawing.Color.White
        Me.B_DelDoc.Location = New System.Drawing.Point(564, 151)
        Me.B_DelDoc.Name = "B_DelDoc"
        Me.B_DelDoc.Size = New System.Drawing.Size(85, 50)
        Me.B_DelDoc.TabIndex = 5
        Me.B_DelDoc.Text = "Kiválasztott" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "adatok" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "törlése"
        Me.B_DelDoc.UseVisualStyleBackColor = False
        '
        'B_SelectAllDocs
        '
        Me.B_SelectAllDocs.Location = New System.Drawing.Point(563, 5)
        Me.B_SelectAllDocs.Name = "B_SelectAllDocs"
        Me.B_SelectAllDocs.Size = New System.Drawing.Size(85, 35)
        Me.B_SelectAllDocs.TabIndex = 2
        Me.B_SelectAllDocs.Text = "Mindegyik" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "kiválasztva"
        Me.B_SelectAllDocs.UseVisualStyleBackColor = True
        '
        'B_ProcDoc
        '
        Me.B_ProcDoc.Location = New System.Drawing.Point(563, 46)
        Me.B_ProcDoc.Name = "B_ProcDoc"
        Me.B_ProcDoc.Size = New System.Drawing.Size(85, 50)
        Me.B_ProcDoc.TabIndex = 3
        Me.B_ProcDoc.Text = "Kiválasztott" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "adatok" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "beemelése"
        Me.B_ProcDoc.UseVisualStyleBackColor = True
        '
        'DocPanel
        '
        Me.DocPanel.Controls.Add(Me.TabPage1)
        Me.DocPanel.Location = New System.Drawing.Point(6, 8)
        Me.DocPanel.Name = "DocPanel"
        Me.DocPanel.SelectedIndex = 0
        Me.DocPanel.Size = New System.Drawing.Size(660, 410)
        Me.DocPanel.TabIndex = 16
        '
        'B_GetDocs
        '
        Me.B_GetDocs.BackColor = System.Drawing.Color.PaleGreen
        Me.B_GetDocs.Location = New System.Drawing.Point(491, 2)
        Me.B_GetDocs.Name = "B_GetDocs"
        Me.B_GetDocs.Size = New System.Drawing.Size(175, 23)
        Me.B_GetDocs.TabIndex = 17
        Me.B_GetDocs.Text = "Adatok fogadása"
        Me.B_GetDocs.UseVisualStyleBackColor = False
        '
        'NucleusComm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(669, 447)
        Me.Controls.Add(Me.B_GetDocs)
        Me.Controls.Add(Me.DocPanel)
        Me.Controls.Add(Me.StatusStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "NucleusComm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Nucleus Kommunikátor"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.DocPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents CommStatus As ToolStripStatusLabel
    Friend WithEvents CommProgress As ToolStripProgressBar
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents B_AddToPac As Button
    Friend WithEvents B_Refresh As Button
    Friend WithEvents ReceivedDocs As telroZo.Common.nedForms.nedListView
    Friend WithEvents B_DelDoc As Button
    Friend WithEvents B_SelectAllDocs As Button
    Friend WithEvents B_ProcDoc As Button
    Friend WithEvents DocPanel As TabControl
    Friend WithEvents B_GetDocs As Button
End Class
