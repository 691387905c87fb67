''' <summary>
''' The log the socket services write to; the app and the tests supply it.
''' </summary>
Public Interface ILog
    Enum LogType
        DEBUG
        INFO
        WARN
        [ERROR]
    End Enum

    Sub Log(type As LogType, message As String)
    Sub Log(type As LogType, message As String, ex As Exception)
    Sub Debug(message As String)
    Sub Debug(message As String, ParamArray args() As String)
    Sub Info(message As String)
    Sub Info(message As String, ParamArray args() As String)
    Sub Warn(message As String)
    Sub Warn(message As String, ParamArray args() As String)
    Sub [Error](message As String, ex As Exception)
End Interface
