Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        ''' <summary>
        ''' The patient IDs (registration roots) known to the old patient search
        ''' (AppConfig.UseOldSearchMode); the code keeps it up to date when a patient's root
        ''' changes.
        ''' </summary>
        Public ReadOnly Property Betegek As New List(Of Long)

        ''' <summary>
        ''' The name of the exam sheet form: the ResourceName of Config 'VizsgalatiLap' ("" when
        ''' the row is missing). Its version is <see cref="VizsgLapVersion"/>.
        ''' </summary>
        Public ReadOnly Property VizsgLapName As String
            Get
                If DBConn Is Nothing Then Return ""
                Return New ConfigPar("VizsgalatiLap").Resource
            End Get
        End Property

        ''' <summary>
        ''' A new register number (the next value of the series REGISZTERSZAM, written as five
        ''' digits by the callers); 0 when no number could be made.
        ''' </summary>
        Public Function NewRegiszter() As Integer
            If DBConn Is Nothing Then Return 0
            Return DBConn.GetNewSerieNum("REGISZTERSZAM")
        End Function

        ''' <summary>
        ''' The TAJ number of the patient as the personal data hold it (SzemAdatok TAJSZAM, as
        ''' written, spaces included); "" when there is none.
        ''' </summary>
        ''' <param name="root">The patient's root (registration) ID.</param>
        Public Function GetTAJ(root As Long) As String
            If DBConn Is Nothing OrElse root <= 0 Then Return ""
            Dim xml = DBConn.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND RecordType='SzemAdatok'", "@Root", root)
            If xml Is Nothing OrElse IsDBNull(xml) Then Return ""
            Return XmlAttr(CStr(xml), "TAJSZAM")
        End Function

        ''' <summary>
        ''' True when the card (Data record <paramref name="recordID"/>) is already registered in
        ''' Kartonok.
        ''' </summary>
        Public Function IsKartonExists(recordID As Long) As Boolean
            If DBConn Is Nothing Then Return False
            Dim v = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) 1 FROM Kartonok WHERE RecordID=@ID", "@ID", recordID)
            Return v IsNot Nothing AndAlso Not IsDBNull(v)
        End Function

        ''' <summary>
        ''' The card (Kartonok RecordID) of the patient's latest case of the given type that is
        ''' still open: closing a case sets Status bit 2 and may write DateClose. 0 when there is
        ''' none.
        ''' </summary>
        ''' <param name="root">The patient's root ID.</param>
        ''' <param name="caseType">The card type, e.g. "FIZIO1".</param>
        Public Function GetOpenCase(root As Long, caseType As String) As Long
            If DBConn Is Nothing Then Return 0
            Dim v = DBConn.DBClient.RunParametricScalar("SELECT TOP(1) RecordID FROM Kartonok WHERE Root=@Root AND Type=@Type AND (Status & 2)=0 AND (DateClose IS NULL OR DateClose='') ORDER BY DateOpen DESC, RecordID DESC",
                                                        "@Root", root, "@Type", caseType)
            Return If(v Is Nothing OrElse IsDBNull(v), 0L, Convert.ToInt64(v))
        End Function

        ''' <summary>
        ''' The consultation (rendelés) of a practice as the practice choice lists show it:
        ''' "Azonosito - Rendeles (Telepules, Cimsor)"; "" when the practice has no provider record.
        ''' </summary>
        ''' <param name="praxis">The practice number (the provider record's Version, a card's ExtraID).</param>
        Public Function GetRendeles(praxis As Integer) As String
            If DBConn Is Nothing Then Return ""
            Dim xml = DBConn.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE RecordType='Szolgltato' AND Version=@Prx", "@Prx", praxis)
            If xml Is Nothing OrElse IsDBNull(xml) OrElse CStr(xml) = "" Then Return ""
            Dim s As New Szolgaltato(praxis, CStr(xml))
            Return $"{s.Azonosito} - {s.Rendeles} ({s.Telepules}, {s.Cimsor})"
        End Function

        ''' <summary>
        ''' The health-care provider of a practice, shown on the cards of a practice group; the
        ''' same text as <see cref="GetRendeles"/>.
        ''' </summary>
        Public Function GetEuSzolg(praxis As Integer) As String
            Return GetRendeles(praxis)
        End Function

        ''' <summary>An attribute of the record element of a Data XML; "" when missing or unreadable.</summary>
        Friend Shared Function XmlAttr(xml As String, name As String) As String
            If String.IsNullOrEmpty(xml) Then Return ""
            Try
                Dim a = XDocument.Parse(xml).Root?.Attribute(name)
                Return If(a Is Nothing, "", a.Value)
            Catch
                Return ""
            End Try
        End Function

    End Class

End Namespace
