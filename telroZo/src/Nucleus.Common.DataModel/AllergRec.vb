Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>An allergy row of the master card: group "G" drug allergy, any other a general one.</summary>
    Partial Public Class AllergRec
        Inherits EESZTRec

        ''' <summary>The group: "G" drug allergy, "A" general.</summary>
        Public Property Csoport As String
        ''' <summary>The allergen.</summary>
        Public Property Allergen As FieldView
        ''' <summary>The reaction.</summary>
        Public Property Reakcio As FieldView
        ''' <summary>The remark.</summary>
        Public Property Megjegyzes As FieldView

        ''' <summary>A new allergy with its EESZT mark ("" when not sent).</summary>
        Public Sub New(csoport As String, allergen As String, reakcio As String, jel As String, megjegyzes As String)
            Me.Csoport = csoport
            Me.Allergen = New FieldView(allergen)
            Me.Reakcio = New FieldView(reakcio)
            Me.Megjegyzes = New FieldView(megjegyzes)
            Me.EESZT.Value = If(jel, "")
        End Sub

    End Class

End Namespace
