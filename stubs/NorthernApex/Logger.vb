' Stand-in for the maker's NorthernApex.Logger library, which no registry serves: only the
' members that the project calls. Lines go to standard error.
Namespace NorthernApex.Logger

    Public Enum LogLevel
        Trace
        Info
        Warning
        [Error]
        Critical
    End Enum

    Public NotInheritable Class AppLogger
        Private Sub New()
        End Sub

        ''' <summary>
        ''' LogMsg writes only while this is on.
        ''' </summary>
        Public Shared Property VerboseLoggingEnabled As Boolean

        ''' <summary>
        ''' This logger writes at once; it has no deferred mode.
        ''' </summary>
        Public Shared Property DeferredLoggingEnabled As Boolean

        Public Shared Sub LogMsg(level As LogLevel, format As String, ParamArray args As Object())
            If VerboseLoggingEnabled Then LogMsgUncond(level, format, args)
        End Sub

        Public Shared Sub LogMsgUncond(level As LogLevel, format As String, ParamArray args As Object())
            Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}", Now, level, String.Format(format, args))
        End Sub
    End Class

End Namespace
