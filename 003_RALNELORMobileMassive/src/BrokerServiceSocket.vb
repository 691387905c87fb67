''' <summary>
''' Sends broker requests and keeps the replies in local caches. SubmitOrder, UpdateAccounts and
''' UpdateOrders each send a secure RequestPacket of type Broker. The replies arrive later through
''' Handle, which reads the request type each result answers and routes it to the account cache, the
''' order cache or the SubmitOrderResult event. Accounts are guarded by accountLock and orders by
''' locking the order dictionary itself, so the two caches update independently.
''' </summary>
Public Class BrokerServiceSocket
    Inherits BaseSocketService
    Implements IPacketHandler

    Public Delegate Sub SubmitOrderResultDelegate(order As Order, success As Boolean, message As String)
    Public Delegate Sub OrdersUpdatedDelegate(accountID As Integer)

    ''' <summary>
    ''' When submit an order, you will get pass/fail back  on this event.
    ''' If a pass, then you should look at order.ServerOrderID for the broker assigned order ID
    ''' </summary>
    Public Event SubmitOrderResult As SubmitOrderResultDelegate
    Public Event OrdersUpdated As OrdersUpdatedDelegate

    Public Sub New(log As ILog, sender As IPacketSender)
        MyBase.New(log, sender)
    End Sub
    Public ReadOnly Property HandleTypes As System.Collections.Generic.List(Of Byte) Implements IPacketHandler.HandleTypes
        Get
            Return New List(Of Byte)({MobileDataPackage.PackageType.Broker})
        End Get
    End Property

    Public Sub SubmitOrder(order As Order)
        Dim rp As New Socket.Packets.RequestPacket(MobileDataPackage.PackageType.Broker,
                                                   MobileDataPackage.RequestType.PlaceOrder,
                                                   BrokerOrderSerialize.Serialize(order))
        _sender.SendSecure(rp, False)
    End Sub

    Public Sub UpdateAccounts()
        Dim rp As New Socket.Packets.RequestPacket(MobileDataPackage.PackageType.Broker,
                                                   MobileDataPackage.RequestType.GetAccounts)
        _sender.SendSecure(rp, False)
    End Sub

    ''' <summary>
    ''' The account ID goes in a serialized AccountFilter as the request data; the reply is cached
    ''' under the account ID found in its payload, not under this argument.
    ''' </summary>
    Public Sub UpdateOrders(accountID As Integer)
        Dim rp As New Socket.Packets.RequestPacket(MobileDataPackage.PackageType.Broker,
                                                   MobileDataPackage.RequestType.GetOrders)
        Dim af As New AccountFilter
        af.AccountID = accountID
        rp.Data = af.Serialize
        _sender.SendSecure(rp, False)
    End Sub

    Private accountLock As New Object
    Private _PaperAccounts As New Dictionary(Of Integer, BrokerageAccount)
    Private _LiveAccounts As New Dictionary(Of Integer, BrokerageAccount)
    Private _OrdersByAccount As New Dictionary(Of Integer, List(Of Order))
    ''' <summary>
    ''' All accounts from the latest GetAccounts reply in payload order; the two dictionaries above
    ''' split the same accounts by isSimulated.
    ''' </summary>
    Private _All As New List(Of BrokerageAccount)

    ''' <summary>
    ''' Returns a copy of the cached list, taken under the lock each account update holds while it
    ''' clears and refills the list in place.
    ''' </summary>
    Public Function AllAccounts() As System.Collections.Generic.List(Of BrokerageAccount)
        SyncLock accountLock
            Return New List(Of BrokerageAccount)(_All)
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the cached list instance itself rather than a copy, or a new empty list when the
    ''' account has no cached orders.
    ''' </summary>
    Public Function OrdersForAccount(id As Integer) As List(Of Order)
        SyncLock _OrdersByAccount
            If _OrdersByAccount.TryGetValue(id, Nothing) Then
                Return _OrdersByAccount(id)
            Else
                Return New List(Of Order)
            End If
        End SyncLock
    End Function

    Private Sub UpdateLocalOrderCache(rp As Socket.Packets.RequestResultPacket)
        SyncLock _OrdersByAccount
            Dim accountID As Integer
            Dim orders = BrokerOrderSerialize.DeserializeList(rp.PayloadBytes, accountID)
            ' A reported account ID of zero or below leaves the cache untouched and raises no
            ' event.
            If accountID > 0 Then
                _OrdersByAccount(accountID) = orders
                ' Raised while the order lock is still held, so a handler that calls
                ' OrdersForAccount on the same thread re-enters the lock without blocking.
                RaiseEvent OrdersUpdated(accountID)
            End If
        End SyncLock
    End Sub

    Private Sub UpdateLocalAccountCache(rp As Socket.Packets.RequestResultPacket)
        SyncLock accountLock
            Dim packet As New BrokerageAccountPacket(rp.PayloadBytes)
            ' Every reply replaces the whole set: all three collections are emptied before
            ' refilling, so an account missing from the reply disappears. Two entries with the
            ' same ID keep the later one in the dictionary but both in _All.
            _PaperAccounts.Clear()
            _LiveAccounts.Clear()
            _All.Clear()
            For Each ba In packet.Accounts
                If ba.isSimulated Then
                    _PaperAccounts(ba.ID) = ba
                Else
                    _LiveAccounts(ba.ID) = ba
                End If
                _All.Add(ba)
            Next
        End SyncLock
    End Sub

    Private Sub HandlePlaceOrderResult(rp As Socket.Packets.RequestResultPacket)
        ' The order is rebuilt from the reply payload, so the broker assigned ID is read from this
        ' new object, not from the one passed to SubmitOrder.
        Dim order = BrokerOrderSerialize.Deserialize(rp.PayloadBytes)
        RaiseEvent SubmitOrderResult(order, rp.Success, rp.Message)
    End Sub

    Public Function Handle(mainType As Byte, subType As Byte, bytes() As Byte, client As IPacketSender) As Boolean Implements IPacketHandler.Handle
        ' Only the Broker main type is accepted; within it, the request type the result answers
        ' decides the route, and unknown request types return False.
        If mainType = MobileDataPackage.PackageType.Broker Then
            Dim rp As New RALNELOR.Mobile.Massive.Socket.Packets.RequestResultPacket(bytes)
            Select Case rp.ForRequest

                Case MobileDataPackage.RequestType.GetAccounts
                    UpdateLocalAccountCache(rp)
                Case MobileDataPackage.RequestType.PlaceOrder
                    HandlePlaceOrderResult(rp)
                Case MobileDataPackage.RequestType.GetOrders
                    UpdateLocalOrderCache(rp)
                Case Else
                    Return False
            End Select
            Return True
        End If
        Return False
    End Function

End Class
