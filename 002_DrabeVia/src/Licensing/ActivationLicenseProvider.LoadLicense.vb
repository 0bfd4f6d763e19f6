' Reads a license blob into the KeyCache settings and talks to a SOAP activation web service.
' LoadLicense splits a length-prefixed byte array into a header and a body, decodes the body as
' UTF-16 text of alternating key|value tokens, and sends each value through ParseBoolean,
' ParseInt32, DecodeText or ParseDate into the matching field, with one nested key/value list
' going into Cache. LicenseActivator wraps ActivationService, whose synchronous, Begin/End and
' event-based members all call the same remote operation, passing license bytes and getting bytes
' back. LicenseCheckTimer runs a one-time check from a timer callback under a lock and then
' disposes the timer.
Imports System.Text

Namespace Licensing
Partial Friend Class ActivationLicenseProvider
    Inherits System.ComponentModel.LicenseProvider

    Partial Friend Class KeyCache
        ''' <summary>
        ''' Returns True when every step parses, and False on any exception. The layout is a 4-byte
        ''' little-endian Int32 header length, then that many header bytes, then the body to the
        ''' end. For example, 100 bytes of data with a prefix of 12 give a 12-byte header and a body
        ''' of 100 - 4 - 12 = 84 bytes, which is 42 UTF-16 characters. On failure, fields assigned
        ''' before the error keep their new values, and Items and Cache stay empty if the error came
        ''' after they were cleared.
        ''' </summary>
        Friend Function LoadLicense(ByVal data As Byte()) As Boolean
            Try
                Dim stream As New IO.MemoryStream(data)
                Dim reader As New IO.BinaryReader(stream)
                stream.Position = 0
                ' A negative prefix makes ReadBytes throw ArgumentOutOfRangeException, which ends
                ' in False. A prefix larger than the data makes ReadBytes return only the bytes
                ' that are left.
                Dim header As Byte() = reader.ReadBytes(reader.ReadInt32)
                ' The body size is whatever remains after the four prefix bytes and the header. If
                ' the header was cut short, this count overshoots, and ReadBytes returns only the
                ' remaining bytes.
                Dim body As Byte() = reader.ReadBytes(CInt(stream.Length - 4 - header.Length))
                reader.Close()
                ' Encoding.Unicode is UTF-16 little-endian, so each character takes two body
                ' bytes.
                Dim text = Encoding.Unicode.GetString(body, 0, body.Length)
                ' Both collections are emptied before parsing, so entries from an earlier load
                ' never survive, even when the new data has no pair-list key.
                Items.Clear()
                Cache.Clear()
                ' Tokens alternate between key and value. Text and pair-list values are Base64,
                ' and the Base64 alphabet has no "|", so those values cannot break this split.
                Dim parts As String() = text.Split("|"c)

                ' Integer division pairs up the tokens. With 7 tokens, i runs from 0 to 2, so the
                ' seventh, unpaired token is ignored. An empty body gives one empty token, and 1 \
                ' 2 - 1 = -1, so the loop does nothing.
                For i = 0 To parts.Length \ 2 - 1
                    ' A key that matches no case is skipped silently. A repeated key overwrites
                    ' the earlier value, because pairs are handled in order.
                    Select Case parts(i * 2)
                        Case StringResources.StringTable.GndviGVx5S(19606)
                            AllowTrial = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19650)
                            AllowExtension = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19684)
                            Product = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19726)
                            Edition = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19754)
                            UseSignature = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19774)
                            IsEnabled = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19796)
                            ShowWarning = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19818)
                            AllowOffline = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19844)
                            CheckClock = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19872)
                            AllowRenewal = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19882)
                            Option01 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19892)
                            Option34 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19904)
                            Option03 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19912)
                            Option04 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19936)
                            Option05 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19962)
                            NotesText = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19988)
                            Option02 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(19998)
                            ShowNotes = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20020)
                            Option06 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20048)
                            Option07 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20068)
                            Caption = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20098)
                            Option08 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20132)
                            ' Integer fields go through Convert.ToInt32, so non-numeric text here
                            ' aborts the whole load with False.
                            GraceDays = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20166)
                            Message = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20190)
                            MaxActivations = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20234)
                            Option09 = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20266)
                            Option10 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20304)
                            Option11 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20336)
                            TrialLength = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20380)
                            Option12 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20412)
                            ' The value must start with eight digits: year, month, day.
                            ExpiryDate = ParseDate(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20456)
                            Option13 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20480)
                            WarnDays = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20516)
                            Option14 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20534)
                            RetryCount = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20564)
                            Option15 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20588)
                            CacheMinutes = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20624)
                            Option16 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20646)
                            MinLevel = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20680)
                            Option17 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20696)
                            Option18 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20744)
                            Option19 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20798)
                            Option20 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20824)
                            Option21 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20858)
                            Option22 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20906)
                            Option23 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20932)
                            Option24 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20958)
                            Option25 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(20996)
                            Option27 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21042)
                            Option28 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21078)
                            Option29 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21108)
                            Option30 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21132)
                            Option31 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21172)
                            Option33 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21212)
                            Option32 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21256)
                            Option26 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21288)
                            MessageText01 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21326)
                            MessageText02 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21364)
                            MessageText03 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21414)
                            MessageText04 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21472)
                            MessageText05 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21520)
                            MessageText06 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21562)
                            MessageText08 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21598)
                            MessageText09 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21650)
                            MessageText10 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21706)
                            MessageText11 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21758)
                            MessageText07 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21802)
                            Option35 = ParseBoolean(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21832)
                            ExpiryWarningDays = ParseInt32(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21876)
                            MessageText12 = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21920)
                            Link = DecodeText(parts(i * 2 + 1))
                        Case StringResources.StringTable.GndviGVx5S(21946)
                            ' The pair list is Base64 text that itself holds alternating key|value
                            ' tokens, so it is decoded before a second split on the same
                            ' separator.
                            Dim pairText = DecodeText(parts(i * 2 + 1))
                            Dim pairs As String() = pairText.Split("|"c)
                            ' The same pairing rule applies here: with an odd number of tokens,
                            ' the last one is dropped.
                            For j = 0 To pairs.Length \ 2 - 1
                                ' Before each key and value is added, every occurrence of one
                                ' table string is replaced with another.
                                Cache.Add(pairs(j * 2).Replace(StringResources.StringTable.GndviGVx5S(21976), StringResources.StringTable.GndviGVx5S(16988)), pairs(j * 2 + 1).Replace(StringResources.StringTable.GndviGVx5S(21976), StringResources.StringTable.GndviGVx5S(16988)))
                            Next
                    End Select
                Next

                ' This runs after the loop, so Option17 ends up False whenever any of Option11
                ' through Option16 is True, wherever Option17's own key appeared in the data. Or
                ' evaluates all six operands.
                If Option11 Or Option12 Or Option13 Or Option14 Or Option15 Or Option16 Then
                    Option17 = False
                End If

            Catch
                ' This catch has no filter, so bad Base64, non-numeric integers, impossible dates
                ' and truncated data all end up as False instead of an exception.
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Only a value equal to one table string yields True. Anything else, including an empty
        ''' value, yields False rather than throwing.
        ''' </summary>
        Friend Function ParseBoolean(ByVal value As String) As Boolean
            If value = StringResources.StringTable.GndviGVx5S(13314) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Convert.ToInt32 throws FormatException for non-numeric text and OverflowException
        ''' outside the Int32 range. Inside LoadLicense, these reach its Catch.
        ''' </summary>
        Friend Function ParseInt32(ByVal value As String) As Integer
            Return System.Convert.ToInt32(value)
        End Function

        Friend Function DecodeText(ByVal value As String) As String
            ' Returning early for empty input skips Base64 decoding, so an empty token becomes an
            ' empty string.
            If value.Length = 0 Then Return ""
            Dim bytes As Byte() = System.Convert.FromBase64String(value)
            ' The bytes are read as UTF-16, and Trim removes leading and trailing white space from
            ' the decoded text.
            Return Encoding.Unicode.GetString(bytes, 0, bytes.Length).Trim
        End Function

        ''' <summary>
        ''' Reads the year from characters 0–3, the month from 4–5 and the day from 6–7, and ignores
        ''' anything after the eighth character. A shorter string makes Substring throw
        ''' ArgumentOutOfRangeException, and an impossible month or day makes the DateTime
        ''' constructor throw.
        ''' </summary>
        Friend Function ParseDate(ByVal value As String) As Date
            Dim year = value.Substring(0, 4)
            Dim month = value.Substring(4, 2)
            Dim day = value.Substring(6, 2)
            Return New DateTime(System.Convert.ToInt32(year), System.Convert.ToInt32(month), System.Convert.ToInt32(day))
        End Function

    End Class

    ''' <summary>
    ''' Creates an ActivationService for one endpoint URL and forwards license bytes to its
    ''' synchronous Activate.
    ''' </summary>
    Friend Class LicenseActivator
        ''' <summary>
        ''' The field is typed as Object, so every call casts it back to ActivationService before
        ''' use.
        ''' </summary>
        Private _client As Object

        Public Sub New(ByVal url As String)
            _client = New ActivationLicenseProvider.ActivationService(url)
        End Sub

        ''' <summary>
        ''' Blocks until the service replies. SOAP faults and network errors come back as exceptions
        ''' from the underlying Invoke.
        ''' </summary>
        Public Function ActivateLicense(ByVal license As Byte()) As Byte()
            Return DirectCast(_client, ActivationLicenseProvider.ActivationService).Activate(license)
        End Function
    End Class


    ''' <summary>
    ''' A SOAP client proxy. Each calling style invokes the remote operation named by the same table
    ''' string, with the license array as its only argument and a byte array as its result.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code"), System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"), System.Web.Services.WebServiceBindingAttribute(Name:="ActivationServiceSoap", [Namespace]:="http://tempuri.org/")> _
    Friend Class ActivationService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Created on the first asynchronous call and reused afterwards, so every InvokeAsync
        ''' reports back through OnActivateCompleted.
        ''' </summary>
        Private _activateCompletedCallback As System.Threading.SendOrPostCallback

        Public Sub New(ByVal url As String)
            MyBase.New()
            ' Sets the endpoint address that every Invoke, BeginInvoke and InvokeAsync call on
            ' this instance goes to.
            Me.Url = url
        End Sub

        Public Event ActivateCompleted As ActivationLicenseProvider.ActivateCompletedEventHandler

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Activate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Activate(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal license() As Byte) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Invoke sends the license as base64Binary in a wrapped literal request and returns
            ' the response parts. Element 0 is the returned byte array.
            Dim results() As Object = Me.Invoke(StringResources.StringTable.GndviGVx5S(21992), New Object() {license})
            Return CType(results(0), Byte())
        End Function

        ''' <summary>
        ''' BeginActivate returns at once. EndActivate must later be given the same IAsyncResult to
        ''' get the bytes, or the exception the call raised.
        ''' </summary>
        Public Function BeginActivate(ByVal license() As Byte, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke(StringResources.StringTable.GndviGVx5S(21992), New Object() {license}, callback, asyncState)
        End Function

        Public Function EndActivate(ByVal asyncResult As System.IAsyncResult) As Byte()
            ' EndInvoke blocks if the call has not finished yet, and rethrows any error from the
            ' call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Byte())
        End Function

        Public Overloads Sub ActivateAsync(ByVal license() As Byte)
            ' Passing Nothing as the user state means this call can only be cancelled by passing
            ' Nothing to CancelActivateAsync.
            Me.ActivateAsyncWithState(license, Nothing)
        End Sub

        ''' <summary>
        ''' InvokeAsync returns immediately. When the call completes, the callback receives
        ''' InvokeCompletedEventArgs holding the results, the error, the cancel flag and the user
        ''' state.
        ''' </summary>
        Public Overloads Sub ActivateAsyncWithState(ByVal license() As Byte, ByVal userState As Object)
            If (Me._activateCompletedCallback Is Nothing) Then
                Me._activateCompletedCallback = AddressOf Me.OnActivateCompleted
            End If
            Me.InvokeAsync(StringResources.StringTable.GndviGVx5S(21992), New Object() {license}, Me._activateCompletedCallback, userState)
        End Sub

        Private Sub OnActivateCompleted(ByVal arg As Object)
            ' If no handler is attached, the result and any error are dropped without notice.
            If (Not (Me.ActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array is passed through unchanged, and GetResult reads its first
                ' element.
                RaiseEvent ActivateCompleted(Me, New ActivationLicenseProvider.ActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Shadows hides the base CancelAsync. The userState must be the same object that was given
        ''' to ActivateAsyncWithState.
        ''' </summary>
        Public Shadows Sub CancelActivateAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"), System.Diagnostics.DebuggerStepThroughAttribute(), System.ComponentModel.DesignerCategoryAttribute("code")> _
    Friend Class ActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private _results() As Object

        ''' <summary>
        ''' The base class keeps the error, the cancel flag and the user state. Only the raw results
        ''' array is stored here.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me._results = results
        End Sub

        Public Function GetResult() As Byte()
            ' RaiseExceptionIfNecessary throws InvalidOperationException if the call was
            ' cancelled, or TargetInvocationException wrapping the error if it failed. So
            ' results(0) is read only after a successful call.
            Me.RaiseExceptionIfNecessary()
            Return CType(Me._results(0), Byte())
        End Function
    End Class

    Private Class LicenseCheckTimer

        ''' <summary>
        ''' The field is Shared, so at most one timer is tracked per process. DisposeTimer releases
        ''' it and sets it back to Nothing.
        ''' </summary>
        Friend Shared _renewalTimer As System.Threading.Timer
        ''' <summary>
        ''' Shared flag that stays True once the check has run, so the check runs at most once per
        ''' process.
        ''' </summary>
        Private Shared _checkStarted As Boolean = False
        Private Shared _syncRoot As New Object

        ''' <summary>
        ''' Timer callbacks run on thread-pool threads and can overlap. The lock and the flag let
        ''' only the first callback that finds XF2fyGY23H True go on to call RwD50pVm7p(True). Later
        ''' callbacks wait for the lock, see the flag and return.
        ''' </summary>
        Friend Shared Sub OnTimerCallback(ByVal state As Object)
            SyncLock _syncRoot
                If Not _checkStarted AndAlso XF2fyGY23H Then
                    ' The flag is set before the call, so if RwD50pVm7p throws, the check is still
                    ' not repeated by later callbacks.
                    _checkStarted = True
                    RwD50pVm7p(True)
                    ' Disposing the timer here stops further callbacks once the check has run.
                    DisposeTimer()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Disposes the timer if one exists and then clears the field. A second call finds Nothing
        ''' and only assigns Nothing again.
        ''' </summary>
        Public Shared Sub DisposeTimer()
            If Not ActivationLicenseProvider.LicenseCheckTimer._renewalTimer Is Nothing Then
                ActivationLicenseProvider.LicenseCheckTimer._renewalTimer.Dispose()
            End If

            ActivationLicenseProvider.LicenseCheckTimer._renewalTimer = Nothing
        End Sub

    End Class
End Class
End Namespace
