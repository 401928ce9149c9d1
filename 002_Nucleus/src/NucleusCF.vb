''' <summary>
''' The base class of the CO front-end controller: NucleusCO inherits it (NucleusCO.18.vb). The
''' code shows nothing of it beyond that: every member NucleusCO uses is declared in NucleusCO's
''' own files.
''' </summary>
Public Class NucleusCF
End Class

''' <summary>
''' The interface of the CO front-end controller: NucleusCO implements it (NucleusCO.18.vb, whose
''' "INucleusCO" region holds the employee and employer handling). No code calls NucleusCO through
''' it, so it declares no members.
''' </summary>
Public Interface INucleusCO
End Interface
