Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        ''' <summary>The patient's root ID (the same as <see cref="Root"/>).</summary>
        Public ReadOnly Property PID As Long
            Get
                Return Root
            End Get
        End Property

        ''' <summary>The panel of the sheet window that shows the care data (header, place and kind of care).</summary>
        Public Property EllInfoPanel As nedFormPanel

        ''' <summary>
        ''' The patient's drug allergies (the GYOGYSZ_ALLERGIAK list of the 'Allergiak' record),
        ''' comma separated; "" when none.
        ''' </summary>
        Public ReadOnly Property GyAllergiak As String
            Get
                Dim xml = NucleusApplication.NucleusApp.DBConn.GetDataXML(Root, "Allergiak")
                Return String.Join(", ", XmlFunctions.GetXMLAllListItemsFormatted(xml, "GYOGYSZ_ALLERGIAK", "{0}", "Gyógyszerallergiák").Where(Function(s) s.Trim() <> ""))
            End Get
        End Property

    End Class

End Namespace
