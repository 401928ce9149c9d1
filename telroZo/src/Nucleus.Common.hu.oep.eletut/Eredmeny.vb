Namespace telroZo.Nucleus.Common.hu.oep.eletut

    ''' <summary>One care event of the NEAK life-path answer.</summary>
    Public Class ellatas
        Public Property kezdete As String = ""
        Public Property vege As String = ""
        Public Property ellatas_neve As String = ""
        Public Property orv_kod As String = ""
        Public Property orv_nev As String = ""
        Public Property szolg_nev As String = ""
        Public Property szolg_cim As String = ""
    End Class

    ''' <summary>One dispensed prescription of the NEAK life-path answer.</summary>
    Public Class veny
        Public Property kivaltas As String = ""
        Public Property termek As String = ""
        Public Property orv_kod As String = ""
        Public Property orv_nev As String = ""
        Public Property pat_nev As String = ""
        Public Property pat_cim As String = ""
    End Class

    ''' <summary>
    ''' The NEAK life-path (eletút) answer: the patient's care events and dispensed prescriptions
    ''' (Nothing when the answer has none of them).
    ''' </summary>
    Public Class Eredmeny
        ''' <summary>The care events.</summary>
        Public Property ellatasok As ellatas()
        ''' <summary>The dispensed prescriptions.</summary>
        Public Property venyek As veny()

        ''' <summary>
        ''' Reads the answer &lt;EletutValasz&gt; whose &lt;Ellatas&gt; and &lt;Veny&gt; elements carry
        ''' the fields as attributes.
        ''' </summary>
        Public Shared Function FromXml(answer As XElement) As Eredmeny
            Dim r As New Eredmeny
            Dim ell = answer.Elements("Ellatas").ToArray()
            Dim ven = answer.Elements("Veny").ToArray()
            If ell.Length > 0 Then r.ellatasok = ell.Select(Function(x) New ellatas With {
                .kezdete = A(x, "kezdete"), .vege = A(x, "vege"), .ellatas_neve = A(x, "ellatas_neve"), .orv_kod = A(x, "orv_kod"),
                .orv_nev = A(x, "orv_nev"), .szolg_nev = A(x, "szolg_nev"), .szolg_cim = A(x, "szolg_cim")}).ToArray()
            If ven.Length > 0 Then r.venyek = ven.Select(Function(x) New veny With {
                .kivaltas = A(x, "kivaltas"), .termek = A(x, "termek"), .orv_kod = A(x, "orv_kod"), .orv_nev = A(x, "orv_nev"),
                .pat_nev = A(x, "pat_nev"), .pat_cim = A(x, "pat_cim")}).ToArray()
            Return r
        End Function

        Private Shared Function A(x As XElement, name As String) As String
            Return If(x.Attribute(name)?.Value, "")
        End Function
    End Class

End Namespace
