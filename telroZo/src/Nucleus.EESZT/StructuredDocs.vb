Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The structured EESZT submissions made from the practice's records: each is the record's
    ''' data (a stored document's: its text's Data record) with the sender (institution, unit) and
    ''' the patient, stored as a Data record of type 'EESZTDoc' (Parent = the source record or
    ''' document) whose ID is the image the queued task sends.
    ''' </summary>
    Public NotInheritable Class StructuredDocs

        Private Sub New()
        End Sub

        ''' <summary>Builds and stores the submission <paramref name="docType"/> of Data record (with <paramref name="document"/>: of Dokumentumok row) <paramref name="id"/>; its ID, 0 when the record is missing.</summary>
        Private Shared Function Create(app As NucleusApplication, docType As String, id As Long, unitID As String, document As Boolean, ParamArray extra() As XElement) As Long
            Dim src = app.DBConn.DBClient.RunSqlToRow(If(document, "SELECT D.Root, D.XML FROM Dokumentumok K INNER JOIN Data D ON D.ID=K.ReportRecordID WHERE K.ID=@ID",
                                                                   "SELECT Root, XML FROM Data WHERE ID=@ID"), "@ID", Math.Abs(id))
            If src Is Nothing Then Return 0
            Dim root = If(IsDBNull(src(0)), 0L, CLng(src(0)))
            Dim p = Person.GetPerson(root, True)
            Dim data As XElement = Nothing
            Try
                data = XElement.Parse(If(IsDBNull(src(1)), "<Record/>", CStr(src(1))))
            Catch ex As Exception
                data = New XElement("Record", CStr(src(1)))
            End Try
            Dim doc As New XElement("StrukturaltDokumentum", New XAttribute("Tipus", docType), New XAttribute("ID", Math.Abs(id)),
                New XElement("Intezmeny", "E" & If(app.SzolgaltatoAdatok?.OTHAzon, "")),
                New XElement("Egyseg", If(unitID, If(app.DBConn.GetConfig("EESZTUnitID"), ""))),
                New XElement("Keszult", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")),
                New XElement("Beteg", New XAttribute("TAJ", If(p?.TAJ, "")), New XAttribute("Nev", If(p?.Nev, "")), New XAttribute("SzulIdo", If(p?.SzulIdo, ""))),
                extra, New XElement("Adatok", data))
            Return app.DBConn.RunSqlAddRecord("EESZTDoc", 1, docType, root, Math.Abs(id), doc.ToString(SaveOptions.DisableFormatting))
        End Function

        ''' <summary>The structured laboratory referral of document record <paramref name="id"/>.</summary>
        Public Shared Function CreateAltLabBeu(app As NucleusApplication, id As Long, Optional unitID As String = Nothing) As Long
            Return Create(app, "AltLabBeu", id, unitID, True)
        End Function

        ''' <summary>The CoVid statistical sheet of document record <paramref name="id"/> with the case's diagnosis.</summary>
        Public Shared Function CreateCoVidStatXml(app As NucleusApplication, unitID As String, id As Long, diag As String) As Long
            Return Create(app, "CoVidStat", id, unitID, True, New XElement("Diagnozis", If(diag, "")))
        End Function

        ''' <summary>The CoVid referral to the ambulance service (OMSZ) of record <paramref name="id"/>.</summary>
        Public Shared Function CreateCoVidOMSZBeu(app As NucleusApplication, id As Long, unitID As String) As Long
            Return Create(app, "CoVidOMSZBeu", id, unitID, False)
        End Function

        ''' <summary>The specialist's drug proposal (GyJav) of document record <paramref name="id"/>.</summary>
        Public Shared Function CreateGyJavXml(app As NucleusApplication, id As Long) As Long
            Return Create(app, "GyJav", id, Nothing, True)
        End Function

        ''' <summary>The medical-aid proposal (GySEJav) of document record <paramref name="id"/>.</summary>
        Public Shared Function CreateGySEJavXml(app As NucleusApplication, id As Long) As Long
            Return Create(app, "GySEJav", id, Nothing, True)
        End Function

        ''' <summary>The pregnancy-care alert (TerhRiz) of document record <paramref name="id"/>.</summary>
        Public Shared Function CreateTerhRizXml(app As NucleusApplication, id As Long) As Long
            Return Create(app, "TerhRiz", id, Nothing, True)
        End Function

        ''' <summary>
        ''' Removes the rapid antigen test result (Data 'RAT' record <paramref name="id"/>): a sent
        ''' one is revoked in EESZT (RX), its queued tasks and the record are deleted, and its row
        ''' (ID the record's ID negated) leaves the table.
        ''' </summary>
        Public Shared Sub RemoveRAT(app As NucleusApplication, table As Object, eeszt As EESZTService, id As Long)
            If id <= 0 OrElse app.DBConn.DBClient.RunParametricScalar("SELECT ID FROM Data WHERE ID=@ID AND RecordType='RAT'", "@ID", id) Is Nothing Then Return
            Dim eid = EESZTService.EESZTGetEID("RT", id)
            If eid IsNot Nothing AndAlso EESZTFunctions.IsEESZTOK(eeszt, False, table, True) Then eeszt.StartAsyncTask("RX", eid, id, table, False)
            EESZTService.DeleteImage("RT", id)
            EESZTService.DeleteTask("RT", id)
            app.DBConn.RunParametricSql("DELETE FROM Data WHERE ID=@ID", "@ID", id)
            TryCast(table, Global.telroZo.Common.nedForms.Controls.nedTableView)?.DeleteTableRow(-id)
        End Sub

        ''' <summary>
        ''' The stylesheet that shows stored structured XML of kind <paramref name="refer"/>: the
        ''' 'XSLT' resource of that name, else one that lists every field.
        ''' </summary>
        Public Shared Function GetXSLT(refer As String) As String
            Dim own = NucleusApplication.NucleusApp.DBConn?.DBClient.RunParametricScalar(
                "SELECT XML FROM Resources WHERE ResourceType='XSLT' AND ResourceName=@N ORDER BY Version DESC", "@N", If(refer, ""))
            If own IsNot Nothing AndAlso Not IsDBNull(own) Then Return CStr(own)
            Return "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""html""/>" &
                   "<xsl:template match=""/""><html><body style=""font-family:Segoe UI""><table border=""1"" cellspacing=""0"" cellpadding=""3"">" &
                   "<xsl:for-each select=""//*[not(*)] | //@*""><tr><td><xsl:value-of select=""name()""/></td><td><xsl:value-of select="".""/></td></tr></xsl:for-each>" &
                   "</table></body></html></xsl:template></xsl:stylesheet>"
        End Function

    End Class

End Namespace
