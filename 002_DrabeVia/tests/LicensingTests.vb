Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Licensing
Imports Xunit
Imports KeyCache = Licensing.ActivationLicenseProvider.KeyCache

''' <summary>
''' Sharing the "Program" collection makes these tests run one at a time with the others, so they
''' don't fight over the settings file or the open forms.
''' </summary>
<Collection("Program")>
Public Class LicensingTests
    <Fact>
    Public Sub HardwareLicenceIsRefusedAndItsKeyShown()
        Dim licence As New clsIntelliLockLicense
        Dim message As String = Nothing
        Assert.False(licence.CheckLicense(message))
        Assert.Equal("LicenseKey.txt wasn't found.", message)
        Dim code As String = licence.GetValidationCode()
        ' Four groups of four uppercase hex digits joined by hyphens, the shape that the
        ' HardwareID.GenerateHardwareId stub returns.
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){3}$", code)
        Dim shown As String = Nothing
        ' The answer copies the key shown in the about box and closes it. PumpUntil keeps messages
        ' flowing so WithDialogs' timer can tick even if DisplayHardwareKey returns before the box
        ' appears.
        WithDialogs(Sub(f)
                        shown = CType(f, illAboutBox).txtHardwareKey.Text
                        f.Close()
                    End Sub, Sub()
                                 licence.DisplayHardwareKey()
                                 PumpUntil(Function() shown IsNot Nothing)
                             End Sub)
        Assert.Equal(code, shown)
    End Sub

    <Fact>
    Public Sub LicenseStateRoundTripsThroughItsEncryption()
        ' A fixed 32-byte key (1 to 32) and 16-byte IV (100 to 115) make the round trip
        ' repeatable.
        Dim key As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()
        Dim iv As Byte() = Enumerable.Range(100, 16).Select(Function(i) CByte(i)).ToArray()
        Dim state As New ActivationLicenseProvider.LicenseState With {.Revision = 7, .Serial = 42, .Owner = "Test", .IsActive = False, .ExpiryDate = New Date(2027, 3, 9)}
        Dim back As New ActivationLicenseProvider.LicenseState
        Assert.True(back.LoadEncrypted(state.SaveEncrypted(key, iv), key, iv))
        ' Serial is compared as 42UL because Assert.Equal on object arrays uses Equals, and a
        ' boxed Integer 42 is not equal to a boxed ULong 42.
        Assert.Equal(New Object() {7, 42UL, "Test", False, New Date(2027, 3, 9)}, New Object() {back.Revision, back.Serial, back.Owner, back.IsActive, back.ExpiryDate})
    End Sub

    <Fact>
    Public Sub LicenceDataIsRefusedWhenMalformedOrUnsigned()
        Dim cache As New KeyCache
        ' Nothing, two bytes, and a leading Int32 of -1 (bytes FF FF FF FF) must all be refused
        ' without throwing.
        Assert.False(cache.LoadLicense(Nothing))
        Assert.False(cache.LoadLicense({1, 2}))
        Assert.False(cache.LoadLicense(BitConverter.GetBytes(-1)))
        ' The layout is an Int32 of 2, the bytes 9 and 9, then "a|b" in UTF-16 (six bytes), twelve
        ' bytes in all. LoadLicense accepts this shape, while the shared ValidateLicense is still
        ' expected to refuse it.
        Dim unsigned As Byte() = BitConverter.GetBytes(2).Concat({CByte(9), CByte(9)}).Concat(Encoding.Unicode.GetBytes("a|b")).ToArray()
        Assert.True(cache.LoadLicense(unsigned))
        Assert.False(KeyCache.ValidateLicense(Nothing))
        Assert.False(KeyCache.ValidateLicense(unsigned))
    End Sub

    <Fact>
    Public Sub SignatureIsCheckedAgainstTheKey()
        Using rsa As New RSACryptoServiceProvider(2048)
            Dim data As Byte() = Encoding.Unicode.GetBytes("a|b")
            Dim signature As Byte() = rsa.SignData(data, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            ' ToXmlString(False) exports only the public key, which hopTRgqoSN is given together
            ' with the key size.
            Dim key = ActivationLicenseProvider.hopTRgqoSN(rsa.ToXmlString(False), 2048)
            Assert.True(ActivationLicenseProvider.VerifySignature(key, data, signature))
            ' Changing one byte of the data must make the same signature fail.
            data(0) = 0
            Assert.False(ActivationLicenseProvider.VerifySignature(key, data, signature))
            ' Passing 1024 for a 2048-bit key is expected to throw rather than give a key.
            Assert.Throws(Of CryptographicException)(Function() ActivationLicenseProvider.hopTRgqoSN(rsa.ToXmlString(False), 1024))
        End Using
    End Sub

    <Fact>
    Public Sub KeyAllowanceCountsMissedGroups()
        Dim full As String = ActivationLicenseProvider.BuildFullKey(True, True, True, True, True, True, True)
        Dim cache As New KeyCache With {.Option00 = True, .Option01 = True, .Option02 = True, .ShowNotes = True, .AllowRenewal = True, .Option03 = True, .Option09 = 6, .Message = full}
        Dim s1, v1, h1, v2, h2, s2 As Boolean
        ' 29 characters is six groups of four plus five hyphens.
        Assert.Equal(29, full.Length)
        Assert.True(ActivationLicenseProvider.CheckKeyAllowance(0, cache, s1, v1, h1, v2, h2, s2))
        Assert.True(s1 And v1 And h1 And v2 And h2 And s2)
        ' Substring(9) keeps everything from the second hyphen on, so only the first two groups
        ' are replaced.
        cache.Message = "XXXX-YYYY" & full.Substring(9)
        ' On the same key, the first argument 1 is refused and 2 accepted, and the accepted call
        ' clears h2 and s1. Turning Option01 off then lets 1 pass as well.
        Assert.False(ActivationLicenseProvider.CheckKeyAllowance(1, cache, s1, v1, h1, v2, h2, s2))
        Assert.True(ActivationLicenseProvider.CheckKeyAllowance(2, cache, s1, v1, h1, v2, h2, s2))
        Assert.False(h2 Or s1)
        cache.Option01 = False
        Assert.True(ActivationLicenseProvider.CheckKeyAllowance(1, cache, s1, v1, h1, v2, h2, s2))
        ' A reduced key's system group stands for the full one.
        Dim reduced As String = ActivationLicenseProvider.BuildReducedKey(True, True, True, True, True, True, True)
        ' Characters 10 to 13 are the third group, taken here from the reduced key.
        cache.Message = full.Substring(0, 10) & reduced.Substring(10, 4) & full.Substring(14)
        Assert.True(ActivationLicenseProvider.CheckKeyAllowance(0, cache, s1, v1, h1, v2, h2, s2))
        cache.Message = "short"
        ' "short" has only five characters, so reading groups from it runs past its end, and the
        ' call throws instead of returning False.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() ActivationLicenseProvider.CheckKeyAllowance(6, cache, s1, v1, h1, v2, h2, s2))
    End Sub

    <Fact>
    Public Sub GetLicenseRefusesAnUnsignedLicence()
        ' The licence file sits beside the program's assembly and is named after App's full type
        ' name, with the same unsigned bytes as above.
        Dim licenceFile As String = Path.Combine(Path.GetDirectoryName(GetType(App).Assembly.Location), GetType(App).FullName & ".lic")
        File.WriteAllBytes(licenceFile, BitConverter.GetBytes(2).Concat({CByte(9), CByte(9)}).Concat(Encoding.Unicode.GetBytes("a|b")).ToArray())
        Dim provider As New ActivationLicenseProvider
        Try
            ' The last argument of GetLicense decides the refusal: Nothing when exceptions are not
            ' allowed, LicenseException when they are.
            Assert.Null(provider.GetLicense(Nothing, GetType(App), Nothing, False))
            Assert.Throws(Of LicenseException)(Function() provider.GetLicense(Nothing, GetType(App), Nothing, True))
        Finally
            ' The file is removed in Finally so that later tests and runs never find it.
            File.Delete(licenceFile)
        End Try
    End Sub
End Class
