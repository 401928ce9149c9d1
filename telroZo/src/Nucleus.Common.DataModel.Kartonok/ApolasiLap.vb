Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' A nursing sheet (ápolási lap, Kartonok.Type 'Nővérnapló'): the content of its card window. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class ApolasiLap
        Inherits KartonBase

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            MyBase.New(id, root)
        End Sub

        ''' <summary>The sheet got its record ID on its first saving.</summary>
        Public Sub UpdateId(newID As Long)
            ID = newID
        End Sub

        ''' <summary>Saves what the card holds besides its panels: a nursing sheet holds nothing else.</summary>
        Public Sub SaveAll()
        End Sub

        ''' <summary>
        ''' The patients (distinct roots) with a nursing sheet opened between
        ''' <paramref name="firstDay"/> and <paramref name="lastDay"/> (yyyyMMdd) in practice
        ''' <paramref name="praxis"/> (0 = every practice).
        ''' </summary>
        Public Shared Function Ellatottak(praxis As Integer, firstDay As String, lastDay As String) As Integer
            Return Count("COUNT(DISTINCT Root)", praxis, firstDay, lastDay)
        End Function

        ''' <summary>The nursing sheets (cases) opened between the two days (yyyyMMdd) in practice <paramref name="praxis"/> (0 = every practice).</summary>
        Public Shared Function Esetszam(praxis As Integer, firstDay As String, lastDay As String) As Integer
            Return Count("COUNT(*)", praxis, firstDay, lastDay)
        End Function

        Private Shared Function Count(what As String, praxis As Integer, firstDay As String, lastDay As String) As Integer
            Dim v = NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricScalar(
                "SELECT " & what & " FROM Kartonok WHERE Type='Nővérnapló' AND DateOpen BETWEEN @First AND @Last AND (@Prx=0 OR Prx=@Prx)",
                "@First", firstDay, "@Last", lastDay, "@Prx", praxis)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
        End Function

    End Class

End Namespace
