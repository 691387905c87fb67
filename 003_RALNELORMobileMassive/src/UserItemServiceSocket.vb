' Requests the user's chart templates, watchlists and scans by sending a UserItemList request
' packet whose subtype names the wanted kind. Replies of that packet type come back through
' Handle, are decoded as ID/name pair lists and are routed by the request they answer. Each kind
' has its own stored list, which is replaced as a whole under that list's lock before the matching
' event is raised. The public properties hand out copies taken under the same lock, so readers
' never see a half-filled list.
Imports RALNELOR.Mobile.Massive.MobileDataPackage
Imports RALNELOR.Mobile.Interfaces
Imports RALNELOR.Mobile.Massive.Socket.Packets

Public Class UserItemServiceSocket
    Inherits BaseSocketService

    Implements IPacketHandler

    Sub New(log As ILog, sender As IPacketSender)
        MyBase.New(log, sender)
    End Sub

    ''' <summary>
    ''' A new one-item list is built on every read, so changing the returned list has no effect
    ''' here.
    ''' </summary>
    Public ReadOnly Property HandleTypes As List(Of Byte) Implements IPacketHandler.HandleTypes
        Get
            Return New List(Of Byte) From {MobileDataPackage.PackageType.UserItemList}
        End Get
    End Property

    ''' <summary>
    ''' mainType, subType and client are not used; the whole byte array is parsed as a request
    ''' result.
    ''' </summary>
    Public Function Handle(mainType As Byte, subType As Byte, bytes As Byte(), client As IPacketSender) As Boolean Implements IPacketHandler.Handle
        Return HandleRequestResult(New RequestResultPacket(bytes))
    End Function

    Private Sub SendRequest(type As MobileDataPackage.UserItemTypeEnum)
        Dim pack As New RequestPacket(PackageType.UserItemList, type)
        _sender.SendSecure(pack, False)
    End Sub

    Public Sub UpdateChartTemplates()
        SendRequest(MobileDataPackage.UserItemTypeEnum.ChartTemplates)
    End Sub

    Public Sub UpdateWatchlists()
        SendRequest(MobileDataPackage.UserItemTypeEnum.WatchLists)
    End Sub

    Public Sub UpdateScans()
        SendRequest(MobileDataPackage.UserItemTypeEnum.UserScans)
    End Sub

    ''' <summary>
    ''' A failed result returns False and leaves every stored list untouched, with no event raised.
    ''' The payload is decoded before the request kind is checked, and an unrecognised kind also
    ''' returns False without storing anything.
    ''' </summary>
    Public Function HandleRequestResult(packet As RequestResultPacket) As Boolean
        If Not packet.Success Then
            Return False
        End If

        Dim itemsPacket As IDNamePairListPacket
        itemsPacket = New IDNamePairListPacket(packet.PayloadBytes)

        Select Case CType(packet.ForRequest, MobileDataPackage.UserItemTypeEnum)
            Case UserItemTypeEnum.ChartTemplates
                OnChartTemplatesUpdated(itemsPacket.Items)
                Return True
            Case UserItemTypeEnum.WatchLists
                OnListsUpdated(itemsPacket.Items)
                Return True
            Case UserItemTypeEnum.UserScans
                OnScansUpdated(itemsPacket.Items)
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Each list is also its own lock object, shared by its property getter and its update method;
    ''' assigning a new list to the field would split those locks.
    ''' </summary>
    Private _chartTemplates As New List(Of IDNamePair)
    Private _watchlists As New List(Of IDNamePair)
    Private _scans As New List(Of IDNamePair)

    Public ReadOnly Property ChartTemplates As List(Of IDNamePair)
        Get
            SyncLock _chartTemplates
                Return New List(Of IDNamePair)(_chartTemplates)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Watchlists As List(Of IDNamePair)
        Get
            SyncLock _watchlists
                Return New List(Of IDNamePair)(_watchlists)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Scans As List(Of IDNamePair)
        Get
            SyncLock _scans
                Return New List(Of IDNamePair)(_scans)
            End SyncLock
        End Get
    End Property

    Public Event ChartTemplatesUpdated(ByVal items As List(Of IDNamePair))
    Public Event WatchListsUpdated(ByVal items As List(Of IDNamePair))
    Public Event ScansUpdated(ByVal items As List(Of IDNamePair))

    ''' <summary>
    ''' The list is cleared and refilled in place under its lock; ChartTemplates returns a copy taken
    ''' under the same lock, so a list already taken from it keeps its contents. The event is raised
    ''' while the lock is held, so handlers run with the lock held, and they get the received list,
    ''' not the stored one.
    ''' </summary>
    Private Sub OnChartTemplatesUpdated(ByVal items As List(Of IDNamePair))
        SyncLock _chartTemplates
            _chartTemplates.Clear()
            _chartTemplates.AddRange(items)
            RaiseEvent ChartTemplatesUpdated(items)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same sequence as OnChartTemplatesUpdated, for watchlists under the _watchlists lock.
    ''' </summary>
    Private Sub OnListsUpdated(ByVal items As List(Of IDNamePair))
        SyncLock _watchlists
            _watchlists.Clear()
            _watchlists.AddRange(items)
            RaiseEvent WatchListsUpdated(items)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same sequence as OnChartTemplatesUpdated, for scans under the _scans lock.
    ''' </summary>
    Private Sub OnScansUpdated(ByVal items As List(Of IDNamePair))
        SyncLock _scans
            _scans.Clear()
            _scans.AddRange(items)
            RaiseEvent ScansUpdated(items)
        End SyncLock
    End Sub

End Class
