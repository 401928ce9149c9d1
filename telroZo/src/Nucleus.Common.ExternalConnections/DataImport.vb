Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' Master data take-over (MD "Adatok importálása", CO "Törzsadat átvétel"): the patients (CO:
    ''' employees with their employers) of another practice's Nucleus database file are copied
    ''' into this database through the master card import (see TKAtvetel); patients already here
    ''' are left alone. The stamp number given is the doctor taking the data over: when the file's
    ''' own doctor (Data 'Orvos' Version 1) has another stamp number, the user must confirm that
    ''' the data of that practice are to be taken over.
    ''' </summary>
    Public Class DataImport
        Inherits Form

        Private ReadOnly _PecsetSzam As String
        Private ReadOnly _Log As TextBox

        ''' <summary>The take-over window for the doctor with stamp number <paramref name="pecsetSzam"/>.</summary>
        Public Sub New(pecsetSzam As String)
            _PecsetSzam = If(pecsetSzam, "").Trim()
            Dim open As New Button With {.Text = "Adatbázis fájl kiválasztása...", .AutoSize = True}
            AddHandler open.Click, AddressOf Import
            _Log = LogLayout(Me, "Törzsadatok átvétele", open)
        End Sub

        Private Sub Import(sender As Object, e As EventArgs)
            Dim file = ChooseDatabase(Me, "Az átadó praxis adatbázisa")
            If file Is Nothing Then Return
            Using src = OpenDatabase(file, _Log, "Az adatbázis nem nyitható meg: ")
                If src Is Nothing Then Return
                Dim orvos As New Orvos(CStr(If(src.RunParametricScalar("SELECT XML FROM Data WHERE RecordType=@T AND Version=1", "@T", "Orvos"), "")))
                If orvos.PecsetSzam <> "" AndAlso _PecsetSzam <> "" AndAlso orvos.PecsetSzam <> _PecsetSzam AndAlso
                   Not NucleusApplication.ShowYesNoQuestion(Text, $"Az adatbázis orvosa {orvos} (pecsétszám: {orvos.PecsetSzam}), nem az átvevő orvos ({_PecsetSzam}).<br/>Átveszi az adatait?", Me) Then Return
                Cursor = Cursors.WaitCursor
                AddLog(_Log, "Átvétel: " & file)
                Dim n = TakeOverAll(src, AllPatients(src), _Log)
                Cursor = Cursors.Default
                AddLog(_Log, $"Kész. Átvett páciensek: {n}.")
            End Using
        End Sub

    End Class

End Namespace
