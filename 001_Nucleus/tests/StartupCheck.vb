''' <summary>The check of a front-end's start, shared by the GP and MD tests.</summary>
Friend Module StartupCheck

    ''' <summary>
    ''' Starts the exe for practice 97 on a new database, as the README does, checks that it opened the database
    ''' and stopped at the licence check, and answers it as a user on an X screen of its own (Xvfb, xdotool): OK on the
    ''' warning and Mégsem on the settings dialog, which ends the program. On a <paramref name="firstRun"/> there
    ''' is no configuration: the user closes the first-run warning, enters the database in the settings dialog
    ''' (SQL Server, the folder and the name, Csatlakozás, OK), which writes the configuration, and the program
    ''' goes on to the licence check; the next start reads that configuration.
    ''' </summary>
    Friend Sub StartsAndWaitsAtTheLicenceCheck(exe As String, folder As String, switch As String, Optional firstRun As Boolean = False)
        ' The program gets an X screen of its own: the windows that earlier tests left open in this host would lie over
        ' its windows (no window manager raises the window a user clicks), and the window counts below would take them in.
        Dim screen = Enumerable.Range(150, 100).First(Function(n) Not File.Exists($"/tmp/.X{n}-lock"))
        _display = ":" & screen
        Dim xvfb = Process.Start(New ProcessStartInfo("Xvfb", $"{_display} -screen 0 1280x1024x24 -nolisten tcp") With {.UseShellExecute = False})
        Dim ready = Date.Now.AddSeconds(20)
        While Not File.Exists($"/tmp/.X11-unix/X{screen}") AndAlso Date.Now < ready
            Threading.Thread.Sleep(100)
        End While
        Try
            StartsAndAnswers(exe, folder, switch, firstRun)
        Finally
            xvfb.Kill()
        End Try
    End Sub

    ''' <summary>The X screen of the started program and of the X tools that answer it.</summary>
    Private _display As String

    Private Sub StartsAndAnswers(exe As String, folder As String, switch As String, firstRun As Boolean)
        Dim dir = Path.Combine(Path.GetTempPath(), $"nucleus-start-{Guid.NewGuid():N}")
        Directory.CreateDirectory(dir)
        Dim appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "telroZo", "Nucleus", folder)
        Directory.CreateDirectory(appData)
        Dim config = Path.Combine(appData, "97.config")
        If firstRun Then File.Delete(config) Else File.WriteAllText(config, $"<NucleusConfig><DBInst>{dir}|praxis</DBInst></NucleusConfig>")
        Dim db = Path.Combine(dir, "praxis")
        Try
            For Each first In If(firstRun, {True, False}, {False})
                Dim psi As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe)}"" /praxis=97 {switch}") With {.UseShellExecute = False}
                psi.EnvironmentVariables("MONO_IOMAP") = "all"
                psi.EnvironmentVariables("DISPLAY") = _display
                Using p = Process.Start(psi)
                    Try
                        If first Then
                            Warning(p)
                            ' The dialog comes before the splash screen, as a window manager brings a clicked window.
                            For Each w In WaitWindows(p, "sok$", 1)
                                X("xdotool", "windowraise " & w)
                            Next
                            Dim shown = WaitWindows(p, "", 1).Length
                            Click(p, "pusa:$", 200, 5)
                            WaitWindows(p, "", shown + 1)
                            Click(p, "pusa:$", 200, 60)
                            Click(p, "szerver neve:$", 200, 5)
                            X("xdotool", $"type --delay 20 ""{dir}""")
                            Click(p, "zis +neve:$", 200, 5)
                            X("xdotool", "type --delay 20 praxis")
                            Click(p, "^Csatl.*hoz$", 20, 10)
                            Warning(p)
                            Click(p, "^OK$", 10, 10)
                        End If
                        Warning(p)
                        Assert.True(File.Exists(db), "the program did not open its database")
                        Click(p, "gsem$", 10, 10)
                        Assert.True(p.WaitForExit(20000), "Mégsem on the licence's settings dialog did not end the program")
                    Finally
                        If Not p.HasExited Then p.Kill()
                    End Try
                End Using
                If first Then Assert.Contains($"<DBInst>{dir}|praxis</DBInst>", File.ReadAllText(config))
            Next
        Finally
            File.Delete(config)
        End Try
        Dim app = NucleusApplication.NucleusApp
        Assert.True(app.DBConnect("4.0", db, ""), app.DBConnectError)
        Assert.NotNull(app.DBConn.RunSqlToTable("SELECT ConfigPar FROM Config"))
    End Sub

    ''' <summary>Waits for a message box over the program's window (two OK buttons on screen), no unexpected error ("Váratlan hiba"), and answers it with Enter.</summary>
    Private Sub Warning(p As Process)
        WaitWindows(p, "^OK$", 2)
        Assert.Empty(XWindows("ratlan hiba$"))
        X("xdotool", "key Return")
        Dim deadline = Date.Now.AddSeconds(20)
        While XWindows("^OK$").Length > 1 AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' The visible windows whose name matches the pattern: under Mono every control is a window named by its
    ''' text (xdotool reads the names as Latin-1, so the patterns use their ASCII letters).
    ''' </summary>
    Private Function XWindows(pattern As String) As String()
        Return X("xdotool", $"search --onlyvisible --name ""{pattern}""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>Waits until that many windows match while the program runs (40 s at most), and returns them.</summary>
    Private Function WaitWindows(p As Process, pattern As String, count As Integer) As String()
        Dim deadline = Date.Now.AddSeconds(40)
        Dim found = XWindows(pattern)
        While found.Length < count
            Assert.False(p.HasExited, $"the program ended while waiting for {count} windows {pattern}")
            Assert.True(Date.Now < deadline, $"no {count} windows named ""{pattern}"" on screen (a window that does not answer)")
            Threading.Thread.Sleep(200)
            found = XWindows(pattern)
        End While
        Return found
    End Function

    ''' <summary>Clicks at (dx, dy) from the top left corner of the first window that matches.</summary>
    Private Sub Click(p As Process, pattern As String, dx As Integer, dy As Integer)
        Dim info = X("xwininfo", "-id " & WaitWindows(p, pattern, 1).First())
        Dim at = Function(corner As String) CInt(Text.RegularExpressions.Regex.Match(info, $"Absolute upper-left {corner}:\s+(-?\d+)").Groups(1).Value)
        X("xdotool", $"mousemove --sync {at("X") + dx} {at("Y") + dy} click 1")
    End Sub

    ''' <summary>Runs an X tool on the program's X screen and returns what it wrote.</summary>
    Private Function X(tool As String, args As String) As String
        Dim psi As New ProcessStartInfo(tool, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("DISPLAY") = _display
        Using p = Process.Start(psi)
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out
        End Using
    End Function

End Module
