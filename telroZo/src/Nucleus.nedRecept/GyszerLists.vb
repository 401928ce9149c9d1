Imports System.Text
Imports telroZo.Common.nedReports.RtfWriter

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' The patient's drug and medical-aid lists as RTF, for cards, certificates and reports.
    ''' A list row's first column is the record ID; the other filled cells make its line.
    ''' </summary>
    Partial Public Class GyszerLists

        ''' <summary>Only derived (alias) classes are made.</summary>
        Protected Sub New()
        End Sub

        ''' <summary>The start of the RTF documents this class makes.</summary>
        Friend Const RtfHead As String = "{\rtf1\ansi\ansicpg1250\deff0{\fonttbl{\f0 Arial;}}\f0\fs18 "

        ''' <summary>Text escaped for RTF (\, braces, characters beyond ASCII as \u).</summary>
        Friend Shared Function RtfText(s As String) As String
            Dim sb As New StringBuilder
            For Each ch In If(s, "")
                Select Case ch
                    Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(ch)
                    Case vbLf(0) : sb.Append("\line ")
                    Case vbCr(0)
                    Case Else
                        If AscW(ch) > 127 Then sb.Append("\u").Append(CShort(AscW(ch))).Append("?") Else sb.Append(ch)
                End Select
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The line of one list row: the filled cells after the ID (from column <paramref name="first"/>;
        ''' 0 for the patient's own lists, Person.AllGyogyszerList and AllSegedeszkList, which have no
        ''' ID column), " - " between them.
        ''' </summary>
        Private Shared Function RowLine(r As DataRow, Optional first As Integer = 1, Optional count As Integer = Integer.MaxValue) As String
            Return String.Join(" - ", r.ItemArray.Skip(first).Take(count).Select(Function(v) If(v Is Nothing OrElse IsDBNull(v), "", CStr(v).Trim())).Where(Function(t) t <> ""))
        End Function

        ''' <summary>
        ''' Writes the lines into <paramref name="doc"/> (a new paragraph) and returns "", or
        ''' without a document returns them as an RTF document.
        ''' </summary>
        Private Shared Function Write(doc As RtfDocument, lines As IEnumerable(Of String)) As String
            If doc IsNot Nothing Then
                Dim p = doc.addParagraph()
                For Each l In lines
                    p.AddText(l & vbCrLf)
                Next
                Return ""
            End If
            Dim sb As New StringBuilder(RtfHead)
            For Each l In lines
                sb.Append(RtfText(l)).Append("\par ")
            Next
            Return sb.Append("}").ToString()
        End Function

        ''' <summary>The permanent drugs (NucleusApplication.CreateAllGyogyszerList) into <paramref name="doc"/>, or as RTF when it is Nothing.</summary>
        Public Shared Function CreateAllGyListRTF(doc As RtfDocument, list As DataTable) As String
            If list Is Nothing OrElse list.Rows.Count = 0 Then Return Write(doc, {"Nincs állandó gyógyszer."})
            Return Write(doc, list.Rows.Cast(Of DataRow).Select(Function(r) RowLine(r)))
        End Function

        ''' <summary>The medical aids (Person.AllSegedeszkList) into <paramref name="doc"/>, or as RTF when it is Nothing.</summary>
        Public Shared Function CreateAllSegEszkListRTF(doc As RtfDocument, list As DataTable) As String
            If list Is Nothing OrElse list.Rows.Count = 0 Then Return Write(doc, {"Nincs segédeszköz."})
            Return Write(doc, list.Rows.Cast(Of DataRow).Select(Function(r) RowLine(r, 0)))
        End Function

        ''' <summary>
        ''' Rows <paramref name="fromRow"/> to <paramref name="toRow"/> of the drug list for the GP
        ''' certificate (name, pack, substance, dosage, DDD), numbered; with <paramref name="fejlec"/>
        ''' a heading line first.
        ''' </summary>
        Public Shared Function CreateAllGyIgazolRTF(list As DataTable, fromRow As Integer, toRow As Integer, fejlec As Boolean) As String
            Dim lines As New List(Of String)
            If fejlec Then lines.Add("Állandóan szedett gyógyszerek:")
            If list IsNot Nothing Then
                For i = Math.Max(0, fromRow) To Math.Min(toRow, list.Rows.Count - 1)
                    lines.Add($"{i + 1}. {RowLine(list.Rows(i), 0, 5)}")
                Next
            End If
            Return Write(Nothing, lines)
        End Function

        ''' <summary>
        ''' The drug list of the combined certificate (drugs and aids in one table): rows <paramref name="fromRow"/> to
        ''' <paramref name="toRow"/>, numbered, each with its filled cells but the record's ID (the last column); with
        ''' <paramref name="fejlec"/> a heading line first.
        ''' </summary>
        Public Shared Function CreateAllGyIgazolRTF2(list As DataTable, fromRow As Integer, toRow As Integer, fejlec As Boolean) As String
            Dim lines As New List(Of String)
            If fejlec Then lines.Add("Állandóan szedett gyógyszerek és segédeszközök:")
            If list IsNot Nothing Then
                For i = Math.Max(0, fromRow) To Math.Min(toRow, list.Rows.Count - 1)
                    lines.Add($"{i + 1}. {RowLine(list.Rows(i), 0, list.Columns.Count - 1)}")
                Next
            End If
            Return Write(Nothing, lines)
        End Function

    End Class

End Namespace
