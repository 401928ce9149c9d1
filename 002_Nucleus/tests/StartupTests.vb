''' <summary>
''' The start of NucleusMD.exe (the start-up job of the MD and CO front-ends): Sub Main, the
''' controller and MainMenu_FormLoaded read the practice's configuration, open its database (a
''' new one gets the base schema) and stop at the licence check, which no key passes: the program
''' stays on the settings dialog that asks for a licence, and Mégsem there ends it.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub MDOpensItsDatabaseAndWaitsAtTheLicenceCheck()
        StartsAndWaitsAtTheLicenceCheck("NucleusMD.exe", "MD", "")
    End Sub

    <Fact>
    Public Sub COOpensItsDatabaseAndWaitsAtTheLicenceCheck()
        StartsAndWaitsAtTheLicenceCheck("NucleusMD.exe", "MD", "/co", firstRun:=True)
    End Sub

End Class
