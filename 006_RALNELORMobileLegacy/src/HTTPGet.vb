' Static GET helpers that each create a fresh HttpClient and dispose it when the call finishes.
' The string overload and the generic overload both send an Accept: application/json header. On a
' non-success status they throw a plain Exception that carries only the reason phrase. The generic
' overload also deserializes the body into T with Json.NET.
Imports System
Imports System.Threading.Tasks
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Public Class HTTPGet
    Public Shared Async Function GetAsync(url As String) As Task(Of String)
        Using client = New HttpClient()
            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            Dim response As HttpResponseMessage = Await client.GetAsync(url)
            If response.IsSuccessStatusCode Then
                Return Await response.Content.ReadAsStringAsync()
            Else
                Throw New Exception(response.ReasonPhrase)
            End If
        End Using
    End Function

    Public Shared Async Function GetAsync(Of T)(url As String) As Task(Of T)
        Using client = New HttpClient()
            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            Dim response As HttpResponseMessage = Await client.GetAsync(url)
            If response.IsSuccessStatusCode Then
                Dim responseStr As String = Await response.Content.ReadAsStringAsync()
                ' A body holding the JSON text null yields Nothing for reference types.
                Return JsonConvert.DeserializeObject(Of T)(responseStr)
            Else
                Throw New Exception(response.ReasonPhrase)
            End If
        End Using
    End Function

    Public Shared Async Function GetByteArrayAsync(url As String) As Task(Of Byte())
        Using client = New HttpClient()
            ' No Accept header is sent here. A non-success status surfaces as HttpClient's own
            ' HttpRequestException rather than the reason-phrase Exception.
            Return Await client.GetByteArrayAsync(url)
        End Using
    End Function
End Class
