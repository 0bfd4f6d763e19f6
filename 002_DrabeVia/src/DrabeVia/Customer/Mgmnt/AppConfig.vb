' Holds the application's settings (two SQL connection definitions, verbose logging, an RFID
' serial number and a service endpoint name) and saves and loads them through the Westwind
' configuration library. The constructor fills the properties with built-in values first, so a new
' instance starts from known settings before any stored ones are read. When the library asks for a
' provider, OnCreateDefaultProvider points it at an XML file in the app data folder, creating that
' folder if needed, and uses the section name the library passes in.
Imports Westwind.Utilities.Configuration
Namespace DrabeVia.Customer.Mgmnt
Public Class AppConfig
    Inherits AppConfiguration

    Friend Const RootNamespace As String = "GalaxyTRACK.Malarkey.Management"


#Region "Default Values"
    'Core Database
    Private Const DefaultCoreDatabaseTrustedConnection As Boolean = False
    Private Const DefaultCoreDatabasePassword As String = "ENCRYPTED_PASSWORD_PLACEHOLDER"
    Private Const DefaultCoreDatabaseDataSource As String = "dbserver.example\SQLEXPRESS2017"
    Private Const DefaultCoreDatabaseInitialCatalog As String = "GalaxyTrack_CoreDatabase"
    Private Const DefaultCoreDatabaseIntegratedSecurity As Boolean = True
    Private Const DefaultCoreDatabaseUser As String = ""
    Private Const DefaultCoreDatabasePasswordString As String = ""

    'Project Database
    Private Const DefaultProjectDatabaseDataSource As String = "dbserver.example\SQLEXPRESS2017"
    Private Const DefaultProjectDatabaseInitialCatalog As String = "GalaxyTrack_CustomerDataBase"
    Private Const DefaultProjectDatabaseIntegratedSecurity As Boolean = True
    Private Const DefaultProjectDatabaseUser As String = ""
    Private Const DefaultProjectDatabasePasswordString As String = ""

    'RFID
    Private Const DefaultRFIDSerialNumber As String = "RG950-xxxx"

    'Core Endpoint Name
    Private Const DefaultCoreEndPointName As String = "netTcp_CoreMain"

#End Region

#Region "Properties"
    Public Property InstalledResourceCode As String
    Public Property VerboseLoggingEnabled As Boolean

    'Core Database
    Public Property SQLGalaxyTRACKDataSource As String
    Public Property SQLGalaxyTRACKInitialCatalog As String
    Public Property SQLGalaxyTRACKIntegratedSecurity As Boolean
    Public Property SQLGalaxyTRACKUser As String
    Public Property SQLGalaxyTRACKPassword As String

    'Project Database
    Public Property SQLCustomerDataSource As String
    Public Property SQLCustomerInitialCatalog As String
    Public Property SQLCustomerIntegratedSecurity As Boolean
    Public Property SQLCustomerUser As String
    Public Property SQLCustomerPassword As String

    'RFID
    Public Property RFIDSerialNumber As String

    ''' <summary>
    ''' Measured in seconds; SetDefaults does not assign it, so it stays 0 unless the stored
    ''' configuration supplies a value.
    ''' </summary>
    Public Property MessageTimeOut_Seconds As Integer

    'Core Endpoint Name
    Public Property CoreEndPointName As String
#End Region

    ''' <summary>
    ''' Sets the properties below to their built-in values; the constructor calls it, and calling it
    ''' later replaces any values already loaded.
    ''' </summary>
    Public Sub SetDefaults()
        ' Taken from the global application name, so it follows the running application rather
        ' than a constant.
        Me.InstalledResourceCode = Gbl_ApplicationName


        'Core Database
        SQLGalaxyTRACKDataSource = DefaultCoreDatabaseDataSource
        SQLGalaxyTRACKInitialCatalog = DefaultCoreDatabaseInitialCatalog
        SQLGalaxyTRACKIntegratedSecurity = True
        SQLGalaxyTRACKUser = ""
        SQLGalaxyTRACKPassword = ""

        'Project Database
        SQLCustomerDataSource = DefaultProjectDatabaseDataSource
        SQLCustomerInitialCatalog = DefaultProjectDatabaseInitialCatalog
        SQLCustomerIntegratedSecurity = True
        SQLCustomerUser = ""
        SQLCustomerPassword = ""

        'Logging
        Me.VerboseLoggingEnabled = False


        RFIDSerialNumber = DefaultRFIDSerialNumber

        'Core Endpoint Name
        Me.CoreEndPointName = DefaultCoreEndPointName
    End Sub

    ''' <summary>
    ''' Defaults are applied at construction so the object holds usable values even before the
    ''' library reads the stored configuration.
    ''' </summary>
    Public Sub New()
        SetDefaults()
    End Sub

#Region "Config Provider"
    ''' <summary>
    ''' The Westwind base class calls this to get the provider that reads and writes this object
    ''' when no other provider has been supplied.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As IConfigurationProvider

        Dim provider As New ConfigurationFileConfigurationProvider(Of AppConfig)()

        ' The folder must exist before the provider can write its file there, so the first save on
        ' a fresh machine does not fail.
        If System.IO.Directory.Exists(Globals.GetAppDataFolder()) = False Then
            System.IO.Directory.CreateDirectory(Globals.GetAppDataFolder())
        End If


        'Set Config Location
        provider.ConfigurationSection = sectionName


        ' All settings go into one XML file inside the app data folder, stored under the section
        ' named by sectionName.
        provider.ConfigurationFile = IO.Path.Combine(Globals.GetAppDataFolder(), "Configuration.xml")

        provider.EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"

        provider.PropertiesToEncrypt = ""

        Return provider
    End Function
#End Region

End Class
End Namespace
