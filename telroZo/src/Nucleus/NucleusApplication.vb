Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus

    ''' <summary>
    ''' The application object of every Nucleus program. There is one instance,
    ''' <see cref="NucleusApp"/>, created on first use, before any window and before any database
    ''' connection; every part of the program reaches the configuration, the database, the logged-in
    ''' user and the shared windows through it.
    ''' </summary>
    Partial Public Class NucleusApplication

        Private Shared ReadOnly _lock As New Object
        Private Shared _app As NucleusApplication

        ''' <summary>
        ''' The one application object. It is created on first use.
        ''' </summary>
        Public Shared ReadOnly Property NucleusApp As NucleusApplication
            Get
                SyncLock _lock
                    If _app Is Nothing Then _app = New NucleusApplication
                    Return _app
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Only <see cref="NucleusApp"/> creates the object.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Enums and small types"

        ''' <summary>
        ''' The front-ends. GP and UGY share one database kind, MD and CO (Community) another.
        ''' </summary>
        Public Enum FE
            MD
            CO
            GP
            UGY
            Doku
            Community
        End Enum

        ''' <summary>
        ''' The picture shown beside a desktop alert.
        ''' </summary>
        Public Enum AlertImage
            Warning
            Err
            Ok
            Information
            InfoRound
            News
            Web
            Browser
        End Enum

        ''' <summary>
        ''' One row of the Config table, read when the object is made. When the row is missing,
        ''' <see cref="Name"/> is Nothing, the strings are empty and <see cref="Version"/> is -1.
        ''' </summary>
        Public Class ConfigPar
            ''' <summary>The ConfigPar of the row, Nothing when the row is missing.</summary>
            Public Property Name As String
            ''' <summary>The ConfigString of the row ("" when missing or NULL).</summary>
            Public Property ConfigString As String = ""
            ''' <summary>The ResourceName of the row ("" when missing or NULL).</summary>
            Public Property Resource As String = ""
            ''' <summary>The Version of the row; -1 when the row is missing or the Version is NULL.</summary>
            Public Property Version As Integer = -1

            ''' <summary>
            ''' Reads the Config row called <paramref name="configParName"/> through the
            ''' application's database connection.
            ''' </summary>
            Public Sub New(configParName As String)
                Dim db = NucleusApplication.NucleusApp.DBConn
                If db Is Nothing OrElse String.IsNullOrEmpty(configParName) Then Return
                Dim row As Object() = db.DBClient.RunSqlToRow("SELECT ConfigPar, ConfigString, ResourceName, Version FROM Config WHERE ConfigPar=@Name", "@Name", configParName)
                If row Is Nothing Then Return
                Name = If(IsDBNull(row(0)), configParName, CStr(row(0)))
                If Not IsDBNull(row(1)) AndAlso row(1) IsNot Nothing Then ConfigString = CStr(row(1))
                If Not IsDBNull(row(2)) AndAlso row(2) IsNot Nothing Then Resource = CStr(row(2))
                If Not IsDBNull(row(3)) AndAlso row(3) IsNot Nothing Then Version = CInt(row(3))
            End Sub
        End Class

        ''' <summary>
        ''' Screen settings: DPI scale, card scale, menu style and layout, default fonts.
        ''' </summary>
        Public Class GUISettings
            ''' <summary>Screen DPI relative to 96 (1.5 at 144 DPI).</summary>
            Public Property DPIScale As Single = 1.0F
            ''' <summary>Font size of the cards (8..12).</summary>
            Public Property KartScale As Integer = 8
            ''' <summary>Menu colour scheme index (0 or 1).</summary>
            Public Property MenuStyle As Integer = 0
            ''' <summary>Card layout index (0..3).</summary>
            Public Property KartonType As Integer = 0
            ''' <summary>Menu bar position.</summary>
            Public Property MBarX As Integer = 0
            ''' <summary>Menu bar position.</summary>
            Public Property MBarY As Integer = 0
            ''' <summary>Menu bar layout; 1 = vertical.</summary>
            Public Property MBarLayout As Integer = 0
            ''' <summary>The card colour scheme name (AppConfig.ColorScheme).</summary>
            Public Property Colors As String = "default"
            ''' <summary>Default font of the text boxes on the cards (Nothing = the control's own).</summary>
            Public Property RTBDefaultFont As Font
            ''' <summary>Default font of the documents.</summary>
            Public Property RTFDocDefaultFont As Font = New Font(FontFamily.GenericSansSerif, 10.0F)
        End Class

        ''' <summary>
        ''' Page widths and heights of A4 in centimetres, used to size tables in documents:
        ''' A4P1/A4L1 are the widths of a portrait/landscape page, A4P/A4L their heights.
        ''' </summary>
        Public Class PageDefaults
            ''' <summary>Width of a portrait page.</summary>
            Public ReadOnly Property A4P1 As Single = 21.0F
            ''' <summary>Width of a landscape page.</summary>
            Public ReadOnly Property A4L1 As Single = 29.7F
            ''' <summary>Height of a portrait page.</summary>
            Public ReadOnly Property A4P As Single = 29.7F
            ''' <summary>Height of a landscape page.</summary>
            Public ReadOnly Property A4L As Single = 21.0F
        End Class

        ''' <summary>
        ''' Switches read from the "UserPar" rows of Config by <see cref="LoadUserPars"/> (a row's
        ''' ConfigPar names the property, ConfigString "true" turns it on).
        ''' </summary>
        Public Class Options
            Public Property AutoSave As Boolean
            Public Property AutAddBno As Boolean
            Public Property PrintKabszCopy As Boolean
            Public Property UseEBeut As Boolean
            Public Property OpenRed As Boolean
            Public Property PrintKKList As Boolean
            Public Property AddMunkakorok As Boolean
            Public Property BeutA5 As Boolean
            Public Property PrintALKTIP As Boolean
            Public Property PrintAlkVizsg As Boolean
            Public Property PrintMvallID As Boolean
            Public Property RegiTPNy As Boolean
            Public Property UsePdfPwd As Boolean
        End Class

        ''' <summary>
        ''' The single-instance windows of the program. A slot is Nothing while its window is not
        ''' open. Slots whose window class belongs to a later part are typed Form (or Object where
        ''' the callers use members beyond Form's).
        ''' </summary>
        Public Class ApplicationForms
            ''' <summary>The patient finder (Betegkereso: ShowDlg, SetID, ResetLists).</summary>
            Public Property BetegKereso As Object
            ''' <summary>The TAJ check console (AddTAJCheck, CheckTAJ, ContinueNotFinishedTAJcheck, SuspendTAJCheck, ResetUserInfo).</summary>
            Public Property TAJKonzol As Object
            Public Property EESZTLogin As Form
            Public Property Naptar As Form
            Public Property GyogyszerKereso As Form
            Public Property EHRDldr As Form
            Public Property EMedworksKomm As MedworksComm
            Public Property NucleusKomm As Form
            Public Property EDocuments As Form
            Public Property EBEUSrc As Form
            Public Property Gondozasok As Naplo
            Public Property TPNaplo As Form
            Public Property NetKonzol As Form
            Public Property TeljesKereso As TeljesKereso
            Public Property DokumentumKereso As DokumentumKereso
            Public Property Praxiskoz As Naplo
            Public Property OnkocytNaplo As Naplo
            Public Property MunkltKereso As Form
            Public Property Indikatorok As Form
            Public Property CoVidGond As Naplo
            Public Property EJelentes As Form
            Public Property Szamlak As Form
        End Class

#End Region

#Region "Objects hanging off the application"

        ''' <summary>The machine's configuration (file AppDataFolder\AppConfigFile).</summary>
        Public ReadOnly Property AppConfig As New Configuration
        ''' <summary>Screen settings.</summary>
        Public ReadOnly Property GUI As New GUISettings
        ''' <summary>Page sizes for document tables.</summary>
        Public ReadOnly Property DefaultValues As New PageDefaults
        ''' <summary>User-selectable switches (see <see cref="LoadUserPars"/>).</summary>
        Public ReadOnly Property GlobalOptions As New Options
        ''' <summary>The single-instance windows.</summary>
        Public ReadOnly Property AppForms As New ApplicationForms
        ''' <summary>The open card and document windows.</summary>
        Public ReadOnly Property FormMgr As New FormManager
        ''' <summary>Printer name → parameters "orient,offX,offY,orient,offX,offY" (Á = portrait, F = landscape).</summary>
        Public ReadOnly Property Printers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The user logged in (before login: an empty user).</summary>
        Public Property LoggedInUser As UserInfo = New UserInfo("")
        ''' <summary>The provider (practice) data.</summary>
        Public Property SzolgaltatoAdatok As Szolgaltato = New Szolgaltato(0, Nothing)

        ''' <summary>The front-end's callback, which shared windows call with their events.</summary>
        Public ExtCallBackHandler As EventHandler

#End Region

#Region "Program identity"

        ''' <summary>The running front-end.</summary>
        Public Property FrontEnd As FE = FE.GP
        ''' <summary>The program version.</summary>
        Public Property Ver As String = ""
        ''' <summary>Program name and version, e.g. "Nucleus GP 1.2.3.4".</summary>
        Public Property SWInfo As String = ""
        ''' <summary>The registry base of the instance (per practice).</summary>
        Public Property RegBase As String = ""
        ''' <summary>Footer text of printed documents.</summary>
        Public Property Banner As String = ""
        ''' <summary>The folder of the configuration and log files.</summary>
        Public Property AppDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\telroZo\Nucleus"
        ''' <summary>The configuration file's name inside AppDataFolder ("&lt;praxis&gt;.config" with /praxis=).</summary>
        Public Property AppConfigFile As String = "Nucleus.config"
        ''' <summary>The .NET Framework version the EESZT parts target (45 = 4.5).</summary>
        Public Property TargetFramework As Integer = 45

        ''' <summary>The front-end's short name ("GP", "UGY", "MD", "CO" …).</summary>
        Public ReadOnly Property FrontEndName As String
            Get
                Return FrontEnd.ToString()
            End Get
        End Property

#End Region

#Region "State read at start-up"

        ''' <summary>Date of the drug database (yyyyMMdd; "00000000" = none).</summary>
        Public Property PuphaDBDate As String = ""
        ''' <summary>Access lists per user are used (Config UseACLs).</summary>
        Public Property UseACLs As Boolean
        ''' <summary>The dictionary table: "Lists" or a user's own "Lists&lt;n&gt;".</summary>
        Public Property SzotarTable As String = "Lists"
        ''' <summary>Lists that are read from <see cref="SzotarTable"/> rather than Lists.</summary>
        Public Property PrivateLists As String() = {}
        ''' <summary>Version of the exam sheet form.</summary>
        Public Property VizsgLapVersion As Integer
        ''' <summary>The practice is a gynaecology one (Femina functions).</summary>
        Public Property IsFemina As Boolean
        ''' <summary>The GP practice treats children.</summary>
        Public Property IsChildPraxis As Boolean
        ''' <summary>The practices of the database form a group.</summary>
        Public Property GroupPrx As Boolean
        ''' <summary>The installation's GUID (see <see cref="GetGUID"/>).</summary>
        Public Property GUID As String = ""
        ''' <summary>True until a licensed provider is loaded.</summary>
        Public Property DemoMode As Boolean = True
        ''' <summary>Access is restricted (Config Restricted).</summary>
        Public Property Restricted As Boolean
        ''' <summary>Drug data (EGYSE) functions are on.</summary>
        Public Property EGYSEEnabled As Boolean
        ''' <summary>eDocument functions are on.</summary>
        Public Property EDOCEnabled As Boolean
        ''' <summary>The Nucleus NET server's address (Config NucleusNetURL).</summary>
        Public Property NetServerURL As String = ""
        ''' <summary>Hand pharmacy identifier ("" = none).</summary>
        Public Property Kezipatika As String = ""
        ''' <summary>EESZT unit identifier of the main unit.</summary>
        Public Property MainUnitID As String = ""
        ''' <summary>A patient ID kept between two steps of a job.</summary>
        Public Property TempRef As Long
        ''' <summary>Print a header on prescriptions.</summary>
        Public Property ReceptHeader As Boolean
        ''' <summary>Option letters of the program (Config ProgramOptions).</summary>
        Public Property ProgramOptions As String = ""
        ''' <summary>The doctor's own option string.</summary>
        Public Property UserOptions As String = ""
        ''' <summary>A footer.rtf exists in AppDataFolder.</summary>
        Public Property CustomFooter As Boolean
        ''' <summary>Address of the link service.</summary>
        Public Property LnkUrl As String = ""
        ''' <summary>Label printer settings (Config IDPrinter).</summary>
        Public Property IDPrinter As ConfigPar
        ''' <summary>HL7 laboratory settings (Config HL7Lab).</summary>
        Public Property HL7 As ConfigPar
        ''' <summary>Appointment booking settings (Config Idopontfoglalo).</summary>
        Public Property Idopontfoglalo As ConfigPar
        ''' <summary>The archive file in use (see <see cref="SetArchiveFile"/>).</summary>
        Public Property ArchiveFile As String = ""

#End Region

    End Class

End Namespace
