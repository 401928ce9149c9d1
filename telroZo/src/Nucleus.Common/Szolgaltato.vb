Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The provider (practice) data of the licence: identifiers, name, address and codes. Stored
    ''' as the XML of the Data row of RecordType 'Szolgltato' (Version = practice number).
    ''' </summary>
    Public Class Szolgaltato
        ''' <summary>The practice number.</summary>
        Public Property Praxis As Integer
        ''' <summary>Provider identifier (9 digits).</summary>
        Public Property Azonosito As String = ""
        ''' <summary>Register number (its first two digits give the county).</summary>
        Public Property NyilvTartSzam As String = ""
        ''' <summary>Public-health permit number.</summary>
        Public Property ANTSZEng As String = ""
        ''' <summary>Name of the provider.</summary>
        Public Property Nev As String = ""
        ''' <summary>OTH (EESZT) identifier.</summary>
        Public Property OTHAzon As String = ""
        ''' <summary>Postcode.</summary>
        Public Property Irszam As String = ""
        ''' <summary>Town.</summary>
        Public Property Telepules As String = ""
        ''' <summary>Street address.</summary>
        Public Property Cimsor As String = ""
        ''' <summary>Phone number.</summary>
        Public Property Telefon As String = ""
        ''' <summary>County (from the Lists table by the register number).</summary>
        Public Property Megye As String = ""
        ''' <summary>The surgery (rendelés) name.</summary>
        Public Property Rendeles As String = ""
        ''' <summary>NEAK specialty code (e.g. 6302 paediatric GP, 04xx gynaecology).</summary>
        Public Property Szakmakod As String = ""
        ''' <summary>Practice-community identifier ("" = none).</summary>
        Public Property PKAzon As String = ""
        ''' <summary>True for the practice loaded by default, False once another one is chosen at login.</summary>
        Public Property [Default] As Boolean = True

        ''' <summary>The provider of a practice read from its XML (Nothing or broken XML gives an empty one).</summary>
        Public Sub New(praxis As Integer, xml As String)
            Me.Praxis = praxis
            If String.IsNullOrEmpty(xml) Then Return
            Try
                Dim el = XElement.Parse(xml)
                Dim a = Function(n As String) If(CStr(el.Attribute(n)), "")
                Azonosito = a("Azonosito") : NyilvTartSzam = a("NyilvTartSzam") : ANTSZEng = a("ANTSZEng") : Nev = a("Nev")
                OTHAzon = a("OTHAzon") : Irszam = a("Irszam") : Telepules = a("Telepules") : Cimsor = a("Cimsor")
                Telefon = a("Telefon") : Megye = a("Megye") : Rendeles = a("Rendeles") : Szakmakod = a("Szakmakod")
                PKAzon = a("PKAzon")
            Catch
                ' A broken record gives an empty provider.
            End Try
        End Sub

        ''' <summary>The XML stored in the Data row: a Record element whose attributes are named as the properties, as the front-ends read them.</summary>
        Public Function ToXml() As String
            Dim values = {"Azonosito", Azonosito, "NyilvTartSzam", NyilvTartSzam, "ANTSZEng", ANTSZEng, "Nev", Nev, "OTHAzon", OTHAzon,
                "Irszam", Irszam, "Telepules", Telepules, "Cimsor", Cimsor, "Telefon", Telefon, "Megye", Megye,
                "Rendeles", Rendeles, "Szakmakod", Szakmakod, "PKAzon", PKAzon}
            Dim el As New XElement("Record")
            For i = 0 To values.Length - 1 Step 2
                el.Add(New XAttribute(values(i), If(values(i + 1), "")))
            Next
            Return el.ToString(SaveOptions.DisableFormatting)
        End Function
    End Class

End Namespace
