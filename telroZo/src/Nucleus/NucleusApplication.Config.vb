Imports System.Globalization
Imports System.IO
Imports telroZo.Common.nedReports

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        ''' <summary>
        ''' The machine's own settings: database, licence key, printers, fonts and folders. They are
        ''' kept in the XML file AppDataFolder\AppConfigFile by <see cref="ReadConfig"/> and
        ''' <see cref="SaveConfig"/>.
        ''' </summary>
        Public Class Configuration
            ''' <summary>SQL Server database as "server|database" ("" = none).</summary>
            Public Property DBInst As String = ""
            ''' <summary>SQL Server Compact database file ("" = none).</summary>
            Public Property DBFile As String = ""
            ''' <summary>SQL Server Compact version of DBFile ("3.5" or "4.0").</summary>
            Public Property DBCEVer As String = "4.0"
            ''' <summary>The licence key of the installation.</summary>
            Public Property LicKey As String = ""
            ''' <summary>Work place code (first character of Config WorkPlaceCode).</summary>
            Public Property Workplacecode As Char = "1"c
            ''' <summary>Logo image printed on documents.</summary>
            Public Property Logo As String = ""
            ''' <summary>Confirm every save with a message.</summary>
            Public Property AskOnSave As Boolean
            ''' <summary>Print prescriptions in bold.</summary>
            Public Property BoldRecept As Boolean
            ''' <summary>Volume number of the on-call log.</summary>
            Public Property VolNr As String = ""
            ''' <summary>Default font of the card text boxes: "Family,Size,Style".</summary>
            Public Property DefRTBFont As String = ""
            ''' <summary>Default font of the documents: "Family,Size,Style".</summary>
            Public Property DefRTFDocFont As String = ""
            ''' <summary>Card colour scheme ("default" or a scheme's name).</summary>
            Public Property ColorScheme As String = "default"
            ''' <summary>Folder of the document templates.</summary>
            Public Property TemplateFolder As String = ""
            ''' <summary>Keep the files exchanged with EESZT.</summary>
            Public Property KeepEESZTFiles As Boolean
            ''' <summary>Default calendar slot in minutes.</summary>
            Public Property DefCalSlot As Integer = 15
            ''' <summary>Folder of the document archive files.</summary>
            Public Property ArchFolder As String = ""
            ''' <summary>Use the old patient search.</summary>
            Public Property UseOldSearchMode As Boolean
            ''' <summary>Prescription printer.</summary>
            Public Property VPrinter As New PrinterConfig
            ''' <summary>Document printer.</summary>
            Public Property IPrinter As New PrinterConfig
            ''' <summary>Second document printer.</summary>
            Public Property IPrinter2 As New PrinterConfig
            ''' <summary>Document printer for prescription-size paper.</summary>
            Public Property IPrinterV As New PrinterConfig
        End Class

        ''' <summary>The full name of the configuration file.</summary>
        Private ReadOnly Property ConfigFilePath As String
            Get
                Return $"{AppDataFolder}\{AppConfigFile}"
            End Get
        End Property

        Private Shared ReadOnly PrinterUses As String() = {"VPrinter", "IPrinter", "IPrinter2", "IPrinterV"}

        Private Function PrinterOf(use As String) As PrinterConfig
            Select Case use
                Case "VPrinter" : Return AppConfig.VPrinter
                Case "IPrinter" : Return AppConfig.IPrinter
                Case "IPrinter2" : Return AppConfig.IPrinter2
                Case Else : Return AppConfig.IPrinterV
            End Select
        End Function

        ''' <summary>
        ''' Reads the configuration file into <see cref="AppConfig"/>, the printer parameters into
        ''' <see cref="Printers"/> and the screen settings into <see cref="GUI"/>. A missing or
        ''' unreadable file leaves the defaults (empty database settings mean a first start).
        ''' </summary>
        Public Sub ReadConfig()
            Dim doc As XDocument = Nothing
            Try
                If File.Exists(ConfigFilePath) Then doc = XDocument.Load(ConfigFilePath)
            Catch ex As Exception
                AddLogEntry(2, $"A konfigurációs fájl nem olvasható: {ex.Message}")
            End Try
            If doc Is Nothing OrElse doc.Root Is Nothing Then Return
            Dim root = doc.Root
            Dim v = Function(name As String, def As String) As String
                        Dim el = root.Element(name)
                        Return If(el Is Nothing, def, el.Value)
                    End Function
            With AppConfig
                .DBInst = v("DBInst", .DBInst)
                .DBFile = v("DBFile", .DBFile)
                .DBCEVer = v("DBCEVer", .DBCEVer)
                .LicKey = v("LicKey", .LicKey)
                Dim wpc = v("Workplacecode", CStr(.Workplacecode))
                If wpc.Length > 0 Then .Workplacecode = wpc(0)
                .Logo = v("Logo", .Logo)
                .AskOnSave = ToBool(v("AskOnSave", ""), .AskOnSave)
                .BoldRecept = ToBool(v("BoldRecept", ""), .BoldRecept)
                .VolNr = v("VolNr", .VolNr)
                .DefRTBFont = v("DefRTBFont", .DefRTBFont)
                .DefRTFDocFont = v("DefRTFDocFont", .DefRTFDocFont)
                .ColorScheme = v("ColorScheme", .ColorScheme)
                .TemplateFolder = v("TemplateFolder", .TemplateFolder)
                .KeepEESZTFiles = ToBool(v("KeepEESZTFiles", ""), .KeepEESZTFiles)
                .DefCalSlot = ToInt(v("DefCalSlot", ""), .DefCalSlot)
                .ArchFolder = v("ArchFolder", .ArchFolder)
                .UseOldSearchMode = ToBool(v("UseOldSearchMode", ""), .UseOldSearchMode)
            End With
            For Each el In root.Elements("Printer")
                Dim p = PrinterOf(CStr(el.Attribute("Use")))
                p.PrinterName = If(CStr(el.Attribute("Name")), "")
                p.Landscape = ToBool(CStr(el.Attribute("Landscape")), False)
                p.OffsetX = ToInt(CStr(el.Attribute("OffsetX")), 0)
                p.OffsetY = ToInt(CStr(el.Attribute("OffsetY")), 0)
                p.DoNotOverridePrinterPageSize = ToBool(CStr(el.Attribute("DoNotOverridePrinterPageSize")), False)
            Next
            Printers.Clear()
            For Each el In root.Elements("PrinterParams")
                Dim name = CStr(el.Attribute("Name"))
                If Not String.IsNullOrEmpty(name) Then Printers(name) = If(CStr(el.Attribute("Params")), "")
            Next
            Dim g = root.Element("GUI")
            If g IsNot Nothing Then
                GUI.MenuStyle = ToInt(CStr(g.Attribute("MenuStyle")), GUI.MenuStyle)
                GUI.KartScale = ToInt(CStr(g.Attribute("KartScale")), GUI.KartScale)
                GUI.KartonType = ToInt(CStr(g.Attribute("KartonType")), GUI.KartonType)
                GUI.MBarX = ToInt(CStr(g.Attribute("MBarX")), GUI.MBarX)
                GUI.MBarY = ToInt(CStr(g.Attribute("MBarY")), GUI.MBarY)
                GUI.MBarLayout = ToInt(CStr(g.Attribute("MBarLayout")), GUI.MBarLayout)
            End If
            ApplyFonts()
        End Sub

        ''' <summary>
        ''' Writes <see cref="AppConfig"/>, <see cref="Printers"/> and the screen settings to the
        ''' configuration file, creating AppDataFolder when needed.
        ''' </summary>
        Public Sub SaveConfig()
            Dim root As New XElement("NucleusConfig")
            With AppConfig
                root.Add(New XElement("DBInst", .DBInst), New XElement("DBFile", .DBFile), New XElement("DBCEVer", .DBCEVer),
                         New XElement("LicKey", .LicKey), New XElement("Workplacecode", CStr(.Workplacecode)), New XElement("Logo", .Logo),
                         New XElement("AskOnSave", .AskOnSave), New XElement("BoldRecept", .BoldRecept), New XElement("VolNr", .VolNr),
                         New XElement("DefRTBFont", .DefRTBFont), New XElement("DefRTFDocFont", .DefRTFDocFont),
                         New XElement("ColorScheme", .ColorScheme), New XElement("TemplateFolder", .TemplateFolder),
                         New XElement("KeepEESZTFiles", .KeepEESZTFiles), New XElement("DefCalSlot", .DefCalSlot),
                         New XElement("ArchFolder", .ArchFolder), New XElement("UseOldSearchMode", .UseOldSearchMode))
            End With
            For Each use In PrinterUses
                Dim p = PrinterOf(use)
                root.Add(New XElement("Printer", New XAttribute("Use", use), New XAttribute("Name", If(p.PrinterName, "")),
                                      New XAttribute("Landscape", p.Landscape), New XAttribute("OffsetX", p.OffsetX),
                                      New XAttribute("OffsetY", p.OffsetY), New XAttribute("DoNotOverridePrinterPageSize", p.DoNotOverridePrinterPageSize)))
            Next
            For Each kv In Printers
                root.Add(New XElement("PrinterParams", New XAttribute("Name", kv.Key), New XAttribute("Params", If(kv.Value, ""))))
            Next
            root.Add(New XElement("GUI", New XAttribute("MenuStyle", GUI.MenuStyle), New XAttribute("KartScale", GUI.KartScale),
                                  New XAttribute("KartonType", GUI.KartonType), New XAttribute("MBarX", GUI.MBarX),
                                  New XAttribute("MBarY", GUI.MBarY), New XAttribute("MBarLayout", GUI.MBarLayout)))
            Try
                Directory.CreateDirectory(AppDataFolder)
                root.Save(ConfigFilePath)
            Catch ex As Exception
                AddLogEntry(2, $"A konfigurációs fájl nem menthető: {ex.Message}")
            End Try
            ApplyFonts()
        End Sub

        ''' <summary>
        ''' Stores the printer parameters (<see cref="Printers"/>) with the rest of the
        ''' configuration.
        ''' </summary>
        Public Sub SavePrinterParams(owner As Object)
            SaveConfig()
        End Sub

        ''' <summary>
        ''' Takes the orientation and offsets of the chosen printers from <see cref="Printers"/>:
        ''' the first three fields of a printer's parameters ("Á"/"F", offset X, offset Y) belong to
        ''' prescriptions (VPrinter), the last three to documents (IPrinter, IPrinter2, IPrinterV).
        ''' </summary>
        Public Sub UpdatePrinterConfig()
            For Each use In PrinterUses
                Dim p = PrinterOf(use)
                Dim pars As String = Nothing
                If String.IsNullOrEmpty(p.PrinterName) OrElse Not Printers.TryGetValue(p.PrinterName, pars) Then Continue For
                Dim f = pars.Split(","c)
                Dim i = If(use = "VPrinter", 0, 3)
                If f.Length < i + 3 Then Continue For
                p.Landscape = f(i).Trim().ToUpper() = "F"
                p.OffsetX = ToInt(f(i + 1), 0)
                p.OffsetY = ToInt(f(i + 2), 0)
            Next
        End Sub

        ''' <summary>
        ''' Saves the window layout (menu bar position and style) with the configuration.
        ''' </summary>
        Public Sub SaveLayout()
            SaveConfig()
        End Sub

        ''' <summary>
        ''' Sets the default fonts of <see cref="GUI"/> from the "Family,Size,Style" strings of the
        ''' configuration.
        ''' </summary>
        Private Sub ApplyFonts()
            GUI.Colors = AppConfig.ColorScheme
            Dim f = ParseFont(AppConfig.DefRTFDocFont)
            If f IsNot Nothing Then GUI.RTFDocDefaultFont = f
            GUI.RTBDefaultFont = ParseFont(AppConfig.DefRTBFont)
        End Sub

        ''' <summary>
        ''' Makes a font of "Family,Size,Style" (style 0 regular, 1 bold, 2 italic, 4 underline);
        ''' Nothing for an empty or broken string.
        ''' </summary>
        Friend Shared Function ParseFont(spec As String) As Font
            If String.IsNullOrEmpty(spec) Then Return Nothing
            Dim p = spec.Split(","c)
            If p.Length < 2 Then Return Nothing
            Dim size As Single
            If Not Single.TryParse(p(1), NumberStyles.Float, CultureInfo.CurrentCulture, size) AndAlso
               Not Single.TryParse(p(1), NumberStyles.Float, CultureInfo.InvariantCulture, size) Then Return Nothing
            Dim style = FontStyle.Regular
            If p.Length > 2 Then style = CType(ToInt(p(2), 0), FontStyle)
            Try
                Return New Font(p(0), size, style)
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Function ToBool(s As String, def As Boolean) As Boolean
            Dim b As Boolean
            Return If(Boolean.TryParse(s, b), b, def)
        End Function

        Private Shared Function ToInt(s As String, def As Integer) As Integer
            Dim i As Integer
            Return If(Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, i), i, def)
        End Function

    End Class

End Namespace
