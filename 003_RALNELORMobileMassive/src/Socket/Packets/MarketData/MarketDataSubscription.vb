' Carries a market-data subscription request: whether last-trade and bid/ask data are wanted, plus
' lists of integer IDs to add and remove. SerializeSelf writes a version byte, the two flags, then
' Subscribe and Unsubscribe. Each list is an Int16 count followed by Int32 values. The byte-array
' constructor reads them back in the same order.
Imports System.IO

Namespace Socket.Packets.MarketData

    Public Class MarketDataSubscription
        Inherits MobileDataPackage

        ''' <summary>
        ''' Both lists start empty, so a request with nothing to change still serializes as two zero
        ''' counts.
        ''' </summary>
        Public Property Subscribe As New List(Of Integer)
        Public Property Unsubscribe As New List(Of Integer)
        Public Property Last As Boolean
        Public Property BidAsk As Boolean

        Public Sub New()

        End Sub

        Public Sub New(bytes() As Byte)
            Using ms As New MemoryStream(bytes)
                Using br As New BinaryReader(ms)
                    br.ReadByte() 'version
                    ' Last is read before BidAsk, mirroring the write order in SerializeSelf.
                    Last = br.ReadBoolean
                    BidAsk = br.ReadBoolean
                    DeserializeIntoList(Subscribe, br)
                    DeserializeIntoList(Unsubscribe, br)
                End Using
            End Using
        End Sub

        Private Sub DeserializeIntoList(list As List(Of Integer), br As BinaryReader)
            ' The Int16 count limits a list to 32,767 entries, since CShort in SerializeList
            ' overflows above that. A zero count leaves the list empty.
            Dim cnt = br.ReadInt16
            For i = 0 To cnt - 1
                Dim v = br.ReadInt32
                list.Add(v)
            Next
        End Sub

        Private Sub SerializeList(list As List(Of Integer), bw As BinaryWriter)
            bw.Write(CShort(list.Count))
            For Each item In list
                bw.Write(item)
            Next
        End Sub

        Public Overrides Function SerializeSelf() As PacketBytes
            Using ms As New IO.MemoryStream
                Using bw As New IO.BinaryWriter(ms)
                    bw.Write(CByte(0)) 'version
                    bw.Write(Last)
                    bw.Write(BidAsk)
                    SerializeList(Subscribe, bw)
                    SerializeList(Unsubscribe, bw)
                End Using

                Return SerialReturn(PackageType.SubscribeMarketData, ms.ToArray)
            End Using
        End Function

        Public Shared Function Deserialize(bytes() As Byte) As MarketDataSubscription
            Return New MarketDataSubscription(bytes)
        End Function

    End Class

End Namespace
