' Holds this partial part of NucleusGP's state: two service objects, Boolean flags, and
' user/password string pairs.
Partial Public Class NucleusGP
    Private EESZT As telroZo.Nucleus.EESZT.EESZTService
    Private ERCPS As telroZo.Nucleus.solveLin.ERcptSender

    Private CommEnabled As Boolean
    Private eMedWorkSEnabled As Boolean

    ''' <summary>
    ''' Friend fields are reachable from any code in the same assembly.
    ''' </summary>
    Friend OJOTEUser As String
    Friend OJOTEPwd As String
    Friend EJELUser As String
    Friend EJELPwd As String
    Friend CovidFunctionsEnabled As Boolean
End Class
