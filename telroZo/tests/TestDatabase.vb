Imports System.IO
Imports telroZo.Nucleus
Imports Xunit

''' <summary>The tests' database: a new file, opened as the programs open DBFile (it gets the base schema).</summary>
Friend Module TestDatabase

    Friend Function NewTestDatabase() As NucleusApplication
        Dim app = NucleusApplication.NucleusApp
        Dim file = Path.Combine(Path.GetTempPath(), $"nucleus-test-{Guid.NewGuid():N}.sdf")
        Assert.True(app.DBConnect("4.0", file, "pwd"), app.DBConnectError)
        Return app
    End Function

End Module
