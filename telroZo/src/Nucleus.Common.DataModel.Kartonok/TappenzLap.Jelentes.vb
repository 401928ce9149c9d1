Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' The weekly NEAK sick-leave report. Kartonok.Status bits of a sheet: 1 its start (F) is
    ''' reported, 2 it is closed, 4 its end (M) is reported, 16 marked for correction (K), 32
    ''' marked for deletion (T), 64 an earlier item to send with the next report (V). The report
    ''' writes the file name (year and week) of an F row into OFileName, of an M row into CFileName.
    ''' </summary>
    Partial Public Class TappenzLap

        ''' <summary>The sheets of practice <paramref name="praxis"/> (0 = every practice) marked for correction or deletion.</summary>
        Public Shared Function Korrekciok(praxis As Integer) As Integer
            Dim v = Client.RunParametricScalar("SELECT COUNT(*) FROM Kartonok WHERE Type LIKE 'TáppénzesLap%' AND (@Prx=0 OR Prx=@Prx) AND (Status & 48)<>0", "@Prx", praxis)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
        End Function

        ''' <summary>
        ''' The record IDs of the sheets of practice <paramref name="praxis"/> with an item due up to
        ''' <paramref name="htVege"/> (yyyyMMdd, the day before the report's week) that was never
        ''' reported: a start not reported, or a closing not reported; sheets already marked (V, T) and
        ''' sheets never saved (<see cref="Mentett"/>) left out.
        ''' </summary>
        Public Shared Function Lejelentetlen(praxis As Integer, htVege As String) As String()
            Dim dt = Client.RunSqlToTable("SELECT K.RecordID, D.XML FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID WHERE K.Type LIKE 'TáppénzesLap%' AND (@Prx=0 OR K.Prx=@Prx) AND (K.Status & 96)=0 AND " &
                                          "(((K.Status & 1)=0 AND K.DateOpen<=@Veg) OR ((K.Status & 6)=2 AND K.DateClose<=@Veg)) ORDER BY K.RecordID", "@Prx", praxis, "@Veg", htVege)
            If dt Is Nothing Then Return {}
            Return dt.Rows.Cast(Of DataRow)().Where(Function(r) Mentett(r("XML"))).Select(Function(r) CStr(r("RecordID"))).ToArray()
        End Function

        ''' <summary>
        ''' The items of the weekly report of practice <paramref name="praxis"/> for the week
        ''' <paramref name="fromDate"/>–<paramref name="toDate"/> (yyyyMMdd), one row per item: JEL
        ''' F (a start in the week, or of a V-marked sheet, not yet reported), M (a closing in the
        ''' week, or of a V-marked sheet, not yet reported, its start reported or in this report),
        ''' with <paramref name="korrekcio"/> also K (marked for correction) and T (marked for
        ''' deletion; no F or M then); items already written in the file <paramref name="het"/>
        ''' (yyyy + week) come again; a sheet never saved (<see cref="Mentett"/>) gives none. Columns:
        ''' JEL, RecordID, Root, ExtraID, Status, DateOpen, DateClose, XML1 (the sheet's record), XML2 (its closing record, TPLezaras, or DBNull).
        ''' </summary>
        Public Shared Function TPJelentes(praxis As Integer, het As String, fromDate As String, toDate As String, korrekcio As Boolean) As DataTable
            Dim src = Client.RunSqlToTable("SELECT K.RecordID, K.Root, K.ExtraID, K.Status, K.DateOpen, K.DateClose, K.OFileName, K.CFileName, D.XML FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID " &
                                           "WHERE K.Type LIKE 'TáppénzesLap%' AND (@Prx=0 OR K.Prx=@Prx) AND ((K.Status & 1)=0 OR (K.Status & 6)=2 OR (K.Status & 48)<>0 OR K.OFileName=@Het OR K.CFileName=@Het) " &
                                           "ORDER BY K.DateOpen, K.RecordID", "@Prx", praxis, "@Het", het)
            If src Is Nothing Then Return Nothing
            Dim dt As New DataTable("TPJelentes")
            For Each c In {"JEL", "RecordID", "Root", "ExtraID", "Status", "DateOpen", "DateClose", "XML1", "XML2"}
                dt.Columns.Add(c, If(c = "RecordID" OrElse c = "Root" OrElse c = "ExtraID", GetType(Long), If(c = "Status", GetType(Integer), GetType(String))))
            Next
            Dim szoveg = Function(v As Object) If(IsDBNull(v), "", CStr(v).Trim())
            For Each r As DataRow In src.Rows
                If Not Mentett(r("XML")) Then Continue For
                Dim s = Convert.ToInt32(r("Status")), id = Convert.ToInt64(r("RecordID"))
                Dim nyit = szoveg(r("DateOpen")), zar = szoveg(r("DateClose"))
                Dim v = (s And 64) = 64
                Dim jelek As New List(Of String)
                If korrekcio AndAlso (s And 32) = 32 Then
                    jelek.Add("T")
                Else
                    Dim f = szoveg(r("OFileName")) = het OrElse ((s And 1) = 0 AndAlso nyit <> "" AndAlso nyit <= toDate AndAlso (nyit >= fromDate OrElse v))
                    If f Then jelek.Add("F")
                    If szoveg(r("CFileName")) = het OrElse ((s And 6) = 2 AndAlso zar <> "" AndAlso zar <= toDate AndAlso (zar >= fromDate OrElse v) AndAlso ((s And 1) = 1 OrElse f)) Then jelek.Add("M")
                    If korrekcio AndAlso (s And 16) = 16 Then jelek.Add("K")
                End If
                If jelek.Count = 0 Then Continue For
                Dim lezaras As Object = If(zar = "", DBNull.Value, CObj(NucleusApplication.NucleusApp.DBConn.GetDataXML(id, "TPLezaras")))
                If lezaras Is Nothing Then lezaras = DBNull.Value
                For Each jel In jelek
                    dt.Rows.Add(jel, id, Convert.ToInt64(r("Root")), Convert.ToInt64(r("ExtraID")), s, nyit, If(zar = "", DBNull.Value, CObj(zar)), szoveg(r("XML")), lezaras)
                Next
            Next
            Return dt
        End Function

        ''' <summary>
        ''' False for a sheet that "Táppénzre vétel" made but that was never saved (its save refused, its
        ''' window closed): it lacks the admission mode (FELV_MOD), which every save writes. No leave to report.
        ''' </summary>
        Private Shared Function Mentett(xml As Object) As Boolean
            Return GetXMLAttribute(xml, "FELV_MOD") <> ""
        End Function

    End Class

End Namespace
