Imports System.IO

''' <summary>
''' The accounts a GetAccounts request answers with: version, Int32 count, then each account as
''' BrokerageAccount writes it.
''' </summary>
Public Class BrokerageAccountPacket
    Inherits MobileDataPackage

    ''' <summary>
    ''' Starts empty, and the bytes constructor appends to it, so a packet read from bytes holds the
    ''' stream's accounts in stream order.
    ''' </summary>
    Public Property Accounts As New List(Of BrokerageAccount)

    ''' <summary>
    ''' Leaves Accounts empty, for a packet the caller fills before SerializeSelf.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(bytes() As Byte)
        Using ms As New MemoryStream(bytes)
            Using br As New BinaryReader(ms)
                ' The version byte is read and dropped without being checked, so the reader stays
                ' aligned with the leading byte that SerializeSelf writes.
                br.ReadByte() 'version
                Dim cnt = br.ReadInt32
                ' A count of zero or below runs no iterations, so the packet keeps an empty
                ' Accounts list.
                For i = 1 To cnt
                    Accounts.Add(BrokerageAccount.Deserialize(br))
                Next
            End Using
        End Using
    End Sub

    Public Overrides Function SerializeSelf() As PacketBytes
        Using ms As New MemoryStream
            Using bw As New BinaryWriter(ms)
                bw.Write(CByte(0)) 'version
                ' The count goes before the accounts, which is where the bytes constructor reads
                ' it back to know how many BrokerageAccount.Deserialize calls to make.
                bw.Write(Accounts.Count)
                For Each ba In Accounts
                    BrokerageAccount.Serialize(ba, bw)
                Next
                Return SerialReturn(PackageType.Broker, ms.ToArray)
            End Using
        End Using
    End Function

End Class
