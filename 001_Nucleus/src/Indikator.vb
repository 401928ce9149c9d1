' Shows a list of patients with a status marker per indicator, where each status is packed into
' two bits of one integer read from the database. The Load handler builds the columns for either
' the child or the adult practice. UpdateIndikaciok then fills rows whose indicator cells line up
' with those columns. Both branch on the same IsChildPraxis flag, so the column order and the bit
' order must stay in step. Rows are loaded once, on first activation, and clicking a column header
' shows a markup description of that indicator in Descr, keyed by the same column indices.
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus

Public Class Indikator
    ''' <summary>
    ''' Shared application object captured when the form is created. Its IsChildPraxis flag picks
    ''' the column layout, the number of decoded indicators and the description set, so all three
    ''' handlers must see the same value.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    ''' <summary>
    ''' Set only after the first UpdateIndikaciok run returns in Indikator_Activated, so later
    ''' activations do not reload the list.
    ''' </summary>
    Private _Init As Boolean = False

    ''' <summary>
    ''' Builds the columns before any rows exist. Widths are fractions of the list width at load
    ''' time: a 1000 pixel list gives 350 for the name, 120 for TAJ and 50 per visible indicator,
    ''' 920 in total for either practice type.
    ''' </summary>
    Private Sub Indikator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Child layout has columns 0 and 1 plus nine indicator columns at indices 2 to 10,
        ' matching IndMax = 10 in UpdateIndikaciok and the Case 2 to 10 descriptions.
        If NucleusApp.IsChildPraxis
            IndikatorList.Columns.Add("Név (Szül.idő)", CInt(IndikatorList.Width * 0.35), HorizontalAlignment.Left)
            IndikatorList.Columns.Add("TAJ szám", CInt(IndikatorList.Width * 0.12), HorizontalAlignment.Left)
            IndikatorList.Columns.Add("Meningococcus oltás (2-11hó)", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Meningococcus oltás (12-24hó)", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Colecalciferol adása", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Anyatejes táplálásban", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Szűrések", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Anaemia szűrés", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("5 éves szűrővizsgálat", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Vérzsír tükör*", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Túlsúlyos gondozás*", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
        Else
            ' Adult layout has eleven indicator columns at indices 2 to 12, matching IndMax = 12.
            IndikatorList.Columns.Add("Név (Szül.idő)", CInt(IndikatorList.Width * 0.35), HorizontalAlignment.Left)
            IndikatorList.Columns.Add("TAJ szám", CInt(IndikatorList.Width * 0.12), HorizontalAlignment.Left)
            IndikatorList.Columns.Add("Influenza oltás", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Mammográfia", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("CV kockázat felm.", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            ' The two blood pressure columns are added with zero width, so they still take data
            ' and keep later indices aligned (Kreatinin stays at 7) but do not show. ColumnClick
            ' has no case for 5 or 6.
            IndikatorList.Columns.Add("Magas vny 45-54", 0, HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Magas vny 55-69", 0, HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Kreatinin", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Lipid szint", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Hyperuricaemia szűrése", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Ischémia gongozás", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Hgb1AC", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
            IndikatorList.Columns.Add("Mikroalbumin", CInt(IndikatorList.Width * 0.05), HorizontalAlignment.Center)
        End If
        ' The selection highlight is not drawn while the list does not have focus.
        IndikatorList.HideSelection = True
        IndikatorList.EnableSortOnColumnClick()
    End Sub

    ''' <summary>
    ''' Reloads all rows from the database. It is called from Indikator_Activated, after Load has
    ''' created the columns, because the colouring below indexes subitems up to IndMax.
    ''' </summary>
    Private Sub UpdateIndikaciok()
        ' Only patients whose Indikacio is above zero come back, so patients with no flag set, and
        ' NULL values, which fail the comparison, get no row. Rows are ordered by RecordKey, the
        ' text shown in the name column.
        Dim Dtbl = NucleusApp.DBConn.RunSqlToTable(
            "SELECT D.RecordKey, T.TAJ, T.Indikacio " &
            "FROM TAJ T " &
            "INNER JOIN Data D ON T.Root=D.ROOT AND D.RecordType='SzemAdatok' " &
            "AND T.Indikacio>0 ORDER BY D.RecordKey")
        ' Adat holds 13 cells (indices 0 to 12), enough for the adult layout. It is reused for
        ' every row, but each index from 0 to IndMax is rewritten per row, so no value carries
        ' over from the previous patient into a visible column.
        Dim Adat(12) As String, I, IndErt, IndMax As Integer, LVI As ListViewItem
        ' IndMax is the last indicator column index created in Load: 10 for the 11 child columns,
        ' 12 for the 13 adult columns.
        If NucleusApp.IsChildPraxis
            IndMax = 10
        Else
            IndMax = 12
        End If
        ' When the query gives no table, the rows already in the list are left as they are.
        If Not (Dtbl Is Nothing) Then
            ' Updates and layout are suspended while the list is cleared and refilled, so it
            ' repaints once at the end.
            IndikatorList.BeginUpdate()
            IndikatorList.SuspendLayout()
            IndikatorList.Items.Clear()
            For Each Rec As DataRow In Dtbl.Rows
                ' Column 0 shows RecordKey and column 1 the TAJ value, both as text.
                Adat(0) = Rec(0).ToString
                Adat(1) = Rec(1).ToString
                ' CInt needs a numeric value here; the query's greater-than-zero filter keeps NULL
                ' rows out.
                IndErt = CInt(Rec(2))
                I = 3
                For J As Integer = 2 To IndMax 'Az adatbázisban elsőként még 4-gyel lett jelölve!!! Átírva ATKISS-kompatibilitás miatt!!!
                    ' Both bits set gives "+", exactly one bit gives "!", and no bits give an
                    ' empty cell. For example, IndErt = 7 yields "+" for column 2 (7 And 3 = 3),
                    ' "!" for column 3 (7 And 12 = 4) and empty cells from column 4 on.
                    If ((IndErt And I) = I) Then
                        Adat(J) = "+"
                    ElseIf ((IndErt And I) > 0) Then
                        Adat(J) = "!"
                    Else
                        Adat(J) = ""
                    End If
                    I *= 4
                Next
                ' Per-cell colours only take effect when UseItemStyleForSubItems is False;
                ' otherwise the item style overrides the subitem colours.
                LVI = New ListViewItem(Adat) With {
                    .UseItemStyleForSubItems = False
                }
                ' "!" cells turn red and "+" cells green. Every indicator cell gets white text,
                ' which only matters on the coloured ones since empty cells have no text.
                For J As Integer = 2 To IndMax
                    If LVI.SubItems(J).Text = "!" Then
                        LVI.SubItems(J).BackColor = Color.Red
                    ElseIf LVI.SubItems(J).Text = "+" Then
                        LVI.SubItems(J).BackColor = Color.Green
                    End If
                    LVI.SubItems(J).ForeColor = Color.White
                Next
                IndikatorList.Items.Add(LVI)
            Next
            ' Layout and drawing resume in reverse order of suspension. The table is then cleared
            ' and disposed, as nothing uses it after the rows are built.
            IndikatorList.ResumeLayout()
            IndikatorList.EndUpdate()
            Dtbl.Clear()
            Dtbl.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Shows the description of the clicked indicator in Descr as markup text with bold, line break
    ''' and font tags. The case numbers are column indices from Load, so inserting or moving a
    ''' column there means renumbering these cases. Name, TAJ and any column without a case clear
    ''' the text.
    ''' </summary>
    Private Sub IndikatorList_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles IndikatorList.ColumnClick
        If NucleusApp.IsChildPraxis
            ' The child branch has a case for each of the nine indicator columns, 2 to 10.
            Select Case e.Column
                Case 2 'Meningokokk oltás 1.
                    Descr.Text = "<b>Meningococcus elleni védőoltás I.</b>" &
                                 "<br/>Célcsoport:  a szolgáltatóhoz bejelentkezett 2-11 hónapos gyermekek." &
                                 "<br/>Számítás: (a beoltott és lejelentett <font color=""Blue"">[B300-as jelentés, OENO 43594,43601]</font> 2-11 hónapos gyermekek száma)/célcsoport * 100"
                Case 3 'Meningokokk oltás 2.
                    Descr.Text = "<b>Meningococcus elleni védőoltás II.</b>" &
                                 "<br/>Célcsoport:  a szolgáltatóhoz bejelentkezett 12-24 hónapos gyermekek." &
                                 "<br/>Számítás: (a beoltott és lejelentett <font color=""Blue"">[B300-as jelentés, OENO 43594,43601]</font> 12-24 hónapos gyermekek száma)/célcsoport * 100"
                Case 4 'Colecalciferol adása
                    Descr.Text = "<b>Colecalciferol készítmény adása</b>" &
                                 "<br/>Célcsoport: 3 éves kor alatti gyermekek." &
                                 "<br/>Számítás: (azon 3 év alatti gyermekek akik számára az elmúlt 12 hónapban legalább 1 alkalommal váltottak ki Colecalciferol <font color=""Blue"">[TTT:230814245,210900238]</font> készítményt)/célcsoport * 100"
                Case 5 'Anyatejes táplálás
                    Descr.Text = "<b>Kizárólag anyatejes táplálásban részesült csecsemők aránya</b>" &
                                 "<br/>Célcsoport: 6 hónapos kor alatti csecsemők." &
                                 "<br/>Számítás: (azon 4 hónaposnál fiatalabb csecsemők, akik a megelőző 4 hónapban maximum 1 alkalommal váltottak ki <font color=""Blue"">V06C ATC kódot</font> tartalmazó anyatej helyettesítő és/vagy hipoallergén speciális gyógyászati célra szánt tápszert)/célcsoport * 100"
                Case 6 'Szűrőjellegű vizsgálatok
                    Descr.Text = "<b>Szűrővizsgálatok végzése I.</b>" &
                                 "<br/>Célcsoport: 6 éves kor alatti gyermekek." &
                                 "<br/>Számítás: (szűrt és megfelelően lejelentett <font color=""Blue"">[B300-as jelentésben 010,020,030,040,045,050,060,070,080,090 kódok]</font> 6 év alatti gyermekek száma)/célcsoport * 100"
                Case 7 'Anaemia szűrése
                    Descr.Text = "<b>Anaemia szűrés</b>" &
                                 "<br/>Célcsoport: 10-18 éves lányok." &
                                 "<br/>Számítás: (azon 10-18 éves lányok száma akiknek a megelőző 24 hónapban legalább 1 alkalommal anaemia szűrésen vettek részt)/célcsoport * 100" &
                                 "<br/><font color=""Blue"">A labor által jelentendő, elfogadott OENO kódok: 28011,28012,28013,28014,28040,28041.</font>"
                Case 8 'Szűrőjellegű vizsgálatok 5 éves kor
                    Descr.Text = "<b>Szűrővizsgálatok 5 éves korban</b>" &
                                 "<br/>Célcsoport: 5 éves kort betöltő gyermekek." &
                                 "<br/>Számítás: (szűrt és megfelelően lejelentett <font color=""Blue"">[B300-as jelentésben szereplő 010 kód!]</font> 5 éves gyermekek száma)/célcsoport * 100"
                Case 9 'Túlsúlyos gyermekek lipidszintje
                    Descr.Text = "<b>Vérzsír-tükör vizsgálat a túlsúlyos gyermekek körében (2023.07.01.-től nincs követve)</b>" &
                                 "<br/>Célcsoport: azok a gyermekek, akik esetében a megelőző 12 hónapban legalább egy alkalommal a B300-as jelentésben szerepelt BNO E65-E68 kód." &
                                 "<br/>Számítás: (azon túlsúlyos gyermekek száma, akiknél a megelőző 12 hónapban legalább egy alkalommal végeztek vérzsír-tükör vizsgálatot)/célcsoport * 100" &
                                 "<br/><font color=""Blue"">A labor által jelentendő, elfogadott OENO kódok: 2142A,21420,21422,21411,42146,42147,42148,42149.</font>"
                Case 10 'Túlsúlyos gyermekek gondozása
                    Descr.Text = "<b>Túlsúlyos gyermekek gondozása (2023.07.01.-től nincs követve)</b>" &
                                 "<br/>Célcsoport: azok a gyermekek, akik esetében a megelőző 12 hónapban legalább egy alkalommal a B300-as jelentésben szerepelt BNO E65-E68 kód." &
                                 "<br/>Számítás: (azon túlsúlyos gyermekek száma, akiknek a megelőző 12 hónapban legalább négy alkalommal van a B300-as jelentésben is beküldött megjelenése)/célcsoport * 100"
                Case Else
                    Descr.Text = ""
            End Select
        Else
            ' In the adult branch, columns 5 and 6, the zero-width blood pressure columns, have no
            ' case and fall to Case Else.
            Select Case e.Column
                Case 2 'Influenza oltás
                    Descr.Text = "<b>Influenza elleni védőoltás</b>" &
                                 "<br/>Célcsoport: 60-éven felettiek." &
                                 "<br/>Számítás: (az elmúlt 12 hónapban védőoltásban részesített és lejelentett <font color=""Blue"">[B300-as jelentés, OENO 43591,43592]</font> 60 év felettiek száma)/célcsoport * 100"
                Case 3 'Mammográfia
                    Descr.Text = "<b>Mammográfia</b>" &
                                 "<br/>Célcsoport: 45-65 éves nők." &
                                 "<br/>Számítás: (az elmúlt 2 évben mammográfiás szűrésen átesettek száma)/célcsoport * 100" &
                                 "<br/><font color=""Blue"">A szakrendelő által jelentendő, elfogadott OENO kódok: 42400,31930,31931,31932,31933,31934,31936,31937.</font>"
                Case 4 'Szűrőjellegű vizsgálatok CVD
                    Descr.Text = "<b>Szűrővizsgálatok végzése (CV kockázatkezelés)</b>" &
                                 "<br/>Célcsoport: 65 év felettiek." &
                                 "<br/>Számítás: (az elmúlt évben CV kovkázatra szűrt, és lejelentett <font color=""Blue"">[B300-as jelentésben 216-os szűrés kód]</font> 65 éven felettiek száma)/célcsoport * 100"
                Case 7 'Kreatinin
                    Descr.Text = "<b>Kreatinin vizsgálat</b>" &
                                 "<br/>Célcsoport: a bejelentkezett magas vérnyomásban szenvedő biztosítottak (akik a megelőző 12 hónapban legalább 4 alkalommal váltottak ki vérnyomáscsökkentő gyógyszert <font color=""Blue"">[ATC C02,C03,C07,C08,C09,C10BX kódcsoportok]</font>) ." &
                                 "<br/>Számítás: (a célcsoportban lévő, az elmúlt 12 hónapban szérum kreatininszint meghatározásban részesítettek száma)/célcsoport * 100" &
                                 "<br/><font color=""Blue"">A labor által jelentendő, elfogadott OENO kódok: 21141,21143,22111,42162,42164,42165.</font>"
                Case 8 'lipidszint
                    Descr.Text = "<b>Lipid szint vizsgálat</b>" &
                                 "<br/>Célcsoport: a bejelentkezett magas vérnyomásban vagy diabetesben szenvedő biztosítottak (akik a megelőző 12 hónapban legalább 4 alkalommal váltottak ki vérnyomáscsökkentő vagy inzulinkészítményt <font color=""Blue"">[ATC A10 vagy C02,C03,C07,C08,C09,C10BX kódcsoportok]</font>)." &
                                 "<br/>Számítás: (a célcsoportban lévő, az elmúlt 12 hónapban lipid szint meghatározásban részesítettek száma)/célcsoport * 100" &
                                 "<br/><font color=""Blue"">A labor által jelentendő, elfogadott OENO kódok: 2142A,21420,21422,42146,42147,42148,42149,21411.</font>"
                Case 9 'Hyperuricaemia
                    Descr.Text = "<b>Hyperuricaemia szűrése</b>" &
                                 "<br/>Célcsoport: a bejelentkezett magas vérnyomásban vagy diabetesben szenvedő biztosítottak (akik a megelőző 12 hónapban legalább 4 alkalommal váltottak ki vérnyomáscsökkentő vagy inzulinkészítményt <font color=""Blue"">[ATC A10 vagy C02,C03,C07,C08,C09,C10BX kódcsoportok]</font>)." &
                                 "<br/>Számítás: (a célcsoportban lévő, az elmúlt 12 hónapban hyperuricaemia laborvizsgálatokon részt vettek száma)/célcsoport * 100" &
                                 "<br/><font color=""Blue"">A labor által jelentendő, elfogadott OENO kódok: 21130,22160.</font>"
                Case 10 'ischémia
                    Descr.Text = "<b>Ischaemiás szívbetegek gyógyszeres kezelésének megfelelősége (béta-blokkoló)</b>" &
                                 "<br/>Célcsoport: azon betegek, akik acut myocardialis infarctuson (AMI) <font color=""Blue"">[BNO I21,I22]</font> és/vagy coronaria bypass műtéten (CABG) és/vagy szívkatéteres tágításon (PTCA) átestek." &
                                 "<br/>Számítás: (a megelőző 12 hónapban legalább négyszer béta-blokkolót <font color=""Blue"">[ATC C07]</font> kiváltók száma)/célcsoport * 100"
                Case 11 'Hgb1AC
                    Descr.Text = "<b>Haemoglobin A1c vizsgálat</b>" &
                                 "<br/>Célcsoport: a bejelentkezett diabetes mellitusban szenvedő biztosítottak, akik a megelőző 12 hónapban legalább 4 alkalommal váltottak ki inzulinkészítményt <font color=""Blue"">[ATC A10 kódcsoport]</font>)." &
                                 "<br/>Számítás: (a célcsoportban lévő, az elmúlt 12 hónapban Hb1Ac vizsgálaton átesttek száma)/célcsoport * 100" &
                                 "<br/><font color=""Blue"">A labor által jelentendő, elfogadott OENO kódok: 28493,28494.</font>"
                Case 12 'Microalbumin
                    Descr.Text = "<b>Microalbumin meghatározás</b>" &
                                 "<br/>Célcsoport: a bejelentkezett diabetes mellitusban szenvedő biztosítottak, akik a megelőző 12 hónapban legalább 4 alkalommal váltottak ki inzulinkészítményt <font color=""Blue"">[ATC A10 kódcsoport]</font>)." &
                                 "<br/>Számítás: (a célcsoportban lévő, az elmúlt 12 hónapban vizelet microalbumin meghatározáson részt vevők száma)/célcsoport * 100" &
                                 "<br/><font color=""Blue"">A labor által jelentendő, elfogadott OENO kód: 22042.</font>"
                Case Else
                    Descr.Text = ""
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs on every activation of the form, but the list is loaded only the first time. _Init is
    ''' set only after UpdateIndikaciok returns, so if it throws, the flag stays False, the wait
    ''' cursor is not reset, and the next activation tries again.
    ''' </summary>
    Private Sub Indikator_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        If Not _Init Then
            Me.Cursor = Cursors.WaitCursor
            UpdateIndikaciok()
            Me.Cursor = Cursors.Arrow
            _Init = True
        End If
    End Sub


End Class
