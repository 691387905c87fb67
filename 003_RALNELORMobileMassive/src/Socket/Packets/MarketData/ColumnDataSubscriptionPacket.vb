' Carries a column-set subscription request: a column set ID, a bid/ask flag, and lists of integer
' IDs to subscribe and unsubscribe. SerializeSelf writes a version byte, the ID string, the flag
' and then the two lists. Each list is an Int16 count followed by Int32 values. The byte-array
' constructor reads them back in that order through DeserializeIntoList.
Imports System.IO
Imports RALNELOR.Mobile.Massive.Socket.Packets

Namespace Socket.Packets.MarketData

    Public Class ColumnDataSubscriptionPacket
        Inherits MobileDataPackage

        Public Property Subscribe As New List(Of Integer)
        Public Property Unsubscribe As New List(Of Integer)
        ''' <summary>
        ''' Has no default, and BinaryWriter.Write(String) throws on Nothing, so it must be assigned
        ''' before SerializeSelf.
        ''' </summary>
        Public Property ColumnSetID As String
        Public Property BidAsk As Boolean

        Public Sub New()

        End Sub

        Public Sub New(bytes() As Byte)
            Using ms As New MemoryStream(bytes)
                Using br As New BinaryReader(ms)
                    br.ReadByte() 'version
                    ColumnSetID = br.ReadString
                    BidAsk = br.ReadBoolean
                    ' Subscribe is read before Unsubscribe to match the write order.
                    DeserializeIntoList(Subscribe, br)
                    DeserializeIntoList(Unsubscribe, br)
                End Using
            End Using
        End Sub

        Private Sub DeserializeIntoList(list As List(Of Integer), br As IO.BinaryReader)
            ' The count is an Int16 on the wire. CShort in SerializeList raises an overflow for
            ' lists longer than 32,767 items, and a zero count adds nothing.
            Dim cnt = br.ReadInt16
            For i = 0 To cnt - 1
                Dim v = br.ReadInt32
                list.Add(v)
            Next
        End Sub

        Private Sub SerializeList(list As List(Of Integer), bw As IO.BinaryWriter)
            bw.Write(CShort(list.Count))
            For Each item In list
                bw.Write(item)
            Next
        End Sub

        Public Overrides Function SerializeSelf() As PacketBytes
            Using ms As New IO.MemoryStream
                Using bw As New IO.BinaryWriter(ms)
                    bw.Write(CByte(0)) 'version
                    bw.Write(ColumnSetID)
                    bw.Write(BidAsk)
                    SerializeList(Subscribe, bw)
                    SerializeList(Unsubscribe, bw)
                End Using

                Return SerialReturn(PackageType.SubscribeColumnData, ms.ToArray)
            End Using
        End Function

        Public Shared Function Deserialize(bytes() As Byte) As ColumnDataSubscriptionPacket
            Return New ColumnDataSubscriptionPacket(bytes)
        End Function

    End Class


End Namespace
