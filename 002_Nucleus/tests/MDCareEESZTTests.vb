' Checks the menu jobs that talk to EESZT, each run against a StandIn server that is seeded with a
' patient and, in some tests, with records to return. Each test signs in through SignIn before
' clicking its job. A Using block disposes the server when the test ends. Submissions the program
' sends are read back from server.Submissions by their Type attribute. Dialog work runs through
' BeginInvoke, so searches started inside it can still be answered. Waits use Dialogs.WaitFor
' because sending and listing finish after the click has returned.
Imports telroZo.Nucleus.EESZT

''' <summary>
''' MD's EESZT jobs behind the licence gate, against the EESZT stand-in: the login and its menu,
''' the CoVid rapid test and results, the social declarations, as a user works them.
''' </summary>
Public Class MDCareEESZTTests

    <Fact>
    Public Sub MD27_EESZTLogin_SignsInAndOpensTheMenusSearch()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The server runs only inside this Using block, so every EESZT call of the test must
            ' happen before the block ends.
            Using server = StandIn(MintaMaria)
                Dim f = SignIn(md.MainMenu)
                ' The logged-in label must start with the doctor's name and code; any text after
                ' that is not checked.
                Assert.Contains(All(f).OfType(Of Label)(), Function(l) l.Text.StartsWith("Bejelentkezve: Dr. Teszt Elek (12345)"))
                ' The sign-in window's menu strip has exactly one top item, and EBEUQRY is looked
                ' up by name in its drop-down.
                f.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().Single().DropDownItems("EBEUQRY").PerformClick()
                ' The search window must be kept in App.AppForms and shown, not just created.
                Assert.IsType(Of eBeutSearch)(App.AppForms.EBEUSrc)
                Assert.True(CType(App.AppForms.EBEUSrc, Form).Visible)
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD21_CoVidRapidTest_IsRecordedAndSentToEESZT()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using server = StandIn(MintaMaria)
                Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                SignIn(md.MainMenu)
                ' Choose is queued from inside the dialog, so the patient search opened by
                ' Beteg... gets answered. The result is then picked and the test recorded.
                Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                        Choose("Minta")
                                                        PressCaption(f, "Beteg...")
                                                        All(f).OfType(Of ComboBox)().Single().SelectedItem = "Pozitív"
                                                        PressCaption(f, "Gyorsteszt rögzítése")
                                                        f.Close()
                                                    End Sub))
                Click(md.MainMenu, "Btn0311")
                ' The rapid test is stored locally as a RAT record of the patient before anything
                ' is checked on the server.
                Assert.Contains("EREDMENY=""Pozitív""", App.DBConn.GetDataXML(root, "RAT"))
                ' The submission goes out later than the click, so the test waits for an RT
                ' submission that contains the result.
                Assert.True(Dialogs.WaitFor(Function() server.Submissions.Any(Function(x) x.@Type = "RT" AndAlso x.ToString().Contains("Pozitív"))))
                ' The master card lists the test; the Delete key removes it.
                Dim visits = CardFor(md, "Btn02", "Torzskarton").FindPanel("MEGJELENESEK")
                Turn(visits)
                Dim table = CType(visits.GetControl("_MEGJELENESEK"), telroZo.Common.nedForms.Controls.nedTableView)
                Dim row = table.TableControl.Items.Cast(Of ListViewItem)().Single()
                ' The second column holds the visit kind and the fourth holds the result.
                Assert.Equal({"CoVid gyorsteszt", "Pozitív"}, {row.SubItems(1).Text, row.SubItems(3).Text})
                row.Selected = True
                ' Yes answers the deletion question raised by the Delete key.
                Dialogs.Answer(DialogResult.Yes)
                ' OnKeyDown is protected, so it is reached by reflection to press Delete on the
                ' table the way a keyboard would.
                GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(table.TableControl, {New KeyEventArgs(Keys.Delete)})
                Assert.Equal(0, table.TableControl.Items.Count)
                ' The row must be gone from the Data table as well as from the list.
                Assert.Equal(0L, CLng(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM Data WHERE RecordType='RAT'")))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD22_CoVidResultsSearch_ListsThePatientsResults()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' The two extra strings seed the server with two COVID results for the patient's TAJ,
            ' one for each kind of test.
            Using server = StandIn(MintaMaria, "COVID;111 111 110;Vizsgalat=PCR;Eredmeny=Negatív", "COVID;111 111 110;Vizsgalat=Antigén;Eredmeny=Pozitív")
                Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                SignIn(md.MainMenu)
                Dim found As String() = Nothing
                Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                        Choose("Minta")
                                                        PressCaption(f, "Beteg...")
                                                        ' Each list row's Tag is an XElement whose Eredmeny
                                                        ' attribute carries the value seeded above.
                                                        found = All(f).OfType(Of QueryPanel)().Single().List.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, XElement).@Eredmeny).ToArray()
                                                        f.Close()
                                                    End Sub))
                Click(md.MainMenu, "Btn0399")
                ' The results are sorted before the comparison, so the order of the list is not
                ' checked.
                Assert.Equal({"Negatív", "Pozitív"}, found.OrderBy(Function(x) x))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD25_SZNYSearch_ListsThePatientsDeclarations()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Two declarations are seeded for the same TAJ.
            Using server = StandIn(MintaMaria, "NYILATKOZAT;111 111 110;Tipus=Közgyógyellátás", "NYILATKOZAT;111 111 110;Tipus=Ápolási díj")
                SignIn(md.MainMenu)
                Dim found As String() = Nothing
                Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                        Dim q = All(f).OfType(Of QueryPanel)().Single()
                                                        ' The term is the TAJ without its spaces while the
                                                        ' seeded TAJ has them, and the search must still
                                                        ' find both declarations.
                                                        q.Term = "111111110"
                                                        PressCaption(f, "Keresés")
                                                        found = q.List.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, XElement).@Tipus).ToArray()
                                                        f.Close()
                                                    End Sub))
                Click(md.MainMenu, "Btn0606")
                Assert.Equal({"Ápolási díj", "Közgyógyellátás"}, found.OrderBy(Function(x) x))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD23_EDocumentManager_ListsTheCertificatesAndSendsOneWithItsText()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using server = StandIn(MintaMaria)
                Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                ' Two school certificates written from the template list and saved.
                For i = 1 To 2
                    MDCareDocumentTests.Template("Iga")
                    Choose("Minta")
                    ' Each pass saves and closes its document, so the next pass's Single finds
                    ' only the new one.
                    Click(md.MainMenu, "Btn05")
                    Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
                    SaveDocument(doc)
                    doc.Close()
                Next
                ' Sign-in happens only after both documents exist.
                SignIn(md.MainMenu)
                Click(md.MainMenu, "Btn0501")
                Dim docs = CType(App.AppForms.EDocuments, telroZo.Nucleus.Common.TreeNaplo)
                ' The list fills in the background. Both rows must show the patient's name and
                ' birth date in the first column.
                Assert.True(Dialogs.WaitFor(Function() docs.Tree.Items.Count = 2))
                Assert.All(docs.Tree.Items.Cast(Of ListViewItem)(), Sub(i) Assert.Equal("Minta Mária (1950.01.01)", i.SubItems(0).Text))
                docs.Tree.Items(0).Selected = True
                ' Yes confirms the send question raised by BtnAdd.
                Dialogs.Answer(DialogResult.Yes)
                Press(docs, "BtnAdd")
                Assert.True(Dialogs.WaitFor(Function() server.Submissions.Any(Function(x) x.@Type = "DS")))
                ' The sent Document element carries the document as RTF in its text attribute.
                ' Loading that into a RichTextBox yields the plain text that is checked.
                Using text As New RichTextBox With {.Rtf = server.Submissions.Single(Function(x) x.@Type = "DS").Element("Record").Element("Document").@text}
                    Assert.Contains("Igazolom, hogy Minta Mária", text.Text)
                End Using
                ' The window shows the sent state and works again.
                Assert.True(Dialogs.WaitFor(Function() docs.Enabled AndAlso docs.Tree.Items.Cast(Of ListViewItem)().Count(Function(i) i.SubItems(5).Text = "Beküldve") = 1))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD19_CytologyEBeutalo_SendsTheChosenRequestToTheCytologist()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Using server = StandIn(MintaMaria)
                ' The cytology laboratory the requests go to, as the settings store it.
                App.DBConn.RunSqlCmd("INSERT INTO Config (ConfigPar, ResourceName, Version) VALUES ('CYTOHIS', '654321001', 654321)")
                Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
                ' A cytology request written on an exam sheet, as the sheet stores it.
                Dim sheet = App.DBConn.RunSqlAddRecord("VizsgalatiLap", 1, Today.ToString("yyMMdd") & "101", root, 0, "<Record />")
                App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, ExtraID) VALUES ({sheet}, {root}, 'VizsgalatiLap', '{Today:yyyyMMdd}', 0)")
                App.DBConn.RunSqlAddRecord("OnkoCyt", 1, "", sheet, sheet, $"<Record MINTA=""{Today:yyyy.MM.dd}"" AZON=""17"" ORVOS=""12345"" />")
                ' The Report record holds the request form's RTF. The Dokumentumok row ties it to
                ' the root and to the sheet as parent, with FormDataRecID still 0.
                Dim rep = App.DBConn.RunSqlAddRecord("Report", 1, "Cytológiai kérőlap", root, sheet, "<Record text=""{\rtf1 Kérőlap}"" />")
                Dim doc = App.DBConn.DBClient.RunSqlCmdID("INSERT INTO Dokumentumok (Root, Parent, ReportRecordID, FormDataRecID, ReportName, ReportVersion, DocType, Description, Status, Created, LastUpdated) VALUES (@R, @P, @Rep, 0, 'rtf_cyto14', 1, 'Cytológiai kérőlap', 'Kérőlap', 0, @T, @T)",
                                                          "@R", root, "@P", sheet, "@Rep", rep, "@T", Date.Now)
                SignIn(md.MainMenu)
                Click(md.MainMenu, "Btn0106")
                Dim naplo = CType(App.AppForms.OnkocytNaplo, telroZo.Nucleus.Common.Naplo)
                ' The log fills in the background, and its single row is the request created
                ' above.
                Assert.True(Dialogs.WaitFor(Function() naplo.Grid.Rows.Count = 1))
                naplo.Grid.Rows(0).Selected = True
                ' Yes confirms the question asked before sending.
                Dialogs.Answer(DialogResult.Yes)
                PressCaption(naplo, "eBeutalók küldése")
                Assert.True(Dialogs.WaitFor(Function() server.Submissions.Any(Function(x) x.@Type = "BS")))
                ' Sending sets the document's FormDataRecID, which started at 0, to a data record
                ' that holds the BNO code. The nested query reads that ID back.
                Assert.Contains("BNO=""Z1240""", App.DBConn.GetDataXML($"ID={App.DBConn.RunScalarQry($"SELECT FormDataRecID FROM Dokumentumok WHERE ID={doc}")}"))
                ' The start message is checked only after the submission wait, once the send has
                ' visibly begun.
                Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A vizsgálatkérő lapok EESZT-be való beküldése elindult!"))
            End Using
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

End Class
