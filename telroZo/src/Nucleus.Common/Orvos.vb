Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A doctor: stamp number, name and qualifications. Stored as the XML of the Data rows of
    ''' RecordType 'Orvos' (Version 1 the practice's doctor, Version 2 the other users), with the key
    ''' "PecsetSzam - Nev".
    ''' </summary>
    Public Class Orvos
        ''' <summary>The doctor's stamp number.</summary>
        Public Property PecsetSzam As String = ""
        ''' <summary>The doctor's name.</summary>
        Public Property Nev As String = ""
        ''' <summary>Title (e.g. "Dr.").</summary>
        Public Property Titulus As String = ""
        ''' <summary>Specialist qualifications as printed.</summary>
        Public Property Szakvizsgak As String = ""
        ''' <summary>Specialty codes of the doctor.</summary>
        Public Property SzakvKodok As New List(Of Short)
        ''' <summary>The practice the doctor works in (0 = not given).</summary>
        Public Property Praxis As Integer

        ''' <summary>A doctor with stamp number and name.</summary>
        Public Sub New(pecsetSzam As String, nev As String)
            Me.PecsetSzam = If(pecsetSzam, "")
            Me.Nev = If(nev, "")
        End Sub

        ''' <summary>A doctor read from its XML (see <see cref="ToXML"/>); empty for Nothing or broken XML.</summary>
        Public Sub New(xml As String)
            If String.IsNullOrEmpty(xml) Then Return
            Try
                Dim el = XElement.Parse(xml)
                PecsetSzam = If(CStr(el.Attribute("PECSET")), "")
                Nev = If(CStr(el.Attribute("NEV")), "")
                Titulus = If(CStr(el.Attribute("TITULUS")), "")
                Szakvizsgak = If(CStr(el.Attribute("SZAKVIZSGAK")), "")
                Integer.TryParse(CStr(el.Attribute("PRAXIS")), Praxis)
            Catch
                ' A broken record gives an empty doctor.
            End Try
        End Sub

        ''' <summary>The XML stored in the Data row.</summary>
        Public Function ToXML() As String
            Return New XElement("Orvos", New XAttribute("PECSET", PecsetSzam), New XAttribute("NEV", Nev),
                                New XAttribute("TITULUS", Titulus), New XAttribute("SZAKVIZSGAK", Szakvizsgak),
                                New XAttribute("PRAXIS", Praxis)).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>"PecsetSzam - Nev", the key of the doctor's records.</summary>
        Public Overrides Function ToString() As String
            Return $"{PecsetSzam} - {Nev}"
        End Function
    End Class

End Namespace
