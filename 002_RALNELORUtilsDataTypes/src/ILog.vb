''' <summary>
''' Log Interface
''' </summary>
''' <remarks></remarks>
Public Interface ILog
    Inherits ILogAppender

    ''' <summary>
    ''' Debug Message
    ''' </summary>
    ''' <param name="message">Debug message to log</param>
    ''' <remarks></remarks>
    Sub Debug(ByVal message As String)

    ''' <summary>
    ''' Debug Message Formated
    ''' </summary>
    ''' <param name="message">Message Format has "{?}" replaced with data in format</param>
    ''' <param name="format">Format used to re format Message</param>
    ''' <remarks></remarks>
    Sub DebugFormat(ByVal message As String, ByVal ParamArray format() As Object)

    ''' <summary>
    ''' Info Message
    ''' </summary>
    ''' <param name="message">Info message to log</param>
    ''' <remarks></remarks>
    Sub Info(ByVal message As String)
    ''' <summary>
    ''' Info Message Formated
    ''' </summary>
    ''' <param name="message">Message Format has "{?}" replaced with data in format</param>
    ''' <param name="format">Format used to re format Message</param>
    ''' <remarks></remarks>
    Sub InfoFormat(ByVal message As String, ByVal ParamArray format() As Object)

    ''' <summary>
    ''' Warnning Message
    ''' </summary>
    ''' <param name="message">warnning message to log</param>
    ''' <remarks></remarks>
    Sub Warn(ByVal message As String)
    ''' <summary>
    ''' Warnning Message Formated
    ''' </summary>
    ''' <param name="message">Message Format has "{?}" replaced with data in format</param>
    ''' <param name="format">Format used to re format Message</param>
    ''' <remarks></remarks>
    Sub WarnFormat(ByVal message As String, ByVal ParamArray format() As Object)

    ''' <summary>
    ''' Error Message
    ''' </summary>
    ''' <param name="message">Error message to log</param>
    ''' <remarks></remarks>
    Sub [Error](ByVal message As String)
    ''' <summary>
    ''' Error Message Formated
    ''' </summary>
    ''' <param name="message">Message Format has "{?}" replaced with data in format</param>
    ''' <param name="format">Format used to re format Message</param>
    ''' <remarks></remarks>
    Sub ErrorFormat(ByVal message As String, ByVal ParamArray format() As Object)

    ''' <summary>
    ''' Error Message
    ''' </summary>
    ''' <param name="message">Error message to log</param>
    ''' <param name="ex">Related Exception</param>
    ''' <remarks></remarks>
    Sub [Error](ByVal message As String, ByVal ex As Exception)
    ''' <summary>
    ''' Error Message Formated
    ''' </summary>
    ''' <param name="message">Message Format has "{?}" replaced with data in format</param>
    ''' <param name="format">Format used to re format Message</param>
    ''' <param name="ex">Related Exception</param>
    ''' <remarks></remarks>
    Sub ErrorFormat(ByVal message As String, ByVal ex As Exception, ByVal ParamArray format() As Object)

    ''' <summary>
    ''' Fatal Message
    ''' </summary>
    ''' <param name="message">Fatal message to log</param>
    ''' <remarks></remarks>
    Sub Fatal(ByVal message As String)
    ''' <summary>
    ''' Fatal Message Formated
    ''' </summary>
    ''' <param name="message">Message Format has "{?}" replaced with data in format</param>
    ''' <param name="format">Format used to re format Message</param>
    ''' <remarks></remarks>
    Sub FatalFormat(ByVal message As String, ByVal ParamArray format() As Object)

    ''' <summary>
    ''' Fatal Message
    ''' </summary>
    ''' <param name="message">Fatal message to log</param>
    ''' <param name="ex">Related Exception</param>
    ''' <remarks></remarks>
    Sub Fatal(ByVal message As String, ByVal ex As Exception)
    ''' <summary>
    ''' Fatal Message Formated
    ''' </summary>
    ''' <param name="message">Message Format has "{?}" replaced with data in format</param>
    ''' <param name="format">Format used to re format Message</param>
    ''' <param name="ex">Related Exception</param>
    ''' <remarks></remarks>
    Sub FatalFormat(ByVal message As String, ByVal ex As Exception, ByVal ParamArray format() As Object)

    ''' <summary>
    ''' Alternate way to Log Message 'Use ILogEvent type that is pre formated
    ''' </summary>
    ''' <param name="logEvent">Properly filled out logEvent Ready to log</param>
    ''' <remarks></remarks>
    Sub Log(ByVal logEvent As ILogEvent)

    ''' <summary>
    ''' Add Log Appender to the log.
    ''' </summary>
    ''' <param name="appender">Used To Hook other loggers into this logger by adding the log appender</param>
    ''' <remarks></remarks>
    Sub AddAppender(ByVal appender As ILogAppender)
    ''' <summary>
    ''' Remove Log Appender from this logger
    ''' </summary>
    ''' <param name="appender"></param>
    ''' <remarks></remarks>
    Sub RemoveAppender(ByVal appender As ILogAppender)

    ''' <summary>
    ''' Flush The log
    ''' </summary>
    ''' <remarks></remarks>
    Sub Flush()

    ''' <summary>
    ''' Close the log
    ''' </summary>
    ''' <remarks></remarks>
    Sub Close()
End Interface
