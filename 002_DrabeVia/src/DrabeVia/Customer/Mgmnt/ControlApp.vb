' Hosts the program on the Visual Basic application model. Main creates the single ControlApp,
' keeps it in a shared field and runs it; the base Run then calls OnInitialize and later
' OnCreateMainForm. The instance enforces one running copy, uses Windows authentication and shuts
' down when the menu form closes. The shared helpers CloseSplashScreen and GetInstance rely on
' mInstance, which is set only by Main.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports Microsoft.VisualBasic.ApplicationServices

Namespace DrabeVia.Customer.Mgmnt
Friend Class ControlApp
    Inherits WindowsFormsApplicationBase

    Friend Const ApplicationKey As String = "No1rt4he2rn2Ap0ex"

    ''' <summary>
    ''' Nothing until Main runs; every shared helper that reads it assumes Main came first.
    ''' </summary>
    Private Shared mInstance As ControlApp

    Public Shared Sub Main(ByVal args As String())
        mInstance = New ControlApp()
        mInstance.Run(args)
    End Sub

    Public Shared Function GetInstance() As ControlApp
        Return mInstance
    End Function

    Public Sub New()
        MyBase.New(AuthenticationMode.Windows)
        Me.EnableVisualStyles = True
        Me.IsSingleInstance = True
        Me.SaveMySettingsOnExit = True
        Me.ShutdownStyle = ShutdownMode.AfterMainFormCloses
    End Sub

    Public Shared Sub CloseSplashScreen()

        Try
            ' Only reports the state and does not return early, so the splash screen is still
            ' closed afterwards.
            If mInstance.MainForm Is Nothing OrElse Not mInstance.MainForm.IsHandleCreated Then
                MessageBox.Show("MAIN FORM IS NOTHING OR IS NOT HANDLED")
            End If
            If Not mInstance.SplashScreen Is Nothing Then
                ' When called from another thread, this method runs itself again on the splash
                ' screen's thread, where the Else branch closes the form.
                If mInstance.SplashScreen.InvokeRequired Then
                    mInstance.SplashScreen.Invoke(New MethodInvoker(AddressOf CloseSplashScreen))
                Else
                    mInstance.SplashScreen.Close()
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("UH OH: " & ex.Message)
        End Try

    End Sub

    Public Shared Function Is64BitProcess() As Boolean
        ' A pointer is 8 bytes in a 64-bit process and 4 bytes in a 32-bit one.
        Return (IntPtr.Size = 8)
    End Function

    Public Shared Sub MakeFullScreen(ByVal form As Form)
        ' Turning off auto-scaling keeps the form from rescaling itself after it is maximized
        ' without borders.
        form.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        form.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        form.ControlBox = False
        form.MaximizeBox = False
        form.MinimizeBox = False
        form.StartPosition = FormStartPosition.CenterScreen
        form.WindowState = FormWindowState.Maximized
    End Sub

    Protected Overrides Sub OnCreateMainForm()
        DevExpress.Skins.SkinManager.EnableFormSkins()
        ' The skin name must match a registered skin and is set before the menu form is created,
        ' so the form picks up the skin.
        DevExpress.LookAndFeel.UserLookAndFeel.Default.SetSkinStyle("Office 2016 Colorful")
        System.Windows.Forms.Application.EnableVisualStyles()

        Me.MainForm = New frmMenu()
    End Sub

    ''' <summary>
    ''' The empty override never creates a splash form, so CloseSplashScreen finds none unless one
    ''' is assigned elsewhere.
    ''' </summary>
    Protected Overrides Sub OnCreateSplashScreen()
    End Sub

    Protected Overrides Function OnInitialize(ByVal commandLineArgs As ReadOnlyCollection(Of String)) As Boolean
        ' The following sets the CurrentThread name property to "UI Thread"
        Thread.CurrentThread.Name = "UI Thread"

        ' The following forces the whole application to run on a single core.
        Process.GetCurrentProcess.ProcessorAffinity = New IntPtr(1)

        ' The base call must still run; it performs the standard startup, and a False result ends
        ' the application.
        Return MyBase.OnInitialize(commandLineArgs)
    End Function

    Protected Overrides Function OnStartup(ByVal eventArgs As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean
        Return MyBase.OnStartup(eventArgs)
    End Function

    Protected Overrides Function OnUnhandledException(ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) As Boolean
        ' Shows the message first and then lets the base handling decide whether the application
        ' keeps running.
        MessageBox.Show("Unhandled exception: " & e.Exception.Message, "Unhandled Exception Occurred", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return MyBase.OnUnhandledException(e)
    End Function

End Class
End Namespace
