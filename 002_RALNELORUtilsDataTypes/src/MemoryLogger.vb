Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' Logger the logs data to memory to be retrieved later.
''' </summary>
''' <remarks></remarks>
Public Class MemoryLogger
    Inherits BaseLogger

    ''' <summary>
    ''' A value of zero or less disables storage, and every event is ignored.
    ''' </summary>
    Private mMax As Integer

    Private mLogEvents As New List(Of ILogEvent)

    ''' <summary>
    ''' Create a memory logger With the Default Max Size of 5000
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Me.New(5000)
    End Sub

    ''' <summary>
    ''' Create a memory logger 
    ''' </summary>
    ''' <param name="max">The Max Events to hold onto, max &lt;=0 holds none</param>
    ''' <remarks></remarks>
    Public Sub New(max As Integer)
        mMax = max
    End Sub

    ''' <summary>
    ''' Retruns a Enumerable (IEnumerable(Of ILogEvent)) of all Events held in memory
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Events() As IEnumerable(Of ILogEvent)
        ' Returns the live list, not a copy. Logging while a caller enumerates it throws
        ' InvalidOperationException.
        Return mLogEvents
    End Function

    ''' <summary>
    ''' Add the LogEvent To Memory
    ''' </summary>
    ''' <param name="logName"></param>
    ''' <param name="logEvent"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLog(logName As String, logEvent As ILogEvent)
        If mMax > 0 Then
            ' This sets LogName on the caller's event object itself.
            logEvent.LogName = logName
            mLogEvents.Add(logEvent)
            ' Keeps only the newest mMax events. With max 3, the fourth event drops the first.
            ' RemoveAt(0) shifts every remaining element.
            If mLogEvents.Count > mMax Then
                mLogEvents.RemoveAt(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loops Though the LogEvents And Builds a String / Text
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder()
        For Each le In mLogEvents
            sb.AppendLine(le.ToString())
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Not needed in memory 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Close()

    End Sub

    ''' <summary>
    ''' Nto needed in memory
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Flush()

    End Sub

End Class
