Imports System.Globalization
Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Calculations of the status fields: BMI, body fat, the dates of a pregnancy and growth percentiles. A module:
    ''' the front-ends call it as Calc.X where they import telroZo.Nucleus.Common.
    ''' </summary>
    Public Module Calc

        ''' <summary>
        ''' The number at the start of a measured value, its unit and spaces left off ("175 cm",
        ''' "72,5 kg"); Nothing when there is no number.
        ''' </summary>
        Private Function Szam(value As String) As Double?
            If value Is Nothing Then Return Nothing
            Dim s = New String(value.Trim().TakeWhile(Function(c) Char.IsDigit(c) OrElse c = "."c OrElse c = ","c OrElse c = " "c).ToArray())
            s = s.Replace(" ", "").Replace(",", ".")
            Dim d As Double
            If s = "" OrElse Not Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return Nothing
            Return d
        End Function

        ''' <summary>
        ''' Writes the body mass index (weight in kg / height in m squared, one decimal) into the
        ''' target; "" when height or weight is missing.
        ''' </summary>
        Public Sub BMI(target As Control, magassag As String, testsuly As String)
            If target Is Nothing Then Return
            Dim m = Szam(magassag), kg = Szam(testsuly)
            If Not m.HasValue OrElse Not kg.HasValue OrElse m.Value <= 0 OrElse kg.Value <= 0 Then
                target.Text = ""
                Return
            End If
            Dim meter = m.Value / 100
            target.Text = (kg.Value / (meter * meter)).ToString("0.0", CultureInfo.CurrentCulture)
        End Sub

        ''' <summary>
        ''' Writes the body fat percentage estimated from the waist circumference (cm) and the
        ''' weight (kg) (the YMCA formula, in inches and pounds) into the target.
        ''' <paramref name="nemEsKor"/> is Person.GetSexAndAge: positive for a man, negative for a
        ''' woman; "" when it or a measure is missing.
        ''' </summary>
        Public Sub Testzsir(target As Control, derekkorf As String, testsuly As String, nemEsKor As Integer)
            If target Is Nothing Then Return
            Dim cm = Szam(derekkorf), kg = Szam(testsuly)
            If nemEsKor = 0 OrElse Not cm.HasValue OrElse Not kg.HasValue OrElse cm.Value <= 0 OrElse kg.Value <= 0 Then
                target.Text = ""
                Return
            End If
            Dim inch = cm.Value / 2.54, lb = kg.Value * 2.20462
            Dim zsir = (4.15 * inch - 0.082 * lb - If(nemEsKor > 0, 98.42, 76.76)) / lb * 100
            target.Text = If(zsir > 0, zsir.ToString("0.0", CultureInfo.CurrentCulture), "")
        End Sub

        Private Function Datum(value As Object) As Date?
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            If TypeOf value Is Date Then Return CDate(value)
            Dim d As Date
            If NucleusApplication.TryParseDate(CStr(value), d) Then Return d
            Return Nothing
        End Function

        ''' <summary>
        ''' The dates of a pregnancy on the care sheet: from the last menstruation (UTMENS) the
        ''' expected birth (VARHSZUL, 280 days later) when <paramref name="szulesSzamit"/>; without
        ''' UTMENS the start of the pregnancy from VARHSZUL (written into an empty UTMENS). Then the
        ''' week (SZTERHH, "N hét") and day (SZTERHN) of the pregnancy on the day of the record
        ''' (<paramref name="rogzitve"/>, today when it is not saved).
        ''' </summary>
        Public Sub TerhIdo(fp As nedFormPanel, rogzitve As Object, utmens As String, varhszul As String, szulesSzamit As Boolean)
            If fp Is Nothing Then Return
            Dim kezdet = Datum(utmens), szules = Datum(varhszul)
            If kezdet.HasValue Then
                If szulesSzamit Then fp.SetControlValue("VARHSZUL", kezdet.Value.AddDays(280).ToString("yyyy.MM.dd"))
            ElseIf szules.HasValue Then
                kezdet = szules.Value.AddDays(-280)
                If fp.GetControlValue("UTMENS") = "" Then fp.SetControlValue("UTMENS", kezdet.Value.ToString("yyyy.MM.dd"))
            Else
                Return
            End If
            Dim napja = If(Datum(rogzitve), Date.Today).Date
            Dim napok = CInt((napja - kezdet.Value.Date).TotalDays)
            If napok < 0 Then Return
            fp.SetControlValue("SZTERHH", $"{napok \ 7} hét")
            fp.SetControlValue("SZTERHN", (napok Mod 7).ToString())
        End Sub

        ''' <summary>
        ''' The growth percentile band of a child's measured value: the reference table PERCENTIL
        ''' holds, by sex (NEM 'F' boy, 'L' girl), measure (TIPUS 'H' height in cm, 'T' weight in
        ''' kg) and age in completed months (HONAP), the values of the 3rd, 10th, 25th, 50th,
        ''' 75th, 90th and 97th percentiles; the row of the nearest age not above the child's is
        ''' used. Returns "&lt;3", "3-10" … "90-97", "&gt;97"; "" when the table has no row for it.
        ''' </summary>
        Public Function CalcPercentil(honap As Integer, nem As Char, tipus As Char, ertek As Double) As String
            Dim row = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToRow(
                "SELECT TOP(1) P3, P10, P25, P50, P75, P90, P97 FROM PERCENTIL WHERE NEM=@Nem AND TIPUS=@Tipus AND HONAP<=@Honap ORDER BY HONAP DESC",
                "@Nem", nem.ToString(), "@Tipus", tipus.ToString(), "@Honap", honap)
            If row Is Nothing Then Return ""
            Dim bands = {3, 10, 25, 50, 75, 90, 97}
            For i = 0 To bands.Length - 1
                If ertek < Convert.ToDouble(row(i)) Then Return If(i = 0, "<3", $"{bands(i - 1)}-{bands(i)}")
            Next
            Return ">97"
        End Function

    End Module

End Namespace
