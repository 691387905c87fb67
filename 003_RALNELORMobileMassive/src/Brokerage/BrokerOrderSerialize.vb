Imports System.IO

''' <summary>
''' Binary forms of orders for the broker requests: one order is its toBytes; an order list is the
''' AccountFilter it answers, an Int32 count, then each order as an Int32 length and its bytes.
''' </summary>
Public Class BrokerOrderSerialize

    Public Shared Function Serialize(order As Order) As Byte()
        Return order.toBytes()
    End Function

    Public Shared Function Deserialize(bytes As Byte()) As Order
        Dim o = Order.NewOrder()
        o.fromBytes(bytes)
        Return o
    End Function

    Public Shared Function SerializeList(filter As AccountFilter, orders As List(Of Order)) As Byte()
        Using ms As New MemoryStream
            Using bw As New BinaryWriter(ms)
                AccountFilter.Serialize(filter, bw)
                bw.Write(orders.Count)
                For Each o In orders
                    Dim b = o.toBytes()
                    bw.Write(b.Length)
                    bw.Write(b)
                Next
                Return ms.ToArray
            End Using
        End Using
    End Function

    Public Shared Function DeserializeList(bytes As Byte(), ByRef accountID As Integer) As List(Of Order)
        Dim orders As New List(Of Order)
        Using ms As New MemoryStream(bytes)
            Using br As New BinaryReader(ms)
                accountID = AccountFilter.Deserialize(br).AccountID
                Dim cnt = br.ReadInt32
                For i = 1 To cnt
                    orders.Add(Deserialize(br.ReadBytes(br.ReadInt32)))
                Next
            End Using
        End Using
        Return orders
    End Function

End Class
