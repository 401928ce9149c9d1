Imports System.Runtime.CompilerServices

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' String helpers, callable as extensions (<c>s.Truncate(3)</c>) or as
    ''' <c>StringExt.Truncate(s, 3)</c>.
    ''' </summary>
    Public Module StringExt

        ''' <summary>The first <paramref name="length"/> characters of the text (all of a shorter one, "" for Nothing).</summary>
        <Extension>
        Public Function Truncate(text As String, length As Integer) As String
            If text Is Nothing Then Return ""
            If length < 0 Then length = 0
            Return If(text.Length <= length, text, text.Substring(0, length))
        End Function

    End Module

End Namespace
