Namespace telroZo.Nucleus.Common.DataModel.Base

    ''' <summary>
    ''' The written forms of a TAJ (Hungarian social-security) number.
    ''' </summary>
    Public Class TAJ

        ''' <summary>
        ''' Nine digits become "ddd ddd ddd". Any other text comes back as it is ("" for Nothing),
        ''' so a number already in the 11-character form stays unchanged.
        ''' </summary>
        Public Shared Function ToTaj11(taj As String) As String
            If taj Is Nothing Then Return ""
            Dim digits = taj.Trim()
            If digits.Length = 9 AndAlso digits.All(AddressOf Char.IsDigit) Then
                Return $"{digits.Substring(0, 3)} {digits.Substring(3, 3)} {digits.Substring(6, 3)}"
            End If
            Return taj
        End Function

        ''' <summary>
        ''' The digits of a TAJ in either form: "ddd ddd ddd" and "ddddddddd" both give nine digits;
        ''' anything else gives Nothing.
        ''' </summary>
        Public Shared Function ToTaj9(taj As String) As String
            If taj Is Nothing Then Return Nothing
            Dim t = taj.Trim()
            If t.Length = 11 AndAlso t(3) = " "c AndAlso t(7) = " "c Then t = t.Replace(" ", "")
            If t.Length = 9 AndAlso t.All(AddressOf Char.IsDigit) Then Return t
            Return Nothing
        End Function

        ''' <summary>
        ''' The check digit rule: the first eight digits are weighted 3 and 7 in turn (odd places 3,
        ''' even places 7), and the sum modulo 10 is the ninth digit.
        ''' </summary>
        Public Shared Function CheckDigitOK(taj As String) As Boolean
            Dim t = ToTaj9(taj)
            If t Is Nothing Then Return False
            Dim sum = 0
            For i = 0 To 7
                sum += (AscW(t(i)) - AscW("0"c)) * If(i Mod 2 = 0, 3, 7)
            Next
            Return sum Mod 10 = AscW(t(8)) - AscW("0"c)
        End Function

    End Class

End Namespace
