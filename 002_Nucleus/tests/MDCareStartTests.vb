''' <summary>
''' MD's start with the -init switch (MD 73): NucleusMD.exe -init instance name file attaches the
''' database file to the LocalDB instance, giving a new file the base schema, answers OK and ends.
''' </summary>
Public Class MDCareStartTests

    <Fact>
    Public Sub MD73_InitSwitch_MakesTheDatabaseAndAnswersOK()
        Dim file = Path.Combine(Path.GetTempPath(), $"nucleus-init-{Guid.NewGuid():N}", "NucleusPraxis.mdf")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim psi As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NucleusMD.exe")}"" -init MSSQLLocalDB Praxis ""{file}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(60000))
            Assert.Equal(0, p.ExitCode)
            Assert.Equal("OK", output.Trim())
        End Using
        Dim app = NucleusApplication.NucleusApp
        Assert.True(app.DBConnect("4.0", file, ""), app.DBConnectError)
        Assert.Equal("1.0", app.DBConn.GetConfig("DBVersion"))
    End Sub

End Class
