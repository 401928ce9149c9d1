Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The levels of <see cref="UserInfo.UserLevel"/> by the names the GP/MD code compares with:
    ''' 0 no settings, 1 administrator (the practice's doctor), 2 doctor, 3 assistant.
    ''' </summary>
    Public Enum UserLevels
        Nincs = 0
        Admin = 1
        Orvos = 2
        Asszisztens = 3
    End Enum

    ''' <summary>
    ''' The same levels of <see cref="UserInfo.UserLevel"/> as access levels (the name the code
    ''' uses for the assistant test).
    ''' </summary>
    Public Enum AccessLevels
        None = 0
        Admin = 1
        Doctor = 2
        Assistant = 3
    End Enum

    ''' <summary>
    ''' The .NET Framework version that the EESZT parts run with, stored in
    ''' NucleusApplication.TargetFramework as its number (45 = 4.5).
    ''' </summary>
    Public Enum TargetFrameWork
        NETf45 = 45
    End Enum

End Namespace
