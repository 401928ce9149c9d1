Imports System.ComponentModel
Imports System.Net
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.OEP

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The life path (eletút) of a patient: the stored rows of table Eletut, and the request of
    ''' the NEAK history, posted with the TAJ console's OJOTE login to the Config row OjoteURL
    ''' (&lt;EletutKeres&gt;&lt;Felhasznalo/&gt;&lt;Jelszo/&gt;&lt;TAJ/&gt;&lt;/EletutKeres&gt;, answered by
    ''' &lt;EletutValasz&gt;&lt;TranKod/&gt;&lt;HibaKod/&gt;&lt;Kozlemeny/&gt;&lt;Ellatas …/&gt;&lt;Veny …/&gt;&lt;/EletutValasz&gt;).
    ''' The console's life-path handler gets {root, ticket (Long)}, then {root, Eredmeny} or
    ''' {root, error text}; it stores the answer and calls JegyOK, EredmenyOK or Error.
    ''' </summary>
    Public Class EletutForm
        Inherits Form

        Private ReadOnly _Console As TAJCheckConsole
        Private ReadOnly _List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        Private ReadOnly _Status As New Label With {.Dock = DockStyle.Bottom, .Height = 22}
        Private ReadOnly _Ask As New Button With {.Text = "Lekérdezés (NEAK)", .Dock = DockStyle.Top, .Height = 28}

        ''' <summary>The patient (root).</summary>
        Public ReadOnly Property ExtraID As Long

        ''' <summary>The life path of patient <paramref name="root"/>; <paramref name="tajKonzol"/> gives the login and the answer handler.</summary>
        Public Sub New(tajKonzol As Object, root As Long)
            _Console = TryCast(tajKonzol, TAJCheckConsole)
            ExtraID = root
            Dim p = Person.GetPerson(root, True)
            Text = "Életút - " & If(p?.Nev, "")
            Size = New Size(900, 520)
            For Each c In {"Forrás", "Típus", "Kezdete", "Vége", "Megnevezés", "Orvos", "Intézmény"}
                _List.Columns.Add(c, 110)
            Next
            AddHandler _Ask.Click, AddressOf AskNEAK
            _Ask.Enabled = _Console IsNot Nothing
            Controls.Add(_List)
            Controls.Add(_Ask)
            Controls.Add(_Status)
            LoadRows()
        End Sub

        Private Sub LoadRows()
            _List.Items.Clear()
            Dim t = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(
                "SELECT Source, Type, FromDt, ToDt, Title, Orv_nev, Int_nev FROM Eletut WHERE Root=@Root ORDER BY FromDt DESC", "@Root", ExtraID)
            If t Is Nothing Then Return
            For Each r As DataRow In t.Rows
                _List.Items.Add(New ListViewItem(r.ItemArray.Select(Function(v) If(IsDBNull(v), "", If(TypeOf v Is Date, CDate(v).ToString("yyyy.MM.dd"), v.ToString()))).ToArray()))
            Next
        End Sub

        ''' <summary>The request was taken with ticket <paramref name="jegy"/>.</summary>
        Public Sub JegyOK(jegy As Long)
            _Status.Text = $"A NEAK átvette a kérést (jegy: {jegy}), a válasz feldolgozása folyik..."
        End Sub

        ''' <summary>The answer was stored: the rows are read again.</summary>
        Public Sub EredmenyOK()
            _Ask.Enabled = True
            _Status.Text = "Az életút adatai frissítve."
            LoadRows()
        End Sub

        ''' <summary>The request failed with <paramref name="msg"/>.</summary>
        Public Sub [Error](msg As Object)
            _Ask.Enabled = True
            _Status.Text = "Hiba: " & Convert.ToString(msg)
        End Sub

        Private Sub AskNEAK(sender As Object, e As EventArgs)
            Dim handler = _Console.EletutHandler
            If handler Is Nothing Then
                [Error]("Nincs életút-feldolgozó beállítva.")
                Return
            End If
            Dim url = NucleusApplication.NucleusApp.DBConn.GetConfig(TAJInfo.AddressConfig)
            Dim login = _Console.OjoteLogin()
            Dim req As New XElement("EletutKeres", New XElement("Felhasznalo", login.Item1), New XElement("Jelszo", login.Item2),
                                    New XElement("TAJ", Person.GetTAJ(ExtraID).Replace(" ", "")))
            _Ask.Enabled = False
            _Status.Text = "Lekérdezés folyamatban..."
            Dim w As New BackgroundWorker With {.WorkerReportsProgress = True}
            AddHandler w.DoWork, Sub(s, a)
                                     If url = "" Then Throw New InvalidOperationException("A NEAK címe (OjoteURL) nincs beállítva.")
                                     Dim ans = TAJInfo.Post(url, req)
                                     If ans.Name.LocalName = "Hiba" Then Throw New WebException(If(CStr(ans.Element("Kozlemeny")), "A NEAK szolgáltatás hibát jelzett."))
                                     Dim hiba = If(CStr(ans.Element("HibaKod")), "0")
                                     If hiba <> "0" Then Throw New InvalidOperationException(If(CStr(ans.Element("Kozlemeny")), "Hibakód: " & hiba))
                                     Dim jegy As Long
                                     If Long.TryParse(CStr(ans.Element("TranKod")), jegy) Then w.ReportProgress(0, jegy)
                                     a.Result = hu.oep.eletut.Eredmeny.FromXml(ans)
                                 End Sub
            AddHandler w.ProgressChanged, Sub(s, a) handler(New Object() {ExtraID, a.UserState}, EventArgs.Empty)
            AddHandler w.RunWorkerCompleted, Sub(s, a)
                                                 handler(New Object() {ExtraID, If(a.Error Is Nothing, a.Result, a.Error.Message)}, EventArgs.Empty)
                                                 w.Dispose()
                                             End Sub
            w.RunWorkerAsync()
        End Sub

    End Class

End Namespace
