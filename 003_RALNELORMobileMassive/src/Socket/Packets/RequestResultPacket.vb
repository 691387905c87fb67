Imports System.IO

Namespace Socket.Packets

    ''' <summary>
    ''' The server's answer to a request: which request (ForRequest), whether it succeeded, a
    ''' message and the payload. It goes out under the request's main type with the sub type
    ''' RequestResult.
    ''' </summary>
    Public Class RequestResultPacket
        Inherits MobileDataPackage

        Public Property MainType As PackageType
        Public Property ForRequest As Byte
        Public Property Success As Boolean
        Public Property Message As String = String.Empty
        Public Property PayloadBytes As Byte() = {}

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reads version, main type, ForRequest, Success, Message, then an Int32 length and the
        ''' payload, as SerializeSelf writes them.
        ''' </summary>
        Public Sub New(bytes() As Byte)
            Using ms As New MemoryStream(bytes)
                Using br As New BinaryReader(ms)
                    br.ReadByte() 'version
                    MainType = CType(br.ReadByte(), PackageType)
                    ForRequest = br.ReadByte()
                    Success = br.ReadBoolean()
                    Message = br.ReadString()
                    PayloadBytes = br.ReadBytes(br.ReadInt32())
                End Using
            End Using
        End Sub

        Public Overrides Function SerializeSelf() As PacketBytes
            Using ms As New MemoryStream
                Using bw As New BinaryWriter(ms)
                    bw.Write(CByte(0)) 'version
                    bw.Write(CByte(MainType))
                    bw.Write(ForRequest)
                    bw.Write(Success)
                    bw.Write(Message)
                    bw.Write(PayloadBytes.Length)
                    bw.Write(PayloadBytes)
                    Return New PacketBytes(CByte(MainType), CByte(PackageType.RequestResult), ms.ToArray)
                End Using
            End Using
        End Function

    End Class

End Namespace
