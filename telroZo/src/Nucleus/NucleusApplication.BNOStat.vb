Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        ''' <summary>
        ''' The chronic-disease statistic of the patients registered with the practice, by the
        ''' disease groups of the 'BNOSTAT' record with Version = <paramref name="version"/>
        ''' (list BNO_LISTA: BETEGSEG, KEZD_BNO, VEG_BNO). Two rows per group in list order, the
        ''' men's ("F") then the women's ("N"). Columns: 0 the group's name, 1 first BNO, 2 last
        ''' BNO, 3 the sex letter, then the number of patients aged 4: 0-11 months, 5: 1-4,
        ''' 6: 5-14, 7: 15-18, 8: 0-18 together, 9: 19-24, 10: 25-34, 11: 35-44, 12: 45-54,
        ''' 13: 55-64, 14: 65-74, 15: 75 and over, 16: 19 and over together, 17: under 65,
        ''' 18: 65 and over.
        ''' A patient is one whose Törzskarton is open (DateClose empty) in the logged-in user's
        ''' practice (every practice for practice 0); a patient counts once in a group when one of
        ''' the chronic diseases (DIAG, DGT 'K') falls in the group's range. The range takes in
        ''' every code that starts with a code from KEZD_BNO to VEG_BNO (E10-E14 holds E1490); a
        ''' group without VEG_BNO holds the codes starting with KEZD_BNO. Age in whole years
        ''' completed today, like the practice headcount; sex from SzemAdatok NEM ("1"
        ''' man, anything else woman). Nothing without a database.
        ''' </summary>
        ''' <param name="version">The table: 0 the practice's own list, 1 and 2 the KSH lists for
        ''' children and adults, 3 the influenza risk groups.</param>
        ''' <param name="BetCsop">Set to whether the record asks for the age-group breakdown
        ''' (its BETCSOP field checked).</param>
        Public Function GetBNOStat(version As Integer, Optional ByRef BetCsop As Boolean = False) As DataTable
            BetCsop = False
            If DBConn Is Nothing Then Return Nothing
            Dim res As New DataTable
            For Each c In {"BETEGSEG", "KEZD_BNO", "VEG_BNO", "NEM"}
                res.Columns.Add(c, GetType(String))
            Next
            For Each c In {"0-11HO", "1-4", "5-14", "15-18", "0-18", "19-24", "25-34", "35-44", "45-54", "55-64", "65-74", "75-", "19-", "0-64", "65-"}
                res.Columns.Add(c, GetType(Integer))
            Next

            Dim xml = AsString(DBConn.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE RecordType='BNOSTAT' AND Version=@Version ORDER BY ID", "@Version", version))
            Dim v = XmlAttr(xml, "BETCSOP")
            BetCsop = v.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse v = "1"
            Dim groups = XmlFunctions.GetXMLAllListItems(xml, "BNO_LISTA")
            If groups.Rows.Count = 0 Then Return res

            ' Each patient's chronic diseases: root, personal data, BNO code.
            Dim sql = "SELECT K.Root, D.XML, G.BNO FROM Kartonok K INNER JOIN Data D ON D.Root=K.Root AND D.RecordType='SzemAdatok' INNER JOIN DIAG G ON G.PID=K.Root AND G.DGT='K' WHERE K.Type LIKE 'Törzskarton%' AND K.DateClose IS NULL"
            Dim diags As DataTable
            If LoggedInUser.Praxis = 0 Then
                diags = DBConn.DBClient.RunSqlToTable(sql)
            Else
                diags = DBConn.DBClient.RunSqlToTable(sql & " AND K.Prx=@Prx", "@Prx", LoggedInUser.Praxis)
            End If

            For Each g As DataRow In groups.Rows
                Dim kezd = GroupCol(g, "KEZD_BNO"), veg = GroupCol(g, "VEG_BNO")
                Dim nev = If(groups.Columns.Contains("BETEGSEG"), CStr(g("BETEGSEG")).Trim(), "")
                Dim rowF = res.Rows.Add(nev, kezd, veg, "F")
                Dim rowN = res.Rows.Add(nev, kezd, veg, "N")
                For i = 4 To res.Columns.Count - 1
                    rowF(i) = 0 : rowN(i) = 0
                Next
                If diags Is Nothing OrElse kezd = "" Then Continue For
                Dim counted As New HashSet(Of Long)
                For Each d As DataRow In diags.Rows
                    If Not BNOInRange(AsString(d(2)), kezd, veg) Then Continue For
                    If Not counted.Add(CLng(d(0))) Then Continue For
                    Dim born As Date
                    If Not TryParseDate(XmlAttr(AsString(d(1)), "SZUL_IDO"), born) Then Continue For
                    Dim age = DataModel.Person.CalcEletkor(born, Today, DataModel.DateIntervals.Years)
                    Dim row = If(XmlAttr(AsString(d(1)), "NEM").StartsWith("1"), rowF, rowN)
                    ' The band index of the headcount table: 0-3 children, 5-11 adults.
                    Dim idx = GetKorcsopIdx(age, 1)
                    row(4 + idx) = CInt(row(4 + idx)) + 1
                    Dim subtotal = If(idx <= 3, 8, 16)
                    row(subtotal) = CInt(row(subtotal)) + 1
                    Dim risk = If(age < 65, 17, 18)
                    row(risk) = CInt(row(risk)) + 1
                Next
            Next
            Return res
        End Function

        ''' <summary>
        ''' True when the BNO code falls in the group from <paramref name="kezd"/> to
        ''' <paramref name="veg"/> (only <paramref name="kezd"/> when <paramref name="veg"/> is
        ''' empty), each end compared with as many leading characters of the code as it has.
        ''' </summary>
        Private Shared Function BNOInRange(bno As String, kezd As String, veg As String) As Boolean
            Dim code = bno.Trim().ToUpperInvariant()
            If code = "" Then Return False
            If veg = "" Then veg = kezd
            Return String.CompareOrdinal(Left(code, kezd.Length), kezd) >= 0 AndAlso
                   String.CompareOrdinal(Left(code, veg.Length), veg) <= 0
        End Function

        ''' <summary>A BNO code column of a group, trimmed and in capitals; "" when the list lacks it.</summary>
        Private Shared Function GroupCol(row As DataRow, name As String) As String
            If Not row.Table.Columns.Contains(name) Then Return ""
            Return CStr(row(name)).Trim().ToUpperInvariant()
        End Function

        ''' <summary>A database value as text, "" for Nothing and DBNull.</summary>
        Private Shared Function AsString(value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return CStr(value)
        End Function

    End Class

End Namespace
