Imports System.Globalization

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' Highlights a vital sign of an exam sheet while it is typed: each handler first resets the
    ''' field to white, then colours it yellow (slightly out of range) or red (clearly out of range).
    ''' A value is read from the start of the field's text ("37,5", "072/min", "120/080Hgmm",
    ''' "05,5mmol/l", "96%"); a field without a number stays white.
    ''' </summary>
    Public NotInheritable Class Formatting

        Private Sub New()
        End Sub

        ''' <summary>Body temperature (LAZ): yellow when it rounds above 37 °C, red when it rounds above 38 °C.</summary>
        Public Shared Sub LazChanged(ctl As Control)
            ctl.BackColor = Color.White
            Dim v = LeadingNumber(ctl.Text)
            If Not v.HasValue Then Return
            ' Whole degrees after rounding (half to even, as CLng does), like the other front-ends' sheets.
            If CLng(v.Value) > 37 Then ctl.BackColor = Color.Yellow
            If CLng(v.Value) > 38 Then ctl.BackColor = Color.Red
        End Sub

        ''' <summary>Blood pressure (VERNYOMAS, "systolic/diastolic"): yellow when systolic is above 140 or diastolic above 90.</summary>
        Public Shared Sub VernyomasChanged(ctl As Control)
            ctl.BackColor = Color.White
            Dim parts = ctl.Text.Split("/"c)
            If parts.Length < 2 Then Return
            Dim sys = LeadingNumber(parts(0)), dia = LeadingNumber(parts(1))
            If sys.HasValue AndAlso dia.HasValue AndAlso (sys.Value > 140 OrElse dia.Value > 90) Then ctl.BackColor = Color.Yellow
        End Sub

        ''' <summary>Pulse (PULZUS, per minute): red below 60 or above 90.</summary>
        Public Shared Sub PulzusChanged(ctl As Control)
            ctl.BackColor = Color.White
            Dim v = LeadingNumber(ctl.Text)
            If v.HasValue AndAlso (v.Value < 60 OrElse v.Value > 90) Then ctl.BackColor = Color.Red
        End Sub

        ''' <summary>
        ''' Blood sugar (VERCUK, mmol/l): yellow above the fasting limit of 6.0, red below 3.9
        ''' (hypoglycaemia) or above 11.0 (the diabetic range of a random sample).
        ''' </summary>
        Public Shared Sub VercChanged(ctl As Control)
            ctl.BackColor = Color.White
            Dim v = LeadingNumber(ctl.Text)
            If Not v.HasValue Then Return
            If v.Value > 6.0 Then ctl.BackColor = Color.Yellow
            If v.Value < 3.9 OrElse v.Value > 11.0 Then ctl.BackColor = Color.Red
        End Sub

        ''' <summary>Blood oxygen saturation (VEROX, %): yellow below 95, red at 90 or below.</summary>
        Public Shared Sub OxsChanged(ctl As Control)
            ctl.BackColor = Color.White
            Dim v = LeadingNumber(ctl.Text)
            If Not v.HasValue Then Return
            If v.Value < 95 Then ctl.BackColor = Color.Yellow
            If v.Value <= 90 Then ctl.BackColor = Color.Red
        End Sub

        ''' <summary>The number the text starts with (digits with a decimal comma or point); Nothing when it starts with none.</summary>
        Private Shared Function LeadingNumber(text As String) As Double?
            Dim s = If(text, "").TrimStart()
            Dim n = 0
            While n < s.Length AndAlso (Char.IsDigit(s(n)) OrElse s(n) = ","c OrElse s(n) = "."c)
                n += 1
            End While
            Dim v As Double
            If Not Double.TryParse(s.Substring(0, n).Replace(","c, "."c), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, v) Then Return Nothing
            Return v
        End Function

    End Class

End Namespace
