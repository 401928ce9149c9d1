Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' The popup of a drug's data (from the drug database GYOGYSZ and ATC): <see cref="UpdateContent"/>
    ''' shows the drug with that TTT code, else the drugs whose name starts with the text.
    ''' </summary>
    Partial Public Class GyogyszDetailCtl
        Inherits UserControl

        Private ReadOnly _Text As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical, .BorderStyle = BorderStyle.None}

        ''' <summary>An empty popup.</summary>
        Public Sub New()
            Size = New Size(420, 160)
            Controls.Add(_Text)
        End Sub

        ''' <summary>
        ''' Shows the drug whose TTT code is <paramref name="key"/>, or the first ten whose name
        ''' starts with it: name, pack, TTT, ATC code and active substance, units per pack.
        ''' </summary>
        Public Sub UpdateContent(key As String)
            Dim k = If(key, "").Trim()
            Dim rows = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable(
                "SELECT TOP (10) G.OEP_TTT, G.OEP_NEV, G.OEP_KSZ, G.OEP_ATC, A.ATCNEV, G.ADAG_MENNY FROM GYOGYSZ G LEFT JOIN ATC A ON A.ATCKOD=G.OEP_ATC " &
                "WHERE G.OEP_TTT=@K OR G.OEP_NEV LIKE @N ORDER BY CASE WHEN G.OEP_TTT=@K THEN 0 ELSE 1 END, G.OEP_NEV", "@K", k, "@N", k & "%")
            If rows Is Nothing OrElse rows.Rows.Count = 0 Then
                _Text.Text = $"{k}: nem található a gyógyszer adatbázisban."
                Return
            End If
            Dim s = Function(v As Object) If(IsDBNull(v), "", CStr(v).Trim())
            Dim lines = rows.Rows.Cast(Of DataRow).Select(Function(r) $"{s(r(1))} {s(r(2))}{vbCrLf}TTT: {s(r(0))}   ATC: {s(r(3))} {s(r(4))}{vbCrLf}Kiszerelés mennyisége: {s(r(5))}")
            _Text.Text = String.Join(vbCrLf & vbCrLf, lines)
        End Sub

    End Class

End Namespace
