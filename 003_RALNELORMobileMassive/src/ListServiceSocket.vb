' Requests the system lists and keeps the latest reply indexed by ID. UpdateSystemLists sends a
' GetSystemLists request. The reply reaches Handle, which parses every incoming packet as a
' request result without checking its types. On success, OnListsUpdated swaps in the new items and
' raises ListsUpdated.
Imports RALNELOR.Mobile.Massive.Socket.Packets
Public Class ListServiceSocket
    Inherits BaseSocketService
    Implements IPacketHandler
    Public Event ListsUpdated()
    Public Sub New(log As ILog, sender As IPacketSender)
        MyBase.New(log, sender)
    End Sub
    Public ReadOnly Property HandleTypes As System.Collections.Generic.List(Of Byte) Implements IPacketHandler.HandleTypes
        Get
            Return New List(Of Byte)({MobileDataPackage.PackageType.List})
        End Get
    End Property

    Public Function Handle(mainType As Byte, subType As Byte, bytes() As Byte, client As IPacketSender) As Boolean Implements IPacketHandler.Handle
        Return HandleRequestResult(New Socket.Packets.RequestResultPacket(bytes))
    End Function
    Public Sub UpdateSystemLists()
        Dim rp As New Socket.Packets.RequestPacket(MobileDataPackage.PackageType.List, MobileDataPackage.RequestType.GetSystemLists)
        _sender.SendSecure(rp, False)
    End Sub

    Public Function HandleRequestResult(packet As Socket.Packets.RequestResultPacket) As Boolean
        Select Case packet.ForRequest
            Case MobileDataPackage.RequestType.GetSystemLists
                If packet.Success Then
                    Dim listPacket As New Socket.Packets.IDNamePairListPacket(packet.PayloadBytes)
                    OnListsUpdated(listPacket.Items)
                End If
                ' A failed GetSystemLists reply still counts as handled but leaves the previous
                ' lists in place.
                Return True
        End Select
        Return False
    End Function

    Private _system As New List(Of IDNamePair)
    Private _Index As New Dictionary(Of String, IDNamePair)

    Private Sub OnListsUpdated(items As List(Of IDNamePair))
        SyncLock _Index
            ' The received list is kept as is and the index is rebuilt from it; a repeated ID
            ' keeps the last item. ListsUpdated fires inside the lock.
            _system = items
            _Index.Clear()
            For Each i In items
                _Index(i.ID) = i
            Next
            RaiseEvent ListsUpdated()
        End SyncLock
    End Sub
End Class
