Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' An attendance row of the master card: a case of the patient (ID its record) or a rapid
    ''' antigen test (ID its record's ID negated); its EESZT mark follows the case's eKatalógus
    ''' entry ("X" once in the catalogue) or the test's report.
    ''' </summary>
    Partial Public Class MegjelenesRec
        Inherits EESZTRec

        ''' <summary>The day and time (first: the printed list's first column).</summary>
        Public Property Datum As New FieldView("")
        ''' <summary>What it is: the title of the case's form, or the rapid test.</summary>
        Public Property Tipus As New FieldView("")
        ''' <summary>The case's log number (naplósorszám, the sheet's record key).</summary>
        Public Property Naplosorszam As New FieldView("")
        ''' <summary>The reason of the care (ELL_OK).</summary>
        Public Property EllatasOka As New FieldView("")
        ''' <summary>The first diagnosis ("BNO - name").</summary>
        Public Property Diagnozis As New FieldView("")
        ''' <summary>The rapid test's result.</summary>
        Public Property Eredmeny As New FieldView("")
    End Class

End Namespace
