''' <summary>
''' Base for socket services, holding the shared logger and packet sender.
''' </summary>
Public Class BaseSocketService
    Protected _log As ILog
    Protected _sender As IPacketSender
    Protected Sub New(log As ILog, sender As IPacketSender)
        _log = log
        _sender = sender
    End Sub

End Class
