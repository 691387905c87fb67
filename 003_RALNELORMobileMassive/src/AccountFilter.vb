' Holds an account query filter and turns it into a compact binary record and back with
' BinaryWriter and BinaryReader. The instance and byte-array overloads wrap a MemoryStream around
' the stream-level Serialize and Deserialize, which must write and read the fields in the same
' order.
Imports System.IO

Public Class AccountFilter
    Public Property AccountID As Integer
    Public Property FilterFlag As Boolean
    Public Property StartDate As Date?
    Public Property EndDate As Date?
    Public Property Max As UInt16

    Public Function Serialize() As Byte()
        Return Serialize(Me)
    End Function

    Public Shared Function Serialize(filter As AccountFilter) As Byte()
        Using ms As New MemoryStream
            Using bw As New BinaryWriter(ms)
                Serialize(filter, bw)

                Return ms.ToArray

            End Using
        End Using
    End Function

    Public Shared Sub Serialize(filter As AccountFilter, bw As BinaryWriter)
        bw.Write(filter.AccountID)
        bw.Write(filter.FilterFlag)
        ' Each optional date is written as a Boolean presence flag, followed by its Int64 ticks
        ' only when the flag is true. With both dates empty the record is 9 bytes, and with both
        ' set it is 25.
        bw.Write(filter.StartDate.HasValue)
        If filter.StartDate.HasValue Then bw.Write(filter.StartDate.Value.Ticks)
        bw.Write(filter.EndDate.HasValue)
        If filter.EndDate.HasValue Then bw.Write(filter.EndDate.Value.Ticks)
        bw.Write(filter.Max)
    End Sub

    Public Shared Function Deserialize(br As BinaryReader) As AccountFilter
        Dim mret As New AccountFilter()

        mret.AccountID = br.ReadInt32
        mret.FilterFlag = br.ReadBoolean
        ' The reads mirror the writes, so a false flag leaves the date Nothing and consumes no
        ' ticks.
        If br.ReadBoolean Then mret.StartDate = New Date(br.ReadInt64())
        If br.ReadBoolean Then mret.EndDate = New Date(br.ReadInt64())
        mret.Max = br.ReadUInt16()

        Return mret

    End Function

    Public Shared Function Deserialize(bytes As Byte()) As AccountFilter
        Using ms As New MemoryStream(bytes)
            Using br As New BinaryReader(ms)
                Return Deserialize(br)
            End Using

        End Using

    End Function
End Class
