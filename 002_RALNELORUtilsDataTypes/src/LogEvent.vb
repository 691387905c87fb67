''' <summary>
''' Holds one log entry: message, level, optional exception, free-form data, source and log name,
''' plus a timestamp. The constructors chain down to the five-argument form, which fills missing
''' parts with Nothing and stamps EventDate with the current UTC time; the parameterless constructor
''' leaves every field, EventDate included, at its default. Data is kept as an Object but read back
''' as its ToString text, or Nothing when unset. ToString renders name, bracketed date in the
''' culture's general format, level, message, data and exception, dropping the name prefix when
''' LogName is empty. For example, an Info entry "started" with nothing else becomes "[date] Info
''' started" followed by two trailing spaces.
''' </summary>
Public Class LogEvent
  Implements ILogEvent

  Dim _msg As String
  Dim _ex As Exception
  Dim _data As Object
  Dim _type As ILogEvent.LogTypeEnum
  Dim _source As String
  Dim _EventDate As DateTime
  Dim _LogName As String

  Public Sub New()
  End Sub
  Public Sub New(ByVal msg As String, ByVal type As ILogEvent.LogTypeEnum)
    Me.New(msg, type, Nothing)
  End Sub
  Public Sub New(ByVal msg As String, ByVal type As ILogEvent.LogTypeEnum, ByVal ex As Exception)
    Me.New(msg, type, ex, Nothing)
  End Sub
  Public Sub New(ByVal msg As String, ByVal type As ILogEvent.LogTypeEnum, ByVal ex As Exception, ByVal data As Object)
    Me.New(msg, type, ex, data, Nothing)
  End Sub
  Public Sub New(ByVal msg As String, ByVal type As ILogEvent.LogTypeEnum, ByVal ex As Exception, ByVal data As Object, ByVal source As String)
    _msg = msg
    _type = type
    _ex = ex
    _data = data
    _source = source
    _EventDate = DateTime.UtcNow
  End Sub

  Public Property LogName() As String Implements ILogEvent.LogName
    Get
      Return _LogName
    End Get
    Set(ByVal value As String)
      _LogName = value
    End Set
  End Property

  Public Property Data() As String Implements ILogEvent.Data
    Get
      If _data IsNot Nothing Then
        Return _data.ToString
      End If
    End Get
    Set(ByVal value As String)
      _data = value
    End Set
  End Property

  Public Property Ex() As Exception Implements ILogEvent.Ex
    Get
      Return _ex
    End Get
    Set(ByVal value As Exception)
      _ex = value
    End Set
  End Property

  Public Property LogType() As ILogEvent.LogTypeEnum Implements ILogEvent.LogType
    Get
      Return _type
    End Get
    Set(ByVal value As ILogEvent.LogTypeEnum)
      _type = value
    End Set
  End Property

  Public Property Message() As String Implements ILogEvent.Message
    Get
      Return _msg
    End Get
    Set(ByVal value As String)
      _msg = value
    End Set
  End Property

  Public Property Source() As String Implements ILogEvent.Source
    Get
      Return _source
    End Get
    Set(ByVal value As String)
      _source = value
    End Set
  End Property

  Public Property EventDate() As Date Implements ILogEvent.EventDate
    Get
      Return _EventDate
    End Get
    Set(ByVal value As Date)
      _EventDate = value
    End Set
  End Property

  Public Overrides Function ToString() As String
    Dim exceptionText As String = ""
    If Ex IsNot Nothing Then
      exceptionText = Ex.ToString
    End If
    Dim namePrefix As String = String.Empty
    If Not String.IsNullOrEmpty(LogName) Then
      namePrefix = LogName & " "
    End If
    Return String.Format("{0}[{1}] {2} {3} {4} {5}", namePrefix, EventDate.ToString("G"), LogType.ToString, Me.Message, Me.Data, exceptionText)
  End Function

End Class
