Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Namespace Licensing
    Partial Friend Class ActivationLicenseProvider
        Inherits System.ComponentModel.LicenseProvider

        Partial Friend Class KeyCache

            ''' <summary>
            ''' Checks a license blob against a signing key that is loaded once from an embedded
            ''' resource. On the first call the resource is decrypted with a symmetric algorithm in
            ''' CBC mode and parsed into the shared Current key store, which later calls reuse. A
            ''' failure while loading is swallowed, so verification still runs with whatever Current
            ''' holds. The license bytes are then split into a length-prefixed signature and the
            ''' remaining payload, and both go to VerifySignature with the key. Any exception in the
            ''' outer block yields False.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Friend Shared Function ValidateLicense(ByVal licenseData As Byte()) As Boolean
                Dim bReader As BinaryReader = Nothing, res As Byte() = Nothing, remainder As Byte() = Nothing
                Dim alg As SymmetricAlgorithm = Nothing, transform As ICryptoTransform = Nothing, msDecrypt As MemoryStream = Nothing, csDecrypt As CryptoStream = Nothing, fromEncrypt As Byte() = Nothing

                Try
                    Try
                        ' Current is shared state, so the resource is read and decrypted only
                        ' while it is still Nothing.
                        If Current Is Nothing Then
                            bReader = New BinaryReader(Type.GetTypeFromHandle(App.Metadata.TokenResolver.ResolveTypeHandle(33554469)).Assembly.GetManifestResourceStream(StringResources.StringTable.GetString(19530)))
                            With bReader
                                .BaseStream.Position = 0

                                ' The whole resource is read here, and these bytes are the
                                ' ciphertext that gets decrypted below.
                                Dim Key As Byte() = .ReadBytes(CInt(.BaseStream.Length))

                                ' Placeholder: supply the 32-byte decryption key.
                                Dim aesKey As Byte() = New Byte(31) {}
                                ' Placeholder: supply the 16-byte initialization vector.
                                Dim aesIV As Byte() = New Byte(15) {}

                                ' Create the streams used for decryption.
                                alg = StringResources.StringTable.CreateSymmetricAlgorithm()
                                alg.Mode = CipherMode.CBC
                                ' Create a decryptor to perform the stream transform.
                                transform = alg.CreateDecryptor(aesKey, aesIV)
                                msDecrypt = New MemoryStream()

                                ' In write mode, each ciphertext byte written to the CryptoStream
                                ' ends up as plaintext in msDecrypt.
                                csDecrypt = New CryptoStream(msDecrypt, transform, CryptoStreamMode.Write)

                                csDecrypt.Write(Key, 0, Key.Length)
                                ' FlushFinalBlock processes the last buffered block; without it
                                ' ToArray would return output that is missing that block.
                                csDecrypt.FlushFinalBlock()
                                fromEncrypt = msDecrypt.ToArray
                                msDecrypt.Close()
                                csDecrypt.Close()
                                .Close()

                                ' Exponent and Modulus are always read first, in this order, and
                                ' each ReadKeyPart call continues from the updated pos.
                                Current = New PublicKeyStore(1024)
                                Dim pos As Integer = 0

                                Current.Exponent = New KeyPart(ReadKeyPart(pos, fromEncrypt))
                                Current.Modulus = New KeyPart(ReadKeyPart(pos, fromEncrypt))
                                ' The six private parts are read only if at least two bytes
                                ' remain. For a 300-byte plaintext, a pos of 299 skips them.
                                If pos < fromEncrypt.Length - 1 Then
                                    Current.P = New KeyPart(ReadKeyPart(pos, fromEncrypt))
                                    Current.Dp = New KeyPart(ReadKeyPart(pos, fromEncrypt))
                                    Current.Q = New KeyPart(ReadKeyPart(pos, fromEncrypt))
                                    Current.Dq = New KeyPart(ReadKeyPart(pos, fromEncrypt))
                                    Current.U = New KeyPart(ReadKeyPart(pos, fromEncrypt))
                                    Current.D = New KeyPart(ReadKeyPart(pos, fromEncrypt))
                                End If
                            End With
                        End If
                    Catch
                    End Try

                    ' This check comes after the key loading, so the key is cached even when the
                    ' license is Nothing.
                    If licenseData Is Nothing Then Return False

                    Dim ms As New MemoryStream(licenseData)
                    Dim br As New BinaryReader(ms)
                    ms.Position = 0

                    ' The license starts with an Int32 length, followed by that many signature
                    ' bytes. For a 100-byte array with a prefix of 64, res gets 64 bytes.
                    res = br.ReadBytes(br.ReadInt32)

                    ' Continuing that example, the payload is 100 - 4 - 64 = 32 bytes. A negative
                    ' count throws and ends in False.
                    remainder = br.ReadBytes(CInt(ms.Length - 4 - res.Length))

                    br.Close()

                    Return ActivationLicenseProvider.VerifySignature(Current, remainder, res)
                Catch
                    ' Errors from reading or verifying are reported as an invalid license and are
                    ' not rethrown.
                    Return False
                End Try
            End Function
        End Class
    End Class
End Namespace
