''' <summary>
''' Holds sign-in state in the shared Current instance, which SetPending and SetAuth replace whole
''' and log, showing the token only as *** when it is non-empty. Authenticated needs cid above zero,
''' a non-empty token and an auth date less than MAX_DAYS_BETWEEN_AUTH days old: a sign-in 4.9 days
''' ago passes, while 5.0 days fails. Permission keys are lowercased on write and on read, so Trade
''' and trade match; unknown keys give False, and Permissions returns a copy. A pending instance
''' keeps cid 0, an empty admin list and DateTime.MinValue as its auth date, so it is never
''' Authenticated or isAdmin.
''' </summary>
Public Class UserAuth
    Public Shared Current As New UserAuth(0, 0, String.Empty, String.Empty, False, DateTime.Now)
    Public Const MAX_DAYS_BETWEEN_AUTH As Integer = 5
    Public ReadOnly Property isAdmin As Boolean
        Get
            Return adminList.Contains(_cid)
        End Get
    End Property

    Private _cid, _wid As Integer, _token As String, _dt As String, _rt As Boolean
    Private _permissions As New Dictionary(Of String, Boolean)
    Private Sub New(cid As Integer, wid As Integer, token As String, dt As String, rt As Boolean, authDate As DateTime)
        _cid = cid
        _wid = wid
        _token = token
        _dt = dt
        _rt = rt
        adminList.Add(1476550)
        adminList.Add(189336)
        adminList.Add(191375)
        _authDate = authDate
    End Sub
    Private Sub New(pending As String)
        _PendingEmail = pending
    End Sub
    Public Shared Sub SetPending(email As String)
        Current = New UserAuth(email)
        MemoryAppLog.Instance.Log("Pending Set {0}", email)
    End Sub
    Public Shared Sub SetAuth(cid As Integer, wid As Integer, auth As String, dt As String, rt As Boolean, authDate As DateTime)
        Current = New UserAuth(cid, wid, auth, dt, rt, authDate)
        MemoryAppLog.Instance.Log("Auth Set {0} {1} {2} {3} {4}", cid, wid, If(String.IsNullOrEmpty(auth), String.Empty, "***"), dt, rt)
    End Sub
    Public Sub AddPermission(key As String, value As Boolean)
        _permissions(key.ToLower) = value
    End Sub
    Public Function HasPermission(key As String) As Boolean
        Dim retval As Boolean = False
        _permissions.TryGetValue(key.ToLower, retval)
        Return retval
    End Function
    Public ReadOnly Property PendingEmail As String
    Public Function Permissions() As Dictionary(Of String, Boolean)
        Dim d As New Dictionary(Of String, Boolean)
        For Each p In _permissions
            d.Add(p.Key, p.Value)
        Next
        Return d
    End Function
    Private _authDate As DateTime
    Private adminList As New List(Of Integer)
    Public Function RequireReAuth() As Boolean
        Return DateTime.Now.Subtract(_authDate).TotalDays >= MAX_DAYS_BETWEEN_AUTH
    End Function
    Public ReadOnly Property AuthDate As DateTime
        Get
            Return _authDate
        End Get
    End Property
    Public ReadOnly Property cid As Integer
        Get
            Return _cid
        End Get
    End Property
    Public ReadOnly Property wid As Integer
        Get
            Return _wid
        End Get
    End Property
    Public ReadOnly Property authToken As String
        Get
            Return _token
        End Get
    End Property
    Public ReadOnly Property dt As String
        Get
            Return _dt
        End Get
    End Property
    Public ReadOnly Property rt As Boolean
        Get
            Return _rt
        End Get
    End Property
    Public ReadOnly Property Authenticated As Boolean
        Get
            Return cid > 0 AndAlso Not String.IsNullOrEmpty(_token) AndAlso Not RequireReAuth()
        End Get
    End Property
End Class
