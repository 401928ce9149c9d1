Imports System.IO
Imports System.Net
Imports System.Text

Namespace telroZo.Nucleus.Common.OEP

    ''' <summary>
    ''' The practice's OJOTE login (user name and password) that goes with every NEAK request.
    ''' </summary>
    Public Class UsernameToken
        ''' <summary>The OJOTE user name, e.g. "OBVN-12345USER".</summary>
        Public Property Username As String
        ''' <summary>The OJOTE password.</summary>
        Public Property Password As String

        Public Sub New(username As String, password As String)
            Me.Username = username
            Me.Password = password
        End Sub
    End Class

    ''' <summary>
    ''' One entitlement check to run: the TAJ ("ddd ddd ddd"), the practice it is run for and the
    ''' OJOTE login to run it with.
    ''' </summary>
    Public Class TAJCheckTask
        ''' <summary>The TAJ number, usually in the 11-character form.</summary>
        Public Property TAJ As String
        ''' <summary>The practice number (0 = the default practice).</summary>
        Public Property Prx As Integer
        ''' <summary>The OJOTE user name.</summary>
        Public Property Usr As String
        ''' <summary>The OJOTE password.</summary>
        Public Property Pwd As String

        Public Sub New(taj As String, prx As Integer, usr As String, pwd As String)
            Me.TAJ = taj
            Me.Prx = prx
            Me.Usr = usr
            Me.Pwd = pwd
        End Sub
    End Class

    ''' <summary>
    ''' The answer to an entitlement check. HibaKod "0" means the service answered; "-1" means the
    ''' call failed (not answered, refused login), "-2" an invalid TAJ that was not sent; other codes
    ''' are the service's own. Jogviszony "0" or "" means no entitlement.
    ''' </summary>
    Public Class TAJInfoRes
        ''' <summary>The TAJ as it was asked for.</summary>
        Public Property TAJ As String
        ''' <summary>The practice number of the request.</summary>
        Public Property Prx As Integer
        ''' <summary>The transaction code the service gave the check.</summary>
        Public Property TranKod As String = ""
        ''' <summary>The error code ("0" = answered).</summary>
        Public Property HibaKod As String = ""
        ''' <summary>The service's message.</summary>
        Public Property Kozlemeny As String = ""
        ''' <summary>The entitlement code ("0" = none).</summary>
        Public Property Jogviszony As String = ""

        Public Sub New(taj As String, prx As Integer)
            Me.TAJ = taj
            Me.Prx = prx
        End Sub
    End Class

    ''' <summary>
    ''' Client of the NEAK TAJ entitlement service (OJOTE). Requests are XML posted to the address in
    ''' the Config row "OjoteURL":
    ''' &lt;TAJInfoKeres&gt;&lt;Felhasznalo/&gt;&lt;Jelszo/&gt;&lt;TAJ&gt;nine digits&lt;/TAJ&gt;&lt;/TAJInfoKeres&gt; is answered by
    ''' &lt;TAJInfoValasz&gt;&lt;TranKod/&gt;&lt;HibaKod/&gt;&lt;Kozlemeny/&gt;&lt;Jogviszony/&gt;&lt;/TAJInfoValasz&gt;, and
    ''' &lt;SorkivKeres&gt;&lt;Felhasznalo/&gt;&lt;Jelszo/&gt;&lt;TranKod/&gt;&lt;/SorkivKeres&gt; by
    ''' &lt;SorkivValasz&gt;&lt;HibaKod/&gt;&lt;Kozlemeny/&gt;&lt;Jogosult/&gt;&lt;/SorkivValasz&gt;. A refused request
    ''' (wrong login, HTTP 4xx/5xx) carries &lt;Hiba&gt;&lt;Kozlemeny/&gt;&lt;/Hiba&gt;.
    ''' </summary>
    Public Class TAJInfo

        ''' <summary>The Config row that holds the service's address.</summary>
        Public Const AddressConfig As String = "OjoteURL"

        Private ReadOnly _ShowMessage As Boolean
        Private ReadOnly _Url As String

        ''' <summary>
        ''' showMessage True (a front-end window) also shows a failed call in a message box before it
        ''' is thrown; the Windows service passes False and logs the exception itself. The address is
        ''' read here from the Config row "OjoteURL".
        ''' </summary>
        Public Sub New(showMessage As Boolean)
            _ShowMessage = showMessage
            _Url = ServiceUrl()
        End Sub

        ''' <summary>
        ''' Checks the task's TAJ. A refused request comes back with HibaKod "-1" and the service's
        ''' message; a missing address or an unreachable service throws.
        ''' </summary>
        Public Function getTajInfo(task As TAJCheckTask) As TAJInfoRes
            Dim taj9 = DataModel.Base.TAJ.ToTaj9(task.TAJ)
            Dim req = <TAJInfoKeres>
                          <Felhasznalo><%= task.Usr %></Felhasznalo>
                          <Jelszo><%= task.Pwd %></Jelszo>
                          <TAJ><%= If(taj9, task.TAJ) %></TAJ>
                      </TAJInfoKeres>
            Dim ans As XElement
            Try
                ans = Post(_Url, req)
            Catch ex As Exception When _ShowMessage
                MessageBox.Show("A NEAK TAJ ellenőrzés hívása nem sikerült:" & vbCrLf & ex.Message, "TAJ ellenőrzés", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Throw
            End Try
            Dim res As New TAJInfoRes(task.TAJ, task.Prx)
            If ans.Name.LocalName = "Hiba" Then
                res.TranKod = "Hiba"
                res.HibaKod = "-1"
                res.Kozlemeny = ans.<Kozlemeny>.Value
            Else
                res.TranKod = If(ans.<TranKod>.Value, "")
                res.HibaKod = If(ans.<HibaKod>.Value, "")
                res.Kozlemeny = If(ans.<Kozlemeny>.Value, "")
                res.Jogviszony = If(ans.<Jogviszony>.Value, "")
            End If
            Return res
        End Function

        ''' <summary>
        ''' Asks whether the patient of a successful check (its transaction code) may get an
        ''' out-of-turn referral. The answer is {code, message, entitled}: code "0" = answered
        ''' ("-1" refused), entitled "0" = no. An unreachable service throws.
        ''' </summary>
        Public Shared Function SorkivCheck(token As UsernameToken, tranKod As String) As String()
            Dim req = <SorkivKeres>
                          <Felhasznalo><%= token.Username %></Felhasznalo>
                          <Jelszo><%= token.Password %></Jelszo>
                          <TranKod><%= tranKod %></TranKod>
                      </SorkivKeres>
            Dim ans = Post(ServiceUrl(), req)
            If ans.Name.LocalName = "Hiba" Then Return {"-1", ans.<Kozlemeny>.Value, "0"}
            Return {If(ans.<HibaKod>.Value, ""), If(ans.<Kozlemeny>.Value, ""), If(ans.<Jogosult>.Value, "0")}
        End Function

        ''' <summary>The address in the Config row "OjoteURL" ("" without a database).</summary>
        Private Shared Function ServiceUrl() As String
            Dim db = NucleusApplication.NucleusApp.DBConn
            Return If(db Is Nothing, "", db.GetConfig(AddressConfig).Trim())
        End Function

        ''' <summary>
        ''' Posts the request and returns the answer's root element; a refusal with a body
        ''' (HTTP error status) returns its &lt;Hiba&gt; element, anything else throws.
        ''' </summary>
        Friend Shared Function Post(url As String, req As XElement) As XElement
            If url = "" Then Throw New InvalidOperationException($"Nincs megadva a NEAK szolgáltatás címe (Config: {AddressConfig}).")
            Dim body = Encoding.UTF8.GetBytes(req.ToString(SaveOptions.DisableFormatting))
            Dim wr = CType(WebRequest.Create(url), HttpWebRequest)
            wr.Method = "POST"
            wr.ContentType = "text/xml; charset=utf-8"
            wr.ContentLength = body.Length
            wr.Timeout = 30000
            Using s = wr.GetRequestStream()
                s.Write(body, 0, body.Length)
            End Using
            Dim resp As HttpWebResponse
            Try
                resp = CType(wr.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                resp = CType(ex.Response, HttpWebResponse)
            End Try
            Using resp
                Dim text As String
                Using r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    text = r.ReadToEnd()
                End Using
                Dim ans As XElement
                Try
                    ans = XElement.Parse(text)
                Catch ex As Exception
                    Throw New WebException($"A NEAK szolgáltatás válasza nem értelmezhető (HTTP {CInt(resp.StatusCode)}).", ex)
                End Try
                If CInt(resp.StatusCode) >= 400 AndAlso ans.Name.LocalName <> "Hiba" Then Throw New WebException($"A NEAK szolgáltatás hibát jelzett (HTTP {CInt(resp.StatusCode)}).")
                Return ans
            End Using
        End Function

    End Class

End Namespace
