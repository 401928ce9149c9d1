''' <summary>The check of a front-end's start, shared by the GP and MD tests.</summary>
Friend Module StartupCheck

    ''' <summary>Starts the exe for practice 97 on a new database and checks that it opened the database and then kept waiting.</summary>
    Friend Sub StartsAndWaitsAtTheLicenceCheck(exe As String, folder As String, switch As String)
        Dim dir = Path.Combine(Path.GetTempPath(), $"nucleus-start-{Guid.NewGuid():N}")
        Directory.CreateDirectory(dir)
        Dim appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "telroZo", "Nucleus", folder)
        Directory.CreateDirectory(appData)
        Dim config = Path.Combine(appData, "97.config")
        File.WriteAllText(config, $"<NucleusConfig><DBInst>{dir}|praxis</DBInst></NucleusConfig>")
        Dim psi As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe)}"" /praxis=97 {switch}") With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim db = Path.Combine(dir, "praxis")
        Using p = Process.Start(psi)
            Try
                Dim deadline = Date.Now.AddSeconds(40)
                While Not File.Exists(db) AndAlso Date.Now < deadline AndAlso Not p.HasExited
                    Threading.Thread.Sleep(200)
                End While
                Assert.True(File.Exists(db), "the program did not open its database")
                Threading.Thread.Sleep(3000)
                Assert.False(p.HasExited, "the program ended instead of waiting at the licence check")
            Finally
                If Not p.HasExited Then p.Kill()
                File.Delete(config)
            End Try
        End Using
        Dim app = NucleusApplication.NucleusApp
        Assert.True(app.DBConnect("4.0", db, ""), app.DBConnectError)
        Assert.NotNull(app.DBConn.RunSqlToTable("SELECT ConfigPar FROM Config"))
    End Sub

End Module
