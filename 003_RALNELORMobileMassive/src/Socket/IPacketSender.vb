''' <summary>
''' Sends a packet to the server; SendSecure sends it over the encrypted channel.
''' </summary>
Public Interface IPacketSender
    Sub Send(packet As MobileDataPackage)
    Sub SendSecure(packet As MobileDataPackage, allowSmallKey As Boolean)
End Interface

''' <summary>
''' Handles the packets whose main types are listed in HandleTypes; returns whether it handled one.
''' </summary>
Public Interface IPacketHandler
    ReadOnly Property HandleTypes As List(Of Byte)
    Function Handle(mainType As Byte, subType As Byte, bytes() As Byte, client As IPacketSender) As Boolean
End Interface

Public Interface IPacketSerializeable
    Function SerializeSelf() As PacketBytes
End Interface

''' <summary>
''' A serialized packet: the main and sub type a sender frames it with, and the body.
''' </summary>
Public Class PacketBytes
    Public Property MainType As Byte
    Public Property SubType As Byte
    Public Property Bytes As Byte()

    Public Sub New(type As MobileDataPackage.PackageType, bytes As Byte())
        Me.New(CByte(type), 0, bytes)
    End Sub

    Public Sub New(main As Byte, [sub] As Byte, bytes As Byte())
        MainType = main
        SubType = [sub]
        Me.Bytes = bytes
    End Sub
End Class
