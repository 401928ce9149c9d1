Imports System.IO
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' Reads documents (scans, PDFs) of a folder into the patients' document archives: a file
    ''' whose name starts with a TAJ number ("123456789_lelet.pdf") goes to that patient
    ''' (AddFileToArchive, dated by the file's time) and is then moved into the folder's
    ''' "Beolvasva" subfolder; other files stay where they are.
    ''' </summary>
    Partial Public Class DokImport
        Inherits Form

        Private ReadOnly _Log As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}

        ''' <summary>The import window.</summary>
        Public Sub New()
            Text = "Dokumentumok importálása"
            Size = New Size(640, 420)
            StartPosition = FormStartPosition.CenterParent
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
            Dim open As New Button With {.Text = "Mappa beolvasása...", .AutoSize = True}
            bar.Controls.Add(open)
            Controls.Add(_Log)
            Controls.Add(bar)
            AddHandler open.Click, AddressOf ReadFolder
        End Sub

        Private Sub ReadFolder(sender As Object, e As EventArgs)
            Using dlg As New FolderBrowserDialog With {.Description = "A beolvasandó dokumentumok mappája"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim done = Path.Combine(dlg.SelectedPath, "Beolvasva")
                For Each f In Directory.GetFiles(dlg.SelectedPath)
                    Dim name = Path.GetFileNameWithoutExtension(f)
                    Dim taj = New String(name.TakeWhile(Function(ch) Char.IsDigit(ch)).ToArray())
                    Dim root = If(taj.Length = 9, Person.GetID(taj), 0L)
                    If root <= 0 Then
                        _Log.AppendText($"{Path.GetFileName(f)}: nincs ilyen TAJ számú páciens, kihagyva." & vbCrLf)
                        Continue For
                    End If
                    Dim descr = name.Substring(taj.Length).Trim(" "c, "_"c, "-"c)
                    Dim id = NucleusApplication.NucleusApp.AddFileToArchive(root, 0, f, "Importált dokumentum", If(descr = "", Path.GetFileName(f), descr), File.GetLastWriteTime(f).ToString("yyyy.MM.dd"), 0)
                    If id > 0 Then
                        Directory.CreateDirectory(done)
                        File.Move(f, Path.Combine(done, Path.GetFileName(f)))
                        _Log.AppendText($"{Path.GetFileName(f)}: beolvasva." & vbCrLf)
                    Else
                        _Log.AppendText($"{Path.GetFileName(f)}: nem sikerült az archiválás." & vbCrLf)
                    End If
                Next
            End Using
        End Sub

    End Class

End Namespace
