' Supplies the addresses the app talks to: web, image, login and crash URLs plus a socket host and
' port. The URL and socket properties call Setting on every read, so a variable set while the app
' runs takes effect on the next access. ImageURL defaults to http while BaseURL and LoginURL
' default to https, but all three share one override variable, and its value replaces the whole
' address, scheme included.
Imports System
Public Class AppState
    Public Const NOTIFICATION_HUB As String = "YOUR_NOTIFICATION_HUB"
    Public Const AzureConnectionString As String = "Endpoint=sb://YOUR_NAMESPACE.servicebus.windows.net/;SharedAccessKeyName=DefaultListenSharedAccessSignature;SharedAccessKey=YOUR_SHARED_ACCESS_KEY"
    Private Const APP_URL As String = "m.app.example/"
    Private Const SOCKET_IP As String = "mobilesocket.app.example"

    ''' <summary>
    ''' The value of the environment variable name when it is set, else unset. RALNELOR_APP_URL,
    ''' RALNELOR_SOCKET_HOST and RALNELOR_SOCKET_PORT point the app at another server.
    ''' </summary>
    Private Shared Function Setting(name As String, unset As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        ' A variable that is set but empty counts as unset, so it cannot blank out an address.
        Return If(String.IsNullOrEmpty(value), unset, value)
    End Function


    Public ReadOnly Property ImageURL() As String
        Get
            Return Setting("RALNELOR_APP_URL", "http://" & APP_URL)
        End Get
    End Property
    Public ReadOnly Property MobileCrashURL() As String
        Get
            ' Fixed address with no override, unlike the other URLs.
            Return "https://mobile2.app.example/stats/mobilecrash"
        End Get
    End Property
    Public ReadOnly Property BaseURL() As String
        Get
            Return Setting("RALNELOR_APP_URL", "https://" & APP_URL)
        End Get
    End Property
    Public ReadOnly Property LoginURL() As String
        Get
            Return Setting("RALNELOR_APP_URL", "https://" & APP_URL)
        End Get
    End Property
    Public ReadOnly Property SocketIP As String
        Get
            Return Setting("RALNELOR_SOCKET_HOST", SOCKET_IP)
        End Get
    End Property
    ''' <summary>
    ''' Port paired with SocketIP.
    ''' </summary>
    Public ReadOnly Property SocketPort As Integer
        Get
            ' CInt throws InvalidCastException if the override is not numeric, e.g. "abc"; when
            ' unset, "4502" converts to 4502.
            Return CInt(Setting("RALNELOR_SOCKET_PORT", "4502"))
        End Get
    End Property
End Class
