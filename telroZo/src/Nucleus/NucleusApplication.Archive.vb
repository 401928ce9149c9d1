Imports System.Globalization
Imports System.IO
Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "Document archive"

        ''' <summary>
        ''' Stores a file in the patient's document archive: the file is copied into the current
        ''' archive file (ArchiveFolder\ArchiveFile, see <see cref="SetArchiveFile"/>) under a new
        ''' unique name with its own extension, and a Dokumentumok row is added for it. The row's
        ''' ArchiveFile holds the copy's path relative to the archive folder ("A2024\….pdf");
        ''' ReportRecordID stays NULL, which marks a stored file (it opens through GetDocument).
        ''' Created is now, LastUpdated the document's own date. The source file is left in place.
        ''' Given a stored document (<paramref name="docID"/>), the copy becomes that row's
        ''' ArchiveFile instead (an earlier copy is deleted), so the document stays one row.
        ''' </summary>
        ''' <param name="root">The patient (root record) the document belongs to.</param>
        ''' <param name="parent">The owner record (card, sheet), 0 for none.</param>
        ''' <param name="file">The file to store.</param>
        ''' <param name="docType">The document type shown in the list (e.g. "Laborlelet").</param>
        ''' <param name="descr">The document's title.</param>
        ''' <param name="dateString">The document's date, yyyy.MM.dd (today when it is not a date).</param>
        ''' <param name="state">The document's status flags (Dokumentumok.Status).</param>
        ''' <param name="docID">The stored document (Dokumentumok ID) the file is the copy of; 0 for none.</param>
        ''' <returns>The ID of the new (or given) document (&gt; 0); -1 when it could not be stored.</returns>
        Public Function AddFileToArchive(root As Long, parent As Long, file As String, docType As String, descr As String, dateString As String, state As Integer, Optional docID As Long = 0) As Long
            If DBConn Is Nothing Then Return -1
            If String.IsNullOrEmpty(ArchiveFile) Then SetArchiveFile()
            Dim docDate As Date
            If Not Date.TryParseExact(If(dateString, "").Trim(), "yyyy.MM.dd", CultureInfo.InvariantCulture, DateTimeStyles.None, docDate) Then docDate = Today
            Dim relName = $"{ArchiveFile}\{System.Guid.NewGuid():N}{Path.GetExtension(file)}"
            Dim target = $"{ArchiveFolder}\{relName}"
            Try
                Directory.CreateDirectory($"{ArchiveFolder}\{ArchiveFile}")
                IO.File.Copy(file, target)
            Catch ex As Exception
                AddLogEntry(2, $"A dokumentum nem archiválható ({file}): {ex.Message}")
                Return -1
            End Try
            Dim earlier = If(docID > 0, Str(DBConn.DBClient.RunParametricScalar("SELECT ArchiveFile FROM Dokumentumok WHERE ID=@ID", "@ID", docID)), "")
            Dim id = If(docID > 0, If(DBConn.RunParametricSql("UPDATE Dokumentumok SET ArchiveFile=@ArchiveFile WHERE ID=@ID", "@ArchiveFile", relName, "@ID", docID), docID, -1L),
                DBConn.DBClient.RunSqlCmdID("INSERT INTO Dokumentumok (Root,Parent,Description,ArchiveFile,DocType,Status,Created,LastUpdated) VALUES (@Root,@Parent,@Description,@ArchiveFile,@DocType,@Status,@Created,@LastUpdated)",
                "@Root", root, "@Parent", parent, "@Description", If(descr, ""), "@ArchiveFile", relName, "@DocType", If(docType, ""), "@Status", state, "@Created", Date.Now, "@LastUpdated", docDate))
            If id <= 0 Then
                IO.File.Delete(target)
                Return -1
            End If
            DeleteArchived(earlier)
            Return id
        End Function

        ''' <summary>Deletes a stored file's copy (its ArchiveFile, relative to the archive folder; "" for none).</summary>
        Private Sub DeleteArchived(relName As String)
            If relName = "" Then Return
            If String.IsNullOrEmpty(ArchiveFolder) Then SetArchiveFile()
            Try
                IO.File.Delete($"{ArchiveFolder}\{relName}")
            Catch ex As Exception
                AddLogEntry(2, $"Az archív fájl nem törölhető ({relName}): {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Stores a file handed to a panel's document list (<paramref name="refer"/>: the file's
        ''' path; when it names no file the user picks one) in the archive of the panel's patient
        ''' (its window's ExtraID), under the panel's record (or the window's, when the panel has none), dated today.
        ''' </summary>
        ''' <returns>The ID of the new document; -1 when nothing was stored.</returns>
        Public Function AddFileToArchive(panel As nedFormPanel, refer As String) As Long
            Dim file = If(refer, "")
            If Not IO.File.Exists(file) Then
                Using dlg As New OpenFileDialog With {.Title = "Dokumentum csatolása"}
                    If dlg.ShowDialog() <> DialogResult.OK Then Return -1
                    file = dlg.FileName
                End Using
            End If
            Dim form = TryCast(panel?.FindForm(), nedForm)
            Dim root = If(form IsNot Nothing, form.ExtraID, If(panel?.RecordRoot, 0L))
            ' A panel that keeps no record of its own (a card's document list) files it under the card's record.
            Dim parent = If(panel?.RecordID, 0L)
            If parent = 0 AndAlso form IsNot Nothing Then parent = form.RecID
            Dim id = AddFileToArchive(root, parent, file, "Csatolt dokumentum", Path.GetFileNameWithoutExtension(file), Today.ToString("yyyy.MM.dd"), 0)
            If id > 0 Then RefreshDokumentumList(form)
            Return id
        End Function

#End Region

    End Class

End Namespace
