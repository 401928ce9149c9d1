Imports System.IO
Imports System.Net
Imports System.Text
Imports telroZo.Common

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The NAV online invoice reports (address: Config NAVOnlineURL; login: Config NAVOnlineUser and NAVOnlinePwd).
    ''' <see cref="Send"/> reports an issued invoice (SzlaSzamlak and its SzlaTetelsor lines) and asks its processing
    ''' status. Each call is a row of SzlaNAV (Action 1 the report, 2 the status query; Keresazon its number for the
    ''' invoice, HTTPResponse, TranID the transaction, Uzenet the answer) and goes to the front-end's callback as a
    ''' ChangeStatus whose sender is a <see cref="NAVCommEventArgs"/>. The report is posted as
    ''' &lt;InvoiceReport User Password&gt;&lt;Invoice Number Issued Delivered PaymentMethod PaymentDue Net Gross Supplier
    ''' SupplierAddress Customer CustomerAddress&gt;&lt;Line No Name Quantity Unit NetUnitPrice Net VatCode Vat Gross/&gt;…
    ''' &lt;/Invoice&gt;&lt;/InvoiceReport&gt; and answered &lt;InvoiceReportResult TransactionId/&gt;; the query
    ''' &lt;StatusQuery User Password TransactionId/&gt; is answered &lt;StatusQueryResult Status="DONE|ABORTED"&gt;messages
    ''' &lt;/StatusQueryResult&gt;; an error is &lt;Error&gt;message&lt;/Error&gt; with an HTTP error status.
    ''' </summary>
    Public Class NAVOnline

        ''' <summary>
        ''' Reports the invoice and asks its status; returns the status (DONE, ABORTED: why) or why it could not be told.
        ''' </summary>
        Public Shared Function Send(szamlaId As Long, callBack As EventHandler) As String
            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim url = db.GetConfig("NAVOnlineURL").Trim()
            If url = "" Then Return "Nincs megadva a NAV online számla címe (Config: NAVOnlineURL)."
            Dim user = db.GetConfig("NAVOnlineUser"), pwd = db.GetConfig("NAVOnlinePwd")
            Dim inv = db.DBClient.RunSqlToTable("SELECT SzamlaSzam, Kibocsatas, Teljesites, FizMod, FizHatido, NettoTotal, BruttoTotal, KibocsatoNev, KibocsatoCimsor1, KibocsatoCimsor2, VevoNev, VevoCimsor1, VevoCimsor2 FROM SzlaSzamlak WHERE ID=@ID", "@ID", szamlaId)
            If inv Is Nothing Then Return "A számla nem található."
            Dim r = inv.Rows(0)
            Dim text = Function(col As String) If(IsDBNull(r(col)), "", CStr(r(col)).Trim())
            Dim invoice = <Invoice Number=<%= text("SzamlaSzam") %> Issued=<%= CDate(r("Kibocsatas")).ToString("yyyy-MM-dd") %>
                              Delivered=<%= CDate(r("Teljesites")).ToString("yyyy-MM-dd") %> PaymentMethod=<%= text("FizMod") %>
                              PaymentDue=<%= CDate(r("FizHatido")).ToString("yyyy-MM-dd") %> Net=<%= CDbl(r("NettoTotal")) %> Gross=<%= CDbl(r("BruttoTotal")) %>
                              Supplier=<%= text("KibocsatoNev") %> SupplierAddress=<%= $"{text("KibocsatoCimsor1")} {text("KibocsatoCimsor2")}".Trim() %>
                              Customer=<%= text("VevoNev") %> CustomerAddress=<%= $"{text("VevoCimsor1")} {text("VevoCimsor2")}".Trim() %>/>
            Dim lines = db.DBClient.RunSqlToTable("SELECT Sor, Megnevezes, Mennyiseg, ME, NettoEgysegar, NettoOssz, AfaCsop, AfaErtek, BruttoOssz FROM SzlaTetelsor WHERE SzamlaId=@ID ORDER BY Sor", "@ID", szamlaId)
            If lines IsNot Nothing Then
                For Each l As DataRow In lines.Rows
                    invoice.Add(<Line No=<%= l("Sor") %> Name=<%= l("Megnevezes") %> Quantity=<%= CDbl(l("Mennyiseg")) %> Unit=<%= l("ME") %>
                                    NetUnitPrice=<%= CDbl(l("NettoEgysegar")) %> Net=<%= CDbl(l("NettoOssz")) %> VatCode=<%= CStr(l("AfaCsop")).Trim() %>
                                    Vat=<%= CDbl(l("AfaErtek")) %> Gross=<%= CDbl(l("BruttoOssz")) %>/>)
                Next
            End If
            Dim message As String = Nothing
            Dim ans = Post(url, <InvoiceReport User=<%= user %> Password=<%= pwd %>><%= invoice %></InvoiceReport>, szamlaId, 1, Nothing, callBack, message)
            If ans Is Nothing Then Return message
            ans = Post(url, <StatusQuery User=<%= user %> Password=<%= pwd %> TransactionId=<%= CStr(ans.@TransactionId) %>/>, szamlaId, 2, CStr(ans.@TransactionId), callBack, message)
            Return message
        End Function

        ''' <summary>
        ''' Posts the request and records the call in SzlaNAV and to the callback; the answer, Nothing when the call
        ''' failed (message then says why).
        ''' </summary>
        Private Shared Function Post(url As String, request As XElement, szamlaId As Long, action As Integer, tranId As String, callBack As EventHandler, ByRef message As String) As XElement
            Dim code = 0, text As String
            Try
                Using wc As New WebClient With {.Encoding = Encoding.UTF8}
                    wc.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
                    text = wc.UploadString(url, request.ToString(SaveOptions.DisableFormatting))
                    code = 200
                End Using
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                code = CInt(DirectCast(ex.Response, HttpWebResponse).StatusCode)
                Using rd As New StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8)
                    text = rd.ReadToEnd()
                End Using
            Catch ex As Exception
                text = ex.Message
            End Try
            Dim ans As XElement = Nothing
            Try
                ans = XElement.Parse(text)
            Catch ex As Xml.XmlException
            End Try
            If code = 200 AndAlso ans IsNot Nothing AndAlso ans.@TransactionId IsNot Nothing Then tranId = ans.@TransactionId
            message = If(ans Is Nothing, text, If(ans.@Status IsNot Nothing, $"{ans.@Status}: {ans.Value}".TrimEnd(" "c, ":"c), If(ans.@TransactionId, ans.Value)))
            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim n = CInt(db.DBClient.RunParametricScalar("SELECT COUNT(*) FROM SzlaNAV WHERE SzamlaId=@ID", "@ID", szamlaId)) + 1
            db.RunParametricSql("INSERT INTO SzlaNAV (SzamlaId, Keresazon, Action, ActionTime, HTTPResponse, TranID, Uzenet) VALUES (@ID, @N, @Action, @Time, @Code, @Tran, @Msg)",
                                "@ID", szamlaId, "@N", n, "@Action", action, "@Time", Date.Now, "@Code", code, "@Tran", If(CObj(tranId), DBNull.Value), "@Msg", Left(message, 2000))
            callBack?.Invoke(New NAVCommEventArgs(code.ToString(), message), New nedEventArgs(EventTypes.ChangeStatus))
            Return If(code = 200, ans, Nothing)
        End Function

    End Class

End Namespace
