Imports System.IO

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        Private ReadOnly _logLock As New Object
        Private _usageLog As String

        ''' <summary>
        ''' Writes a line to the program log, the file Nucleus&lt;front-end&gt;.log in AppDataFolder.
        ''' It works before any database connection; a log that can't be written is ignored.
        ''' </summary>
        ''' <param name="level">0 information, 1 warning, 2 error.</param>
        ''' <param name="text">The entry.</param>
        Public Sub AddLogEntry(level As Integer, text As String)
            Dim kind = If(level <= 0, "INFO", If(level = 1, "WARN", "ERROR"))
            WriteLine($"{AppDataFolder}\Nucleus{FrontEndName}.log", $"{Now:yyyy.MM.dd HH:mm:ss} {kind} {text}")
        End Sub

        ''' <summary>
        ''' Starts the usage log of the session once the database and the GUID are known: the file
        ''' Log\&lt;front-end&gt;_yyyyMM.log in AppDataFolder, headed with the program, GUID and machine.
        ''' </summary>
        Public Sub LogInit()
            _usageLog = $"{AppDataFolder}\Log\{FrontEndName}_{Now:yyyyMM}.log"
            LogLog($"{SWInfo} {Environment.MachineName} {Environment.UserName}")
        End Sub

        ''' <summary>
        ''' Writes an entry of the session's usage log with the logged-in user. Before
        ''' <see cref="LogInit"/> the entry goes to the program log.
        ''' </summary>
        Public Sub LogLog(text As String)
            If _usageLog Is Nothing Then
                AddLogEntry(0, text)
            Else
                Dim user = If(LoggedInUser?.Azonosito, "")
                WriteLine(_usageLog, $"{Now:yyyy.MM.dd HH:mm:ss} [{GUID}] {user}: {text}")
            End If
        End Sub

        Private Sub WriteLine(file As String, line As String)
            SyncLock _logLock
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(file.Replace("\"c, Path.DirectorySeparatorChar)))
                    IO.File.AppendAllText(file, line & Environment.NewLine)
                Catch
                    ' The log is best effort; a read-only folder must not stop the program.
                End Try
            End SyncLock
        End Sub

    End Class

End Namespace
