' Bundles many MarketDataPacket records into one MarketDataBulk payload: a version byte, an Int32
' count, then each record's bytes back to back. Records have no length prefix between them. The
' reader therefore relies on each MarketDataPacket consuming exactly its own fields from the
' shared BinaryReader.
Imports System.IO

Namespace Socket.Packets.MarketData

    Public Class MarketDataBulkPacket
        Inherits MobileDataPackage

        Public Property Packets As New List(Of MarketDataPacket)

        Public Sub New()

        End Sub

        Public Sub New(bytes() As Byte)
            Using ms As New MemoryStream(bytes)
                Using br As New BinaryReader(ms)
                    br.ReadByte() 'version
                    Dim cnt = br.ReadInt32
                    For i = 0 To cnt - 1
                        ' Each record starts reading where the previous one stopped, so a short or
                        ' malformed record shifts every later one.
                        Dim pack As New MarketDataPacket(br)
                        Packets.Add(pack)
                    Next
                End Using
            End Using
        End Sub

        Public Overrides Function SerializeSelf() As PacketBytes
            Using ms As New IO.MemoryStream
                Using bw As New IO.BinaryWriter(ms)
                    bw.Write(CByte(0)) 'version
                    bw.Write(Packets.Count)
                    For Each pack In Packets
                        ' Each record is appended as the Bytes of its own SerializeSelf result,
                        ' with nothing between records.
                        bw.Write(pack.SerializeSelf.Bytes)
                    Next
                End Using

                Return SerialReturn(PackageType.MarketDataBulk, ms.ToArray)
            End Using

        End Function

    End Class

End Namespace
