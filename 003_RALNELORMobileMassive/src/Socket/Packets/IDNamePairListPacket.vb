' Serializes a list of IDNamePair items as a version byte, an Int32 count and then each item's own
' encoding, tagged with a packet type that can be changed. SerializeSelf passes PacketType to
' SerializeForType, which writes the version and leaves the body to OnSerialize. The byte-array
' constructor skips the version and hands the reader to OnDeserialize, which rebuilds each pair
' from the stream.
Imports System.IO
Imports RALNELOR.Mobile.Massive.Socket.Packets

Namespace Socket.Packets

    ''' <summary>
    ''' Packet containing a list of Key/ID pairs
    ''' </summary>
    Public Class IDNamePairListPacket
        Inherits MobileDataPackage

        Private Const CURR_VER As Byte = 0

        Public Property Items As New List(Of IDNamePair)

        ''' <summary>
        ''' Defaults to NameIDList; setting another value sends the same list layout under that
        ''' packet type.
        ''' </summary>
        Public Property PacketType As PackageType = PackageType.NameIDList

        Public Sub New()

        End Sub

        Public Sub New(bytes() As Byte)
            Using ms As New MemoryStream(bytes)
                Using br As New BinaryReader(ms)
                    br.ReadByte()
                    OnDeserialize(br)
                End Using
            End Using
        End Sub

        Protected Sub OnSerialize(bw As BinaryWriter)
            bw.Write(Items.Count)
            For Each i In Items
                i.SerializeToStream(bw)
            Next
        End Sub

        Protected Sub OnDeserialize(br As BinaryReader)
            Dim cnt = br.ReadInt32
            ' A count of 0 leaves Items empty. Each IDNamePair constructor consumes its own bytes
            ' from the shared reader, so items are rebuilt in the order they were written.
            For i = 0 To cnt - 1
                Dim iid As New IDNamePair(br)
                Items.Add(iid)
            Next

        End Sub

        Protected Function SerializeForType(type As PackageType) As PacketBytes
            Using ms As New MemoryStream()
                Using bw As New BinaryWriter(ms)
                    bw.Write(CURR_VER)
                    OnSerialize(bw)
                    Return SerialReturn(type, ms.ToArray)
                End Using
            End Using
        End Function

        Public Overrides Function SerializeSelf() As PacketBytes
            Return SerializeForType(PacketType)
        End Function

    End Class
End Namespace
