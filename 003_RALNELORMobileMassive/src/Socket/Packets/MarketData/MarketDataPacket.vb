' Encodes one symbol's last value with a flag byte that shrinks the symbol ID and the value when
' they fit smaller types. SerializeSelf works out the flags, then writes the version, flags, ID,
' value, the bats flag, the market time ticks and the delayed flag. Deserialize reads the same
' sequence. It is shared by the byte-array constructor, the BinaryReader constructor used by the
' bulk packet, and Copy.
Imports RALNELOR.Mobile.Massive.Socket.Packets

Namespace Socket.Packets.MarketData


    ''' <summary>
    ''' Represdents a single symbol's tick/last information packet
    ''' </summary>
    Public Class MarketDataPacket
        Inherits MobileDataPackage

        Public Property StockID As Integer
        Public Property Value As Decimal
        Public Property bats As Boolean
        Public Property marketDt As Date
        Public Property isDelayed As Boolean

        ''' <summary>
        ''' Which data needs to be transmitted?
        ''' </summary>
        ''' <remarks>
        ''' we are trying to save on data transmission end user data costs
        ''' </remarks>
        <Flags()>
        Public Enum CompressionOptions As Byte
            None = 0
            'other flags need top go in here, but for that reason this is a flag enum

            '16 bit or not
            StockIDShort = 1
            ''' <summary>
            ''' The serializer sets at most one of ValueShort100 and ValueInt100. With neither set,
            ''' the 16-byte Decimal is sent.
            ''' </summary>
            ValueShort100 = 2
            ValueInt100 = 4
        End Enum

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reads from the reader's current position and leaves it just past this record, which lets
        ''' a caller parse several records from one stream.
        ''' </summary>
        Public Sub New(br As IO.BinaryReader)
            Deserialize(br)
        End Sub

        Public Sub New(bytes() As Byte)

            Using BO = New IO.MemoryStream(bytes)

                Using BR = New IO.BinaryReader(BO)

                    Deserialize(BR)

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Copies by a round trip through SerializeSelf().Bytes, so the copy holds only what
        ''' SerializeSelf writes: here all five properties.
        ''' </summary>
        Public Function Copy() As MarketDataPacket
            Return New MarketDataPacket(SerializeSelf.Bytes)
        End Function

        Private Sub Deserialize(br As IO.BinaryReader)
            br.ReadByte() 'version reserved: 0 = this spec
            ' The flags must be read before any field because they fix each field's width.
            Dim Options As CompressionOptions = br.ReadByte
            If Options.HasFlag(CompressionOptions.StockIDShort) Then
                StockID = br.ReadUInt16
            Else
                StockID = br.ReadInt32
            End If
            ' Example: flags 3 (StockIDShort Or ValueShort100) mean a 2-byte ID and a 2-byte
            ' value, and a wire value of 2550 becomes 25.50.
            If Options.HasFlag(CompressionOptions.ValueShort100) Then
                Value = CDec(br.ReadUInt16) * 0.01D
            ElseIf Options.HasFlag(CompressionOptions.ValueInt100) Then
                Value = CDec(br.ReadUInt32) * 0.01D
            Else
                Value = br.ReadDecimal
            End If
            bats = br.ReadBoolean
            ' Rebuilt from ticks alone, so the Date's kind is Unspecified.
            marketDt = New Date(br.ReadInt64)

            isDelayed = br.ReadBoolean
        End Sub

        Public Overrides Function SerializeSelf() As PacketBytes
            Dim options As CompressionOptions
            ' options starts at None. StockIDShort is assigned directly and the value flag is ORed
            ' in afterwards.
            If Me.StockID.CanFitUShort Then
                options = CompressionOptions.StockIDShort
            End If
            ' Item1 chooses the encoding and Item2 is the number written in the two narrow cases.
            ' Any other Item1 leaves the value flags unset, so the full Decimal is written.
            Dim pValueTuple = Me.Value.CompressionOption(2)
            Select Case pValueTuple.Item1
                Case DecimalCompression.Short100Multiplier
                    options = options Or CompressionOptions.ValueShort100
                Case DecimalCompression.UInt100Multiplier
                    options = options Or CompressionOptions.ValueInt100
            End Select

            Using ms As New IO.MemoryStream
                Using bw As New IO.BinaryWriter(ms)
                    bw.Write(CByte(0)) 'version reserved: 0 = this spec
                    bw.Write(CByte(options))

                    If options.HasFlag(CompressionOptions.StockIDShort) Then
                        bw.Write(CType(Me.StockID, UShort))
                    Else
                        bw.Write(Me.StockID)
                    End If

                    If options.HasFlag(CompressionOptions.ValueShort100) Then
                        bw.Write(CType(pValueTuple.Item2, UShort))
                    ElseIf options.HasFlag(CompressionOptions.ValueInt100) Then
                        bw.Write(CType(pValueTuple.Item2, UInteger))
                    Else
                        bw.Write(Me.Value)
                    End If

                    ' bats comes before the timestamp here and in Deserialize; changing the order
                    ' on one side would misread every later field.
                    bw.Write(Me.bats)
                    bw.Write(Me.marketDt.Ticks)

                    bw.Write(Me.isDelayed)
                End Using
                Return SerialReturn(PackageType.MarketDataLast, ms.ToArray)
            End Using
        End Function


    End Class

End Namespace
