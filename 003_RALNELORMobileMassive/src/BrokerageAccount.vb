' Holds a brokerage account's name, ID and simulated flag and writes them to and from a binary
' stream. The byte-array overloads wrap a MemoryStream around the stream-level methods, which use
' the order ID, isSimulated, Name rather than the declaration order.
Imports System.IO

Public Class BrokerageAccount
    Public Property Name As String
    Public Property ID As Integer
    Public Property isSimulated As Boolean

    Public Function Serialize() As Byte()
        Return Serialize(Me)
    End Function

    Public Shared Function Serialize(ba As BrokerageAccount) As Byte()
        Using ms As New MemoryStream
            Using bw As New BinaryWriter(ms)
                Serialize(ba, bw)

                Return ms.ToArray

            End Using
        End Using
    End Function

    Public Shared Sub Serialize(ba As BrokerageAccount, bw As BinaryWriter)
        bw.Write(ba.ID)
        bw.Write(ba.isSimulated)
        ' Write(String) adds a length prefix that ReadString relies on. A Name of Nothing makes
        ' BinaryWriter throw.
        bw.Write(ba.Name)
    End Sub

    Public Shared Function Deserialize(br As BinaryReader) As BrokerageAccount
        Return New BrokerageAccount With {.ID = br.ReadInt32, .isSimulated = br.ReadBoolean, .Name = br.ReadString}

    End Function

    Public Shared Function Deserialize(bytes As Byte()) As BrokerageAccount
        Using ms As New MemoryStream(bytes)
            Using br As New BinaryReader(ms)
                Return Deserialize(br)
            End Using

        End Using

    End Function
End Class
