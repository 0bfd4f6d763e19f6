' Stand-in for the maker's NorthernApex.MEdwards.Core client, which no registry serves: only the
' members that the project calls. It resolves its endpoint's address by name from the program's
' App.config (system.serviceModel/client/endpoint) and talks a line protocol over TCP to the
' CoreScheduler stand-in in stubs/CoreScheduler: "AUTH code" is answered "OK text" or
' "DENIED text". It reconnects until it is shut down.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace NorthernApex.MEdwards.Core

    Public Enum ErrorCode
        None
        UnknownError
        AuthenticationFailed
        ConnectionLost
    End Enum

    Public Class CoreAuthResponse
        Private ReadOnly mCode As ErrorCode

        Public Sub New(code As ErrorCode, message As String)
            mCode = code
            ErrMsg = message
        End Sub

        Public Property ErrMsg As String

        Public ReadOnly Property IsError As Boolean
            Get
                Return mCode <> ErrorCode.None
            End Get
        End Property
    End Class

    Public Class CoreClientControl
        Public Delegate Sub ConnectionStatusChangedDelegate(sender As Object, connected As Boolean)
        Public Delegate Sub AuthenticationChangedDelegate(sender As Object, response As CoreAuthResponse)

        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event AuthenticationChanged As AuthenticationChangedDelegate

        Private Const RetryMilliseconds As Integer = 2000
        Private ReadOnly mAddress As Uri
        Private ReadOnly mCryptoResourceCode As String
        Private ReadOnly mStop As New ManualResetEvent(False)
        Private mThread As Thread
        Private mClient As TcpClient
        Private mConnected As Boolean

        Public Sub New(endpointName As String, cryptoResourceCode As String)
            Dim config = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
            Dim endpoint = config.Descendants("endpoint").FirstOrDefault(Function(e) CStr(e.Attribute("name")) = endpointName)
            If endpoint Is Nothing Then Throw New ArgumentException("No client endpoint in App.config: " & endpointName, "endpointName")
            mAddress = New Uri(CStr(endpoint.Attribute("address")))
            mCryptoResourceCode = If(cryptoResourceCode, "")
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mConnected
            End Get
        End Property

        Public Sub Start()
            mThread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "CoreClientControl"}
            mThread.Start()
        End Sub

        Private Sub Run()
            Do
                Try
                    mClient = New TcpClient(mAddress.Host, mAddress.Port)
                    Dim stream = mClient.GetStream()
                    Dim reader As New StreamReader(stream)
                    Dim writer As New StreamWriter(stream) With {.AutoFlush = True}
                    mConnected = True
                    RaiseEvent ConnectionStatusChanged(Me, True)
                    writer.WriteLine("AUTH " & mCryptoResourceCode)
                    Dim line As String = reader.ReadLine()
                    Do While line IsNot Nothing
                        Dim text As String = line.Substring(line.IndexOf(" "c) + 1)
                        RaiseEvent AuthenticationChanged(Me, New CoreAuthResponse(If(line.StartsWith("OK "), ErrorCode.None, ErrorCode.AuthenticationFailed), text))
                        line = reader.ReadLine()
                    Loop
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                End Try
                mClient?.Close()
                If mConnected Then
                    mConnected = False
                    RaiseEvent ConnectionStatusChanged(Me, False)
                    RaiseEvent AuthenticationChanged(Me, New CoreAuthResponse(ErrorCode.ConnectionLost, "Link to CoreScheduler dropped"))
                End If
            Loop Until mStop.WaitOne(RetryMilliseconds)
        End Sub

        ''' <summary>
        ''' Closes the link and waits up to the given time for the client's thread to end.
        ''' </summary>
        Public Sub ShutdownWithWait(milliseconds As Integer)
            Shutdown()
            mThread?.Join(milliseconds)
        End Sub

        Public Sub Shutdown()
            mStop.Set()
            mClient?.Close()
        End Sub
    End Class

End Namespace
