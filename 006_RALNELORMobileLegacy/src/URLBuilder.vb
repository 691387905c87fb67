' Builds a URL query string in a StringBuilder by appending a separator, key, equals sign and
' URL-encoded value for each pair.
Imports System.Net


Public Class URLBuilder




    Private sb As System.Text.StringBuilder = New System.Text.StringBuilder()
    ''' <summary>
    ''' Used before the next pair only. Append resets it to "&amp;", so "?" or a custom separator
    ''' affects just the first pair.
    ''' </summary>
    Private sep As string = "&"


    Sub New()


    End Sub

    Sub New(baseURL As String)

        sb.Append(baseURL)

    End Sub

    Sub New(baseURL As String, sep As string)

        sb.Append(baseURL)
        Me.sep = sep

    End Sub

    Sub New(useQuestion As Boolean)

        If useQuestion Then sep = "?"


    End Sub


    Public Sub Append(key As String, value As String)

        sb.Append(sep)
        sb.Append(key)
        sb.Append("=")
        ' Only values are encoded: New(True) then Append("a","1 2") gives "?a=1+2".
        sb.Append(WebUtility.UrlEncode(value))
        sep = "&"

    End Sub


    Public Sub Append(key As String, value As Integer)

        Append(key, value.ToString())

    End Sub

    Public Function getURL() As String

        Return sb.ToString()

    End Function

    Public Overrides Function ToString() As String

        Return getURL()

    End Function

End Class
