' Carries a login request: user name, password, client OS and build strings. SerializeSelf writes
' a zero version byte and the four strings, each length-prefixed, in a fixed order, then wraps the
' payload through SerialReturn as an Authenticate packet. The byte-array constructor reads the
' strings back in that same order.
Namespace Socket.Packets

    Public Class AuthPacket
        Inherits MobileDataPackage

        ''' <summary>
        ''' All four strings default to String.Empty because BinaryWriter.Write(String) throws on
        ''' Nothing, so unset fields still serialize.
        ''' </summary>
        Public Property UserName As String = String.Empty
        Public Property Pass As String = String.Empty
        Public Property OS As String = String.Empty
        Public Property Build As String = String.Empty

        Public Sub New()
            'default constructor  - fills with empty data
        End Sub
        Public Sub New(user As String, password As String)
            UserName = user
            Pass = password
        End Sub

        Public Sub New(bytes As Byte())
            Using ms As New IO.MemoryStream(bytes)
                Using br As New IO.BinaryReader(ms)
                    ' The version byte is skipped without being checked, so any version is parsed
                    ' with this layout.
                    br.ReadByte() 'version
                    UserName = br.ReadString
                    Pass = br.ReadString
                    OS = br.ReadString
                    Build = br.ReadString
                End Using
            End Using
        End Sub

        Public Overrides Function SerializeSelf() As PacketBytes
            Using ms As New IO.MemoryStream
                Using bw As New IO.BinaryWriter(ms)
                    bw.Write(CByte(0)) 'version
                    bw.Write(UserName)
                    bw.Write(Pass)
                    bw.Write(OS)
                    bw.Write(Build)
                End Using

                Return SerialReturn(PackageType.Authenticate, ms.ToArray)
            End Using
        End Function

        Public Shared Function Deserialize(bytes() As Byte) As AuthPacket
            Return New AuthPacket(bytes)
        End Function

    End Class

End Namespace
