' Keeps log lines in an in-memory list behind the ILog interface. Every public overload ends in
' the private Log(line), which appends the line and then raises Changed and Added. The ParamArray
' overloads format their message first and pass it to the plain level overload.
Imports RALNELOR.Mobile.Massive

Public Class MemoryLog
    Implements ILog
    Private mItems As New List(Of String)
    Public Event Changed()
    Public Event Added(line As String)
    Public ReadOnly Property Count As Integer
        Get
            Return mItems.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns the live list, not a copy, so changes made by callers also change Count.
    ''' </summary>
    Public Function Items() As List(Of String)
        Return mItems
    End Function

    Public Sub Log(type As ILog.LogType, message As String) Implements ILog.Log

        ' Builds lines such as "Info 05:12 hello " with a trailing space; the time keeps only
        ' minutes and seconds, with no hour.
        Log(String.Format("{0} {1} {2} ", type.ToString, DateTime.Now.ToString("mm:ss"), message))
    End Sub
    Private Sub Log(line As String)
        ' The line is added before the events fire, so handlers already see it in Items.
        mItems.Add(line)
        RaiseEvent Changed()
        RaiseEvent Added(line)
    End Sub

    Public Sub Log(type As ILog.LogType, message As String, ex As Exception) Implements ILog.Log
        Log(String.Format("{0} {1} {2} {3}", type.ToString, DateTime.Now.ToString("mm:ss"), message, ex.ToString))
    End Sub

    Public Sub Info(message As String) Implements ILog.Info
        Log(ILog.LogType.Info, message)
    End Sub

    Public Sub Warn(message As String) Implements ILog.Warn
        Log(ILog.LogType.Warn, message)
    End Sub

    Public Sub Debug(message As String) Implements ILog.Debug
        Log(ILog.LogType.Debug, message)
    End Sub

    Public Sub [Error](message As String, ex As Exception) Implements ILog.Error
        Log(ILog.LogType.Error, message, ex)
    End Sub

    ''' <summary>
    ''' The message is a format string, so literal braces must be doubled or String.Format throws
    ''' FormatException.
    ''' </summary>
    Public Sub Info(message As String, ParamArray args() As String) Implements ILog.Info
        Info(String.Format(message, args))
    End Sub

    Public Sub Warn(message As String, ParamArray args() As String) Implements ILog.Warn
        Warn(String.Format(message, args))
    End Sub
    Public Sub Debug(message As String, ParamArray args() As String) Implements ILog.Debug
        Debug(String.Format(message, args))
    End Sub
End Class
