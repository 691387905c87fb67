' Encodes one bid/ask quote with a per-packet flag byte that picks the narrowest field widths the
' current values allow. SerializeSelf first works out the flags from the symbol ID, the two prices
' and the two sizes. It then writes a version byte, the flags and each field at the width its flag
' selects. The byte-array constructor reads the flags and decodes each field with the same
' branches in the same order. Prices sent in a narrow form travel as hundredths and are scaled
' back by 0.01 on reading.
Imports RALNELOR.Mobile.Massive.Socket.Packets

Namespace Socket.Packets.MarketData

    Public Class BidAskPacket
        Inherits MobileDataPackage

        ''' <summary>
        ''' SerializeSelf reads Ask, Bid, AskSize and BidSize through .Value, so all four must be
        ''' set before serializing.
        ''' </summary>
        Public Property BidAsk As BidAsk
        Public Property isDelayed As Boolean

        Public Sub New()

        End Sub

        Public Sub New(bytes() As Byte)

            Using BO = New IO.MemoryStream(bytes)

                Using BR = New IO.BinaryReader(BO)

                    BR.ReadByte() 'version reserved: 0 = this spec

                    ' The flags are read first because they fix the width of every field that
                    ' follows, so these checks must mirror the writer's.
                    Dim Options As CompressionOptions = BR.ReadByte
                    Dim tmpBidAsk As New BidAsk

                    If Options.HasFlag(CompressionOptions.StockIDShort) Then
                        tmpBidAsk.SymbolID = BR.ReadUInt16
                    Else
                        tmpBidAsk.SymbolID = BR.ReadInt32
                    End If
                    ' Short100 is tested before Int100, as in the writer. A wire value of 1234
                    ' read as a UInt16 decodes to 1234 * 0.01 = 12.34.
                    If Options.HasFlag(CompressionOptions.AskShort100) Then
                        tmpBidAsk.Ask = CDec(BR.ReadUInt16) * 0.01D
                    ElseIf Options.HasFlag(CompressionOptions.AskInt100) Then
                        tmpBidAsk.Ask = CDec(BR.ReadUInt32) * 0.01D
                    Else
                        tmpBidAsk.Ask = BR.ReadDecimal
                    End If

                    If Options.HasFlag(CompressionOptions.BidShort100) Then
                        tmpBidAsk.Bid = CDec(BR.ReadUInt16) * 0.01D
                    ElseIf Options.HasFlag(CompressionOptions.BidInt100) Then
                        tmpBidAsk.Bid = CDec(BR.ReadUInt32) * 0.01D
                    Else
                        tmpBidAsk.Bid = BR.ReadDecimal
                    End If

                    ' One flag covers both sizes, so they are always read as a pair at the same
                    ' width.
                    If Options.HasFlag(CompressionOptions.SizeShort) Then
                        tmpBidAsk.AskSize = CInt(BR.ReadUInt16)
                        tmpBidAsk.BidSize = CInt(BR.ReadUInt16)
                    Else
                        tmpBidAsk.AskSize = BR.ReadInt32
                        tmpBidAsk.BidSize = BR.ReadInt32
                    End If

                    ' The timestamp travels as DateTime ticks only, so the rebuilt Date has
                    ' Unspecified kind.
                    tmpBidAsk.DT = New Date(BR.ReadInt64)

                    isDelayed = BR.ReadBoolean

                    Me.BidAsk = tmpBidAsk

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Which data needs to be transmitted?
        ''' </summary>
        ''' <remarks>
        ''' we are trying to save on data transmission end user data costs
        ''' </remarks>
        <Flags()>
        Public Enum CompressionOptions As Byte
            None = 0

            '16 bit or not
            StockIDShort = 1
            ''' <summary>
            ''' For each price the serializer sets at most one of its Short100 and Int100 flags.
            ''' With neither flag set, the full 16-byte Decimal is sent.
            ''' </summary>
            BidShort100 = 2
            BidInt100 = 4
            AskShort100 = 8
            AskInt100 = 16
            ''' <summary>
            ''' Set only when both the bid size and the ask size pass the UInt16 check.
            ''' </summary>
            SizeShort = 32
        End Enum

        Public Overrides Function SerializeSelf() As PacketBytes
            Dim options As CompressionOptions
            ' options starts at None (0). The symbol flag is assigned directly, and every later
            ' flag is ORed in.
            If Me.BidAsk.SymbolID.CanFitUShort Then
                options = CompressionOptions.StockIDShort
            End If
            ' Item1 chooses the encoding and Item2 is the value written for the two narrow cases.
            ' Any other Item1 leaves that price's flags clear, so the full Decimal is written.
            Dim pAskTuple = Me.BidAsk.Ask.Value.CompressionOption(2)
            Dim pBidTuple = Me.BidAsk.Bid.Value.CompressionOption(2)
            Select Case pAskTuple.Item1
                Case DecimalCompression.Short100Multiplier
                    options = options Or CompressionOptions.AskShort100
                Case DecimalCompression.UInt100Multiplier
                    options = options Or CompressionOptions.AskInt100
            End Select
            Select Case pBidTuple.Item1
                Case DecimalCompression.Short100Multiplier
                    options = options Or CompressionOptions.BidShort100
                Case DecimalCompression.UInt100Multiplier
                    options = options Or CompressionOptions.BidInt100
            End Select
            Dim BidSizeShort = Me.BidAsk.BidSize.Value.CanFitUShort
            Dim AskSizeShort = Me.BidAsk.AskSize.Value.CanFitUShort

            ' Both sizes share one flag, so if either fails the UInt16 check, both go out as
            ' Int32.
            If BidSizeShort AndAlso AskSizeShort Then options = options Or CompressionOptions.SizeShort

            Using ms As New IO.MemoryStream
                Using bw As New IO.BinaryWriter(ms)
                    bw.Write(CByte(0)) 'version reserved: 0 = this spec
                    bw.Write(CByte(options))

                    If options.HasFlag(CompressionOptions.StockIDShort) Then
                        bw.Write(CType(Me.BidAsk.SymbolID, UShort))
                    Else
                        bw.Write(Me.BidAsk.SymbolID)
                    End If

                    If options.HasFlag(CompressionOptions.AskShort100) Then
                        bw.Write(CType(pAskTuple.Item2, UShort))
                    ElseIf options.HasFlag(CompressionOptions.AskInt100) Then
                        bw.Write(CType(pAskTuple.Item2, UInteger))
                    Else
                        ' With no price flag, the nullable Ask is converted with CDec and written
                        ' as a 16-byte Decimal.
                        bw.Write(CDec(Me.BidAsk.Ask))
                    End If

                    If options.HasFlag(CompressionOptions.BidShort100) Then
                        bw.Write(CType(pBidTuple.Item2, UShort))
                    ElseIf options.HasFlag(CompressionOptions.BidInt100) Then
                        bw.Write(CType(pBidTuple.Item2, UInteger))
                    Else
                        bw.Write(CDec(Me.BidAsk.Bid))
                    End If

                    If options.HasFlag(CompressionOptions.SizeShort) Then
                        bw.Write(CType(Me.BidAsk.AskSize.Value, UShort))
                        bw.Write(CType(Me.BidAsk.BidSize.Value, UShort))
                    Else
                        bw.Write(Me.BidAsk.AskSize.Value)
                        bw.Write(Me.BidAsk.BidSize.Value)
                    End If
                    ' The ticks and then isDelayed close the payload, in the order the constructor
                    ' reads them.
                    bw.Write(Me.BidAsk.DT.Ticks)
                    bw.Write(Me.isDelayed)


                End Using

                Return SerialReturn(PackageType.MarketDataBidAsk, ms.ToArray)
            End Using


        End Function

    End Class

End Namespace
