' Helpers that range-check integers, format decimals and dates for display, choose a scaled-by-100
' encoding for non-negative decimals, and build a one-line order summary. CompressionOption
' returns the chosen form together with the value to store in it.
Imports System.Text

Public Module Extensions
    <Flags>
    Public Enum DecimalCompression As Byte
        None = 0
        Short100Multiplier = 1
        UInt100Multiplier = 2
    End Enum

    <System.Runtime.CompilerServices.Extension()>
    Public Function CanFitShort(ByVal int As Integer) As Boolean
        Return int >= Short.MinValue AndAlso int <= Short.MaxValue
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CanFitUShort(ByVal int As Integer) As Boolean
        Return int >= UInt16.MinValue AndAlso int <= UInt16.MaxValue
    End Function

    ''' <summary>
    ''' The N format adds group separators, so 1234.5 with two places gives "1,234.50" whatever the
    ''' current culture.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToStringInvariant(ByVal value As Decimal, ByVal decimalPlaces As Integer) As String
        Return value.ToString($"N{decimalPlaces}", Globalization.CultureInfo.InvariantCulture)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CompressionOption(ByVal dec As Decimal, ByVal significantDigits As Integer) As (DecimalCompression, Decimal)
        ' Negative values, and values at or above about 42,949,672.95, come back unchanged with
        ' None: the reader takes the scaled forms as unsigned.
        If dec >= 0 AndAlso Convert.ToDouble(dec) < UInt32.MaxValue / 100 Then
            ' Rounding happens after scaling, so significantDigits counts places kept past the
            ' hundredths: 12.345 with 1 becomes 1234.5, below 65,535, so Short100Multiplier; 1,000
            ' with 0 becomes 100,000 and takes UInt100Multiplier.
            Dim multiplied As Decimal = Math.Round(dec * 100, significantDigits)
            If multiplied < UInt16.MaxValue Then
                Return (DecimalCompression.Short100Multiplier, multiplied)
            ElseIf multiplied < UInt32.MaxValue Then
                Return (DecimalCompression.UInt100Multiplier, multiplied)
            End If
        End If
        Return (DecimalCompression.None, dec)
    End Function
    ''' <summary>
    ''' Compares against the local clock: an order from today shows only the time, one from earlier
    ''' this year shows month and day, and anything older shows a two-digit-year date, all in the
    ''' current culture.
    ''' </summary>
    Public Function FormatOrderDate(ByVal dt As Date) As String
        Dim formatted As String
        Dim current As Date = Date.Now
        If dt.Year = current.Year AndAlso dt.Month = current.Month AndAlso dt.Day = current.Day Then
            formatted = dt.ToString("h:mm t")
        ElseIf dt.Year = current.Year Then
            formatted = dt.ToString("MMM d")
        Else
            formatted = dt.ToString("MM/dd/yy")
        End If
        Return formatted
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function OrderDetails(ByVal order As Order) As String
        Dim sb As StringBuilder = New StringBuilder
        sb.Append(order.Side.ToString())

        ' Each order type appends only the prices it uses; an unlisted type still yields the side
        ' followed by Unsupported.
        Select Case order.OrdrType
            Case IOrder.OrderTypeEnum.Limit
                sb.AppendFormat(" Limit {0}", order.LimitPrice)
            Case IOrder.OrderTypeEnum.Market
                sb.Append(" Market")
            Case IOrder.OrderTypeEnum.Stop
                sb.AppendFormat(" Stop {0}", order.StopPrice)
            Case IOrder.OrderTypeEnum.StopLimit
                sb.AppendFormat(" Stop:{0} Limit:{1}", order.StopPrice, order.LimitPrice)
            Case IOrder.OrderTypeEnum.TrailingStop
                sb.AppendFormat(" TS {0}", order.StopPrice)
            Case IOrder.OrderTypeEnum.TrailingStopLimit
                sb.AppendFormat(" TS {0} {1}", order.StopPrice, order.LimitPrice)
            Case Else
                sb.AppendFormat(" Unsupported")
        End Select

        Return sb.ToString
    End Function
End Module
