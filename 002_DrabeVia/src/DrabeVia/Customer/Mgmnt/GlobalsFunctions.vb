Imports NorthernApex.Logger

Namespace DrabeVia.Customer.Mgmnt
Friend Module GlobalsFunctions

    ''' <summary>
    ''' AppConfig.SetDefaults uses it as the default InstalledResourceCode. Nothing assigns it, so
    ''' that code starts empty and frmMenu_Load seeds the settings password.
    ''' </summary>
    Public Gbl_ApplicationName As String

    ''' <summary>
    ''' Logs the start line and the settings in force, and applies VerboseLoggingEnabled to the
    ''' logger. The database passwords are not logged.
    ''' </summary>
    Public Sub LogAppStartMessage()
        Dim config As AppConfig = App.Configuration
        AppLogger.VerboseLoggingEnabled = config.VerboseLoggingEnabled
        AppLogger.LogMsgUncond(LogLevel.Info, "{0} {1} started", My.Application.Info.ProductName, My.Application.Info.Version)
        AppLogger.LogMsgUncond(LogLevel.Info, "Settings: core database {0}/{1} (integrated security {2}), customer database {3}/{4} (integrated security {5}), RFID reader {6}, core endpoint {7}, verbose logging {8}",
                               config.SQLGalaxyTRACKDataSource, config.SQLGalaxyTRACKInitialCatalog, config.SQLGalaxyTRACKIntegratedSecurity,
                               config.SQLCustomerDataSource, config.SQLCustomerInitialCatalog, config.SQLCustomerIntegratedSecurity,
                               config.RFIDSerialNumber, config.CoreEndPointName, config.VerboseLoggingEnabled)
    End Sub

End Module
End Namespace
