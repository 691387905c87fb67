''' <summary>
''' LogEvent Interface
''' </summary>
''' <remarks></remarks>
Public Interface ILogEvent

    ''' <summary>
    ''' Explicit values fix each level's number independently of declaration order. Reordering
    ''' the members does not change the value stored or compared for a level.
    ''' </summary>
    Enum LogTypeEnum
        Debug = 0
        Info = 10
        Warn = 20
        [Error] = 30
        Fatal = 40
    End Enum
    ''' <summary>
    ''' The Log Type look at the LogTypeEnum for values
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Property LogType() As LogTypeEnum

    ''' <summary>
    ''' The Related exception Log type error Or fatal
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Property Ex() As Exception


    ''' <summary>
    ''' The Logged Message
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Property Message() As String

    ''' <summary>
    ''' The Source of The log
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Property Source() As String


    ''' <summary>
    ''' The Data Log
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Property Data() As String

    ''' <summary>
    ''' The Date And time The log is written.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Property EventDate() As DateTime


    ''' <summary>
    ''' This is Filled out by the Logger Indicating the name of the log to which it belongs
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Property LogName As String

End Interface
