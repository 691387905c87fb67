''' <summary>
''' Tracks which symbol IDs are subscribed and raises MarketData for incoming price packets. The
''' Subscribe and Unsubscribe overloads change the recorded set under a lock on it and send a
''' MarketDataSubscription through the plain sender. SendSubscriptions resends the whole set. Handle
''' routes single last-price packets to one event each and bulk packets to one event per contained
''' price.
''' </summary>
Public Class MarketDataServiceSocket
    Inherits BaseSocketService
    Implements IPacketHandler

    Public Event MarketData(bfcid As Integer, value As Decimal, marketDt As Date, isDelayed As Boolean, isBats As Boolean)
    Public Event BidAskData(bfcid As Integer)
    ''' <summary>
    ''' Symbol IDs recorded as subscribed; every change to it is made while holding a lock on the
    ''' set itself.
    ''' </summary>
    Private mSubscribedSymbols As New HashSet(Of Integer)

    ''' <summary>
    ''' Sends one subscription listing every recorded ID. It takes no lock itself; Subscribe with a
    ''' set calls it while already holding the lock on the set.
    ''' </summary>
    Public Sub SendSubscriptions()
        Dim ds As New Socket.Packets.MarketData.MarketDataSubscription
        ds.Subscribe.AddRange(mSubscribedSymbols)
        ds.Last = True
        _sender.Send(ds)
    End Sub

    Public Function Subscribe(symbolID As Integer) As Boolean
        SyncLock mSubscribedSymbols
            ' The ID is sent even if it was already recorded, since the result of Add is not
            ' checked.
            mSubscribedSymbols.Add(symbolID)
            Dim ds As New Socket.Packets.MarketData.MarketDataSubscription
            ds.Subscribe.Add(symbolID)
            ds.Last = True
            _sender.Send(ds)
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Replaces the recorded IDs with those of the caller's set; the set itself is not kept. IDs
    ''' missing from it are not sent as unsubscriptions.
    ''' </summary>
    Public Function Subscribe(symbolIDs As System.Collections.Generic.HashSet(Of Integer)) As Boolean
        SyncLock mSubscribedSymbols
            mSubscribedSymbols.Clear()
            mSubscribedSymbols.UnionWith(symbolIDs)
            SendSubscriptions()
        End SyncLock
        Return True
    End Function

    Public Function Unsubscribe(symbolIDs As System.Collections.Generic.HashSet(Of Integer)) As Boolean
        SyncLock mSubscribedSymbols
            ' IDs that were never subscribed are still listed in the unsubscribe message.
            For Each s In symbolIDs
                mSubscribedSymbols.Remove(s)
            Next
            Dim ds As New Socket.Packets.MarketData.MarketDataSubscription
            ds.Last = True
            ds.Unsubscribe.AddRange(symbolIDs)
            _sender.Send(ds)
        End SyncLock
        Return True
    End Function

    Public Function Unsubscribe(symbolID As Integer) As Boolean
        SyncLock mSubscribedSymbols
            mSubscribedSymbols.Remove(symbolID)
            Dim ds As New Socket.Packets.MarketData.MarketDataSubscription
            ds.Last = True
            ds.Unsubscribe.Add(symbolID)
            _sender.Send(ds)
        End SyncLock
        Return True
    End Function

    Public Sub New(log As ILog, sender As IPacketSender)
        MyBase.New(log, sender)
    End Sub

    Public Function Handle(mainType As Byte, subType As Byte, bytes() As Byte, client As IPacketSender) As Boolean Implements IPacketHandler.Handle
        ' Only MarketDataLast and MarketDataBulk produce events; every other type, including
        ' MarketDataBidAsk, returns False.
        Select Case CType(mainType, MobileDataPackage.PackageType)
            Case MobileDataPackage.PackageType.MarketDataLast
                Return HandleLast(bytes)
            Case MobileDataPackage.PackageType.MarketDataBidAsk
            Case MobileDataPackage.PackageType.MarketDataBulk
                Return HandleLastBulk(bytes)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Raises MarketData once per contained packet in payload order, so a bulk packet of 20 prices
    ''' gives 20 events; an empty bulk packet still returns True.
    ''' </summary>
    Public Function HandleLastBulk(bytes As Byte()) As Boolean
        Dim mdb As New Socket.Packets.MarketData.MarketDataBulkPacket(bytes)
        For Each p In mdb.Packets
            RaiseEvent MarketData(p.StockID, p.Value, p.marketDt, p.isDelayed, p.bats)
        Next
        Return True
    End Function
    Public Function HandleLast(bytes As Byte()) As Boolean
        Dim mdp As New Socket.Packets.MarketData.MarketDataPacket(bytes)
        ' StockID is passed as bfcid and bats as isBats.
        RaiseEvent MarketData(mdp.StockID, mdp.Value, mdp.marketDt, mdp.isDelayed, mdp.bats)
        Return True
    End Function

    Public ReadOnly Property HandleTypes As System.Collections.Generic.List(Of Byte) Implements IPacketHandler.HandleTypes
        Get
            Return New List(Of Byte)({MobileDataPackage.PackageType.MarketDataLast,
                                      MobileDataPackage.PackageType.MarketDataBidAsk,
                                      MobileDataPackage.PackageType.MarketDataBulk})
        End Get
    End Property
End Class
