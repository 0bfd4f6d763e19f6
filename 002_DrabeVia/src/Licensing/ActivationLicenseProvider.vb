' Reads and writes an encrypted license state kept in several places at once (the current user's
' registry, a file beside the assembly, lettered folders under the user's documents and on
' selected drives, and a file under the common application data folder), and checks an activation
' key against generated keys. Each loader decrypts what it finds with the shared key and IV and
' keeps whichever state has the highest Revision, passing the winner back through a ByRef
' argument. SaveState writes the same encrypted text to all of these places, so later loads find
' matching copies. EncryptionKey and EncryptionIv must be set before any load or save, and every
' storage step swallows its own exceptions.
Imports System.IO

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits System.ComponentModel.LicenseProvider
#Region " licensing "

    ''' <summary>
    ''' Shared key and IV handed to every LoadEncrypted and SaveEncrypted call, so reads can only
    ''' decrypt what saves wrote with the same pair.
    ''' </summary>
    Friend Shared EncryptionKey As Byte()
    Friend Shared EncryptionIv As Byte()
    ''' <summary>
    ''' Postfixes that pick the registry subkey and the file or folder state name; the default one
    ''' is also the fallback when no postfix is passed in.
    ''' </summary>
    Friend Shared DefaultStateName As String
    Friend Shared ReservedStateName As String

    ''' <summary>
    ''' Returns True when the mismatches between s.Message and a generated key do not exceed c. Each
    ''' enabled option adds one mismatch when its 4-character group differs. The ByRef flags report
    ''' which groups of the full key matched, whether or not the option is enabled. Message must
    ''' have at least 29 characters, or Substring throws.
    ''' </summary>
    Friend Shared Function CheckKeyAllowance(ByVal c As Integer, _
                ByVal s As KeyCache, _
                ByRef s1 As Boolean, _
                ByRef v1 As Boolean, _
                ByRef h1 As Boolean, _
                ByRef v2 As Boolean, _
                ByRef h2 As Boolean, _
                ByRef s2 As Boolean) As Boolean
        ' Clear every output flag first so that an early False return leaves them all False.
        s1 = False
        v1 = False
        h1 = False
        v2 = False
        h2 = False
        s2 = False

        Dim tmp As String = BuildFullKey(s.Option01, s.Option02, s.ShowNotes, s.AllowRenewal, s.Option00, s.Option03, True)
        ' A generated key of 29 characters holds six 4-character groups joined by single
        ' separators, at offsets 0, 5, 10, 15, 20 and 25. Any other length returns False at once.
        If tmp.Length = 29 Then
            Dim min As Integer = 0

            ' For each group, an enabled option with a differing group counts a mismatch. The
            ' match flag below it is set from the group alone, without regard to the option.
            If s.Option00 Then
                If s.Message.Substring(0, 4) <> tmp.Substring(0, 4) Then
                    min += 1
                End If
            End If

            If s.Message.Substring(0, 4) = tmp.Substring(0, 4) Then
                h2 = True
            End If

            If s.Option01 Then
                If s.Message.Substring(5, 4) <> tmp.Substring(5, 4) Then
                    min += 1
                End If
            End If

            If s.Message.Substring(5, 4) = tmp.Substring(5, 4) Then
                s1 = True
            End If

            If s.Option02 Then
                If s.Message.Substring(10, 4) <> tmp.Substring(10, 4) Then
                    ' Group 10 also accepts an alternate code, so it counts as neither a mismatch
                    ' nor a failed match for v1.
                    If Not IsAlternateOption02Code(s.Message.Substring(10, 4)) Then
                        min += 1
                    End If
                End If
            End If

            If s.Message.Substring(10, 4) = tmp.Substring(10, 4) Then
                v1 = True
            Else
                If IsAlternateOption02Code(s.Message.Substring(10, 4)) Then
                    v1 = True
                End If
            End If

            If s.ShowNotes Then
                If s.Message.Substring(15, 4) <> tmp.Substring(15, 4) Then
                    min += 1
                End If
            End If

            If s.Message.Substring(15, 4) = tmp.Substring(15, 4) Then
                h1 = True
            End If

            If s.AllowRenewal Then
                If s.Message.Substring(20, 4) <> tmp.Substring(20, 4) Then
                    ' Group 20 gets the same alternate-code allowance as group 10 and feeds v2.
                    If Not IsAlternateRenewalCode(s.Message.Substring(20, 4)) Then
                        min += 1
                    End If
                End If
            End If

            If s.Message.Substring(20, 4) = tmp.Substring(20, 4) Then
                v2 = True
            Else
                If IsAlternateRenewalCode(s.Message.Substring(20, 4)) Then
                    v2 = True
                End If
            End If

            If s.Option03 Then
                If s.Message.Substring(25, 4) <> tmp.Substring(25, 4) Then
                    min += 1
                End If
            End If

            If s.Message.Substring(25, 4) = tmp.Substring(25, 4) Then
                s2 = True
            End If

            ' Option09 is the number of mismatches allowed. With Option09 = 1 and two mismatching
            ' enabled groups, 1 - 2 < 0, so the reduced key is tried next. Only this first pass
            ' sets the output flags and accepts alternate codes.
            If s.Option09 - min < 0 Then
                ' try less

                tmp = BuildReducedKey(s.Option01, s.Option02, s.ShowNotes, s.AllowRenewal, s.Option00, s.Option03, True)
                ' If the reduced key is not 29 characters long, min keeps its count from the full
                ' key and the next fallback is decided on that count.
                If tmp.Length = 29 Then
                    min = 0

                    If s.Option00 Then
                        If s.Message.Substring(0, 4) <> tmp.Substring(0, 4) Then
                            min += 1
                        End If
                    End If

                    If s.Option01 Then
                        If s.Message.Substring(5, 4) <> tmp.Substring(5, 4) Then
                            min += 1
                        End If
                    End If

                    If s.Option02 Then
                        If s.Message.Substring(10, 4) <> tmp.Substring(10, 4) Then
                            min += 1
                        End If
                    End If

                    If s.ShowNotes Then
                        If s.Message.Substring(15, 4) <> tmp.Substring(15, 4) Then
                            min += 1
                        End If
                    End If

                    If s.AllowRenewal Then
                        If s.Message.Substring(20, 4) <> tmp.Substring(20, 4) Then
                            min += 1
                        End If
                    End If

                    If s.Option03 Then
                        If s.Message.Substring(25, 4) <> tmp.Substring(25, 4) Then
                            min += 1
                        End If
                    End If
                End If


                ' Still too many mismatches, so the same count is repeated against the base key.
                If s.Option09 - min < 0 Then
                    ' try none

                    tmp = BuildBaseKey(s.Option01, s.Option02, s.ShowNotes, s.AllowRenewal, s.Option00, s.Option03, True)
                    If tmp.Length = 29 Then
                        min = 0

                        If s.Option00 Then
                            If s.Message.Substring(0, 4) <> tmp.Substring(0, 4) Then
                                min += 1
                            End If
                        End If

                        If s.Option01 Then
                            If s.Message.Substring(5, 4) <> tmp.Substring(5, 4) Then
                                min += 1
                            End If
                        End If

                        If s.Option02 Then
                            If s.Message.Substring(10, 4) <> tmp.Substring(10, 4) Then
                                min += 1
                            End If
                        End If

                        If s.ShowNotes Then
                            If s.Message.Substring(15, 4) <> tmp.Substring(15, 4) Then
                                min += 1
                            End If
                        End If

                        If s.AllowRenewal Then
                            If s.Message.Substring(20, 4) <> tmp.Substring(20, 4) Then
                                min += 1
                            End If
                        End If

                        If s.Option03 Then
                            If s.Message.Substring(25, 4) <> tmp.Substring(25, 4) Then
                                min += 1
                            End If
                        End If
                    End If

                    ' As a last resort, the whole message must equal the checksum key. That clears
                    ' every mismatch, unless the checksum equals the resource string it is
                    ' compared against.
                    If s.Option09 - min < 0 Then
                        ' checksum only

                        tmp = BuildChecksumKey()
                        If s.Message = tmp Then
                            If tmp <> StringResources.StringTable.GetString(13254) Then
                                min = 0
                            End If
                        End If
                    End If
                End If
            End If

            ' Final gate against c. For example, min = 1 and c = 1 gives 0, which passes; min = 2
            ' gives -1, which returns False.
            If c - min < 0 Then
                Return False
            End If
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the reserved state before the default one. ReadRegistryState replaces only on a
    ''' strictly higher Revision, so the reserved state wins a tie.
    ''' </summary>
    Friend Shared Sub LoadRegistryStates(ByRef ba As LicenseState, ByVal p As String, ByVal reservedKeys As Boolean)
        If reservedKeys Then
            ReadRegistryState(ba, p, ReservedStateName)
        End If
        ReadRegistryState(ba, p, DefaultStateName)
    End Sub

    ''' <summary>
    ''' With no path given, tries the Label01 prefix first and falls back to Label03. With a path,
    ''' opens only that path. Keys are opened read-only under the current user.
    ''' </summary>
    Friend Shared Sub ReadRegistryState(ByRef ba As LicenseState, ByVal p As String, ByVal keyPostfix As String)
        Try
            Dim regPrefix As String = SerializationKeys.Label01
            Dim rootKey As String = SerializationKeys.Label03
            Dim k As String = keyPostfix & StringResources.StringTable.GetString(13308)
            Dim r As Microsoft.Win32.RegistryKey = Nothing
            r = Microsoft.Win32.Registry.CurrentUser

            Dim key As Microsoft.Win32.RegistryKey = Nothing
            If p Is Nothing Then
                key = r.OpenSubKey(regPrefix + k, False)
                If key Is Nothing Then
                    key = r.OpenSubKey(rootKey + k, False)
                End If
            Else
                key = r.OpenSubKey(p + k, False)
            End If

            ' Any failure, such as a missing value or a failed decrypt, is swallowed and leaves ba
            ' unchanged.
            If Not key Is Nothing Then
                Dim k1 As LicenseState = New LicenseState
                k1.LoadEncrypted(DirectCast(key.GetValue(StringResources.StringTable.GetString(13314)), String), EncryptionKey, EncryptionIv)

                ' A first find is always taken; after that, only a higher Revision replaces the
                ' current state.
                If ba Is Nothing Then
                    ba = k1
                End If

                If k1.Revision > ba.Revision Then
                    ba = k1
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Gathers the state from the assembly's folder, the user's documents folder and the qualifying
    ''' drives. Each source replaces sl1 only on a strictly higher Revision. A null or empty rkp
    ''' means DefaultStateName is used.
    ''' </summary>
    Friend Shared Sub LoadStateFromAllLocations(ByRef sl1 As LicenseState, ByVal ty As Type, ByVal rkp As String)
        Dim reservedKeyPostfix As String = DefaultStateName
        If rkp IsNot Nothing Then
            If rkp.Length > 0 Then
                reservedKeyPostfix = rkp
            End If
        End If

        Try
            ' The assembly must have a location that exists on disk; otherwise the folder step is
            ' skipped.
            If StringResources.StringTable.GetAssemblyLocation(ty.Assembly).ToString.Length > 0 Then
                If IO.File.Exists(StringResources.StringTable.GetAssemblyLocation(ty.Assembly).ToString) Then
                    Dim k As LicenseState = New LicenseState
                    Dim str As String = ReadFolderState(System.IO.Path.GetDirectoryName(StringResources.StringTable.GetAssemblyLocation(ty.Assembly).ToString), reservedKeyPostfix)
                    If str IsNot Nothing Then
                        If str.Length > 0 Then
                            k.LoadEncrypted(str, EncryptionKey, EncryptionIv)
                            If sl1 Is Nothing Then
                                sl1 = k
                            End If
                            If k.Revision > sl1.Revision Then
                                sl1 = k
                            End If
                        End If
                    End If
                End If
            End If
        Catch
        End Try

        Try
            ' Derives the folder letter to start from, out of the postfix's first UTF-8 byte.
            ' Bytes above 26 are cut to their low 4 bits, then 64 is added. For example, 'a' (97)
            ' gives 1 and then 65. An empty postfix throws here, which skips the whole folder and
            ' drive scan.
            Dim num As Integer = System.Text.Encoding.UTF8.GetBytes(reservedKeyPostfix)(0)
            num = num And 255
            If num > 26 Then
                num = num And 15
            End If
            num = num + 64

            ReadStateFromFolders(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal), reservedKeyPostfix, num, sl1)

            Dim allDrives() As DriveInfo = DriveInfo.GetDrives()
            Dim d As DriveInfo
            ' Only drives that are ready and whose format and type both match the stored strings
            ' are scanned. A failing drive is skipped on its own.
            For Each d In allDrives
                Try
                    If d.IsReady = True Then
                        If d.DriveFormat = StringResources.StringTable.GetString(13320) Then
                            If d.DriveType.ToString.ToUpper = StringResources.StringTable.GetString(13332) Then
                                ReadStateFromFolders(d.Name, reservedKeyPostfix, num, sl1)
                            End If
                        End If
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Tries up to 26 directory patterns, one per letter, starting at the letter after o and
    ''' wrapping past 'Z' back to 'A'. Only the first letter that matches a directory is read; the
    ''' loop stops there whether or not that read succeeded.
    ''' </summary>
    Private Shared Sub ReadStateFromFolders(ByVal rd As String, ByVal rkp As String, ByVal o As Integer, ByRef n As LicenseState)
        Try
            Dim p As Byte = CByte(o)
            For i As Integer = 0 To 26 - 1
                p = p + 1
                ' o is at most 90, so p + 1 peaks at 91 before it wraps and the Byte cannot
                ' overflow.
                If p > Asc("Z") Then p = 65

                Dim d() As String
                d = IO.Directory.GetDirectories(rd, System.Text.Encoding.ASCII.GetString(New Byte() {p}) & StringResources.StringTable.GetString(13346))
                If d IsNot Nothing Then
                    If d.Length > 0 Then
                        Try
                            Dim lKey As LicenseState = New LicenseState
                            Dim lString As String = ReadFolderState(d(0), rkp)
                            If lString IsNot Nothing Then
                                If lString.Length > 0 Then
                                    lKey.LoadEncrypted(lString, EncryptionKey, EncryptionIv)
                                    If n Is Nothing Then
                                        n = lKey
                                    End If
                                    If lKey.Revision > n.Revision Then
                                        n = lKey
                                    End If
                                End If
                            End If
                            ' Exits after the first matching folder, even when it held no state. A
                            ' failed read also exits, so later letters are never tried.
                            Exit For
                        Catch
                            Exit For
                        End Try
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Loads the default file before the reserved one, the opposite order to LoadRegistryStates, so
    ''' the default state wins a Revision tie here.
    ''' </summary>
    Friend Shared Sub LoadFileStates(ByRef ba As LicenseState, ByVal p As String, ByVal reservedKeys As Boolean)
        ReadStateFile(ba, p, DefaultStateName)

        If reservedKeys Then
            ReadStateFile(ba, p, ReservedStateName)
        End If
    End Sub

    ''' <summary>
    ''' The path is the common application data folder joined directly to folder and keyPostfix with
    ''' no separator added, so the folder string must supply its own separators. The bytes are
    ''' decoded as UTF-16 to match SaveState.
    ''' </summary>
    Friend Shared Sub ReadStateFile(ByRef ba As LicenseState, ByVal p As String, ByVal keyPostfix As String)
        Try
            Dim folder As String = SerializationKeys.Label04
            If p IsNot Nothing Then
                folder = p
            End If

            If IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & folder & keyPostfix) Then
                Dim k1 As LicenseState = New LicenseState
                k1.LoadEncrypted(System.Text.Encoding.Unicode.GetString(ReadFileBytes(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & folder & keyPostfix)), EncryptionKey, EncryptionIv)
                If ba Is Nothing Then
                    ba = k1
                End If

                If k1.Revision > ba.Revision Then
                    ba = k1
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes sl1 to every location the loaders read. [of] adds a copy under the ReservedStateName
    ''' registry key. Each location has its own Try, so one failure does not stop the rest.
    ''' </summary>
    Friend Shared Sub SaveState(ByRef sl1 As LicenseState, ByVal ty As Type, ByVal [of] As Boolean, ByVal rkp As String)
        Dim reservedKeyPostfix As String = DefaultStateName
        If rkp IsNot Nothing Then
            If rkp.Length > 0 Then
                reservedKeyPostfix = rkp
            End If
        End If

        If [of] Then
            Try
                Dim regPrefix As String = SerializationKeys.Label01
                Dim k As String = ReservedStateName & StringResources.StringTable.GetString(13308)

                Dim r As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

                Dim key As Microsoft.Win32.RegistryKey = Nothing
                ' Opens read-only to test whether the key exists and creates it if missing, then
                ' reopens it writable before setting the value. Registry writes use only the
                ' Label01 prefix, never the Label03 fallback.
                key = r.OpenSubKey(regPrefix + k, False)
                If key Is Nothing Then
                    r = Microsoft.Win32.Registry.CurrentUser
                    key = r.CreateSubKey(regPrefix + k)
                End If

                r = Microsoft.Win32.Registry.CurrentUser
                key = r.OpenSubKey(regPrefix + k, True)
                If Not key Is Nothing Then
                    Dim tmp As String = sl1.SaveEncrypted(EncryptionKey, EncryptionIv)
                    key.SetValue(StringResources.StringTable.GetString(13314), tmp)
                    key.Close()
                End If
            Catch
            End Try
        End If

        Try
            Dim regPrefix As String = SerializationKeys.Label01
            Dim k As String = reservedKeyPostfix & StringResources.StringTable.GetString(13308)

            Dim r As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

            Dim key As Microsoft.Win32.RegistryKey = Nothing
            key = r.OpenSubKey(regPrefix + k, False)
            If key Is Nothing Then
                r = Microsoft.Win32.Registry.CurrentUser
                key = r.CreateSubKey(regPrefix + k)
            End If

            r = Microsoft.Win32.Registry.CurrentUser
            key = r.OpenSubKey(regPrefix + k, True)
            If Not key Is Nothing Then
                Dim tmp As String = sl1.SaveEncrypted(EncryptionKey, EncryptionIv)
                key.SetValue(StringResources.StringTable.GetString(13314), tmp)
                key.Close()
            End If
        Catch
        End Try

        Try
            If StringResources.StringTable.GetAssemblyLocation(ty.Assembly).ToString.Length > 0 Then
                If IO.File.Exists(StringResources.StringTable.GetAssemblyLocation(ty.Assembly).ToString) Then
                    ' The same file that ReadFolderState reads in LoadStateFromAllLocations.
                    WriteFolderState(System.IO.Path.GetDirectoryName(StringResources.StringTable.GetAssemblyLocation(ty.Assembly).ToString), reservedKeyPostfix, sl1.SaveEncrypted(EncryptionKey, EncryptionIv))
                End If
            End If
        Catch
        End Try

        Try
            ' Uses the same letter calculation as LoadStateFromAllLocations, so writes land in the
            ' folders that a later load searches.
            Dim num As Integer = System.Text.Encoding.UTF8.GetBytes(reservedKeyPostfix)(0)
            num = num And 255
            If num > 26 Then
                num = num And 15
            End If
            num = num + 64

            Dim dat As String = sl1.SaveEncrypted(EncryptionKey, EncryptionIv)
            WriteStateToFolders(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal), reservedKeyPostfix, dat, num)

            Dim allDrives() As DriveInfo = DriveInfo.GetDrives()
            Dim d As DriveInfo
            For Each d In allDrives
                Try
                    If d.IsReady = True Then
                        If d.DriveFormat = StringResources.StringTable.GetString(13320) Then
                            If d.DriveType.ToString.ToUpper = StringResources.StringTable.GetString(13332) Then
                                WriteStateToFolders(d.Name, reservedKeyPostfix, dat, num)
                            End If
                        End If
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Try
            ' FileMode.Create overwrites any earlier file. The text is encoded as UTF-16 to match
            ' ReadStateFile.
            Dim filestream As New System.IO.FileStream(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & SerializationKeys.Label04 & reservedKeyPostfix, IO.FileMode.Create, IO.FileAccess.ReadWrite)
            Dim bytes As Byte() = System.Text.Encoding.Unicode.GetBytes(sl1.SaveEncrypted(EncryptionKey, EncryptionIv))
            filestream.Write(bytes, 0, bytes.Length)
            filestream.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes to the first folder, in the same letter order ReadStateFromFolders uses, that both
    ''' matches a directory and accepts the write. Unlike the reader, a failed write moves on to the
    ''' next letter.
    ''' </summary>
    Private Shared Sub WriteStateToFolders(ByVal rd As String, ByVal rkp As String, ByVal dat As String, ByVal o As Integer)
        Try
            Dim p As Byte = CByte(o)
            For i As Integer = 0 To 26 - 1
                p = p + 1
                If p > Asc("Z") Then p = 65

                Dim d() As String
                d = IO.Directory.GetDirectories(rd, System.Text.Encoding.ASCII.GetString(New Byte() {p}) & StringResources.StringTable.GetString(13346))
                If d IsNot Nothing Then
                    If d.Length > 0 Then
                        Try
                            WriteFolderState(d(0), rkp, dat)
                            Exit For
                        Catch
                        End Try
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

#End Region


End Class
End Namespace
