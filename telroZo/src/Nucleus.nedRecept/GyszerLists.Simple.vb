Imports System.Text

Namespace telroZo.Nucleus.nedRecept

    Partial Public Class GyszerLists

        ''' <summary>
        ''' The permanent drugs (NucleusApplication.CreateAllGyogyszerList) as plain text for a
        ''' document field: one "name: dosage" line each; "" when there is none.
        ''' </summary>
        Public Shared Function CreateAllSimpleGyszList(list As DataTable) As String
            If list Is Nothing OrElse list.Rows.Count = 0 Then Return ""
            Dim cell = Function(r As DataRow, n As String) If(list.Columns.Contains(n) AndAlso Not IsDBNull(r(n)), CStr(r(n)).Trim(), "")
            Return String.Join(vbCrLf, list.Rows.Cast(Of DataRow).Select(Function(r) cell(r, "Gyógyszer") & If(cell(r, "Adagolás") <> "", ": " & cell(r, "Adagolás"), "")))
        End Function

        ''' <summary>
        ''' The medication schedule (drug, morning, noon, evening, bedtime, remark; one row per
        ''' current permanent drug) as an RTF table with the column names as its heading row.
        ''' </summary>
        Public Shared Function CreateGyogyszerelesListRTF(list As DataTable) As String
            Dim sb As New StringBuilder(RtfHead)
            If list Is Nothing OrElse list.Columns.Count = 0 Then Return sb.Append("}").ToString()
            ' The first (drug) and last (remark) columns are wide, the dose columns narrow.
            Dim n = list.Columns.Count
            Dim widths = Enumerable.Range(0, n).Select(Function(i) If(i = 0, 3200, If(i = n - 1 AndAlso n > 2, 2600, 900))).ToArray()
            Dim row = Sub(cells As IEnumerable(Of String), bold As Boolean)
                          sb.Append("\trowd\trgaph60")
                          Dim x = 0
                          For Each w In widths
                              x += w
                              sb.Append("\clbrdrt\brdrs\clbrdrb\brdrs\clbrdrl\brdrs\clbrdrr\brdrs\cellx").Append(x)
                          Next
                          For Each c In cells
                              sb.Append("\intbl ").Append(If(bold, "\b ", "")).Append(RtfText(c)).Append(If(bold, "\b0", "")).Append("\cell ")
                          Next
                          sb.Append("\row ")
                      End Sub
            row(list.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), True)
            For Each r As DataRow In list.Rows
                row(r.ItemArray.Select(Function(v) If(IsDBNull(v), "", CStr(v))), False)
            Next
            Return sb.Append("\pard}").ToString()
        End Function

    End Class

End Namespace
