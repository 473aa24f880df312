Namespace SIM
    ''' <summary>
    ''' The entry types and levels that the classes pass to objLog.LogText. Each maps onto objLog's
    ''' own scale: ERRLOG = 0, INFO = 1, DEBUG = 2 (a smaller level is more severe).
    ''' </summary>
    Public Enum LogLevel
        ''' <summary>
        ''' Normal and ERROR_LOG share a value, so they compare equal and ToString may return either
        ''' name.
        ''' </summary>
        Normal = objLog.ERRLOG
        Verbose = objLog.INFO
        Detail = objLog.DEBUG
        ERROR_LOG = objLog.ERRLOG
        DEBUG_LOG = objLog.DEBUG
    End Enum

    Public Enum UILogLevel
        UI_Log_ERROR = objLog.ERRLOG
        UI_LOG_DEBUG = objLog.DEBUG
    End Enum

    Public Enum ErrorLevel
        [Error] = objLog.ERRLOG
        Information = objLog.INFO
        Detail = objLog.DEBUG
    End Enum

    Public Enum LogType
        Errors_and_Warnings = objLog.ERRLOG
        Entering_Process = objLog.DEBUG
        ''' <summary>
        ''' Entering_Process and Exiting_Process share one value, so a level alone cannot tell them
        ''' apart.
        ''' </summary>
        Exiting_Process = objLog.DEBUG
    End Enum

    Public Enum LogLevelFlag
        ErrorFlag = objLog.ERRLOG
        AllFlag = objLog.INFO
        VerboseFlag = objLog.DEBUG
    End Enum

    Public Enum LogSeverity
        ErrorSeverity = objLog.ERRLOG
        ''' <summary>
        ''' warning and info have the same value and are logged at the same level.
        ''' </summary>
        warning = objLog.INFO
        info = objLog.INFO
    End Enum

    Public Class Log
        Public Enum TraceLevel
            TraceErrors = objLog.ERRLOG
            TraceWarnings = objLog.INFO
            TraceInfo = objLog.DEBUG
        End Enum
    End Class

    Module LogTypes
        ''' <summary>
        ''' Enum members and Const fields need constant initialisers, so objLog.ERRLOG, INFO and
        ''' DEBUG must be compile-time constants.
        ''' </summary>
        Public Const LOG_DEBUG_ERROR As Integer = objLog.ERRLOG
        Public Const LOG_DEBUG_MININT As Integer = objLog.INFO
        Public Const LOG_DEBUG_DEVICE As Integer = objLog.DEBUG
    End Module
End Namespace
