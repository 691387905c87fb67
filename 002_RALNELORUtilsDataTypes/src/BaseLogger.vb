' Provides the shared logging front end. Each Debug, Info, Warn, Error and Fatal overload wraps
' its message and optional exception in a LogEvent of the matching level and passes it to Log; the
' Format variants first run the message through String.Format. Log hands the event to Append,
' which tags it with this logger's Name, forwards it to every registered appender in the order
' they were added, and then calls the subclass's OnLog. Subclasses supply OnLog, Close and Flush,
' and can use LogEventToString to flatten an event into separator-delimited text.
Imports System.Text
''' <summary>Base Log functionality</summary>
Public MustInherit Class BaseLogger
  Implements ILog

  ''' <summary>Get or Sets the Name of the Logger</summary>
  Public Property Name() As String = ""
  ''' <summary>
  ''' Receives every event in insertion order; an appender added twice gets each event twice, and
  ''' List.Remove drops only its first occurrence.
  ''' </summary>
  Private mAppenders As New List(Of ILogAppender)
  ''' <summary>
  ''' The default newline separator puts each field from LogEventToString on its own line unless a
  ''' subclass changes it.
  ''' </summary>
  Protected SeparatorChar As String = Environment.NewLine

  Public Sub Debug(ByVal message As String) Implements ILog.Debug
    Dim le As New LogEvent(message, ILogEvent.LogTypeEnum.Debug)
    [Log](le)
  End Sub
  Public Sub DebugFormat(ByVal message As String, ByVal ParamArray format() As Object) Implements ILog.DebugFormat
    Dim le As New LogEvent(String.Format(message, format), ILogEvent.LogTypeEnum.Debug)
    [Log](le)
  End Sub
  Public Sub [Error](ByVal message As String) Implements ILog.Error
    Dim le As New LogEvent(message, ILogEvent.LogTypeEnum.[Error])
    [Log](le)
  End Sub
  Public Sub [Error](ByVal message As String, ByVal ex As Exception) Implements ILog.Error
    Dim le As New LogEvent(message, ILogEvent.LogTypeEnum.[Error])
    le.Ex = ex
    [Log](le)
  End Sub
  Public Sub ErrorFormat(ByVal message As String, ByVal ParamArray format() As Object) Implements ILog.ErrorFormat
    Dim le As New LogEvent(String.Format(message, format), ILogEvent.LogTypeEnum.[Error])
    [Log](le)
  End Sub
  Public Sub ErrorFormat(ByVal message As String, ByVal ex As Exception, ByVal ParamArray format() As Object) Implements ILog.ErrorFormat
    Dim le As New LogEvent(String.Format(message, format), ILogEvent.LogTypeEnum.[Error], ex)
    le.Ex = ex
    [Log](le)
  End Sub
  Public Sub Fatal(ByVal message As String) Implements ILog.Fatal
    Dim le As New LogEvent(message, ILogEvent.LogTypeEnum.Fatal)
    [Log](le)
  End Sub
  Public Sub Fatal(ByVal message As String, ByVal ex As Exception) Implements ILog.Fatal
    Dim le As New LogEvent(message, ILogEvent.LogTypeEnum.Fatal, ex)
    le.Ex = ex
    [Log](le)
  End Sub
  Public Sub FatalFormat(ByVal message As String, ByVal ParamArray format() As Object) Implements ILog.FatalFormat
    Dim le As New LogEvent(String.Format(message, format), ILogEvent.LogTypeEnum.Fatal)
    [Log](le)
  End Sub
  Public Sub FatalFormat(ByVal message As String, ByVal ex As Exception, ByVal ParamArray format() As Object) Implements ILog.FatalFormat
    Dim le As New LogEvent(String.Format(message, format), ILogEvent.LogTypeEnum.Fatal, ex)
    le.Ex = ex
    [Log](le)
  End Sub
  Public Sub Info(ByVal message As String) Implements ILog.Info
    Dim le As New LogEvent(message, ILogEvent.LogTypeEnum.Info)
    [Log](le)
  End Sub
  Public Sub InfoFormat(ByVal message As String, ByVal ParamArray format() As Object) Implements ILog.InfoFormat
    Dim le As New LogEvent(String.Format(message, format), ILogEvent.LogTypeEnum.Info)
    [Log](le)
  End Sub
  Public Sub Warn(ByVal message As String) Implements ILog.Warn
    Dim le As New LogEvent(message, ILogEvent.LogTypeEnum.Warn)
    [Log](le)
  End Sub
  Public Sub WarnFormat(ByVal message As String, ByVal ParamArray format() As Object) Implements ILog.WarnFormat
    Dim le As New LogEvent(String.Format(message, format), ILogEvent.LogTypeEnum.Warn)
    [Log](le)
  End Sub
  Public Sub Log(ByVal logEvent As ILogEvent) Implements ILog.Log
    Me.Append(logEvent)
  End Sub

  ''' <summary>
  ''' The single-argument form uses this logger's Name as the log name, so appenders can tell which
  ''' logger produced the event.
  ''' </summary>
  Public Sub Append(ByVal logEvent As ILogEvent) Implements ILogAppender.Append
    Append(Name, logEvent)
  End Sub

  ''' <summary>
  ''' Appenders run before OnLog, and nothing catches their exceptions, so a throwing appender stops
  ''' the loop and OnLog is skipped for that event.
  ''' </summary>
  Public Sub Append(ByVal LogName As String, ByVal logevent As ILogEvent) Implements ILogAppender.Append
    For Each app As ILogAppender In mAppenders
      app.Append(LogName, logevent)
    Next
    OnLog(LogName, logevent)
  End Sub

  Public Sub AddAppender(ByVal appender As ILogAppender) Implements ILog.AddAppender
    mAppenders.Add(appender)
  End Sub

  ''' <summary>
  ''' The empty name makes the other overload omit both the name field and its separator.
  ''' </summary>
  Protected Function LogEventToString(ByVal le As ILogEvent) As String
    Return LogEventToString(String.Empty, le)
  End Function

  ''' <summary>
  ''' Lays out, each followed by SeparatorChar: the name (only when it is non-empty), date, level,
  ''' source, message, exception message, stack trace and Data. With "|" as separator, no name, no
  ''' exception and message "m", the result is "date|Info|src|m|||data|".
  ''' </summary>
  Protected Function LogEventToString(ByVal logName As String, ByVal le As ILogEvent) As String
    Dim sb As New System.Text.StringBuilder
    If Not String.IsNullOrEmpty(logName) Then
      sb.Append(logName)
      sb.Append(SeparatorChar)
    End If
    sb.Append(le.EventDate)
    sb.Append(SeparatorChar)
    sb.Append(le.LogType.ToString)
    sb.Append(SeparatorChar)
    sb.Append(le.Source)
    sb.Append(SeparatorChar)
    sb.Append(le.Message)
    sb.Append(SeparatorChar)
    If le.Ex IsNot Nothing Then
      sb.Append(le.Ex.Message.ToString)
      sb.Append(SeparatorChar)
      sb.Append(le.Ex.StackTrace)
      sb.Append(SeparatorChar)
    Else
      sb.Append(SeparatorChar)
      sb.Append(SeparatorChar)
    End If
    sb.Append(le.Data)
    sb.Append(SeparatorChar)
    Return sb.ToString
  End Function

  Public Sub RemoveAppender(ByVal appender As ILogAppender) Implements ILog.RemoveAppender
    mAppenders.Remove(appender)
  End Sub

  ''' <summary>
  ''' Called for every event that reaches Append, after all appenders have received it.
  ''' </summary>
  Public MustOverride Sub OnLog(ByVal logName As String, ByVal logEvent As ILogEvent)
  Public MustOverride Sub Close() Implements ILog.Close
  Public MustOverride Sub Flush() Implements ILog.Flush

End Class
