' Carries a generic request identified by a main packet type and a sub-type byte, with an optional
' byte payload. SerializeSelf always writes version 1: the version, main type, sub-type, an Int32
' payload length and then the payload. The byte-array constructor dispatches on the version byte;
' version 0 has no length or payload. Unlike the other packets, it builds PacketBytes directly
' from both type bytes rather than through SerialReturn.
Imports System.IO
Imports RALNELOR.Mobile.Massive.Socket.Packets

Namespace Socket.Packets

    Public Class RequestPacket
        Inherits MobileDataPackage

        ''' <summary>
        ''' Written out as a single byte, so the value must stay within 0 to 255.
        ''' </summary>
        Private Const CURR_VER As Integer = 1

        Public Property SubType As Byte
        Public Property MainType As PackageType
        Public Property Data As Byte()

        ''' <summary>
        ''' Required: send a main request packet type and 
        ''' </summary>
        Public Sub New(mainPackageType As PackageType, type As Byte)
            Me.MainType = mainPackageType
            Me.SubType = type
        End Sub

        Public Sub New(mainPackageType As PackageType, type As Byte, bytes As Byte())
            Me.MainType = mainPackageType
            Me.SubType = type
            Me.Data = bytes
        End Sub

        Public Sub New(bytes() As Byte)
            Using ms As New MemoryStream(bytes)
                Using br As New BinaryReader(ms)
                    Dim vers = br.ReadByte()
                    ' A version other than 0 or 1 matches neither case. MainType and SubType then
                    ' keep their defaults and Data stays Nothing.
                    Select Case vers
                        Case 0
                            DeserializeV0(br)
                        Case 1
                            DeserializeV1(br)
                    End Select
                End Using
            End Using
        End Sub

        Private Sub DeserializeV0(br As IO.BinaryReader)
            MainType = CType(br.ReadByte(), PackageType)
            SubType = br.ReadByte
        End Sub

        Private Sub DeserializeV1(br As IO.BinaryReader)
            MainType = CType(br.ReadByte(), PackageType)
            SubType = br.ReadByte
            Dim len = br.ReadInt32
            ' A zero length leaves Data as Nothing rather than an empty array, so an empty payload
            ' reads back as Nothing.
            If len > 0 Then
                Data = br.ReadBytes(len)
            End If
        End Sub

        Public Overrides Function SerializeSelf() As PacketBytes
            Using ms As New IO.MemoryStream
                Using bw As New IO.BinaryWriter(ms)
                    bw.Write(CByte(CURR_VER)) 'current version
                    bw.Write(CByte(MainType))
                    bw.Write(SubType)
                    ' Nothing and an empty array both go out as length 0.
                    If Data IsNot Nothing AndAlso Data.Length > 0 Then
                        bw.Write(Data.Length) 'len
                        If Data.Length > 0 Then bw.Write(Data)
                    Else
                        bw.Write(CInt(0))
                    End If
                    ' MainType is written inside the payload and also passed, with SubType, as the
                    ' leading arguments to PacketBytes.
                    Return New PacketBytes(CByte(MainType), SubType, ms.ToArray)
                End Using
            End Using
        End Function

    End Class

End Namespace
