Option Explicit On
Option Strict Off

Imports telroZo.Nucleus
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.Common
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.EESZT
Imports telroZo.Common.nedForms
Imports DevComponents.DotNetBar

Partial Public Class NucleusCO
    Private ERCPS As ERcptSender
    Private eMedWorkSEnabled As Boolean

    Private OffLineArchive As String

    ' Nucleus Menübar --------------------------------
    ' File --> new
    ' File --> Define current orvos
    ' File --> Archive
    ' File --> Import
    ' File --> change reset date
    ' Tools ----------------------
    ' Recept ----------------------
    '------------------------------------------------

End Class
