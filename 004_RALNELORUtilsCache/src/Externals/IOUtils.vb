Imports System.IO

Namespace Externals
    ''' <summary>
    ''' Readers and writers for the binary forms; each Read reads exactly what its Write wrote.
    ''' The nullable forms write a Boolean presence flag, then the value only when there is one.
    ''' </summary>
    Public Module IOUtils

        ''' <summary>
        ''' BinaryWriter.Write(Decimal) writes 16 bytes, which BinaryReader.ReadDecimal in
        ''' ReadDecimal reads back.
        ''' </summary>
        Public Sub WriteDecimal(value As Decimal, writer As BinaryWriter)
            writer.Write(value)
        End Sub

        Public Function ReadDecimal(reader As BinaryReader) As Decimal
            Return reader.ReadDecimal()
        End Function

        ''' <summary>
        ''' The four Int32 parts of Decimal.GetBits, in order.
        ''' </summary>
        Public Sub WriteDecimalSilverlight(value As Decimal, writer As BinaryWriter)
            ' GetBits returns lo, mid, hi and a flags word holding scale and sign. For example,
            ' 1.5 is stored as 15 with scale 1, giving {15, 0, 0, 65536}, which is 16 bytes in
            ' all.
            For Each part In Decimal.GetBits(value)
                writer.Write(part)
            Next
        End Sub

        Public Function ReadDecimalSilverlight(reader As BinaryReader) As Decimal
            ' The Decimal(Int32()) constructor takes the parts in the order GetBits returns them,
            ' and it throws ArgumentException when the flags word is invalid.
            Return New Decimal({reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32()})
        End Function

        Public Sub WriteNullableDecimalSilverlight(value As Decimal?, writer As BinaryWriter)
            ' The flag is written first, so Nothing costs 1 byte and a value costs 17. The reader
            ' must check the flag before it reads any value bytes.
            writer.Write(value.HasValue)
            If value.HasValue Then WriteDecimalSilverlight(value.Value, writer)
        End Sub

        Public Function ReadNullableDecimalSilverlight(reader As BinaryReader) As Decimal?
            If reader.ReadBoolean() Then Return ReadDecimalSilverlight(reader)
            Return Nothing
        End Function

        Public Sub WriteStringNullable(value As String, writer As BinaryWriter)
            ' Nothing writes only False. An empty string writes True and then a zero length
            ' prefix, so Nothing and empty stay distinct after a round trip.
            writer.Write(value IsNot Nothing)
            If value IsNot Nothing Then writer.Write(value)
        End Sub

        Public Function ReadStringNullable(reader As BinaryReader) As String
            If reader.ReadBoolean() Then Return reader.ReadString()
            Return Nothing
        End Function

        Public Sub WriteLongNullable(value As Long?, writer As BinaryWriter)
            writer.Write(value.HasValue)
            ' A present value takes 9 bytes: the flag plus an Int64.
            If value.HasValue Then writer.Write(value.Value)
        End Sub

        Public Function ReadLongNullable(reader As BinaryReader) As Long?
            If reader.ReadBoolean() Then Return reader.ReadInt64()
            Return Nothing
        End Function

        Public Sub WriteIntegerNullable(value As Integer?, writer As BinaryWriter)
            writer.Write(value.HasValue)
            ' A present value takes 5 bytes: the flag plus an Int32.
            If value.HasValue Then writer.Write(value.Value)
        End Sub

        Public Function ReadIntegerNullable(reader As BinaryReader) As Integer?
            If reader.ReadBoolean() Then Return reader.ReadInt32()
            Return Nothing
        End Function

    End Module
End Namespace
