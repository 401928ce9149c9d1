Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The on-call phone log window: the panel "CallLog" (Resources 'nedPanel') for a new call,
    ''' saved by the front-end's callback (its "SavePanel" message), and below it the calls
    ''' logged today, newest first.
    ''' </summary>
    Partial Public Class CallLog
        Inherits Form

        Private ReadOnly _panel As New nedFormPanel With {.Name = "CallLog", .PanelXMLName = "CallLog", .Dock = DockStyle.Top, .AutoSize = True}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}

        ''' <summary>Builds the window with an empty call entry and today's calls.</summary>
        Public Sub New()
            Dim app = NucleusApplication.NucleusApp
            Text = "Hívásnapló"
            Size = New Size(800, 600)
            StartPosition = FormStartPosition.CenterScreen
            If Not app.ResMgr.GetPanel("CallLog", 1, _panel.Descriptor) Then
                Dim xml = app.DBConn.DBClient.RunParametricScalar("SELECT XML FROM Resources WHERE ResourceType='nedPanel' AND ResourceName='CallLog' AND Version=1")
                _panel.Descriptor = app.ResMgr.AddPanel("CallLog", 1, If(xml Is Nothing OrElse IsDBNull(xml), "", CStr(xml)), app.GUI.Colors)
            End If
            _list.Columns.Add("Idő", 130) : _list.Columns.Add("Hívás", 600)
            Controls.Add(_list) : Controls.Add(_panel)
            RefreshCallLog()
        End Sub

        ''' <summary>Empties the entry for the next call and reloads today's calls.</summary>
        Public Sub RefreshCallLog()
            ' Building the panel again empties it for a new record.
            _panel.RecordID = 0
            _panel.Initialize(NucleusApplication.NucleusApp.ExtCallBackHandler)
            _list.Items.Clear()
            Dim type = If(_panel.RecordType = "", "CallLog", _panel.RecordType)
            Dim t = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(
                "SELECT Created, RecordKey FROM Data WHERE RecordType=@T AND Created>=@Today ORDER BY ID DESC", "@T", type, "@Today", Today)
            If t Is Nothing Then Return
            For Each r As DataRow In t.Rows
                _list.Items.Add(New ListViewItem({If(IsDBNull(r("Created")), "", CDate(r("Created")).ToString("yyyy.MM.dd HH:mm")), CStr(If(IsDBNull(r("RecordKey")), "", r("RecordKey")))}))
            Next
        End Sub

    End Class

End Namespace
