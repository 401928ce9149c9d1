Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.EESZT

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        ''' <summary>The eBeutaló identifier the sheet was opened for ("" when none).</summary>
        Public Property EBEUID As String = ""

        ''' <summary>The status text box of the sheet (its examinations' formatted text).</summary>
        Public Property StatusRtfCtl As nedFormattedTextBox

        ''' <summary>The eKatalógus identifier the sheet's attendance entry got ("" when it was not sent).</summary>
        Public ReadOnly Property EKATID As String
            Get
                Return If(EESZTService.EESZTGetEID("KS", ID), "")
            End Get
        End Property

        ''' <summary>
        ''' The sheet's attendance entry is in the eKatalógus (its "KS" task was sent) and its
        ''' closing ("KE") is not sent yet, so closing the sheet must send it again.
        ''' </summary>
        Public ReadOnly Property NeedsToResendEKat As Boolean
            Get
                Return ID > 0 AndAlso EESZTService.EESZTTask("KS", ID, True) AndAlso Not EESZTService.EESZTTask("KE", ID, False)
            End Get
        End Property

        ''' <summary>Closes the sheet: its card row gets today as DateClose.</summary>
        Public Sub SetClosed()
            If ID <= 0 Then Return
            KartonData.Db.RunParametricSql("UPDATE Kartonok SET DateClose=@Day, DateMod=@Day WHERE RecordID=@ID AND (DateClose IS NULL OR DateClose='')",
                                           "@Day", Today.ToString("yyyyMMdd"), "@ID", ID)
        End Sub

        ''' <summary>
        ''' Fills the header of a card window and returns its text, the patient's data line (the
        ''' key of the 'SzemAdatok' record, or <paramref name="fejlec"/> when given): it goes to
        ''' _BETEG_ADATAI of <paramref name="hdrPanel"/>, the register number to REGISZTERSZAM,
        ''' the master card's key (<paramref name="torzskartKey"/>) to _TORZSKART_ERV.
        ''' </summary>
        Friend Shared Function FillHeader(root As Long, regiszter As String, torzskartKey As Object, fejlec As String, hdrPanel As nedFormPanel) As String
            Dim text = If(String.IsNullOrEmpty(fejlec), If(NucleusApplication.NucleusApp.DBConn.GetRecordKey(root, "SzemAdatok"), ""), fejlec)
            If hdrPanel IsNot Nothing Then
                hdrPanel.SetControlValue("_BETEG_ADATAI", text)
                If Not String.IsNullOrEmpty(regiszter) Then hdrPanel.SetControlValue("REGISZTERSZAM", regiszter)
                If torzskartKey IsNot Nothing AndAlso Not IsDBNull(torzskartKey) Then hdrPanel.SetControlValue("_TORZSKART_ERV", torzskartKey)
            End If
            Return text
        End Function

        ''' <summary>Fills the sheet's header (see <see cref="FillHeader"/>) for the patient <paramref name="rootID"/> and returns its text.</summary>
        Public Function SetHeader(rootID As Long, regiszter As String, Optional torzskartKey As Object = Nothing, Optional fejlec As String = Nothing, Optional hdrPanel As nedFormPanel = Nothing) As String
            Root = rootID
            Return FillHeader(rootID, regiszter, torzskartKey, fejlec, hdrPanel)
        End Function

        ''' <summary>Colours the eKatalógus mark (_EKAT) of the panel: green sent, red failed, orange queued.</summary>
        Private Shared Sub PaintEKat(panel As nedFormPanel, mark As String)
            Dim c = panel?.GetControl("_EKAT", True)
            If c Is Nothing Then Return
            c.BackColor = If(mark = "X", Color.Green, If(mark = "!", Color.Red, If(mark = "+", Color.Orange, SystemColors.Control)))
            c.ForeColor = If(mark = "", SystemColors.ControlText, Color.White)
        End Sub

        ''' <summary>Shows on the panel how the attendance entry of the sheet <paramref name="recID"/> stands in the eKatalógus ("KS" task).</summary>
        Public Shared Sub SetEESZTStatus(recID As Long, panel As nedFormPanel)
            PaintEKat(panel, If(recID > 0, KartonData.EESZTMark("KS", recID, "", "+"), ""))
        End Sub

        ''' <summary>Shows on the panel the result of sending the attendance entry: 1 sent, negative failed.</summary>
        Public Shared Sub SetEESZTStatus(panel As nedFormPanel, result As Integer)
            If result = 1 Then PaintEKat(panel, "X") Else If result < 0 Then PaintEKat(panel, "!")
        End Sub

    End Class

End Namespace
