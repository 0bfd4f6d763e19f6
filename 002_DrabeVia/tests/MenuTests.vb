Imports System.IO
Imports DevExpress.LookAndFeel
Imports Xunit

<Collection("Program")>
Public Class MenuTests
    Private Const Tag As String = "41081000605089009000054841C03410000F"

    Private Shared Function ShowMenu() As frmMenu
        Dim menu As New frmMenu()
        menu.Show()
        ' The version label leaving its placeholder is taken as the sign that the form finished
        ' loading; the assertion fails after ten seconds.
        Assert.True(PumpUntil(Function() menu.lblVersion.Text <> "Version: Unknown"))
        Return menu
    End Function

    <Fact>
    Public Sub StartShowsTheSkinnedMenuWithItsVersion()
        ' Main runs on its own thread because it stays in its message loop until the menu exits;
        ' the Join at the end checks that it returns.
        Dim main As New Threading.Thread(Sub() ControlApp.Main(New String() {}))
        main.Start()
        Dim menu As frmMenu = Nothing
        ' The menu belongs to Main's thread, so the test polls OpenForms and waits for the handle,
        ' without which Invoke cannot be used.
        Assert.True(Threading.SpinWait.SpinUntil(Function()
                                                     menu = Application.OpenForms.OfType(Of frmMenu).FirstOrDefault()
                                                     Return menu IsNot Nothing AndAlso menu.IsHandleCreated
                                                 End Function, 10000))
        Assert.True(Threading.SpinWait.SpinUntil(Function() CStr(menu.Invoke(Function() menu.lblVersion.Text)) = "Version: " & GetType(App).Assembly.GetName().Version.ToString(), 10000))
        ' The DevExpress stub only stores the skin name, so this checks the name the program asked
        ' for, not any look.
        Assert.Equal("Office 2016 Colorful", UserLookAndFeel.Default.SkinName)
        menu.Invoke(Sub() menu.btnExit.PerformClick())
        Assert.True(main.Join(10000))
    End Sub

    <Fact>
    Public Sub FirstRunSeedsTheSettingsPassword()
        ' An empty stored code stands for a first run.
        App.Configuration.InstalledResourceCode = ""
        Dim menu = ShowMenu()
        Dim stored As String = App.Configuration.InstalledResourceCode
        ' The stored value is not the one-argument hash of the text, yet hashing the same text
        ' with the stored value as second argument gives it back.
        Assert.NotEqual(Security.EncryptStringSHA256("CS-08784"), stored)
        Assert.Equal(stored, Security.EncryptStringSHA256("CS-08784", stored))
        ' The seeded value must reach the file, not just memory.
        Assert.Contains(stored, File.ReadAllText(ConfigFile))
        menu.Close()
    End Sub

    <Fact>
    Public Sub CoreLinkTurnsGreenWhenAcceptedAndRedWhenDropped()
        ' The port of App.config's netTcp_CoreMain endpoint.
        Dim server As New CoreScheduler.CoreSchedulerServer(8523)
        ' The server starts before the menu so its link can find it. The client stub retries every
        ' two seconds, so PumpUntil's ten seconds covers several tries.
        server.Start()
        Dim menu = ShowMenu()
        Try
            Assert.True(PumpUntil(Function() menu.lblCoreStatus.BackColor = Color.LimeGreen))
            Assert.Equal("Link To CoreScheduler: Authenticated", menu.lblCoreStatus.Text)
        Finally
            ' Stopping the server in Finally releases the port even when an assertion fails.
            server.Stop()
        End Try
        ' The server stub's Stop closes each client, which ends the client's read loop and raises
        ' its disconnected events.
        Assert.True(PumpUntil(Function() menu.lblCoreStatus.BackColor = Color.Red))
        Assert.Equal("Link To CoreScheduler: ---", menu.lblCoreStatus.Text)
        menu.Close()
    End Sub

    <Fact>
    Public Sub ExitClosesTheMenuAndTheCoreLink()
        Dim menu = ShowMenu()
        ' The link is kept before exit because the menu is expected to clear mCoreCtrl.
        Dim link = menu.mCoreCtrl
        menu.btnExit.PerformClick()
        Assert.True(menu.IsDisposed)
        Assert.Null(menu.mCoreCtrl)
        Assert.False(link.IsConnected)
    End Sub

    <Fact>
    Public Sub SettingsOpenOnlyWithThePassword()
        App.Configuration.InstalledResourceCode = Security.EncryptStringSHA256("s3cret")
        App.Configuration.Write()
        Dim menu = ShowMenu()
        ' A password of Nothing makes the answer click Cancel instead of OK.
        Dim password As String = Nothing, optionsButton As String = "OK"
        Dim answer = Sub(f As Form)
                         If TypeOf f Is frmEnterPassword Then
                             CType(f, frmEnterPassword).txtPassword.Text = password
                             ButtonOf(f, If(password Is Nothing, "Cancel", "OK")).PerformClick()
                         ElseIf TypeOf f Is frmOptions Then
                             App.Configuration.RFIDSerialNumber = "RG950-" & optionsButton
                             ButtonOf(f, optionsButton).PerformClick()
                         Else
                             ' Any other form, such as the message box after a wrong password, is
                             ' simply closed.
                             f.Close()
                         End If
                     End Sub
        Dim clickSettings = Sub() menu.btnSettings.PerformClick()

        Assert.Equal({"frmEnterPassword"}, WithDialogs(answer, clickSettings))
        password = "wrong"
        Assert.Equal({"frmEnterPassword", "MessageBoxForm"}, WithDialogs(answer, clickSettings))
        password = "s3cret"
        Assert.Equal({"frmEnterPassword", "frmOptions"}, WithDialogs(answer, clickSettings))
        Assert.Contains("RG950-OK", File.ReadAllText(ConfigFile))
        optionsButton = "Cancel"
        ' The answer sets RFIDSerialNumber to "RG950-Cancel" before clicking Cancel. The
        ' assertions below expect the saved "RG950-OK" back in memory and nothing new in the file.
        WithDialogs(answer, clickSettings)
        Assert.Equal("RG950-OK", App.Configuration.RFIDSerialNumber)
        Assert.DoesNotContain("RG950-Cancel", File.ReadAllText(ConfigFile))
        ' A hash kept by an older file, an unsalted SHA-256 of "s3cret", still opens the settings.
        App.Configuration.InstalledResourceCode = "1ec1c26b50d5d3c58d9583181af8076655fe00756bf7285940ba3670f99fcba0"
        ' The answer still types "s3cret" here.
        Assert.Equal({"frmEnterPassword", "frmOptions"}, WithDialogs(answer, clickSettings))
        menu.Close()
    End Sub

    <Fact>
    Public Sub SerialNumbersListsEachScannedTag()
        Dim menu = ShowMenu()
        Dim link As String = Nothing, lines As String() = Nothing
        WithDialogs(Sub(f)
                        Dim report = CType(f, FrmReport)
                        link = report.lblCore.Text
                        ' Setting the text is expected to fill lstSerials at once, since the list
                        ' is read right after without pumping. In the raw URI, 128 bits give eight
                        ' words and ".x08" sets the toggle with AFI 08, so TryParseRawUri builds
                        ' the PC word 4108 (8<<11 or 100 or 08 in hex), the same as the tag's
                        ' first four digits. The blank line gives no entry, and the last line
                        ' differs only in its AFI byte.
                        report.txtTags.Text = Tag & vbCrLf & "urn:epc:raw:128.x08.x" & Tag.Substring(4) & vbCrLf & vbCrLf & "410B" & Tag.Substring(4)
                        lines = report.lstSerials.Items.Cast(Of String).ToArray()
                        report.Close()
                    End Sub, Sub() menu.btnAssetTracking.PerformClick())
        ' No server is listening in this test, so the report shows the link as down.
        Assert.Equal("Core link: not connected", link)
        Assert.Equal({"42B73A15: 10042-B7.3.A.15", "42B73A15: 10042-B7.3.A.15", "410B" & Tag.Substring(4) & ": not a DorreLio-128 tag"}, lines)
        menu.Close()
    End Sub
End Class
