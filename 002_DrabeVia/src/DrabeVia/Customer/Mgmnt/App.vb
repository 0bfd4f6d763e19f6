' Loads the shared application configuration once, the first time App is touched, and offers
' helpers that build the common data folder path and SQL Server connection strings from it. The
' shared constructor creates and initializes AppConfig only when AppLogger.DeferredLoggingEnabled
' is false; otherwise Configuration stays Nothing. If initialization throws, the existing config
' file is renamed with a timestamp, a fresh configuration is created, and the failure is logged as
' critical. The connection-string functions read App.Configuration, so their first call runs that
' constructor.
Imports System.Environment
Imports System.IO
Imports NorthernApex.Logger
Imports Westwind.Utilities.Configuration

Namespace DrabeVia.Customer.Mgmnt
Public Class App
    Public Shared Property Configuration As AppConfig

    Shared Sub New()
        If Not AppLogger.DeferredLoggingEnabled Then

            Configuration = New AppConfig()
            Try
                Configuration.Initialize()
            Catch ex As Exception
                ' The cast requires a file-based provider; it yields the path of the file that
                ' failed to load.
                Dim oldConfigFile As String = CType(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
                ' Inserts a local timestamp before the extension, so settings.xml becomes
                ' settings_yyyy_MM_dd_HH_mm_ss.xml and repeated failures keep separate backups.
                Dim backupConfigFile As String = Path.Combine(Path.GetDirectoryName(oldConfigFile), $"{Path.GetFileNameWithoutExtension(oldConfigFile)}_{Now.ToString("yyyy_MM_dd_HH_mm_ss")}{Path.GetExtension(oldConfigFile)}")
                ' Moving the file away keeps the second Initialize from reading the same invalid
                ' file.
                File.Move(oldConfigFile, backupConfigFile)
                Configuration = New AppConfig()
                ' This call is outside any Try, so a second failure escapes the shared constructor
                ' as a TypeInitializationException.
                Configuration.Initialize()
                ' Logged only after recovery, and it carries the original exception.
                AppLogger.LogMsgUncond(LogLevel.Critical, "Invalid AppConfig encountered.  Backup and recreation completed.", ex)
            End Try
        End If
    End Sub

End Class

Friend Module Globals

    Public Function GetAppDataFolder() As String
        ' A Static local keeps its value between calls; Nothing marks that the path has not been
        ' built yet.
        Static sCacheResult As String = Nothing
        If sCacheResult Is Nothing Then
            sCacheResult = GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' Company and product names are stripped of invalid file-name characters before
            ' becoming folder names, so "A/B" becomes "AB".
            sCacheResult = Path.Combine(sCacheResult, SanitizeFileName(My.Application.Info.CompanyName))
            sCacheResult = Path.Combine(sCacheResult, SanitizeFileName(My.Application.Info.ProductName))
        End If
        Return sCacheResult
    End Function

    Public Function SanitizeFileName(name As String) As String
        Return ReplaceInvalidFileNameChars(name, String.Empty)
    End Function

    Public Function ReplaceInvalidFileNameChars(filename As String, replaceWith As String) As String
        ' Folds over every invalid character and replaces all of its occurrences; on Windows,
        ' ("a:b?c", "_") gives "a_b_c".
        Return System.IO.Path.GetInvalidFileNameChars().Aggregate(filename, Function(current, c) current.Replace(c.ToString(), replaceWith))
    End Function

    Friend Function GetGalaxyTrackConnectionString() As String
        Return BuildConnectionString(
            App.Configuration.SQLGalaxyTRACKDataSource,
            App.Configuration.SQLGalaxyTRACKInitialCatalog,
            App.Configuration.SQLGalaxyTRACKIntegratedSecurity,
            App.Configuration.SQLGalaxyTRACKUser,
            App.Configuration.SQLGalaxyTRACKPassword)
    End Function

    Friend Function GetCustomerConnectionString() As String
        Return BuildConnectionString(
            App.Configuration.SQLCustomerDataSource,
            App.Configuration.SQLCustomerInitialCatalog,
            App.Configuration.SQLCustomerIntegratedSecurity,
            App.Configuration.SQLCustomerUser,
            App.Configuration.SQLCustomerPassword)
    End Function

    Private Function BuildConnectionString(_datasource As String, _InitialCatalog As String, IntegratedSecurity As Boolean, user As String, pass As String) As String
        Dim lconstr As New SqlClient.SqlConnectionStringBuilder()
        lconstr.ApplicationName = My.Application.Info.ProductName
        ' The timeout is in seconds, so an unreachable server fails after about five seconds.
        lconstr.ConnectTimeout = 5
        lconstr.DataSource = _datasource
        lconstr.InitialCatalog = _InitialCatalog
        ' With integrated security, the user and password arguments are ignored.
        If IntegratedSecurity = True Then
            lconstr.IntegratedSecurity = True
        Else
            lconstr.IntegratedSecurity = False
            lconstr.UserID = user
            lconstr.Password = pass
        End If

        Return lconstr.ConnectionString

    End Function

End Module
End Namespace
