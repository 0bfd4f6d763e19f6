' Converts a set of license fields to and from an encrypted text form and checks a length-prefixed
' signed blob. LicenseState writes its fields as a pipe-delimited key/value string, encrypts it
' with a symmetric algorithm in CBC mode and returns Base64; LoadEncrypted reverses those steps
' and matches keys to fields. SerializationKeys supplies the key tokens both directions share, so
' text written by SaveEncrypted reads back only with the same key and IV bytes. KeyCache holds
' configuration defaults plus a signature check and a helper that reads length-prefixed byte runs.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Partial Friend Class SerializationKeys
        Friend Shared Label01 As String = "enterprise"
        Friend Shared Label02 As String = "evaluation"
        Friend Shared Label03 As String = " license key"
        Friend Shared Label04 As String = "No error"
        Friend Shared Label05 As String = "Invalid license data"
        Friend Shared Label06 As String = "Invalid license type"
        Friend Shared Label07 As String = "License is not bound to this machine"
        Friend Shared Label08 As String = "Permanent license required"
        Friend Shared Label09 As String = "Time limited license required"
        Friend Shared Label10 As String = "License is incompatible with current version"
        Friend Shared Label11 As String = "Evaluation license required"
        Friend Shared Label12 As String = "License is valid for a later time"
        Friend Shared Label13 As String = "License has expired"
        Friend Shared Label14 As String = "Property [%1] does not have a LicenseKey method"
        Friend Shared Label15 As String = "[%1] license(s) increase in ["
        Friend Shared Label16 As String = "] have expired"
        Friend Shared Label17 As String = "No license file found for the test project"
        Friend Shared Label18 As String = "[%1] days are left on the ["
        Friend Shared Label19 As String = "] license(s)"
        Friend Shared Label20 As String = "Add a NetworkServer license to the licensed object to use development time activation"
        Friend Shared Label21 As String = "Cannot use NetworkServer license if the licensed object is a NetClass"
        Friend Shared Label22 As String = "Cannot generate development time license with NetworkServer license"
        Friend Shared Label23 As String = "No ActiveXRequiresLicence method"
        Friend Shared Label24 As String = "Required ActiveXRequiresLicence() parameter not found"
        Friend Shared Label25 As String = "No FileListVersion method"
        Friend Shared Label26 As String = "Error converting skin"
        ''' <summary>
        ''' These tokens are the keys written into the serialized string, and LoadEncrypted compares
        ''' each even-position element against them. They are Shared and not ReadOnly, so a change
        ''' here or at runtime affects both writing and reading. Text saved with an old token then
        ''' loads with that field left at its default.
        ''' </summary>
        Friend Shared TierKey As String = "co"
        Friend Shared QuotaKey As String = "pr"
        Friend Shared RevisionKey As String = "dl"
        Friend Shared LevelKey As String = "mw"
        Friend Shared SerialKey As String = "sn"
        Friend Shared IssuedDateKey As String = "ci"
        Friend Shared ExpiryDateKey As String = "vb"
        Friend Shared OwnerKey As String = "nm"
        Friend Shared MinDateKey As String = "ed"
        Friend Shared IsActiveKey As String = "tv"
        Friend Shared CompanyKey As String = "cn"
        Friend Shared EmailKey As String = "sq"
        Friend Shared Label27 As String = "sd"
        Friend Shared Label28 As String = "sg"
    End Class

    ''' <summary>
    ''' Fields keep their initializers when the loaded string lacks their key, so a partial string
    ''' still yields usable values.
    ''' </summary>
    Friend Class LicenseState
        Friend IssuedDate As Date = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
        Friend ExpiryDate As Date = New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
        ''' <summary>
        ''' The default minimum date, 1700-01-01, is written as "17000101" by AppendValue.
        ''' </summary>
        Friend MinDate As Date = New Date(1700, 1, 1)
        Friend Tier As Integer
        Friend Quota As Integer
        Friend Revision As Integer = 1
        Friend Serial As UInt64
        Friend Level As Integer
        Friend Owner As String = ""
        Friend IsActive As Boolean = True
        Friend Company As String = ""
        Friend Email As String = ""

        ''' <summary>
        ''' Accumulates the plain text while SaveEncrypted runs and then holds its Base64 result;
        ''' AppendKey and AppendValue both write here.
        ''' </summary>
        Private buffer As String = ""
        ''' <summary>
        ''' c is the Base64 ciphertext, e the key and s the IV, in CreateDecryptor's order. Base64
        ''' decoding and decryption run outside the Try, so malformed Base64, a wrong key or bad
        ''' padding throws to the caller. Only failures while parsing the plain text produce False.
        ''' </summary>
        Friend Function LoadEncrypted(ByVal c As String, ByVal e() As Byte, ByVal s() As Byte) As Boolean
            ' Преобразование base64-представления двоичных данных строки в строку Unicode
            Dim data() As Byte = Convert.FromBase64String(c)

            ' Расшифрование строки
            Dim alg As SymmetricAlgorithm = StringResources.StringTable.CreateSymmetricAlgorithm()
            ' The mode must match SaveEncrypted; the padding is left at the algorithm's default on
            ' both sides.
            alg.Mode = CipherMode.CBC
            Dim enc As ICryptoTransform = alg.CreateDecryptor(e, s)
            Dim stream1 As New MemoryStream()
            Dim crypto As New CryptoStream(stream1, enc, CryptoStreamMode.Write)
            crypto.Write(data, 0, data.Length)
            ' Flushing the final block writes the last decrypted block and strips padding; without
            ' it stream1 would lack the tail of the text.
            crypto.FlushFinalBlock()
            Dim rawData() As Byte = stream1.ToArray()
            stream1.Close()
            crypto.Close()
            ' UTF-16 decoding matches the Encoding.Unicode call in SaveEncrypted.
            c = Encoding.Unicode.GetString(rawData, 0, rawData.Length)

            Dim s1() As String
            Dim i1 As Integer

            Try
                ' Разбор строки на отдельные поля
                s1 = c.Split(New Char() {"|"c})
                ' Elements are taken as key/value pairs; integer division drops a trailing odd
                ' element, so 25 elements give 12 pairs. Unknown keys are skipped, and a repeated
                ' key overwrites the earlier value.
                For i1 = 0 To (s1.Length \ 2) - 1
                    ' Ищем только те поля, которые нам нужны
                    If (s1((i1 * 2)) = SerializationKeys.TierKey) Then
                        ' A non-numeric or out-of-range value throws here and the Catch returns
                        ' False.
                        Tier = ParseInt(s1((i1 * 2) + 1))
                    ElseIf (s1((i1 * 2)) = SerializationKeys.QuotaKey) Then
                        Quota = ParseInt(s1((i1 * 2) + 1))
                    ElseIf (s1((i1 * 2)) = SerializationKeys.RevisionKey) Then
                        Revision = ParseInt(s1((i1 * 2) + 1))
                    ElseIf (s1((i1 * 2)) = SerializationKeys.LevelKey) Then
                        Level = ParseInt(s1((i1 * 2) + 1))
                    ElseIf (s1((i1 * 2)) = SerializationKeys.SerialKey) Then
                        Serial = ParseULong(s1((i1 * 2) + 1))
                    ElseIf (s1((i1 * 2)) = SerializationKeys.IssuedDateKey) Then
                        IssuedDate = ParseDate(s1((i1 * 2) + 1))
                    ElseIf (s1((i1 * 2)) = SerializationKeys.ExpiryDateKey) Then
                        ExpiryDate = ParseDate(s1((i1 * 2) + 1))
                    ElseIf (s1((i1 * 2)) = SerializationKeys.MinDateKey) Then
                        MinDate = ParseDate(s1((i1 * 2) + 1))
                    ElseIf (s1((i1 * 2)) = SerializationKeys.IsActiveKey) Then
                        IsActive = ParseBool(s1((i1 * 2) + 1))
                    ElseIf s1((i1 * 2)) = SerializationKeys.OwnerKey Then
                        Owner = s1((i1 * 2) + 1)
                    ElseIf s1((i1 * 2)) = SerializationKeys.CompanyKey Then
                        Company = s1((i1 * 2) + 1)
                    ElseIf s1((i1 * 2)) = SerializationKeys.EmailKey Then
                        Email = s1((i1 * 2) + 1)
                    End If
                Next
            Catch
                ' Fields assigned from earlier pairs keep their new values, so a False result can
                ' still leave the object partly updated.
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Only the exact lowercase text "true" gives True; "True" or "1" gives False.
        ''' </summary>
        Friend Function ParseBool(ByVal c As String) As Boolean
            If (c = "true") Then
                Return True
            End If

            Return False
        End Function

        Friend Function ParseInt(ByVal c As String) As Integer
            ' Convert.ToInt32 throws FormatException or OverflowException on bad text, which
            ' LoadEncrypted turns into False.
            Return Convert.ToInt32(c)
        End Function

        Friend Function ParseULong(ByVal c As String) As UInt64
            Return Convert.ToUInt64(c)
        End Function

        ''' <summary>
        ''' Expects the yyyyMMdd text that AppendValue writes, for example "17000101" gives year
        ''' 1700, month 1, day 1. Text shorter than eight characters throws from Substring, and an
        ''' impossible month or day throws from the Date constructor.
        ''' </summary>
        Friend Function ParseDate(ByVal c As String) As Date
            Dim year As String = c.Substring(0, 4)
            Dim month As String = c.Substring(4, 2)
            Dim day As String = c.Substring(6, 2)
            Return New Date(Convert.ToInt32(year), Convert.ToInt32(month), Convert.ToInt32(day))
        End Function

        ''' <summary>
        ''' c is the key and e the IV. All twelve fields are written in a fixed order, starting
        ''' "co|0|pr|0|dl|1|..." for a new instance; the order does not matter to LoadEncrypted,
        ''' which matches by key.
        ''' </summary>
        Friend Function SaveEncrypted(ByVal c() As Byte, ByVal e() As Byte) As String
            ' Clearing first keeps AppendKey from adding a leading separator and stops a second
            ' call from appending to the previous Base64 output.
            buffer = ""

            AppendKey(SerializationKeys.TierKey)
            AppendValue(Tier)

            AppendKey(SerializationKeys.QuotaKey)
            AppendValue(Quota)

            AppendKey(SerializationKeys.RevisionKey)
            AppendValue(Revision)

            AppendKey(SerializationKeys.LevelKey)
            AppendValue(Level)

            AppendKey(SerializationKeys.SerialKey)
            AppendValue(Serial)

            AppendKey(SerializationKeys.IssuedDateKey)
            AppendValue(IssuedDate)

            AppendKey(SerializationKeys.ExpiryDateKey)
            AppendValue(ExpiryDate)

            AppendKey(SerializationKeys.MinDateKey)
            AppendValue(MinDate)

            AppendKey(SerializationKeys.IsActiveKey)
            AppendValue(IsActive)

            AppendKey(SerializationKeys.OwnerKey)
            AppendValue(Owner)

            AppendKey(SerializationKeys.CompanyKey)
            AppendValue(Company)

            AppendKey(SerializationKeys.EmailKey)
            AppendValue(Email)

            ' Encoding.Unicode gives two bytes per character, the form LoadEncrypted decodes.
            Dim c1() As Byte = Encoding.Unicode.GetBytes(buffer)
            ' Encrypt the string
            Dim alg As SymmetricAlgorithm = StringResources.StringTable.CreateSymmetricAlgorithm()
            alg.Mode = CipherMode.CBC
            Dim enc As ICryptoTransform = alg.CreateEncryptor(c, e)
            Dim stream1 As New MemoryStream()
            Dim crypto As New CryptoStream(stream1, enc, CryptoStreamMode.Write)
            crypto.Write(c1, 0, c1.Length)
            crypto.FlushFinalBlock()
            Dim s() As Byte = stream1.ToArray()
            stream1.Close()
            crypto.Close()
            ' buffer is left holding the Base64 text after the call returns.
            buffer = Convert.ToBase64String(s)

            Return buffer
        End Function

        ''' <summary>
        ''' The separator is added only when text already exists, so the first key has no leading
        ''' "|".
        ''' </summary>
        Friend Sub AppendKey(ByVal c As String)
            If (buffer.Length > 0) Then
                buffer = (buffer + "|")
            End If
            buffer = (buffer + c)
        End Sub

        ''' <summary>
        ''' A key always precedes a value, so the separator is added unconditionally. The branch is
        ''' chosen by the boxed runtime type; any type outside these five, such as Long or Double,
        ''' throws.
        ''' </summary>
        Friend Sub AppendValue(ByVal c As Object)
            buffer = buffer + "|"
            If TypeOf c Is Integer Then
                buffer = (buffer + CType(c, Integer).ToString())
            ElseIf TypeOf c Is Date Then
                ' Only year, month and day are written as four, two and two digits, so the time of
                ' day is lost on a round trip.
                buffer = buffer + CType(c, Date).Year.ToString("0000") + CType(c, Date).Month.ToString("00") + CType(c, Date).Day.ToString("00")
            ElseIf TypeOf c Is UInt64 Then
                buffer = buffer + CType(c, UInt64).ToString()
            ElseIf TypeOf c Is String Then
                buffer = (buffer + CType(c, String).ToString())
            ElseIf TypeOf c Is Boolean Then
                If CType(c, Boolean) = True Then
                    ' Lowercase text matches what ParseBool recognizes.
                    buffer = buffer + "true"
                Else
                    buffer = buffer + "false"
                End If
            Else
                Throw New Exception("Unrecognised type passed to serialisation function")
            End If

        End Sub

    End Class

    Partial Friend Class KeyCache
        Friend Description As String = ""
        Friend Items As Collections.ArrayList = New System.Collections.ArrayList()
        Friend IsEnabled As Boolean = True
        Friend ShowWarning As Boolean = True
        Friend AllowOffline As Boolean
        Friend AllowTrial As Boolean
        Friend AllowExtension As Boolean
        Friend Product As String = ""
        Friend Edition As String = ""
        Friend UseSignature As Boolean
        Friend CheckClock As Boolean
        Friend AllowRenewal As Boolean = True
        Friend Option00 As Boolean
        Friend Option01 As Boolean
        Friend Option02 As Boolean
        Friend AutoRefresh As Boolean = True
        Friend Option03 As Boolean
        Friend Option04 As Boolean
        Friend Option05 As Boolean
        Friend NotesText As String = ""
        Friend ShowNotes As Boolean = True
        Friend Option06 As Boolean
        Friend Option07 As Boolean
        ''' <summary>
        ''' The caption comes from a StringTable lookup by index rather than a literal.
        ''' </summary>
        Friend Caption As String = StringResources.StringTable.GndviGVx5S(17046)
        Friend Option08 As Boolean
        Friend GraceDays As Integer = 28
        ''' <summary>
        ''' The default message contains a "%1" placeholder.
        ''' </summary>
        Friend Message As String = SerializationKeys.Label14
        Friend MaxActivations As Integer = 5
        Friend Option09 As Integer
        Friend Option10 As Boolean
        Friend Option11 As Boolean
        Friend TrialLength As Integer = 31
        Friend Option12 As Boolean
        Friend NextCheck As DateTime = DateTime.Now.AddDays(1)
        Friend Option13 As Boolean
        Friend WarnDays As Integer = 20
        Friend Option14 As Boolean
        Friend RetryCount As Integer = 10
        Friend Option15 As Boolean
        Friend CacheMinutes As Integer = 60
        Friend Option16 As Boolean
        Friend MinLevel As Integer = 1
        Friend Option17 As Boolean
        Friend Option18 As Boolean = True
        Friend Option19 As Boolean = True
        Friend Option20 As Boolean = True
        Friend Option21 As Boolean = True
        Friend Option22 As Boolean = True
        Friend Option23 As Boolean = True
        Friend Option24 As Boolean = True
        Friend Option25 As Boolean = True
        Friend Option26 As Boolean = True
        Friend Option27 As Boolean = True
        Friend Option28 As Boolean = True
        Friend Option29 As Boolean = True
        Friend Option30 As Boolean
        Friend Option31 As Boolean = True
        Friend Option32 As Boolean = True
        Friend Option33 As Boolean = True
        Friend Option34 As Boolean
        Friend Option35 As Boolean
        Friend MessageText01 As String = "Control_License"
        Friend MessageText02 As String = "AssetBrowser_License"
        Friend MessageText03 As String = "DataGridView_License"
        Friend MessageText04 As String = "DataNavigators_License"
        Friend MessageText05 As String = "NetClasses_License"
        Friend MessageText06 As String = "NetworkServer_License"
        Friend MessageText07 As String = "NewsReader_License"
        Friend MessageText08 As String = "Playlist_License"
        Friend MessageText09 As String = "SchedulerEnhancement_License"
        Friend MessageText10 As String = "TreeListEnhancement_License"
        Friend MessageText11 As String = "Workflow_License"
        Friend MessageText12 As String = ""
        Friend ExpiryDate As Date
        Friend WarnBeforeExpiry As Boolean = True
        Friend ExpiryWarningDays As Integer = 90
        Friend StatusText As String = ""
        Friend Link As String = "Professional"
        Friend Cache As New Hashtable()

        ''' <summary>
        ''' Shared, so every KeyCache instance sees the same value.
        ''' </summary>
        Friend Shared Current As PublicKeyStore

        ''' <summary>
        ''' The blob layout is a little-endian Int32 length N, then N bytes read into d, then the
        ''' remaining bytes read into p. For example, a 300-byte blob with N = 256 gives d of 256
        ''' bytes and p of 40. Any exception, such as a negative N or a blob under four bytes, gives
        ''' False.
        ''' </summary>
        Friend Function VerifySignature(ByVal c() As Byte) As Boolean
            Try
                Dim d() As Byte
                Dim p() As Byte

                Dim ms As New MemoryStream(c)
                Dim br As New BinaryReader(ms)

                ms.Position = 0
                ' If N exceeds the bytes remaining, ReadBytes returns what is left, so d is
                ' shorter than N and p becomes empty.
                d = br.ReadBytes(br.ReadInt32())
                p = br.ReadBytes(CType(ms.Length - 4 - d.Length, Integer))
                br.Close()

                ' p, the trailing part, is passed before d, the leading part; this order has to
                ' match the shared VerifySignature's parameters.
                If ActivationLicenseProvider.VerifySignature(hopTRgqoSN(StringResources.StringTable.GndviGVx5S(13352), 2048), p, d) = True Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reads a one-byte length at index c, copies that many following bytes and advances c past
        ''' them, so a run is at most 255 bytes. For example, with e = {3, a, b, c, 2, x, y} and c =
        ''' 0, the first call returns {a, b, c} with c = 4, and the next call returns {x, y} with c
        ''' = 7. A length byte of 0 returns an empty array and advances c by one; a length running
        ''' past the array end makes Array.Copy throw.
        ''' </summary>
        Private Shared Function ReadKeyPart(ByRef c As Integer, ByVal e() As Byte) As Byte()
            Dim s() As Byte = New Byte(CType(e(c), Integer) - 1) {}
            Array.Copy(e, c + 1, s, 0, s.Length)
            c = c + 1 + s.Length
            Return s
        End Function

    End Class

End Class
End Namespace
