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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NucleusComm))
        Me.B_SendPrax = New System.Windows.Forms.Button()
        Me.B_SendLab = New System.Windows.Forms.Button()
        Me.B_ReqPacDoc = New System.Windows.Forms.Button()
        Me.LastSendPrax = New System.Windows.Forms.Label()
        Me.LastSendLab = New System.Windows.Forms.Label()
        Me.LastReqPacDoc = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.LastGetDocs = New System.Windows.Forms.Label()
        Me.B_GetDocs = New System.Windows.Forms.Button()
        Me.LaborPanel = New System.Windows.Forms.Panel()
        Me.B_ManualSend = New System.Windows.Forms.Button()
        Me.B_SendLabRequest = New System.Windows.Forms.Button()
        Me.B_SelectAllLab = New System.Windows.Forms.Button()
        Me.LabRequests = New telroZo.Common.nedForms.nedListView()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.HelpBtn = New System.Windows.Forms.ToolStripButton()
        Me.CommProgress = New System.Windows.Forms.ToolStripProgressBar()
        Me.CommStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.RTB = New System.Windows.Forms.RichTextBox()
        Me.CommandPanel = New System.Windows.Forms.Panel()
        Me.B_AddPaci = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.B_SearchPatient = New System.Windows.Forms.Button()
        Me.PacName = New System.Windows.Forms.TextBox()
        Me.RB_BETEG = New System.Windows.Forms.RadioButton()
        Me.RB_UJ = New System.Windows.Forms.RadioButton()
        Me.CB_CheckMessages = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DownloadableDocs = New telroZo.Common.nedForms.nedListView()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.B_AddToPac = New System.Windows.Forms.Button()
        Me.B_Refresh = New System.Windows.Forms.Button()
        Me.ReceivedDocs = New telroZo.Common.nedForms.nedListView()
        Me.B_DelDoc = New System.Windows.Forms.Button()
        Me.B_SelectAllDocs = New System.Windows.Forms.Button()
        Me.B_ProcDoc = New System.Windows.Forms.Button()
        Me.DocPanel = New System.Windows.Forms.TabControl()
        Me.LaborPanel.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.CommandPanel.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.DocPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'B_SendPrax
        '
        Me.B_SendPrax.Enabled = False
        Me.B_SendPrax.Location = New System.Drawing.Point(5, 32)
        Me.B_SendPrax.Name = "B_SendPrax"
        Me.B_SendPrax.Size = New System.Drawing.Size(175, 23)
        Me.B_SendPrax.TabIndex = 3
        Me.B_SendPrax.Text = "Pacienslista frissítések küldése"
        Me.B_SendPrax.UseVisualStyleBackColor = True
        '
        'B_SendLab
        '
        Me.B_SendLab.Enabled = False
        Me.B_SendLab.Location = New System.Drawing.Point(5, 88)
        Me.B_SendLab.Name = "B_SendLab"
        Me.B_SendLab.Size = New System.Drawing.Size(175, 23)
        Me.B_SendLab.TabIndex = 5
        Me.B_SendLab.Text = "Laborkérések feladása"
        Me.B_SendLab.UseVisualStyleBackColor = True
        '
        'B_ReqPacDoc
        '
        Me.B_ReqPacDoc.Enabled = False
        Me.B_ReqPacDoc.Location = New System.Drawing.Point(5, 116)
        Me.B_ReqPacDoc.Name = "B_ReqPacDoc"
        Me.B_ReqPacDoc.Size = New System.Drawing.Size(175, 23)
        Me.B_ReqPacDoc.TabIndex = 6
        Me.B_ReqPacDoc.Text = "Betegdokumentáció lekérése"
        Me.B_ReqPacDoc.UseVisualStyleBackColor = True
        '
        'LastSendPrax
        '
        Me.LastSendPrax.AutoEllipsis = True
        Me.LastSendPrax.BackColor = System.Drawing.Color.Honeydew
        Me.LastSendPrax.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LastSendPrax.Location = New System.Drawing.Point(187, 33)
        Me.LastSendPrax.Name = "LastSendPrax"
        Me.LastSendPrax.Size = New System.Drawing.Size(95, 21)
        Me.LastSendPrax.TabIndex = 6
        Me.LastSendPrax.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LastSendLab
        '
        Me.LastSendLab.AutoEllipsis = True
        Me.LastSendLab.BackColor = System.Drawing.Color.Honeydew
        Me.LastSendLab.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LastSendLab.Location = New System.Drawing.Point(187, 89)
        Me.LastSendLab.Name = "LastSendLab"
        Me.LastSendLab.Size = New System.Drawing.Size(95, 21)
        Me.LastSendLab.TabIndex = 7
        Me.LastSendLab.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LastReqPacDoc
        '
        Me.LastReqPacDoc.AutoEllipsis = True
        Me.LastReqPacDoc.BackColor = System.Drawing.Color.Honeydew
        Me.LastReqPacDoc.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LastReqPacDoc.Location = New System.Drawing.Point(187, 117)
        Me.LastReqPacDoc.Name = "LastReqPacDoc"
        Me.LastReqPacDoc.Size = New System.Drawing.Size(95, 21)
        Me.LastReqPacDoc.TabIndex = 8
        Me.LastReqPacDoc.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(197, 4)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(74, 26)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Utolsó" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "adatkapcsolat"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'LastGetDocs
        '
        Me.LastGetDocs.AutoEllipsis = True
        Me.LastGetDocs.BackColor = System.Drawing.Color.Honeydew
        Me.LastGetDocs.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LastGetDocs.Location = New System.Drawing.Point(187, 145)
        Me.LastGetDocs.Name = "LastGetDocs"
        Me.LastGetDocs.Size = New System.Drawing.Size(95, 21)
        Me.LastGetDocs.TabIndex = 11
        Me.LastGetDocs.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'B_GetDocs
        '
        Me.B_GetDocs.Enabled = False
        Me.B_GetDocs.Location = New System.Drawing.Point(5, 144)
        Me.B_GetDocs.Name = "B_GetDocs"
        Me.B_GetDocs.Size = New System.Drawing.Size(175, 23)
        Me.B_GetDocs.TabIndex = 7
        Me.B_GetDocs.Text = "Küldött adatok fogadása"
        Me.B_GetDocs.UseVisualStyleBackColor = True
        '
        'LaborPanel
        '
        Me.LaborPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LaborPanel.Controls.Add(Me.B_ManualSend)
        Me.LaborPanel.Controls.Add(Me.B_SendLabRequest)
        Me.LaborPanel.Controls.Add(Me.B_SelectAllLab)
        Me.LaborPanel.Controls.Add(Me.LabRequests)
        Me.LaborPanel.Controls.Add(Me.Label3)
        Me.LaborPanel.Location = New System.Drawing.Point(300, 10)
        Me.LaborPanel.Name = "LaborPanel"
        Me.LaborPanel.Size = New System.Drawing.Size(370, 438)
        Me.LaborPanel.TabIndex = 12
        Me.LaborPanel.Visible = False
        '
        'B_ManualSend
        '
        Me.B_ManualSend.Location = New System.Drawing.Point(140, 407)
        Me.B_ManualSend.Name = "B_ManualSend"
        Me.B_ManualSend.Size = New System.Drawing.Size(220, 23)
        Me.B_ManualSend.TabIndex = 7
        Me.B_ManualSend.Text = "Kiválasztott kérések kézi feladásra állítása"
        Me.B_ManualSend.UseVisualStyleBackColor = True
        '
        'B_SendLabRequest
        '
        Me.B_SendLabRequest.BackColor = System.Drawing.Color.MistyRose
        Me.B_SendLabRequest.Location = New System.Drawing.Point(195, 382)
        Me.B_SendLabRequest.Name = "B_SendLabRequest"
        Me.B_SendLabRequest.Size = New System.Drawing.Size(165, 23)
        Me.B_SendLabRequest.TabIndex = 6
        Me.B_SendLabRequest.Text = "Kiválasztott kérések feladása"
        Me.B_SendLabRequest.UseVisualStyleBackColor = False
        '
        'B_SelectAllLab
        '
        Me.B_SelectAllLab.Location = New System.Drawing.Point(8, 382)
        Me.B_SelectAllLab.Name = "B_SelectAllLab"
        Me.B_SelectAllLab.Size = New System.Drawing.Size(165, 23)
        Me.B_SelectAllLab.TabIndex = 5
        Me.B_SelectAllLab.Text = "Mindegyik új kiválasztva"
        Me.B_SelectAllLab.UseVisualStyleBackColor = True
        '
        'LabRequests
        '
        Me.LabRequests.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LabRequests.CheckBoxes = True
        Me.LabRequests.FullRowSelect = True
        Me.LabRequests.GridLines = True
        Me.LabRequests.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.LabRequests.HideSelection = False
        Me.LabRequests.Location = New System.Drawing.Point(8, 23)
        Me.LabRequests.MultiSelect = False
        Me.LabRequests.Name = "LabRequests"
        Me.LabRequests.ShowItemToolTips = True
        Me.LabRequests.Size = New System.Drawing.Size(352, 353)
        Me.LabRequests.TabIndex = 4
        Me.LabRequests.UseCompatibleStateImageBehavior = False
        Me.LabRequests.View = System.Windows.Forms.View.Details
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(4, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Laborkérések:"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HelpBtn, Me.CommProgress, Me.CommStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 451)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(680, 26)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'HelpBtn
        '
        Me.HelpBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.HelpBtn.Image = CType(resources.GetObject("HelpBtn.Image"), System.Drawing.Image)
        Me.HelpBtn.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.HelpBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HelpBtn.Name = "HelpBtn"
        Me.HelpBtn.Size = New System.Drawing.Size(23, 24)
        Me.HelpBtn.Text = "On-line segítség megnyitása"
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
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(111, 13)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Elérhető funkciók:"
        '
        'RTB
        '
        Me.RTB.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.RTB.Location = New System.Drawing.Point(15, 201)
        Me.RTB.Name = "RTB"
        Me.RTB.Size = New System.Drawing.Size(636, 237)
        Me.RTB.TabIndex = 6
        Me.RTB.Text = ""
        Me.RTB.Visible = False
        '
        'CommandPanel
        '
        Me.CommandPanel.Controls.Add(Me.B_AddPaci)
        Me.CommandPanel.Controls.Add(Me.B_SendLab)
        Me.CommandPanel.Controls.Add(Me.B_SendPrax)
        Me.CommandPanel.Controls.Add(Me.Label1)
        Me.CommandPanel.Controls.Add(Me.B_ReqPacDoc)
        Me.CommandPanel.Controls.Add(Me.LastSendPrax)
        Me.CommandPanel.Controls.Add(Me.LastGetDocs)
        Me.CommandPanel.Controls.Add(Me.LastSendLab)
        Me.CommandPanel.Controls.Add(Me.B_GetDocs)
        Me.CommandPanel.Controls.Add(Me.LastReqPacDoc)
        Me.CommandPanel.Controls.Add(Me.Label5)
        Me.CommandPanel.Location = New System.Drawing.Point(10, 10)
        Me.CommandPanel.Name = "CommandPanel"
        Me.CommandPanel.Size = New System.Drawing.Size(285, 172)
        Me.CommandPanel.TabIndex = 15
        '
        'B_AddPaci
        '
        Me.B_AddPaci.Enabled = False
        Me.B_AddPaci.Location = New System.Drawing.Point(5, 60)
        Me.B_AddPaci.Name = "B_AddPaci"
        Me.B_AddPaci.Size = New System.Drawing.Size(175, 23)
        Me.B_AddPaci.TabIndex = 4
        Me.B_AddPaci.Text = "Paciens egyedi hozzárendelése"
        Me.B_AddPaci.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.B_SearchPatient)
        Me.TabPage2.Controls.Add(Me.PacName)
        Me.TabPage2.Controls.Add(Me.RB_BETEG)
        Me.TabPage2.Controls.Add(Me.RB_UJ)
        Me.TabPage2.Controls.Add(Me.CB_CheckMessages)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Controls.Add(Me.DownloadableDocs)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(652, 234)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Letölthető dokumentumok"
        '
        'B_SearchPatient
        '
        Me.B_SearchPatient.Location = New System.Drawing.Point(520, 2)
        Me.B_SearchPatient.Name = "B_SearchPatient"
        Me.B_SearchPatient.Size = New System.Drawing.Size(75, 23)
        Me.B_SearchPatient.TabIndex = 10
        Me.B_SearchPatient.TabStop = False
        Me.B_SearchPatient.Text = "Keresés"
        Me.B_SearchPatient.UseVisualStyleBackColor = True
        '
        'PacName
        '
        Me.PacName.Location = New System.Drawing.Point(285, 4)
        Me.PacName.Name = "PacName"
        Me.PacName.ReadOnly = True
        Me.PacName.Size = New System.Drawing.Size(230, 20)
        Me.PacName.TabIndex = 9
        Me.PacName.TabStop = False
        '
        'RB_BETEG
        '
        Me.RB_BETEG.AutoSize = True
        Me.RB_BETEG.Location = New System.Drawing.Point(100, 6)
        Me.RB_BETEG.Name = "RB_BETEG"
        Me.RB_BETEG.Size = New System.Drawing.Size(184, 17)
        Me.RB_BETEG.TabIndex = 8
        Me.RB_BETEG.Text = "Kiválasztott beteg dokumentumai:"
        Me.RB_BETEG.UseVisualStyleBackColor = True
        '
        'RB_UJ
        '
        Me.RB_UJ.AutoSize = True
        Me.RB_UJ.Checked = True
        Me.RB_UJ.Location = New System.Drawing.Point(7, 6)
        Me.RB_UJ.Name = "RB_UJ"
        Me.RB_UJ.Size = New System.Drawing.Size(81, 17)
        Me.RB_UJ.TabIndex = 7
        Me.RB_UJ.TabStop = True
        Me.RB_UJ.Text = "Legújabbak"
        Me.RB_UJ.UseVisualStyleBackColor = True
        '
        'CB_CheckMessages
        '
        Me.CB_CheckMessages.AutoSize = True
        Me.CB_CheckMessages.Location = New System.Drawing.Point(473, 208)
        Me.CB_CheckMessages.Name = "CB_CheckMessages"
        Me.CB_CheckMessages.Size = New System.Drawing.Size(169, 17)
        Me.CB_CheckMessages.TabIndex = 6
        Me.CB_CheckMessages.Text = "Üzenetek folyamatos figyelése"
        Me.CB_CheckMessages.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 203)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(405, 26)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "A dokumentumok letöltését a listaelemre történő dupla kattintással kezdeményezheti" & _
            "." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "A lekérdezés alatt álló tételek szürke háttérrel jelennek meg."
        '
        'DownloadableDocs
        '
        Me.DownloadableDocs.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DownloadableDocs.FullRowSelect = True
        Me.DownloadableDocs.GridLines = True
        Me.DownloadableDocs.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.DownloadableDocs.HideSelection = False
        Me.DownloadableDocs.Location = New System.Drawing.Point(5, 27)
        Me.DownloadableDocs.MultiSelect = False
        Me.DownloadableDocs.Name = "DownloadableDocs"
        Me.DownloadableDocs.ShowItemToolTips = True
        Me.DownloadableDocs.Size = New System.Drawing.Size(640, 173)
        Me.DownloadableDocs.TabIndex = 4
        Me.DownloadableDocs.UseCompatibleStateImageBehavior = False
        Me.DownloadableDocs.View = System.Windows.Forms.View.Details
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
        Me.TabPage1.Size = New System.Drawing.Size(652, 234)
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
        Me.B_Refresh.Location = New System.Drawing.Point(563, 207)
        Me.B_Refresh.Name = "B_Refresh"
        Me.B_Refresh.Size = New System.Drawing.Size(85, 22)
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
        Me.ReceivedDocs.Size = New System.Drawing.Size(550, 223)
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
        Me.DocPanel.Controls.Add(Me.TabPage2)
        Me.DocPanel.Location = New System.Drawing.Point(9, 188)
        Me.DocPanel.Name = "DocPanel"
        Me.DocPanel.SelectedIndex = 0
        Me.DocPanel.Size = New System.Drawing.Size(660, 260)
        Me.DocPanel.TabIndex = 16
        Me.DocPanel.Visible = False
        '
        'NucleusComm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(680, 477)
        Me.Controls.Add(Me.DocPanel)
        Me.Controls.Add(Me.CommandPanel)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.RTB)
        Me.Controls.Add(Me.LaborPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "NucleusComm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Nucleus Kommunikátor"
        Me.LaborPanel.ResumeLayout(False)
        Me.LaborPanel.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.CommandPanel.ResumeLayout(False)
        Me.CommandPanel.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.DocPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents B_SendPrax As System.Windows.Forms.Button
    Friend WithEvents B_SendLab As System.Windows.Forms.Button
    Friend WithEvents B_ReqPacDoc As System.Windows.Forms.Button
    Friend WithEvents LastSendPrax As System.Windows.Forms.Label
    Friend WithEvents LastSendLab As System.Windows.Forms.Label
    Friend WithEvents LastReqPacDoc As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents LastGetDocs As System.Windows.Forms.Label
    Friend WithEvents B_GetDocs As System.Windows.Forms.Button
    Friend WithEvents LaborPanel As System.Windows.Forms.Panel
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents CommStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents CommProgress As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RTB As System.Windows.Forms.RichTextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents B_SendLabRequest As System.Windows.Forms.Button
    Friend WithEvents B_SelectAllLab As System.Windows.Forms.Button
    Friend WithEvents LabRequests As telroZo.Common.nedForms.nedListView
    Friend WithEvents CommandPanel As System.Windows.Forms.Panel
    Friend WithEvents B_ManualSend As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents HelpBtn As System.Windows.Forms.ToolStripButton
    Friend WithEvents B_AddPaci As System.Windows.Forms.Button
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents B_SearchPatient As System.Windows.Forms.Button
    Friend WithEvents PacName As System.Windows.Forms.TextBox
    Friend WithEvents RB_BETEG As System.Windows.Forms.RadioButton
    Friend WithEvents RB_UJ As System.Windows.Forms.RadioButton
    Friend WithEvents CB_CheckMessages As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents DownloadableDocs As telroZo.Common.nedForms.nedListView
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents B_AddToPac As System.Windows.Forms.Button
    Friend WithEvents B_Refresh As System.Windows.Forms.Button
    Friend WithEvents ReceivedDocs As telroZo.Common.nedForms.nedListView
    Friend WithEvents B_DelDoc As System.Windows.Forms.Button
    Friend WithEvents B_SelectAllDocs As System.Windows.Forms.Button
    Friend WithEvents B_ProcDoc As System.Windows.Forms.Button
    Friend WithEvents DocPanel As System.Windows.Forms.TabControl
End Class
