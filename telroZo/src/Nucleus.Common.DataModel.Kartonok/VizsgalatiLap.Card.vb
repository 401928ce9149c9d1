Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        Private _PID As Long

        ''' <summary>
        ''' The ID the sheet's own records hang under: the patient's root, or the sheet itself
        ''' after <see cref="SetPIDasID"/>.
        ''' </summary>
        Public ReadOnly Property PID As Long
            Get
                Return If(_PID > 0, _PID, Root)
            End Get
        End Property

        ''' <summary>The sheet's own records hang under the sheet (its saved ID) from now on.</summary>
        Public Sub SetPIDasID()
            _PID = ID
        End Sub

        ''' <summary>The panel of the sheet window that shows the care data (header, place and kind of care).</summary>
        Public Property EllInfoPanel As nedFormPanel

        ''' <summary>
        ''' The patient's drug allergies (the allergens of the master card's drug allergies, XMLSD
        ''' rows 'AL' with KEY "G"), comma separated; "" when none.
        ''' </summary>
        Public ReadOnly Property GyAllergiak As String
            Get
                Dim xmls = KartonData.Db.RunSqlToList("SELECT [XML] FROM XMLSD WHERE PID=@PID AND XTY='AL' AND [KEY]='G' ORDER BY XID", "@PID", Root)
                Return String.Join(", ", xmls.Select(Function(x) CStr((New DataXml(x))("ALLERGEN")).Trim()).Where(Function(t) t <> ""))
            End Get
        End Property

    End Class

End Namespace
