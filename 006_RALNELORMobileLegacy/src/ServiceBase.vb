' Builds request URLs for derived service classes from a root URL taken from AppState or passed to
' the constructor. Each URL ends with a noCache value of the current ticks, so repeated requests
' differ. When auth is True, the current user's credentials are appended after noCache.
Imports System.Net

Public MustInherit Class ServiceBase

    Protected mRootURL As String

    Sub New()
        Me.mRootURL = New AppState().BaseURL
    End Sub

    Sub New(rootURL As String)
        Me.mRootURL = rootURL
    End Sub

    Protected Function getURL(path As String) As String
        ' Path starts with the service name and may carry its own "&key=value" pairs, which land
        ' before noCache.
        Return (mRootURL & "mobservice.ashx?service=" & path & "&noCache=") & Date.Now.Ticks.ToString
    End Function

    Protected Function getURL(path As String, auth As Boolean) As String
        If auth Then
            Return getURL(path) & getJsonAuth()
        Else
            Return getURL(path)
        End If
    End Function

    Protected Function getApiUrl(path As String) As String
        ' Path is followed directly by "&noCache=", so any query marker has to come from path
        ' itself.
        Return (mRootURL & "MobileApi/" & path & "&noCache=") & Date.Now.Ticks.ToString
    End Function

    Protected Function getApiUrl(path As String, auth As Boolean) As String
        If auth Then
            Return getApiUrl(path) & getJsonAuth()
        Else
            Return getApiUrl(path)
        End If
    End Function

    Private Function getJsonAuth() As String
        ' UserAuth.Current is read on each call, so every URL carries the credentials current at
        ' build time.
        Dim ua = UserAuth.Current
        Dim u As New URLBuilder
        u.Append("cid", ua.cid)
        u.Append("wid", ua.wid)
        u.Append("token", ua.authToken)
        u.Append("dt", ua.dt)
        u.Append("rt", ua.rt.ToString())
        Return u.getURL()
    End Function

    Private Function urlParam(key As String, value As String) As String
        Return "&" & key & "=" & WebUtility.UrlEncode(value)
    End Function

End Class
