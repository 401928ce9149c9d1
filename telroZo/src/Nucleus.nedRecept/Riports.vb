Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>The prescription reports: the patient's prescription history with reprinting.</summary>
    Public Class Riports

        ''' <summary>Only derived (alias) classes are made.</summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Shows the prescriptions issued to the patient of <paramref name="panel"/> (date, drug,
        ''' quantity, eRecept identifier); the checked ones can be printed again on the
        ''' prescription printer, with the day they were issued.
        ''' </summary>
        Public Shared Sub ReceptHist(panel As nedFormPanel)
            If panel Is Nothing Then Return
            Dim frm = TryCast(panel.FindForm(), nedForm)
            Dim root = If(frm IsNot Nothing AndAlso frm.ExtraID > 0, frm.ExtraID, panel.RecordRoot)
            Using f As New ReceptHistForm(root)
                f.ShowDialog(frm)
            End Using
        End Sub

    End Class

    ''' <summary>The prescription history window of <see cref="Riports.ReceptHist"/>.</summary>
    Friend Class ReceptHistForm
        Inherits ReceptListForm

        ''' <summary>The issued prescriptions of patient <paramref name="root"/>.</summary>
        Public Sub New(root As Long)
            MyBase.New("Gyógyszer felírás történet", "Újranyomtatás")
            Fill("R.Root=@R AND (R.Type<>'A' OR R.Status<>0) AND R.Printed IS NOT NULL", "@R", root)
        End Sub

        Protected Overrides Sub DoAction(items As List(Of ListViewItem))
            If items.Count = 0 Then Return
            Dim app = NucleusApplication.NucleusApp
            Dim vp = app.AppConfig.VPrinter
            Dim q = ReceptPrintQueue.RcptPrintQueue
            If Not q.PreparePrinter(vp.PrinterName, 2009, vp.Landscape, app.AppConfig.BoldRecept, vp.OffsetX, vp.OffsetY, vp.DoNotOverridePrinterPageSize, False, app.ReceptHeader, 1) Then Return
            For Each it In items
                Dim r = app.DBConn.DBClient.RunSqlToRow("SELECT R.RecordID, R.Root, R.Parent, R.Printed, D.XML FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE R.ID=@ID", "@ID", CLng(it.Tag))
                If r Is Nothing Then Continue For
                Dim d = Today
                If TypeOf r(3) Is Date Then d = CDate(r(3)) Else If Not IsDBNull(r(3)) Then Date.TryParse(CStr(r(3)), d)
                q.Enqueue(New nedRecept(CLng(r(0)), CLng(r(1)), If(IsDBNull(r(2)), 0L, CLng(r(2))), Nothing, If(IsDBNull(r(4)), "", CStr(r(4))), d.ToString("yyyyMMdd"), "", app.PuphaDBDate))
                it.Checked = False
            Next
            q.StartPrinting()
        End Sub

    End Class

End Namespace
