' Builds a nedFormPanel from an inline descriptor and fills a combo, a display field and a list.
' It then checks what CreateXML writes and that PopulatePanel on a second panel with the same
' descriptor restores the list row and the combo code.
Imports telroZo.Common.nedForms
Imports Xunit

''' <summary>
''' A panel's record: combo boxes save their codes, lists their rows, display fields ("_…") nothing.
''' </summary>
Public Class FormsCoreTests

    <Fact>
    Public Sub PanelRecordHoldsCodesAndListsButNoDisplayFields()
        Dim def = "<nedPanel><Control Name=""ELL_TIP"" Type=""ComboBox"" /><Control Name=""_INFO"" /><Control Name=""DIAG"" Type=""ListView"" Columns=""BNO|NEV"" /></nedPanel>"
        Dim pnl As New nedFormPanel With {.Descriptor = New ResourceMgr.PanelDescriptor("P", 1, def, "default")}
        pnl.Initialize(Nothing)
        Dim codes As New DataTable
        codes.Columns.Add("Code")
        codes.Columns.Add("Value")
        codes.Rows.Add("1", "Első eset")
        codes.Rows.Add("3", "Ismételt eset")
        ' The third argument selects code "3", so the combo shows the value text "Ismételt eset"
        ' while the saved XML holds the code.
        pnl.AddComboSource(pnl.GetControl("ELL_TIP"), codes, "3")
        pnl.SetControlValue("_INFO", "csak kijelzés")
        pnl.AddRowToListview("DIAG", {"J00", "Nátha"})
        Assert.Equal("Ismételt eset", pnl.GetControlValue("ELL_TIP"))

        Dim xml = pnl.CreateXML()
        ' The combo's code is stored under its control name prefixed with an underscore.
        Assert.Equal("3", XElement.Parse(xml).Attribute("_ELL_TIP").Value)
        Assert.DoesNotContain("_INFO", xml)

        Dim back As New nedFormPanel With {.Descriptor = pnl.Descriptor}
        back.Initialize(Nothing)
        back.PopulatePanel(xml)
        Assert.Equal("J00 - Nátha", back.GetListViewContentFormatted("DIAG", "{0} - {1}", "; "))
        Assert.Equal("3", back.GetComboValue("ELL_TIP"))
    End Sub

End Class
