' Posts a string dictionary as a form-urlencoded body, asks for JSON through the Accept header,
' and returns the response text. A non-success status throws an Exception holding only the reason
' phrase, so the status code and response body do not reach the caller.
Imports System
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class HTTPPost
    Public Shared Async Function PostAsync(url As String, data As Dictionary(Of String, String)) As Task(Of String)
        ' Built before the client, so a Nothing dictionary throws ArgumentNullException before any
        ' request is made.
        Dim content As New FormUrlEncodedContent(data)
        Using client = New HttpClient()
            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            'Create the request
            Dim response As HttpResponseMessage = Await client.PostAsync(url, content)
            If response.IsSuccessStatusCode Then
                Return Await response.Content.ReadAsStringAsync()
            Else
                Throw New Exception(response.ReasonPhrase)
            End If
        End Using
    End Function
End Class
