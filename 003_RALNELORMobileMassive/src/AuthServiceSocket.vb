' Turns authentication replies into events and holds the current login. Handle passes only packets
' whose sub type is RequestResult to HandleRequestResult. For a Login reply, HandleRequestResult
' builds a LoginResult from the payload and stores it for the LoginResult property. It then raises
' Authenticated or AuthFailed, and after a success it asks for the system lists. ResetCredentials
' clears the stored login; nothing in this class sends a login request.
Imports RALNELOR.Mobile.Massive.Socket.Packets
Public Class AuthServiceSocket
    Inherits BaseSocketService
    Implements IPacketHandler
    Public Event Authenticated(lr As LoginResult)
    Public Event AuthFailed(reason As String)
    Public Sub New(log As ILog, sender As IPacketSender)
        MyBase.New(log, sender)
    End Sub

    Public ReadOnly Property HandleTypes As System.Collections.Generic.List(Of Byte) Implements IPacketHandler.HandleTypes
        Get
            Return New List(Of Byte)({MobileDataPackage.PackageType.Auth})
        End Get
    End Property

    ''' <summary>
    ''' The main type is not checked here; the sub type alone picks the handler, and any other sub
    ''' type returns False so the packet counts as unhandled.
    ''' </summary>
    Public Function Handle(mainType As Byte, subType As Byte, bytes() As Byte, client As IPacketSender) As Boolean Implements IPacketHandler.Handle
        Dim mobileType As MobileDataPackage.PackageType = subType
        Select Case mobileType
            Case MobileDataPackage.PackageType.RequestResult
                Return HandleRequestResult(New Socket.Packets.RequestResultPacket(bytes))
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Clears the internal logged in creds
    ''' </summary>
    Public Sub ResetCredentials()
        _LoginResult = Nothing
    End Sub

    Private _LoginResult As LoginResult

    Public ReadOnly Property LoginResult() As LoginResult
        Get
            Return _LoginResult
        End Get
    End Property

    Public Function HandleRequestResult(packet As RALNELOR.Mobile.Massive.Socket.Packets.RequestResultPacket) As Boolean
        Select Case packet.ForRequest
            Case MobileDataPackage.RequestType.Login
                If packet.Success Then
                    _LoginResult = New LoginResult(packet.PayloadBytes)
                    _log.Debug("<- Authenticated {0} {1}", _LoginResult.DisplayName, _LoginResult.ContactID.ToString)
                    RaiseEvent Authenticated(_LoginResult)
                    ' RaiseEvent runs the Authenticated handlers synchronously, so the list
                    ' request goes out only after they all return.
                    ClientPacketHandler.SystemLists.UpdateSystemLists()
                Else
                    RaiseEvent AuthFailed(packet.Message)
                End If
                Return True
            Case Else
                Return False
        End Select
    End Function
End Class
