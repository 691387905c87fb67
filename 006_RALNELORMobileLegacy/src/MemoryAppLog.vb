''' <summary>
''' Keeps an in-memory, newest-first list of timestamped log messages, capped at 500, and passes
''' each raw message on to every registered appender. The formatted overload goes through the plain
''' Log, so every entry takes the same path.
''' </summary>
Public Class MemoryAppLog
    Implements IAppLog

    Public Shared Instance As MemoryAppLog = New MemoryAppLog()

    Private mLines As List(Of String) = New List(Of String)

    Private mAppenders As List(Of IAppLog) = New List(Of IAppLog)

    Public Sub Log(message As String) Implements IAppLog.Log
        ' Inserting at index 0 keeps the newest entry first, so removing the last item discards
        ' the oldest; one removal per insert holds the count at 500.
        mLines.Insert(0, Date.Now.ToString("G") & " " & message)

        If (mLines.Count > 500) Then
            mLines.RemoveAt(mLines.Count - 1)
        End If

        ' Appenders receive the message without the timestamp prefix.
        For Each l In mAppenders
            l.Log(message)
        Next
    End Sub

    Public Sub Log(message As String, ParamArray format() As Object) Implements IAppLog.Log
        Me.Log(String.Format(message, format))
    End Sub

    Public Sub AddApender(log As IAppLog) Implements IAppLog.AddApender
        mAppenders.Add(log)
    End Sub

    ''' <summary>
    ''' Returns the live list, not a copy, so later Log calls show up in it.
    ''' </summary>
    Public Function Lines() As List(Of String) Implements IAppLog.Lines
        Return mLines
    End Function

End Class
