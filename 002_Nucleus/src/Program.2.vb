' Starts the Nucleus MD desktop application by filling the shared NucleusApplication settings and
' then reading the command line. A "-init" argument with exactly four further arguments attaches a
' LocalDB database and ends the process with an exit code. "/praxis=" selects an instance and
' "/co" switches the front end. A named mutex per instance lets only one process of each instance
' open its main menu, while a later start only shows a message and logs it.
Imports System.Globalization
Imports System.Threading
Imports telroZo.Nucleus

Module Program

    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp

    Public MD As NucleusMD
    Friend CO As NucleusCO

    ''' <summary>
    ''' A Nucleus MD főprogram belépési pontja.
    ''' Betölti az előkészített UI-t, és a programot is végrehajtja.
    ''' </summary>
    ''' <remarks>
    ''' <para LastMod="2020. 02. 22." />
    ''' </remarks>
    <STAThread>
    Public Sub Main()
        Dim newIns = False
        Dim Params = Environment.GetCommandLineArgs
        Dim Instance = "1"

        ' FE.MD is the default front end, and only a "/co" argument changes it below.
        NucleusApp.FrontEnd = NucleusApplication.FE.MD
        NucleusApp.Ver = My.Application.Info.Version.ToString
        NucleusApp.SWInfo = String.Format("Nucleus MD {0}", NucleusApp.Ver)
        NucleusApp.RegBase = "Software\telroZo\Nucleus\MD"
        NucleusApp.Banner = String.Format("Készült a {0} szoftverrel", NucleusApp.SWInfo)
        NucleusApp.AppDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\telroZo\Nucleus\MD"
        AddHandler Application.ThreadException, AddressOf NucleusApplication.ExceptionHandler

        If Params.Length > 1 Then
            ' The prefix check ignores case, and with any other argument count this branch is
            ' skipped and the loop below still runs. For example, "-init a b c" uses server
            ' "(localdb)\a", database "Nucleusb" and the value "c".
            If Params(1).StartsWith("-init", True, CultureInfo.CurrentCulture) AndAlso Params.Length = 5 Then
                Try
                    If NucleusApp.LocalDBInit(String.Format("(localdb)\{0}", Params(2)), String.Format("Nucleus{0}", Params(3)), Params(4)) Then
                        Console.WriteLine("OK")
                        Environment.Exit(0)
                    Else
                        Console.WriteLine("Hibás paraméterek, vagy az adatbázis csatlakoztatása nem sikerült.")
                        Environment.Exit(-1)
                    End If

                Catch ex As Exception
                    Console.WriteLine("ERR")
                    Environment.Exit(-2)
                End Try
            End If

            ' The loop also sees Params(0), the program path, which matches neither prefix.
            For Each tp In Params
                If tp.StartsWith("/praxis=", True, CultureInfo.CurrentCulture) Then
                    ' 8 is the length of "/praxis=". For example, "/praxis=2" gives "2", and
                    ' RegBase becomes "Software\telroZo\Nucleus\MD2". A repeated argument appends
                    ' to RegBase again.
                    Instance = tp.Substring(8)
                    NucleusApp.RegBase += Instance
                    NucleusApp.AppConfigFile = Instance & ".config"
                ElseIf tp.StartsWith("/co") Then
                    NucleusApp.FrontEnd = NucleusApplication.FE.CO
                End If
            Next
        End If

        ' newIns becomes True only if this process created the mutex. With "/praxis=2" the name is
        ' "NucleusMD_2", and without it the name is "NucleusMD_1", so each instance number runs
        ' once at a time.
        Using appMutex As New Mutex(True, "NucleusMD_" & Instance, newIns)
            If newIns Then

                Application.EnableVisualStyles()
                Application.SetCompatibleTextRenderingDefault(False)
                NucleusApp.AddLogEntry(0, "A Nucleus MD alkalmazás elindult.")
                ' Application.Run blocks until the menu form closes, and only then does the Using
                ' block dispose the mutex.
                If NucleusApp.FrontEnd = NucleusApplication.FE.CO Then
                    CO = New NucleusCO
                    Application.Run(CO.MainMenu)
                Else
                    MD = New NucleusMD
                    Application.Run(MD.MainMenu)
                End If

            Else
                NucleusApplication.ShowInfo("Nucleus MD", "<br/>Az alkalmazás már fut ezen a számítógépen. Még egy példányban nem lehet elindítani!", Nothing)
                NucleusApp.AddLogEntry(1, "Többszöri indítás nem lehetséges.")
            End If
        End Using
    End Sub

End Module
