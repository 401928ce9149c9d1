Namespace telroZo.Nucleus.nedRecept

    Partial Public Class nedRecept

        ' Files that import telroZo.Nucleus.nedRecept and write "nedRecept.Gyogyszereles.X"
        ' reach the class nedRecept, not the namespace: these nested names lead to the same members.

        ''' <summary>The medication bookkeeping (see <see cref="Global.telroZo.Nucleus.nedRecept.Gyogyszereles"/>).</summary>
        Public Class Gyogyszereles
            Inherits Global.telroZo.Nucleus.nedRecept.Gyogyszereles
        End Class

        ''' <summary>The drug lists as RTF (see <see cref="Global.telroZo.Nucleus.nedRecept.GyszerLists"/>).</summary>
        Public Class GyszerLists
            Inherits Global.telroZo.Nucleus.nedRecept.GyszerLists
        End Class

        ''' <summary>See <see cref="Global.telroZo.Nucleus.nedRecept.RevokeERcpt"/>.</summary>
        Public Class RevokeERcpt
            Inherits Global.telroZo.Nucleus.nedRecept.RevokeERcpt
            ''' <summary>The sent eRecepts of sheet <paramref name="recID"/>.</summary>
            Public Sub New(recID As Long)
                MyBase.New(recID)
            End Sub
        End Class

        ''' <summary>See <see cref="Global.telroZo.Nucleus.nedRecept.ERcptIgazolas"/>.</summary>
        Public Class ERcptIgazolas
            Inherits Global.telroZo.Nucleus.nedRecept.ERcptIgazolas
            ''' <summary>The sent eRecepts of sheet <paramref name="recID"/>.</summary>
            Public Sub New(recID As Long)
                MyBase.New(recID)
            End Sub
        End Class

        ''' <summary>See <see cref="Global.telroZo.Nucleus.nedRecept.eReceptIgDoc"/>.</summary>
        Public Class eReceptIgDoc
            Inherits Global.telroZo.Nucleus.nedRecept.eReceptIgDoc
            ''' <summary>The certificate of the Receptek rows <paramref name="ids"/> of patient <paramref name="root"/>.</summary>
            Public Sub New(root As Long, orvos As Global.telroZo.Nucleus.Common.Orvos, printer As Global.telroZo.Common.nedReports.PrinterConfig, ids As String)
                MyBase.New(root, orvos, printer, ids)
            End Sub
        End Class

        ''' <summary>The prescription reports (see <see cref="Global.telroZo.Nucleus.nedRecept.Riports"/>).</summary>
        Public Class Riports
            Inherits Global.telroZo.Nucleus.nedRecept.Riports
        End Class

        ''' <summary>The drug change (see <see cref="Global.telroZo.Nucleus.nedRecept.Gyogyszercsere"/>).</summary>
        Public Class Gyogyszercsere
            Inherits Global.telroZo.Nucleus.nedRecept.Gyogyszercsere
        End Class

    End Class

End Namespace
