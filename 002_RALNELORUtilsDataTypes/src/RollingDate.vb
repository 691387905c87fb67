''' <summary>
''' Simple type for rolling, providing a Date Changed Event and Auto Rollover.
''' Require Calls to the CurrentDate, and are DateIs functions
''' </summary>
''' <remarks></remarks>
Public Class RollingDate

    ''' <summary>
    ''' Date Change Events
    ''' </summary>
    ''' <param name="old">The Old date</param>
    ''' <param name="newDate">The new Date</param>
    ''' <remarks></remarks>
    Public Delegate Sub DateChangedEventHandler(old As DateTime, newDate As DateTime)

    ''' <summary>
    ''' Roll by Days, Formatted As "yyyy-MM-dd"
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DAY As String = "yyyy-MM-dd"

    ''' <summary>
    ''' Roll By Months Formatted As "yyyy-MM"
    ''' </summary>
    ''' <remarks></remarks>
    Public Const MONTH As String = "yyyy-MM"

    ''' <summary>
    ''' Roll by Hours Formatted As "yyyy-MM-dd-HH"
    ''' </summary>
    ''' <remarks></remarks>
    Public Const HOUR As String = "yyyy-MM-dd-HH"

    ''' <summary>
    ''' Roll by Minutes Formatted As "yyyy-MM-dd-HH-m"
    ''' </summary>
    ''' <remarks></remarks>
    Public Const MINUTE As String = "yyyy-MM-dd-HH-m"

    ''' <summary>
    ''' Roll by Second Formatted As "yyyy-MM-dd-HH-m-s"
    ''' </summary>
    ''' <remarks></remarks>
    Public Const SECOND As String = "yyyy-MM-dd-HH-m-s"

    ''' <summary>
    ''' Event that fires when the rollover occurs.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event DateChanged As DateChangedEventHandler

    ''' <summary>
    ''' Two times fall in the same period when they format to the same string under DatePattern.
    ''' With HOUR, 10:05 and 10:59 both end in "-10", and 11:00 rolls over.
    ''' </summary>
    Private _CurrentDate As DateTime
    Private _CurrPatternCache As String
    Private _AutoRollover As Boolean = True
    Private _DatePattern As String
    ''' <summary>
    ''' Set Auto Roll over on Get
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoRollover As Boolean
        Get
            Return _AutoRollover
        End Get
        Set(value As Boolean)
            _AutoRollover = value
        End Set
    End Property

    ''' <summary>
    ''' return the Current Date Formated 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentPattern As String
        Get
            Return _CurrPatternCache
        End Get
    End Property

    Public Property DatePattern As String
        Get
            Return _DatePattern
        End Get
        Set(value As String)
            ' Setting this does not refresh _CurrPatternCache. The next check compares a
            ' string in the new format against the cached one in the old format, so it will
            ' typically see a mismatch and roll over.
            _DatePattern = value
        End Set
    End Property

    ''' <summary>
    ''' Get the Current date
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurrentDate As DateTime
        Get
            Return _CurrentDate
        End Get
    End Property

    ''' <summary>
    ''' Create An Instance that rolls on the pattern passed in.
    ''' </summary>
    ''' <param name="pattern">The pattern to auto roll on</param>
    ''' <remarks></remarks>
    Public Sub New(pattern As String)
        Me.New(pattern, True)
    End Sub

    ''' <summary>
    ''' Create An Instance that rolls on the pattern passed in.
    ''' </summary>
    ''' <param name="pattern">The pattern to auto roll on</param>
    ''' <param name="autoRollover">true if auto roll over should be used on get</param>
    ''' <remarks></remarks>
    Public Sub New(pattern As String, autoRollover As Boolean)
        Me.New(pattern, DateTime.Now, autoRollover)
    End Sub

    ''' <summary>
    ''' Create An Instance that rolls on the pattern passed in.
    ''' </summary>
    ''' <param name="pattern">The pattern to auto roll on</param>
    ''' <param name="startDate">The start date of the first roll</param>
    ''' <remarks></remarks>
    Public Sub New(pattern As String, startDate As DateTime)

        Me.New(pattern, startDate, True)
    End Sub

    ''' <summary>
    ''' Create An Instance that rolls on the pattern passed in.
    ''' </summary>
    ''' <param name="pattern">The pattern to auto roll on</param>
    ''' <param name="startDate">The start date of the first roll</param>
    ''' <param name="autoRollover">true if auto roll over should be used on get</param>
    ''' <remarks></remarks>

    Public Sub New(pattern As String, startDate As DateTime, autoRollover As Boolean)
        DatePattern = pattern
        _CurrentDate = startDate
        ' The start period's string is cached once, so each check only has to format the
        ' current time.
        _CurrPatternCache = _CurrentDate.ToString(pattern)
        Me.AutoRollover = autoRollover
    End Sub

    ''' <summary>
    ''' Does this date match the current one
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isCurrentDate() As Boolean
        Dim dNow As DateTime = DateTime.Now
        Dim dpatt As String = dNow.ToString(_DatePattern)
        ' With AutoRollover off, this keeps returning False until Rollover is called. With it
        ' on, the first call in a new period returns False and rolls, and later calls return
        ' True.
        If dpatt <> _CurrPatternCache Then
            If AutoRollover Then
                ' _CurrentDate is passed as the old date before Rollover overwrites it.
                Rollover(_CurrentDate, dNow)
            End If
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The Rollover function, auto called onGet if auto rollover is true
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Rollover()
        ' This always rolls and raises DateChanged, even when the period has not changed.
        Rollover(_CurrentDate, DateTime.Now)
    End Sub

    ''' <summary>
    ''' Performs the rollover and set current pattern string cache. fires the Event (DateChanged)
    ''' </summary>
    ''' <param name="old">The Old Date</param>
    ''' <param name="newDate">The new Date</param>
    ''' <remarks></remarks>
    Private Sub Rollover(old As DateTime, newDate As DateTime)

        ' State is updated before the event is raised, so handlers read the new CurrentDate
        ' and CurrentPattern. A handler that throws leaves the rollover already applied.
        _CurrentDate = newDate
        _CurrPatternCache = newDate.ToString(DatePattern)
        RaiseEvent DateChanged(old, newDate)

    End Sub

End Class
