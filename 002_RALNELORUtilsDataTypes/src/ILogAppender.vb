''' <summary>
''' Log Appender Interface
''' </summary>
''' <remarks></remarks>
Public Interface ILogAppender

    ''' <summary>
    ''' Append the log event
    ''' </summary>
    ''' <param name="logEvent">The event to append</param>
    ''' <remarks></remarks>
    Sub Append(ByVal logEvent As ILogEvent)

    ''' <summary>
    ''' Append the log event to the named log
    ''' </summary>
    ''' <param name="LogName">The name of the log</param>
    ''' <param name="logevent">The event to append</param>
    ''' <remarks></remarks>
    Sub Append(ByVal LogName As String, ByVal logevent As ILogEvent)

End Interface
