Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

<Collection("Program")>
Public Class ConfigTests
    <Fact>
    Public Sub UnreadableConfigurationIsMovedAsideAndRecreated()
        Dim folder As String = Path.GetDirectoryName(ConfigFile)
        ' Writing first makes sure the file exists with the timeout entry that the Replace below
        ' looks for. The backups already present are listed so that the one this run makes can be
        ' told apart.
        App.Configuration.Write()
        Dim before = Directory.GetFiles(folder, "Configuration_*.xml")
        Dim unreadable As String = File.ReadAllText(ConfigFile).Replace("""MessageTimeOut_Seconds"" value=""0""", """MessageTimeOut_Seconds"" value=""soon""")
        File.WriteAllText(ConfigFile, unreadable)
        ' Invoking App's type initializer reruns its shared constructor, which is the only way to
        ' repeat that one-time load in the same process. The test expects it to read the damaged
        ' file again.
        GetType(App).TypeInitializer.Invoke(Nothing, Nothing)
        ' Single fails unless the reload left exactly one new backup, and the next assertion
        ' expects that backup to hold the damaged text unchanged.
        Dim backup As String = Directory.GetFiles(folder, "Configuration_*.xml").Except(before).Single()
        Assert.Equal(unreadable, File.ReadAllText(backup))
        ' Deleting the backup at once keeps backups from piling up across runs in the shared
        ' settings folder.
        File.Delete(backup)
        ' The recreated file is expected to carry defaults: this endpoint name, and the timeout
        ' back at "0".
        Assert.Equal("netTcp_CoreMain", App.Configuration.CoreEndPointName)
        Assert.Contains("""MessageTimeOut_Seconds"" value=""0""", File.ReadAllText(ConfigFile))
    End Sub

    <Fact>
    Public Sub FolderNamesDropCharactersNotAllowedInFileNames()
        ' The slash is dropped rather than replaced, so the two halves join.
        Assert.Equal("DrabeVia", Globals.SanitizeFileName("Drabe/Via"))
    End Sub

    <Fact>
    Public Sub ConnectionStringsUseIntegratedSecurityOrUserAndPassword()
        With App.Configuration
            .SQLGalaxyTRACKDataSource = "core-db"
            .SQLGalaxyTRACKInitialCatalog = "Core"
            .SQLGalaxyTRACKIntegratedSecurity = True
            .SQLGalaxyTRACKUser = "unused"
            .SQLCustomerDataSource = "customer-db"
            .SQLCustomerInitialCatalog = "Customers"
            .SQLCustomerIntegratedSecurity = False
            .SQLCustomerUser = "clerk"
            .SQLCustomerPassword = "pw"
        End With
        ' Both strings are built before Read is called, so they come from the values set above and
        ' not from the file.
        Dim core As New SqlConnectionStringBuilder(Globals.GetGalaxyTrackConnectionString())
        Dim customer As New SqlConnectionStringBuilder(Globals.GetCustomerConnectionString())
        App.Configuration.Read()
        ' With integrated security on, the user set above stays out of the string and UserID is
        ' empty. The timeout of 5 is not set by this test, so it comes from
        ' GetGalaxyTrackConnectionString itself.
        Assert.Equal({"core-db", "Core", "True", "", "5"}, {core.DataSource, core.InitialCatalog, CStr(core.IntegratedSecurity), core.UserID, CStr(core.ConnectTimeout)})
        ' With integrated security off, both user and password go into the string.
        Assert.Equal({"customer-db", "Customers", "False", "clerk", "pw"}, {customer.DataSource, customer.InitialCatalog, CStr(customer.IntegratedSecurity), customer.UserID, customer.Password})
    End Sub
End Class
