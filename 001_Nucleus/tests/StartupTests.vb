''' <summary>
''' The start of NucleusGP.exe (the start-up job of the GP and on-call front-ends): Sub Main, the
''' controller and MainMenu_FormLoaded read the practice's configuration, open its database (a
''' new one gets the base schema) and stop at the licence check, which no key passes: the program
''' stays on the settings dialog that asks for a licence, and Mégsem there ends it. The on-call
''' start begins from an empty configuration folder (the first-run settings dialog).
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub GPOpensItsDatabaseAndWaitsAtTheLicenceCheck()
        StartsAndWaitsAtTheLicenceCheck("NucleusGP.exe", "GP", "")
    End Sub

    <Fact>
    Public Sub OnCallOpensItsDatabaseAndWaitsAtTheLicenceCheck()
        StartsAndWaitsAtTheLicenceCheck("NucleusGP.exe", "GP", "/ugy", firstRun:=True)
    End Sub

End Class
