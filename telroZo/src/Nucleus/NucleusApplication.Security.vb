Imports System.Security.Cryptography
Imports System.Text

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        ''' <summary>
        ''' The public key of the licence issuer (RSA, XML form). Only the issuer holds the private
        ''' key that signs licences; this build ships none, so no key passes
        ''' <see cref="CheckLicence"/>.
        ''' </summary>
        Private Const LicenceIssuerKey As String = ""

        ''' <summary>
        ''' Checks the licence key of the installation against the loaded provider: the key must
        ''' be the issuer's RSA signature (Base64) over the provider's identifier, register number,
        ''' permit number and name. Without the issuer's key nothing passes, and the check never
        ''' accepts a key on any other ground.
        ''' </summary>
        ''' <param name="key">The licence key (AppConfig.LicKey).</param>
        ''' <returns>True only for a key signed by the issuer for this provider.</returns>
        Public Function CheckLicence(key As String) As Boolean
            If String.IsNullOrEmpty(key) OrElse String.IsNullOrEmpty(LicenceIssuerKey) Then Return False
            Dim s = SzolgaltatoAdatok
            If s Is Nothing Then Return False
            Try
                Dim signature = Convert.FromBase64String(key)
                Dim data = Encoding.UTF8.GetBytes($"{s.Azonosito}|{s.NyilvTartSzam}|{s.ANTSZEng}|{s.Nev}")
                Using rsa As New RSACryptoServiceProvider
                    rsa.FromXmlString(LicenceIssuerKey)
                    Return rsa.VerifyData(data, CryptoConfig.MapNameToOID("SHA256"), signature)
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Password hashes, stored credentials and the administrator passwords.
        ''' </summary>
        Public NotInheritable Class Security

            Private Sub New()
            End Sub

            ''' <summary>
            ''' The SHA-256 hash of <paramref name="input"/> in the given encoding, as Base64.
            ''' </summary>
            Public Shared Function GenerateHash(input As String, enc As Encoding) As String
                Using sha As SHA256 = SHA256.Create()
                    Return Convert.ToBase64String(sha.ComputeHash(If(enc, Encoding.UTF8).GetBytes(If(input, ""))))
                End Using
            End Function

            ''' <summary>
            ''' The user name and password stored for an outside service (Data row of RecordType
            ''' 'Password' with the service's name as RecordKey, XML "user|password"); the
            ''' practice's own row (Root = praxis) comes before the common one. Empty strings when
            ''' none is stored.
            ''' </summary>
            Public Shared Function GetCredentials(name As String, praxis As Integer) As Tuple(Of String, String)
                Dim db = NucleusApp.DBConn
                Dim value As Object = Nothing
                If db IsNot Nothing Then
                    value = db.DBClient.RunParametricScalar("SELECT TOP(1) XML FROM Data WHERE RecordType='Password' AND RecordKey=@Key AND Root=@Praxis", "@Key", If(name, ""), "@Praxis", praxis)
                    If value Is Nothing OrElse IsDBNull(value) Then value = db.DBClient.RunParametricScalar("SELECT TOP(1) XML FROM Data WHERE RecordType='Password' AND RecordKey=@Key", "@Key", If(name, ""))
                End If
                If value IsNot Nothing AndAlso Not IsDBNull(value) Then
                    Dim parts = CStr(value).Split("|"c)
                    If parts.Length = 2 Then Return Tuple.Create(parts(0), parts(1))
                End If
                Return Tuple.Create("", "")
            End Function

            ''' <summary>
            ''' The number of passwords stored for the user (RecordKey "PecsetSzam - Nev" or the
            ''' nurse's name); 0 when the user has none, -1 without a database.
            ''' </summary>
            Public Shared Function UserHasPassword(user As String) As Integer
                Dim db = NucleusApp.DBConn
                If db Is Nothing Then Return -1
                Dim n = db.DBClient.RunParametricScalar("SELECT Count(1) FROM Data WHERE RecordType='Password' AND RecordKey=@Key", "@Key", If(user, ""))
                If n Is Nothing OrElse IsDBNull(n) Then Return 0
                Return CInt(n)
            End Function

            ''' <summary>
            ''' Checks the system administrator's password against its hash in Config (AdminPWD).
            ''' </summary>
            Public Shared Function ValidateAdminPwd(pwd As String) As Boolean
                Return CheckStoredHash("AdminPWD", pwd)
            End Function

            ''' <summary>
            ''' Checks the local administrator's password against its hash in Config (LocalAdminPWD).
            ''' </summary>
            Public Shared Function ValidateLocalAdminPwd(pwd As String) As Boolean
                Return CheckStoredHash("LocalAdminPWD", pwd)
            End Function

            Private Shared Function CheckStoredHash(configPar As String, pwd As String) As Boolean
                If String.IsNullOrEmpty(pwd) OrElse NucleusApp.DBConn Is Nothing Then Return False
                Dim stored = NucleusApp.DBConn.GetConfig(configPar)
                Return Not String.IsNullOrEmpty(stored) AndAlso stored = GenerateHash(pwd, New UnicodeEncoding)
            End Function
        End Class

    End Class

End Namespace
