' Acts as the main menu that seeds the settings password, gets a license validation code and uses
' it to start a client connection to a core server, then shows that connection's state in a status
' label. Load calls InitializeCoreControl once. The client's connection and authentication events
' can arrive on other threads and are moved onto the UI thread before they touch CoreStatus,
' CoreAuthenticated and the label. The settings button puts a password check against the stored
' hash in front of the options dialog, and the asset tracking button passes the live client to the
' report form. Closing the form tears the client down through DisposeCoreControl.
Imports System.ComponentModel
Imports NorthernApex.MEdwards.Core
Imports NorthernApex.Threading
Imports NorthernApex.Logger

Namespace DrabeVia.Customer.Mgmnt
    Public Class frmMenu



#Region " Private Variables"
        Private LicenseInstance As clsIntelliLockLicense
        ''' <summary>
        ''' Holds the last value from the ConnectionStatusChanged event; while False, the
        ''' authentication handler appends " - NO CORE LINK" to the response message.
        ''' </summary>
        Private CoreStatus As Boolean = False
        ''' <summary>
        ''' Set from each authentication response as the inverse of its IsError flag.
        ''' </summary>
        Private CoreAuthenticated As Boolean = False
        Private ValidationCode As String = String.Empty   'The validation code produced by "GetValidationCode" once and saved for future use

#End Region


#Region "Form Creation/Close"
        Private Sub frmMenu_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            Call GlobalsFunctions.LogAppStartMessage()

            NorthernApex.Logger.AppLogger.LogMsgUncond(LogLevel.Trace, "App: {0} starting: {1} - {2}", Me.Text, My.Application.Info.ProductName, My.Application.Info.Version.ToString)

            lblVersion.Text = $"Version: {My.Application.Info.Version.ToString}"

            ' The settings password is checked against this stored value, so it is seeded only
            ' when empty, from the DefaultSettingsPassword setting, and written at once; a
            ' non-empty value is never overwritten here.
            If String.IsNullOrEmpty(App.Configuration.InstalledResourceCode) Then
                App.Configuration.InstalledResourceCode = Security.EncryptStringSHA256(System.Configuration.ConfigurationManager.AppSettings("DefaultSettingsPassword"))
                App.Configuration.Write()
            End If

            ' App validation
            LicenseInstance = New clsIntelliLockLicense
            ' The validation code becomes the crypto resource code handed to the core client, so
            ' the license object must be created before the connection is started.
            ValidationCode = LicenseInstance.GetValidationCode()

            InitializeCoreControl(ValidationCode)

        End Sub

        Private Sub frmMenu_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
            'Ensure we disconnect from server when we exit app
            DisposeCoreControl()
            ' Runs after DisposeCoreControl, which can block for about four and a half seconds (a
            ' 2000 ms wait plus a 2500 ms sleep) before the form finishes closing.
            Process.GetProcessesByName("CoreScheduler")
        End Sub

        Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
            Me.Close()
        End Sub
#End Region

        ''' <summary>
        ''' Returns True only when the dialog is confirmed and the entered password, encrypted with
        ''' the stored value as the second argument, equals that stored value. A cancelled dialog
        ''' sets Cancelled and returns False. A wrong password shows a warning and returns False
        ''' with Cancelled left unchanged. Any exception also returns False.
        ''' </summary>
        Protected Function CheckPasswordEntry(EncryptedValidPassword As String, Optional ByRef Cancelled As Boolean = False) As Boolean
            'Help to check a passwords using EncryptedValidPassword String and validate a user entered string encryption is encrypted to match stored value
            Try
                Dim Complete = False
                Using FrmPassword As New frmEnterPassword
                    If FrmPassword.ShowDialog() = DialogResult.OK Then
                        If Security.EncryptStringSHA256(FrmPassword.Password, EncryptedValidPassword) = EncryptedValidPassword Then
                            Complete = True
                        Else
                            MessageBox.Show("Password is incorrect", "DrabeVia", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                    Else
                        Cancelled = True
                    End If
                End Using
                Return Complete
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub btnSettings_Click(sender As Object, e As EventArgs) Handles btnSettings.Click
            Try
                Dim EncryptedValidPassword As String = App.Configuration.InstalledResourceCode
                Dim Cancelled As Boolean = False
                ' Cancellation and a wrong password both end here, so the options form opens only
                ' after a successful check.
                If CheckPasswordEntry(EncryptedValidPassword, Cancelled) = False Then Exit Sub
                Using frmOptions As New frmOptions(False)
                    frmOptions.ShowDialog()
                End Using
                ' Runs after the options dialog closes, so the start message is logged again with
                ' any settings the dialog changed.
                Call GlobalsFunctions.LogAppStartMessage()

            Catch ex As Exception
                AppLogger.LogMsgUncond(LogLevel.Warning, "{0} Error in {1}: {2}", Me.Text, "btnSettings_Click", ex.ToString)
            End Try
        End Sub

        Private Sub btnAssetTracking_Click(sender As Object, e As EventArgs) Handles btnAssetTracking.Click
            ' Passes the current client, which is Nothing if InitializeCoreControl failed before
            ' the assignment or if the client has already been disposed.
            Using ReportForm As New FrmReport(mCoreCtrl)
                ReportForm.ShowDialog()
            End Using
        End Sub

#Region "Server Communications"
        ''' <summary>
        ''' Public so other code can reach the same client, and replaced on every call to
        ''' InitializeCoreControl.
        ''' </summary>
        Public mCoreCtrl As CoreClientControl
        Private CryptoString As String = String.Empty
        Private Sub InitializeCoreControl(CryptoResourceCode As String)
            Try
                ' Disposes any earlier client first, so its handlers are removed and two clients
                ' never run side by side.
                If mCoreCtrl IsNot Nothing Then DisposeCoreControl()

                mCoreCtrl = New CoreClientControl(App.Configuration.CoreEndPointName, CryptoResourceCode)

                ' The handlers are attached before Start so that status events raised once the
                ' client starts reach the form.
                AddHandler mCoreCtrl.ConnectionStatusChanged, AddressOf CoreControlConnection
                AddHandler mCoreCtrl.AuthenticationChanged, AddressOf CoreControlAuthentication

                mCoreCtrl.Start()
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "InitializeCoreControl Error: {0}", ex.Message & vbCrLf & ex.ToString)
            End Try
        End Sub

        ' Change this to how your CoreControl shuts down in your application
        Private Sub DisposeCoreControl()
            ' Failure to really shutdown the client control will produce multiple error on exit
            Try
                If mCoreCtrl IsNot Nothing Then
                    ' The handlers are removed before shutdown so that events raised while the
                    ' client closes do not update a label on a closing form.
                    RemoveHandler mCoreCtrl.ConnectionStatusChanged, AddressOf CoreControlConnection
                    RemoveHandler mCoreCtrl.AuthenticationChanged, AddressOf CoreControlAuthentication
                    ' Tries a bounded shutdown first, pauses, then calls Shutdown again
                    ' unconditionally as a final stop.
                    mCoreCtrl.ShutdownWithWait(2000)
                    Threading.Thread.Sleep(2500)
                    mCoreCtrl.Shutdown()
                End If

                mCoreCtrl = Nothing
                ' Failure to really shutdown the client control will produce multiple error on exit

                lblCoreStatus.Text = String.Format(lblCoreStatus.Tag.ToString, "---")
                lblCoreStatus.BackColor = Color.Red
                lblCoreStatus.ForeColor = Color.Black

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "DisposeCoreControl Error: {0}", ex.Message & vbCrLf & ex.ToString)
            End Try
        End Sub

        Private Sub CoreControlAuthentication(sender As Object, Response As CoreAuthResponse)
            Try
                ' A call from another thread is re-posted with BeginInvoke to this same method on
                ' the UI thread and returns at once; only the UI-thread pass reaches the Else
                ' branch.
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New CoreClientControl.AuthenticationChangedDelegate(AddressOf CoreControlAuthentication), sender, Response)
                Else
                    If (Response Is Nothing) Then

                        ' Replaces a missing response with an UnknownError one, so the logging and
                        ' the IsError test below can still run.
                        Response = New CoreAuthResponse(ErrorCode.UnknownError, "Fault Receiving Response")
                    End If
                    AppLogger.LogMsg(LogLevel.Trace, "CoreControlAuthentication: {0}", Response.ErrMsg.ToString)

                    If Not CoreStatus Then
                        ' The Contains check keeps the suffix from being appended twice if the
                        ' same response object comes through again.
                        If Not Response.ErrMsg.Contains(" - NO CORE LINK") Then Response.ErrMsg &= " - NO CORE LINK"
                    End If

                    CoreAuthenticated = Not Response.IsError
                    ' Green needs both a successful response and a client that still reports
                    ' IsConnected; any other case shows red "---".
                    If CoreAuthenticated And mCoreCtrl.IsConnected Then
                        lblCoreStatus.Text = String.Format(lblCoreStatus.Tag.ToString, "Authenticated")
                        lblCoreStatus.BackColor = Color.LimeGreen
                        lblCoreStatus.ForeColor = Color.Black
                    Else
                        lblCoreStatus.Text = String.Format(lblCoreStatus.Tag.ToString, "---")
                        lblCoreStatus.BackColor = Color.Red
                        lblCoreStatus.ForeColor = Color.Black
                    End If
                End If

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "CoreControlAuthentication Error: {0}", ex.Message & vbCrLf & ex.ToString)
            End Try
        End Sub

        Private Sub CoreControlConnection(sender As Object, connected As Boolean)
            Try
                If Me.InvokeRequired Then
                    ' Uses the same UI-thread marshalling as the authentication handler.
                    Me.BeginInvoke(New CoreClientControl.ConnectionStatusChangedDelegate(AddressOf CoreControlConnection), sender, connected)
                Else
                    AppLogger.LogMsg(LogLevel.Trace, "CoreControlConnection: {0}", connected.ToString)
                    CoreStatus = connected
                    ' This branch only turns the label green. A False value leaves the label as it
                    ' is until the authentication handler or DisposeCoreControl sets it red.
                    If CoreStatus And mCoreCtrl.IsConnected Then
                        lblCoreStatus.Text = String.Format(lblCoreStatus.Tag.ToString, "Authenticated")
                        lblCoreStatus.BackColor = Color.LimeGreen
                        lblCoreStatus.ForeColor = Color.Black
                    End If


                End If
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "CoreControlConnection Error: {0}", ex.Message & vbCrLf & ex.ToString)
            End Try
        End Sub

#End Region

    End Class
End Namespace
