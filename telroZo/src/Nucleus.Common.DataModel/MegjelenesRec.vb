Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' An attendance row of the master card: a case of the patient (ID its record) or a rapid
    ''' antigen test (ID its record's ID negated); its EESZT mark follows the case's eKatalógus
    ''' entry ("X" once in the catalogue) or the test's report.
    ''' </summary>
    Partial Public Class MegjelenesRec
        Inherits EESZTRec

        ''' <summary>The day and time.</summary>
        Public Property Datum As New FieldView("")
        ''' <summary>What it is: the title of the case's form, or the rapid test.</summary>
        Public Property Tipus As New FieldView("")
        ''' <summary>The case's log number (naplósorszám).</summary>
        Public Property Naplosorszam As New FieldView("")
        ''' <summary>The rapid test's result.</summary>
        Public Property Eredmeny As New FieldView("")
    End Class

End Namespace
