Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' A vaccination row: the vaccine, its batch number, the day and a remark. Saved as a row of
    ''' type 'OL' in XMLSD (PID the patient, REF the sheet, XML &lt;Record DATUM Oltóanyag
    ''' OLT_A_SZ Megjegyzés/&gt;); its ID is the row's XID.
    ''' </summary>
    Partial Public Class OltasRec
        Inherits EESZTRec

        ''' <summary>The day of the vaccination (first: the printed list's first column).</summary>
        Public Property Datum As Date = Date.Today
        ''' <summary>The vaccine (Oltóanyag).</summary>
        Public Property OltoanyagNev As String = ""
        ''' <summary>The batch number (OLT_A_SZ).</summary>
        Public Property OltoaSzam As String = ""
        ''' <summary>The remark.</summary>
        Public Property Megjegyzes As String = ""
        ''' <summary>True when the row is to be deleted on saving the sheet.</summary>
        Public Property MarkedForDelete As Boolean

        ''' <summary>A vaccination given today with the vaccine of a schedule row.</summary>
        Public Sub New(oltoanyag As String)
            OltoanyagNev = If(oltoanyag, "")
        End Sub

        ''' <summary>A vaccination; <paramref name="id"/> is its XID as text ("" for a new one).</summary>
        Public Sub New(id As String, oltoanyag As String, oltoaSzam As String, datum As Date, jel As String, megjegyzes As String)
            Dim n As Long
            If Long.TryParse(id, n) Then Me.ID = n
            OltoanyagNev = If(oltoanyag, "")
            Me.OltoaSzam = If(oltoaSzam, "")
            Me.Datum = datum
            Me.EESZT.Value = If(jel, "")
            Me.Megjegyzes = If(megjegyzes, "")
        End Sub

        ''' <summary>The record's XML.</summary>
        Private Function CreateXML() As String
            Return New XElement("Record", New XAttribute("DATUM", Datum.ToString("yyyy.MM.dd")), New XAttribute("Oltóanyag", OltoanyagNev),
                                New XAttribute("OLT_A_SZ", OltoaSzam), New XAttribute("Megjegyzés", Megjegyzes)).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' Saves the vaccination of the patient <paramref name="root"/> given on the sheet
        ''' <paramref name="parent"/> (0 when given outside a sheet): a new row, or the row's XML
        ''' when it is saved already. True when it was written.
        ''' </summary>
        Public Function Save(root As Long, parent As Long) As Boolean
            Dim c = NucleusApplication.NucleusApp.DBConn?.DBClient
            If c Is Nothing OrElse root <= 0 Then Return False
            If ID > 0 Then Return c.RunParametricSql("UPDATE XMLSD SET [XML]=@XML, RCH=@Now WHERE XID=@XID", "@XML", CreateXML(), "@Now", Date.Now, "@XID", ID)
            Dim uj = c.RunSqlCmdID("INSERT INTO XMLSD (PID, XTY, [REF], [KEY], [XML], RCR, RCH) VALUES (@PID, 'OL', @REF, @KEY, @XML, @Now, @Now)",
                                   "@PID", root, "@REF", parent, "@KEY", OltoanyagNev, "@XML", CreateXML(), "@Now", Date.Now)
            If uj <= 0 Then Return False
            ID = uj
            Return True
        End Function

    End Class

End Namespace
