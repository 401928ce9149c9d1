' Builds a fixed dialog for printing one envelope. The addressee box is prefilled with the
' patient's name and address lines, the sender box with the practice's data, and the size list
' with the names from Sizes. PrintEnvelope checks that an addressee is given, then builds a
' PrintDocument with a custom landscape paper size taken from the chosen row. Its PrintPage
' handler calls DrawEnvelope, which reads the text boxes and the sender check box at print time.
Imports System.Drawing.Printing

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Envelope printing (boríték nyomtatás): the addressee (the patient's name and address, or
    ''' typed in), the sender (the practice) and the envelope size; printed in landscape.
    ''' </summary>
    Partial Public Class BoritekNyomt
        Inherits Form

        Private ReadOnly _to As New TextBox With {.Multiline = True, .Width = 360, .Height = 90, .AcceptsReturn = True}
        Private ReadOnly _from As New TextBox With {.Multiline = True, .Width = 360, .Height = 70, .AcceptsReturn = True}
        Private ReadOnly _size As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        Private ReadOnly _withSender As New CheckBox With {.Text = "Feladó nyomtatása", .Checked = True, .AutoSize = True}

        ''' <summary>The envelope sizes (name, width and height in mm).</summary>
        Private Shared ReadOnly Sizes As Tuple(Of String, Integer, Integer)() = {
            Tuple.Create("LC/6 (114 x 162 mm)", 162, 114), Tuple.Create("DL (110 x 220 mm)", 220, 110),
            Tuple.Create("LC/5 (162 x 229 mm)", 229, 162), Tuple.Create("LC/4 (229 x 324 mm)", 324, 229)}

        ''' <summary>The dialog for patient <paramref name="root"/> (-1: no patient, the address is typed in).</summary>
        Public Sub New(root As Long)
            Text = "Boríték nyomtatás"
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
            ' A root of 0 or -1, or a patient that is not found, leaves the addressee empty to be
            ' typed in.
            If root > 0 Then
                Dim p = DataModel.Person.GetPerson(root, True)
                ' Blank lines are dropped; the postcode–town line is trimmed, so it drops out when
                ' both parts are empty.
                If p IsNot Nothing Then _to.Text = String.Join(vbCrLf, {p.Nev, p.LcCimsor, $"{p.Irszam} {p.LcTelepules}".Trim()}.Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
            End If
            Dim sz = NucleusApplication.NucleusApp.SzolgaltatoAdatok
            If sz IsNot Nothing Then _from.Text = String.Join(vbCrLf, {sz.Nev, sz.Cimsor, $"{sz.Irszam} {sz.Telepules}".Trim()}.Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
            _size.Items.AddRange(Sizes.Select(Function(s) s.Item1).ToArray())
            ' LC/6 is the default size.
            _size.SelectedIndex = 0
            Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(8), .WrapContents = False}
            Dim bPrint As New Button With {.Text = "Nyomtatás", .Width = 100}
            Dim bClose As New Button With {.Text = "Bezárás", .Width = 100, .DialogResult = DialogResult.Cancel}
            AddHandler bPrint.Click, Sub() PrintEnvelope()
            Dim bar As New FlowLayoutPanel With {.AutoSize = True}
            bar.Controls.AddRange({bPrint, bClose})
            panel.Controls.AddRange({New Label With {.Text = "Címzett:", .AutoSize = True}, _to, _withSender, _from,
                                     New Label With {.Text = "Boríték mérete:", .AutoSize = True}, _size, bar})
            Controls.Add(panel)
            ' The Cancel result and CancelButton let Esc or Bezárás close the dialog.
            CancelButton = bClose
        End Sub

        Private Sub PrintEnvelope()
            If _to.Text.Trim() = "" Then
                NucleusApplication.ShowWarrning(Text, "Adja meg a címzettet!", Me)
                Return
            End If
            ' Math.Max turns a -1 index into the first row.
            Dim s = Sizes(Math.Max(0, _size.SelectedIndex))
            Using pd As New PrintDocument
                pd.DocumentName = Text
                ' Hundredths of an inch; the envelope goes in landscape.
                pd.DefaultPageSettings.PaperSize = New PaperSize(s.Item1, CInt(s.Item3 / 0.254), CInt(s.Item2 / 0.254))
                pd.DefaultPageSettings.Landscape = True
                ' The lambda captures the chosen row; HasMorePages stays False, so one page is
                ' printed.
                AddHandler pd.PrintPage, Sub(o, e) DrawEnvelope(e.Graphics, s.Item2, s.Item3)
                pd.Print()
            End Using
        End Sub

        ''' <summary>Draws the envelope (its width and height in mm) in points, as Mono's printer draws whatever the unit.</summary>
        Private Sub DrawEnvelope(g As Graphics, width As Integer, height As Integer)
            g.PageUnit = GraphicsUnit.Point
            ' Points per millimetre (about 2.835), so the sender's 10 mm margin is about 28.35 pt.
            Const Pt = 72 / 25.4F
            If _withSender.Checked Then
                Using f As New Font("Arial", 9)
                    g.DrawString(_from.Text, f, Brushes.Black, 10 * Pt, 10 * Pt)
                End Using
            End If
            Using f As New Font("Arial", 12, FontStyle.Bold)
                ' For DL (220 × 110) the addressee starts 110 mm across and 60.5 mm down.
                g.DrawString(_to.Text, f, Brushes.Black, width * 0.5F * Pt, height * 0.55F * Pt)
            End Using
        End Sub

    End Class

End Namespace
