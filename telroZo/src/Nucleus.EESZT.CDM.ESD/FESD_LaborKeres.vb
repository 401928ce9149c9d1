Namespace telroZo.Nucleus.EESZT.CDM.ESD

    ''' <summary>
    ''' The structured laboratory request (FESD lab order) document: its XML with the request
    ''' identifier, the institution and the unit of the practice.
    ''' </summary>
    Public Class FESD_LaborKeres

        ''' <summary>The request's identifier.</summary>
        Public ReadOnly Property ID As String

        ''' <summary>A request with identifier <paramref name="id"/>.</summary>
        Public Sub New(id As String)
            Me.ID = id
        End Sub

        ''' <summary>The request document as XML.</summary>
        Public Function CreateXML() As String
            Dim app = NucleusApplication.NucleusApp
            Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
                New XElement("LaborKeres", New XAttribute("ID", If(ID, "")),
                    New XElement("Letrehozva", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")),
                    New XElement("Intezmeny", "E" & If(app.SzolgaltatoAdatok?.OTHAzon, "")),
                    New XElement("Egyseg", If(app.SzolgaltatoAdatok?.Azonosito, ""))))
            Return doc.Declaration.ToString() & doc.Root.ToString()
        End Function

    End Class

End Namespace
