Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' The record XML rules: attributes of the record or of a named element, and the
''' &lt;List Name=""&gt;&lt;ListItem/&gt; lists that the front-ends read and write.
''' </summary>
Public Class XmlFunctionsTests

    <Fact>
    Public Sub AttributesOfRecordOrNamedElement()
        Dim rec = "<?xml version=""1.0"" encoding=""utf-8""?><Record CSALADI_NEV=""Kiss"" KERESZTNEV=""Anna"" SZUL_IDO=""1970.01.02"" />"
        Assert.Equal("Kiss", XmlFunctions.GetXMLAttribute(rec, "CSALADI_NEV"))
        Assert.Equal("", XmlFunctions.GetXMLAttribute(rec, "TAJSZAM"))
        Assert.Equal("Kiss Anna ()", XmlFunctions.GetXMLAttributesFormatted(rec, "Record", "{0} {1} ({2})", "CSALADI_NEV", "KERESZTNEV", "TAJSZAM"))
        Assert.Equal("Anna (1970.01.02)", XmlFunctions.GetXMLFormatted(rec, "{0} ({1})", {"KERESZTNEV", "SZUL_IDO"}))

        ' A licence file: the element is found below the root by its name.
        Dim lic = "<Licenc><NucleusCO LICENCE_KEY=""K1"" /><Szolgaltato AZON=""123"" NEV=""Rendelő"" /></Licenc>"
        Assert.Equal("K1", XmlFunctions.GetXMLAttribute(lic, "NucleusCO", "LICENCE_KEY"))
        Dim ht = XmlFunctions.GetXMLAttributes(lic, "Szolgaltato")
        Assert.Equal(2, ht.Count)
        Assert.Equal("Rendelő", ht("NEV"))
        Assert.Null(ht("ANTSZ_ENG"))

        ' Missing element, Nothing, DBNull and broken XML read as no record.
        Assert.Equal("", XmlFunctions.GetXMLAttribute(lic, "Orvos", "NEV"))
        Assert.Equal(0, XmlFunctions.GetXMLAttributes(lic, "Orvos").Count)
        Assert.Equal("", XmlFunctions.GetXMLAttribute(Nothing, "NEM"))
        Assert.Equal("", XmlFunctions.GetXMLAttribute(DBNull.Value, "NEM"))
        Assert.Equal("", XmlFunctions.GetXMLAttribute("<Record NEM=""1""", "NEM"))
        Assert.Equal(0, XmlFunctions.GetXMLAttributes("", "Record").Count)
        Assert.Equal("", XmlFunctions.GetXMLAttributesFormatted(Nothing, "Record", "{0} - {1}", "A", "B"))

        Assert.Equal("1011 Budapest, Fő utca 1.", XmlFunctions.GetCim("<Record IR_SZAM=""1011"" HELYSEG=""Budapest"" CIMSOR1=""Fő utca 1."" CIMSOR2="""" />"))
    End Sub

    <Fact>
    Public Sub ListRoundTripAndEscaping()
        Dim t As New DataTable
        For Each c In {"DATUM", "Oltóanyag", "OLT_A_SZ", "Megjegyzés"}
            t.Columns.Add(c, GetType(String))
        Next
        t.Rows.Add("2020.01.02", "Tetanus & <Diftéria>", "A1", "első ""oltás""" & vbCrLf & "2. sor")
        t.Rows.Add("2021.03.04", "Influenza", "B2", DBNull.Value)

        Dim xml = XmlFunctions.CreateXMLListFromDataTable(t, "OLTASOK")
        Dim back = XmlFunctions.GetXMLAllListItems(xml, "OLTASOK")
        Assert.Equal({"DATUM", "Oltóanyag", "OLT_A_SZ", "Megjegyzés"}, back.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(2, back.Rows.Count)
        Assert.Equal(t.Rows(0).ItemArray, back.Rows(0).ItemArray)
        Assert.Equal("", back.Rows(1)("Megjegyzés"))
        Assert.Equal({"2020.01.02: Tetanus & <Diftéria>", "2021.03.04: Influenza"}, XmlFunctions.GetXMLAllListItemsFormatted(xml, "OLTASOK", "{0}: {1}", {"DATUM", "Oltóanyag"}).ToArray())
        Assert.Equal("A1", XmlFunctions.GetXMLListFirstItemFormatted(xml, "OLTASOK", "{0}", "OLT_A_SZ"))

        ' A list missing from the record: no items, a table without columns.
        Assert.Equal(0, XmlFunctions.GetXMLAllListItems(xml, "SZURES").Columns.Count)
        Assert.Empty(XmlFunctions.GetXMLAllListItemsFormatted(Nothing, "OLTASOK", "{0}", "DATUM"))
        Assert.Equal("", XmlFunctions.GetXMLListFirstItemFormatted(xml, "SZURES", "{0}", "DATUM"))

        ' A lab record as the communicator writes it, values escaped with StrToXmlStr; items lacking
        ' an attribute read as "".
        Dim lab = "<Record LABOR=""""><List Name=""LABORLIST""><ListItem VIZSGALAT=""K"" ERTEK=""" & XmlFunctions.StrToXmlStr("<5 & ""x""") & """ MEGYS=""mmol/l"" /><ListItem VIZSGALAT=""Na"" /></List></Record>"
        Dim labT = XmlFunctions.GetXMLAllListItems(lab, "LABORLIST")
        Assert.Equal("<5 & ""x""", labT.Rows(0)("ERTEK"))
        Assert.Equal("", labT.Rows(1)("MEGYS"))
        Assert.Equal("a&amp;b&lt;c&gt;&quot;'", XmlFunctions.StrToXmlStr("a&b<c>""'"))

        ' The diagnosis list node of a sheet, wrapped in a new record as the history popup does.
        Dim sheet = "<Record ORVOSIVELEMENY=""""><List Name=""DIAGNOZIS""><ListItem Flag="""" BNO_NEV=""Gasztritisz"" BNO=""K2990"" /></List></Record>"
        Dim wrapped = "<Record DIAGNOZIS="""">" & XmlFunctions.GetXMLListItemNode(sheet, "Record", "DIAGNOZIS") & "</Record>"
        Assert.Equal({"K2990 - Gasztritisz"}, XmlFunctions.GetXMLAllListItemsFormatted(wrapped, "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"}).ToArray())
        Assert.Equal("", XmlFunctions.GetXMLListItemNode(sheet, "Record", "APDIAG"))
    End Sub

End Class
