Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Friend Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)

    ''' <summary>
    ''' The type whose licence GetLicense last granted; the renewal timer checks it.
    ''' </summary>
    Private Shared mGrantedType As Type

    ''' <summary>
    ''' Reads the licence file beside the type's assembly ({type}.lic), checks its signature,
    ''' loads it and checks its key against this machine, then needs an active saved LicenseState.
    ''' Gives no licence when one of these fails, or LicenseException when allowExceptions.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Dim cache As New KeyCache
        If CheckLicense(type, cache) Then
            mGrantedType = type
            If LicenseCheckTimer._renewalTimer Is Nothing Then
                LicenseCheckTimer._renewalTimer = New Threading.Timer(AddressOf LicenseCheckTimer.OnTimerCallback, Nothing, 60000, 60000)
            End If
            Return New ActivationLicense(cache.Message)
        End If
        If allowExceptions Then Throw New LicenseException(type, instance, "No licence can be granted for " & type.FullName)
        Return Nothing
    End Function

    Private Shared Function CheckLicense(ByVal type As Type, ByVal cache As KeyCache) As Boolean
        Try
            Dim data As Byte() = ReadFileBytes(Path.Combine(Path.GetDirectoryName(StringResources.StringTable.GetAssemblyLocation(type.Assembly)), type.FullName & ".lic"))
            If Not KeyCache.ValidateLicense(data) OrElse Not cache.LoadLicense(data) Then Return False
            Dim s1, v1, h1, v2, h2, s2 As Boolean
            If Not CheckKeyAllowance(cache.Option09, cache, s1, v1, h1, v2, h2, s2) Then Return False
            Return IsActive(LoadSavedState(type))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The saved copy with the highest Revision, from the registry, the files and the folders.
    ''' </summary>
    Private Shared Function LoadSavedState(ByVal type As Type) As LicenseState
        Dim state As LicenseState = Nothing
        LoadRegistryStates(state, Nothing, True)
        LoadFileStates(state, Nothing, True)
        LoadStateFromAllLocations(state, type, Nothing)
        Return state
    End Function

    Private Shared Function IsActive(ByVal state As LicenseState) As Boolean
        Return state IsNot Nothing AndAlso state.IsActive AndAlso state.MinDate <= Today AndAlso Today <= state.ExpiryDate
    End Function

    ''' <summary>
    ''' The condition of the renewal timer: a licence has been granted in this process.
    ''' </summary>
    Private Shared ReadOnly Property XF2fyGY23H As Boolean
        Get
            Return mGrantedType IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The renewal timer's check: the granted licence is dropped when its saved state is no longer
    ''' active; otherwise, when saveState, the newest copy is written back to every location.
    ''' </summary>
    Private Shared Sub RwD50pVm7p(ByVal saveState As Boolean)
        Dim state As LicenseState = LoadSavedState(mGrantedType)
        If Not IsActive(state) Then
            mGrantedType = Nothing
        ElseIf saveState Then
            ActivationLicenseProvider.SaveState(state, mGrantedType, True, Nothing)
        End If
    End Sub

    Private Class ActivationLicense
        Inherits License

        Private ReadOnly mKey As String

        Friend Sub New(ByVal key As String)
            mKey = key
        End Sub

        Public Overrides ReadOnly Property LicenseKey As String
            Get
                Return mKey
            End Get
        End Property

        Public Overrides Sub Dispose()
        End Sub
    End Class

#Region " keys "
    ''' <summary>
    ''' Six 4-character groups from this machine, for Option00, Option01, Option02, ShowNotes,
    ''' AllowRenewal and Option03 in that order; a group whose option is off is 0000. With
    ''' separators the key is 29 characters long.
    ''' </summary>
    Friend Shared Function BuildFullKey(ByVal o1 As Boolean, ByVal o2 As Boolean, ByVal notes As Boolean, ByVal renewal As Boolean, ByVal o0 As Boolean, ByVal o3 As Boolean, ByVal separators As Boolean) As String
        Return BuildKey(0, {o0, o1, o2, notes, renewal, o3}, separators)
    End Function

    ''' <summary>
    ''' As BuildFullKey, from the facts that an update of the system or the runtime leaves alone.
    ''' </summary>
    Friend Shared Function BuildReducedKey(ByVal o1 As Boolean, ByVal o2 As Boolean, ByVal notes As Boolean, ByVal renewal As Boolean, ByVal o0 As Boolean, ByVal o3 As Boolean, ByVal separators As Boolean) As String
        Return BuildKey(1, {o0, o1, o2, notes, renewal, o3}, separators)
    End Function

    ''' <summary>
    ''' As BuildReducedKey, without the user and the system folder.
    ''' </summary>
    Friend Shared Function BuildBaseKey(ByVal o1 As Boolean, ByVal o2 As Boolean, ByVal notes As Boolean, ByVal renewal As Boolean, ByVal o0 As Boolean, ByVal o3 As Boolean, ByVal separators As Boolean) As String
        Return BuildKey(2, {o0, o1, o2, notes, renewal, o3}, separators)
    End Function

    ''' <summary>
    ''' One hash of all six full facts, cut into six groups.
    ''' </summary>
    Friend Shared Function BuildChecksumKey() As String
        Dim hex As String = HashHex(String.Join("|", Enumerable.Range(0, 6).Select(Function(g) MachineFact(0, g))))
        Return String.Join("-", Enumerable.Range(0, 6).Select(Function(g) hex.Substring(g * 4, 4)))
    End Function

    ''' <summary>
    ''' The Option02 (system) group of a reduced key stands for the full one.
    ''' </summary>
    Friend Shared Function IsAlternateOption02Code(ByVal code As String) As Boolean
        Return code = HashHex(MachineFact(1, 2)).Substring(0, 4)
    End Function

    ''' <summary>
    ''' The AllowRenewal (runtime) group of a reduced key stands for the full one.
    ''' </summary>
    Friend Shared Function IsAlternateRenewalCode(ByVal code As String) As Boolean
        Return code = HashHex(MachineFact(1, 4)).Substring(0, 4)
    End Function

    Private Shared Function BuildKey(ByVal level As Integer, ByVal options As Boolean(), ByVal separators As Boolean) As String
        Return String.Join(If(separators, "-", ""), Enumerable.Range(0, 6).Select(Function(g) If(options(g), HashHex(MachineFact(level, g)).Substring(0, 4), "0000")))
    End Function

    ''' <summary>
    ''' The fact of this machine behind key group g at level 0 (full), 1 (reduced) or 2 (base).
    ''' </summary>
    Private Shared Function MachineFact(ByVal level As Integer, ByVal g As Integer) As String
        Dim machine As String = Environment.MachineName & ":"
        Select Case g
            Case 0 : Return machine
            Case 1 : Return machine & If(level < 2, Environment.UserName, "")
            Case 2 : Return machine & If(level = 0, Environment.OSVersion.VersionString, Environment.OSVersion.Platform.ToString())
            Case 3 : Return machine & Environment.ProcessorCount
            Case 4 : Return machine & If(level = 0, Environment.Version.ToString(), Environment.Version.Major.ToString())
            Case Else : Return machine & Environment.Is64BitOperatingSystem & If(level < 2, Environment.SystemDirectory, "")
        End Select
    End Function

    Private Shared Function HashHex(ByVal text As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
        End Using
    End Function
#End Region

#Region " signature "
    Friend Class KeyPart
        Friend ReadOnly Bytes As Byte()

        Friend Sub New(ByVal bytes As Byte())
            Me.Bytes = bytes
        End Sub
    End Class

    ''' <summary>
    ''' An RSA key: its public parts, and its private parts when they are known.
    ''' </summary>
    Friend Class PublicKeyStore
        Friend ReadOnly KeySize As Integer
        Friend Exponent, Modulus, P, Dp, Q, Dq, U, D As KeyPart

        Friend Sub New(ByVal keySize As Integer)
            Me.KeySize = keySize
        End Sub
    End Class

    ''' <summary>
    ''' The RSA public key of the given size in keyText, an RSAKeyValue XML text.
    ''' </summary>
    Friend Shared Function hopTRgqoSN(ByVal keyText As String, ByVal bits As Integer) As PublicKeyStore
        If keyText Is Nothing Then Throw New ArgumentNullException("keyText")
        Using rsa As RSA = RSA.Create()
            rsa.FromXmlString(keyText)
            Dim parts As RSAParameters = rsa.ExportParameters(False)
            If parts.Modulus.Length * 8 <> bits Then Throw New CryptographicException("Key size is not " & bits)
            Return New PublicKeyStore(bits) With {.Exponent = New KeyPart(parts.Exponent), .Modulus = New KeyPart(parts.Modulus)}
        End Using
    End Function

    ''' <summary>
    ''' True when signature is the key's RSA signature (SHA-256, PKCS#1 v1.5) of data.
    ''' </summary>
    Friend Shared Function VerifySignature(ByVal key As PublicKeyStore, ByVal data As Byte(), ByVal signature As Byte()) As Boolean
        If key Is Nothing OrElse key.Modulus Is Nothing OrElse key.Exponent Is Nothing Then Return False
        Using rsa As RSA = RSA.Create()
            rsa.ImportParameters(New RSAParameters With {.Modulus = key.Modulus.Bytes, .Exponent = key.Exponent.Bytes})
            Return rsa.VerifyData(data, signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        End Using
    End Function
#End Region

#Region " storage "
    ''' <summary>
    ''' The state text saved in folder under the postfix's name; Nothing when there is none.
    ''' </summary>
    Friend Shared Function ReadFolderState(ByVal folder As String, ByVal postfix As String) As String
        Dim file As String = Path.Combine(folder, postfix)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    Friend Shared Sub WriteFolderState(ByVal folder As String, ByVal postfix As String, ByVal data As String)
        IO.File.WriteAllText(Path.Combine(folder, postfix), data)
    End Sub

    ''' <summary>
    ''' The file's bytes; Nothing when there is no such file.
    ''' </summary>
    Friend Shared Function ReadFileBytes(ByVal file As String) As Byte()
        Return If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
    End Function
#End Region

End Class
End Namespace
