Imports System.IO
Imports System.Net

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The client of the software-update web site (the front-end's WebResources address). The
    ''' update files ("Update/Nucleus.GP.update.xml" …) are XML of the form
    ''' <code>
    ''' &lt;Updates&gt;
    '''   &lt;Product Name="Nucleus GP" Version="1.2.3.4" Url="Update/NucleusGP.setup.exe" Variant="U" /&gt;
    '''   &lt;Database Name="PUPHADB" Version="20260101" MinSWVersion="1.2.0.0" Url="Update/PUPHA.sdf" /&gt;
    ''' &lt;/Updates&gt;
    ''' </code>
    ''' Url may be relative to the update file.
    ''' </summary>
    Partial Public Class AutoUpdate

        ''' <summary>
        ''' Compares two dotted version texts by their numbers: 1 when current is newer than
        ''' reference, 0 when equal, -1 when older (so (minimum, current) = -1 means too old).
        ''' </summary>
        Public Shared Function CompareVersions(reference As String, current As String) As Integer
            Dim a = If(reference, "").Split("."c), b = If(current, "").Split("."c)
            For i = 0 To Math.Max(a.Length, b.Length) - 1
                Dim x = 0L, y = 0L
                If i < a.Length Then Long.TryParse(a(i), x)
                If i < b.Length Then Long.TryParse(b(i), y)
                If y <> x Then Return If(y > x, 1, -1)
            Next
            Return 0
        End Function

        ''' <summary>True when the update web site answers.</summary>
        Public Shared Function CheckUpdateWebSite(url As String) As Boolean
            Try
                Dim req = CType(WebRequest.Create(url), HttpWebRequest)
                req.Timeout = 10000
                Using resp = CType(req.GetResponse(), HttpWebResponse)
                    Return CInt(resp.StatusCode) < 400
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                ' The site answered (e.g. 403 for its root folder): it is reachable.
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>The update file; Nothing when it can't be read.</summary>
        Private Shared Function LoadXml(url As String) As XElement
            Try
                Using wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
                    Return XElement.Parse(wc.DownloadString(url))
                End Using
            Catch ex As Exception
                NucleusApplication.NucleusApp.LogLog($"Update file {url}: {ex.Message}")
                Return Nothing
            End Try
        End Function

        Private Shared Function FullUrl(baseUrl As String, url As String) As String
            Return New Uri(New Uri(baseUrl), url).ToString()
        End Function

        ''' <summary>
        ''' Looks for a newer version of the product in the update file. When there is one and the
        ''' user agrees, downloads its installer to the temp folder and starts it (with
        ''' /fe=variant and /config=configName when given); True then, so the program ends.
        ''' </summary>
        ''' <param name="url">The update file's address.</param>
        ''' <param name="product">The product's name in the file.</param>
        ''' <param name="version">The installed version ("" = not installed: nothing is offered).</param>
        ''' <param name="variant">The front-end variant ("U", "C") or Nothing.</param>
        ''' <param name="configName">The config file's name without extension, or Nothing.</param>
        Public Shared Function CheckForUpdate(url As String, product As String, version As String, [variant] As String, configName As String) As Boolean
            If String.IsNullOrEmpty(version) Then Return False
            Dim xml = LoadXml(url)
            If xml Is Nothing Then Return False
            Dim p = xml.Elements("Product").FirstOrDefault(Function(e) CStr(e.Attribute("Name")) = product AndAlso
                                                                      (e.Attribute("Variant") Is Nothing OrElse CStr(e.Attribute("Variant")) = [variant]))
            If p Is Nothing OrElse CompareVersions(version, CStr(p.Attribute("Version"))) <= 0 Then Return False
            If Not NucleusApplication.ShowYesNoQuestion("Programfrissítés", $"A(z) {product} új verziója ({p.Attribute("Version").Value}) elérhető.<br/>A telepített verzió: {version}<br/>Telepíti most a frissítést?") Then Return False
            Try
                Dim src = FullUrl(url, CStr(p.Attribute("Url")))
                Dim file = Path.Combine(Path.GetTempPath(), Path.GetFileName(New Uri(src).LocalPath))
                Using wc As New WebClient
                    wc.DownloadFile(src, file)
                End Using
                Dim args = ""
                If Not String.IsNullOrEmpty([variant]) Then args &= "/fe=" & [variant] & " "
                If Not String.IsNullOrEmpty(configName) Then args &= "/config=" & configName
                Process.Start(file, args.Trim())
                Return True
            Catch ex As Exception
                NucleusApplication.ShowError("Programfrissítés", "A frissítés nem tölthető le: " & ex.Message, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The address of a newer database of the given name (its Version compared as text with
        ''' current) that the program version may use (MinSWVersion); "" when there is none.
        ''' </summary>
        Private Shared Function CheckForDatabase(url As String, name As String, current As String, swVersion As String) As String
            Dim xml = LoadXml(url)
            If xml Is Nothing Then Return ""
            Dim d = xml.Elements("Database").FirstOrDefault(Function(e) CStr(e.Attribute("Name")) = name)
            If d Is Nothing OrElse String.CompareOrdinal(CStr(d.Attribute("Version")), If(current, "")) <= 0 Then Return ""
            If d.Attribute("MinSWVersion") IsNot Nothing AndAlso CompareVersions(CStr(d.Attribute("MinSWVersion")), swVersion) < 0 Then Return ""
            Return FullUrl(url, CStr(d.Attribute("Url")))
        End Function

        ''' <summary>The address of a newer drug database (date yyyyMMdd newer than current); "" when none.</summary>
        Public Shared Function CheckForPUPHAUpdate(url As String, name As String, current As String, swVersion As String) As String
            Return CheckForDatabase(url, name, current, swVersion)
        End Function

        ''' <summary>The address of a newer institution table (version newer than current); "" when none.</summary>
        Public Shared Function CheckForINTUpdate(url As String, name As String, current As String, swVersion As String) As String
            Return CheckForDatabase(url, name, current, swVersion)
        End Function

    End Class

End Namespace
