Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The user logged in: a doctor (Data RecordType 'Orvos', key "PecsetSzam - Nev"), a nurse or
    ''' assistant (RecordType 'Nover', key the name), or a user of the Users table (access lists).
    ''' </summary>
    Public Class UserInfo
        ''' <summary>The user's practice number (1 unless the doctor record names another).</summary>
        Public Property Praxis As Integer = 1
        ''' <summary>0 no settings, 1 administrator (the practice's doctor), 2 doctor, 3 assistant.</summary>
        Public Property UserLevel As Integer
        ''' <summary>The doctor's data (empty for assistants).</summary>
        Public Property OrvosInfo As Orvos = New Orvos("", "")
        ''' <summary>Stamp number of the doctor an assistant works for ("" = none chosen).</summary>
        Public Property RepresentedOrvos As String = ""
        ''' <summary>The user's code: the stamp number, the Users code (type letter + code) or the nurse's name.</summary>
        Public Property Azonosito As String = ""
        ''' <summary>The user's name.</summary>
        Public Property Nev As String = ""
        ''' <summary>The ID of the user's record.</summary>
        Public Property UserID As Long

        ''' <summary>
        ''' Loads the user called <paramref name="name"/> ("PecsetSzam - Nev" or a nurse's name) from
        ''' the database. An unknown name gives a level 0 user with that name.
        ''' </summary>
        Public Sub New(name As String)
            name = If(name, "").Trim()
            Nev = name
            Azonosito = name
            If name = "" Then Return
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing Then Return
            Dim row = db.DBClient.RunSqlToRow("SELECT ID, RecordType, Version, XML FROM Data WHERE (RecordType='Orvos' OR RecordType='Nover') AND RecordKey=@Key ORDER BY Version", "@Key", name)
            If row IsNot Nothing Then
                UserID = CLng(row(0))
                If CStr(row(1)) = "Orvos" Then
                    SetDoctor(New Orvos(If(IsDBNull(row(3)), "", CStr(row(3)))), Not IsDBNull(row(2)) AndAlso CInt(row(2)) = 1)
                Else
                    UserLevel = 3
                End If
                Return
            End If
            ' Users of the access lists: "KOD - Name", KOD optionally led by the type letter.
            Dim kod = name.Split({" - "}, StringSplitOptions.None)(0).Trim()
            If kod.Length > 1 AndAlso Char.IsLetter(kod(0)) Then kod = kod.Substring(1)
            If Not db.IsTableExists("Users") Then Return
            row = db.DBClient.RunSqlToRow("SELECT UserType, UserKod, UserNev, RecId FROM Users WHERE RTRIM(UserKod)=@Kod AND Aktiv=1", "@Kod", kod)
            If row Is Nothing Then Return
            Dim type = CStr(row(0)).Trim()
            Azonosito = type & CStr(row(1)).Trim()
            Nev = CStr(row(2))
            UserID = CLng(row(3))
            If type = "O" Then
                OrvosInfo = New Orvos(CStr(row(1)).Trim(), Nev)
                UserLevel = 2
            Else
                UserLevel = 3
            End If
        End Sub

        ''' <summary>
        ''' The user made of a doctor's data; <paramref name="admin"/> makes it the administrator
        ''' (used when no users are defined and the practice's doctor is the user).
        ''' </summary>
        Public Sub New(doctor As Orvos, admin As Boolean)
            SetDoctor(If(doctor, New Orvos("", "")), admin)
        End Sub

        Private Sub SetDoctor(doctor As Orvos, admin As Boolean)
            OrvosInfo = doctor
            Azonosito = doctor.PecsetSzam
            Nev = doctor.Nev
            If doctor.Praxis > 0 Then Praxis = doctor.Praxis
            UserLevel = If(admin, 1, 2)
        End Sub

        ''' <summary>The key of the user's records: "Azonosito - Nev" for doctors, the name otherwise.</summary>
        Public Overrides Function ToString() As String
            Return If(UserLevel = 3 OrElse Azonosito = Nev, Nev, $"{Azonosito} - {Nev}")
        End Function
    End Class

End Namespace
