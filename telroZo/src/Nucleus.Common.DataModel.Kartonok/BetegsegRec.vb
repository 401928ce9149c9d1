Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>A disease row of the master card: a DIAG row (ID = DID), chronic ('K') or past history ('A').</summary>
    Public Class BetegsegRec
        Inherits EESZTRec

        ''' <summary>The BNO code.</summary>
        Public Property BNO As FieldView
        ''' <summary>The name of the disease.</summary>
        Public Property Betegseg As FieldView
        ''' <summary>The day it was found (yyyy.MM.dd).</summary>
        Public Property Datum As FieldView
        ''' <summary>The comment.</summary>
        Public Property Megjegyzes As FieldView

        ''' <summary>A disease row read from DIAG.</summary>
        Public Sub New(id As Long, bno As String, nev As String, datum As String, megjegyzes As String)
            Me.ID = id
            Me.BNO = New FieldView(bno)
            Betegseg = New FieldView(nev)
            Me.Datum = New FieldView(datum)
            Me.Megjegyzes = New FieldView(megjegyzes)
        End Sub

    End Class

    ''' <summary>A row of the documents table: a Dokumentumok row (ID = its ID).</summary>
    Public Class DokumentumRec
        Inherits RecordView

        ''' <summary>The day the document was made.</summary>
        Public Property Datum As FieldView
        ''' <summary>The document's type (DocType).</summary>
        Public Property Tipus As FieldView
        ''' <summary>The description.</summary>
        Public Property Leiras As FieldView

        ''' <summary>A document row read from Dokumentumok.</summary>
        Public Sub New(id As Long, datum As Object, tipus As String, leiras As String)
            Me.ID = id
            Me.Datum = New FieldView(datum)
            Me.Tipus = New FieldView(tipus)
            Me.Leiras = New FieldView(leiras)
        End Sub

    End Class

End Namespace
