Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class Torzskarton

        ''' <summary>The workplace panel (MUNKAHELY) showing one of the patient's workplaces.</summary>
        Public Property Munkahely As nedFormPanel
        ''' <summary>The basic status panel (ALAPSTATUSZ) showing one of the patient's status records.</summary>
        Public Property StatuszLap As nedFormPanel

        ''' <summary>
        ''' Shows the patient's workplace (employment) number <paramref name="jv"/> (XMLSD row 'MH'
        ''' with that KEY) on <paramref name="panel"/>; an empty panel for a number not yet recorded.
        ''' The number goes to the panel's JV field.
        ''' </summary>
        Public Sub SetMunkahely(panel As nedFormPanel, Optional jv As Integer = 1)
            Munkahely = panel
            If panel Is Nothing Then Return
            Dim row = KartonData.Db.RunSqlToRow("SELECT XID, [XML] FROM XMLSD WHERE PID=@PID AND XTY='MH' AND [KEY]=@KEY ORDER BY XID DESC", "@PID", Root, "@KEY", CStr(jv))
            panel.ReInitialize()
            If row IsNot Nothing Then
                panel.PopulatePanel(KartonData.Txt(row(1)))
                panel.RecordID = CLng(row(0))
            End If
            panel.SetControlValue("JV", jv)
            panel.HasChanged = False
        End Sub

        ''' <summary>Writes the workplace panel, when changed, to its XMLSD row 'MH' (KEY the JV number).</summary>
        Private Sub SaveMunkahely()
            Dim p = Munkahely
            If p Is Nothing OrElse Not p.HasChanged Then Return
            Dim jv = p.GetControlValue("JV")
            If jv = "" Then jv = "1"
            Dim xml = p.CreateXML()
            If p.RecordID > 0 Then
                KartonData.Db.RunParametricSql("UPDATE XMLSD SET [XML]=@XML, RCH=@Now WHERE XID=@XID", "@XML", xml, "@Now", Date.Now, "@XID", p.RecordID)
            Else
                p.RecordID = KartonData.Db.RunSqlCmdID("INSERT INTO XMLSD (PID, XTY, [REF], [KEY], [XML], RCR, RCH) VALUES (@PID, 'MH', 0, @KEY, @XML, @Now, @Now)",
                                                       "@PID", Root, "@KEY", jv, "@XML", xml, "@Now", Date.Now)
            End If
            p.HasChanged = False
        End Sub

        ''' <summary>Deletes the workplace shown (its XMLSD row) and shows the first one.</summary>
        Public Sub DelMunkahely()
            If Munkahely Is Nothing Then Return
            If Munkahely.RecordID > 0 Then KartonData.Db.RunParametricSql("DELETE FROM XMLSD WHERE XID=@XID AND XTY='MH'", "@XID", Munkahely.RecordID)
            SetMunkahely(Munkahely, 1)
        End Sub

        ''' <summary>
        ''' Shows one of the patient's status records (XMLSD rows 'ST', KEY its time) on
        ''' <paramref name="panel"/>: <paramref name="xml"/> with <paramref name="key"/> when given,
        ''' else the first row that <paramref name="where"/> (more conditions) and
        ''' <paramref name="order"/> (the code's own filter and ORDER BY; the latest when "") pick.
        ''' Nothing is changed when no row is found.
        ''' </summary>
        Public Sub SetStatuszLap(panel As nedFormPanel, Optional xml As String = Nothing, Optional key As String = Nothing, Optional where As String = "", Optional order As String = "")
            StatuszLap = panel
            If panel Is Nothing Then Return
            Dim xid As Long = 0
            If String.IsNullOrEmpty(xml) Then
                Dim sql = "SELECT XID, [XML], [KEY] FROM XMLSD WHERE PID=@PID AND XTY='ST'" & If(where, "") & If(String.IsNullOrEmpty(order), " ORDER BY [KEY] DESC", order)
                Dim row = KartonData.Db.RunSqlToRow(sql, "@PID", Root)
                If row Is Nothing Then Return
                xid = CLng(row(0))
                xml = KartonData.Txt(row(1))
                key = KartonData.Txt(row(2))
            End If
            panel.PopulatePanel(xml)
            panel.RecordID = xid
            panel.SetControlValue("ALAPSTATUS_IDO", key)
            panel.HasChanged = False
        End Sub

    End Class

End Namespace
