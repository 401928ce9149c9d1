Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        ''' <summary>The record's XML, or its LargeXml when XML is empty.</summary>
        Private Shared Function RecordXml(row As DataRow) As String
            Dim x = If(IsDBNull(row("XML")), "", CStr(row("XML")))
            If x = "" AndAlso Not IsDBNull(row("LargeXml")) Then x = CStr(row("LargeXml"))
            Return x
        End Function

        ''' <summary>
        ''' The patient's vaccinations for the "_OLTASOK" list: one row per item of the OLTASOK
        ''' lists of the patient's 'Oltasok' records (MD, CO, on call), then one per XMLSD row 'OL'
        ''' (where GP keeps them), with the columns ID (the Data record holding the item; the XID),
        ''' Dátum, Oltóanyag, OLT_A_SZ, Megjegyzés. Empty when there are none.
        ''' </summary>
        ''' <param name="rootID">The patient's root ID.</param>
        Public Shared Function CreateOltasokList(rootID As Long) As DataTable
            Dim dt As New DataTable
            For Each c In {"ID", "Dátum", "Oltóanyag", "OLT_A_SZ", "Megjegyzés"}
                dt.Columns.Add(c, GetType(String))
            Next
            If NucleusApp.DBConn Is Nothing Then Return dt
            Dim recs = NucleusApp.DBConn.DBClient.RunSqlToTable("SELECT ID, XML, LargeXml FROM Data WHERE Root=@Root AND RecordType='Oltasok' ORDER BY ID", "@Root", rootID)
            For Each rec As DataRow In If(recs?.Rows.Cast(Of DataRow)(), Enumerable.Empty(Of DataRow)())
                For Each it As DataRow In XmlFunctions.GetXMLAllListItems(RecordXml(rec), "OLTASOK").Rows
                    dt.Rows.Add(CStr(rec("ID")), Col(it, "DATUM"), Col(it, "Oltóanyag"), Col(it, "OLT_A_SZ"), Col(it, "Megjegyzés"))
                Next
            Next
            Dim ol = NucleusApp.DBConn.DBClient.RunSqlToTable("SELECT XID, [XML] FROM XMLSD WHERE PID=@Root AND XTY='OL' ORDER BY XID", "@Root", rootID)
            For Each rec As DataRow In If(ol?.Rows.Cast(Of DataRow)(), Enumerable.Empty(Of DataRow)())
                Dim x = If(IsDBNull(rec("XML")), "", CStr(rec("XML")))
                dt.Rows.Add(CStr(rec("XID")), XmlFunctions.GetXMLAttribute(x, "DATUM"), XmlFunctions.GetXMLAttribute(x, "Oltóanyag"),
                            XmlFunctions.GetXMLAttribute(x, "OLT_A_SZ"), XmlFunctions.GetXMLAttribute(x, "Megjegyzés"))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The patient's care enrolments for the "_Gondozások" list: one row per item of the
        ''' "Gondozások" lists in the patient's 'Gondozasok' records (under the patient's root or
        ''' under one of the patient's sheets), oldest record first, with the columns ID (the Data
        ''' record holding the item), GOND_KEZD, GOND_VEGE, GOND_KEZD_OKA, GOND_KOD, DIAG
        ''' ("BNO - BNO_NEV"), GOND_VEGE_OKA.
        ''' </summary>
        ''' <param name="rootID">The patient's root ID.</param>
        Public Shared Function CreateGondozasokList(rootID As Long) As DataTable
            Dim dt As New DataTable
            For Each c In {"ID", "GOND_KEZD", "GOND_VEGE", "GOND_KEZD_OKA", "GOND_KOD", "DIAG", "GOND_VEGE_OKA"}
                dt.Columns.Add(c, GetType(String))
            Next
            Dim recs = NucleusApp.DBConn?.DBClient.RunSqlToTable("SELECT ID, XML, LargeXml FROM Data WHERE RecordType='Gondozasok' AND (Root=@Root OR Root IN (SELECT RecordID FROM Kartonok WHERE Root=@Root)) ORDER BY Created, ID", "@Root", rootID)
            If recs Is Nothing Then Return dt
            For Each rec As DataRow In recs.Rows
                For Each it As DataRow In XmlFunctions.GetXMLAllListItems(RecordXml(rec), "Gondozások").Rows
                    dt.Rows.Add(CStr(rec("ID")), Col(it, "GOND_KEZD"), Col(it, "GOND_VEGE"), Col(it, "GOND_KEZD_OKA"), Col(it, "GOND_KOD"),
                                $"{Col(it, "BNO")} - {Col(it, "BNO_NEV")}", Col(it, "GOND_VEGE_OKA"))
                Next
            Next
            Return dt
        End Function

        ''' <summary>A column of a list item row; "" when the items have no such attribute.</summary>
        Private Shared Function Col(row As DataRow, name As String) As String
            Return If(row.Table.Columns.Contains(name), CStr(row(name)), "")
        End Function

    End Class

End Namespace
