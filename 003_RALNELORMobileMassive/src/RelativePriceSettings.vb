''' <summary>
''' Holds the rules by which one price-like field of an order (limit, stop, trail amount, peg offset
''' or limit offset) is derived from market data, and writes results back to that order. A setting
''' picks a reference (a fixed value, bid, ask, mid, last, average entry, stop, a peg limit, an
''' indicator expression or a point between the natural and far side) plus a value or percent
''' offset, and CalculatePrice turns these into a price using the quotes, position and indicator
''' calculator carried in a CalcPriceArgs. Most property setters call the owning order's
''' RaiseDataChanged with a settings-changed kind when the stored value changes, while writes
''' through Value raise the matching value-changed kind instead. SetRelativeBeforeOrderIsMadeActive
''' must run before activation to fix the base time, base value, limit price and natural price that
''' later updates rely on. The display functions build short labels, and ToSaveString and
''' FromSaveString round-trip the state as one XML element.
''' </summary>
Public Class RelativePriceSettings

    ''' <summary>
    ''' Picks which field of the owning order these settings drive; OrderEventTarget,
    ''' ValueEventTarget, Value and the eValue branch of CalculatePrice_Imp all switch on it.
    ''' </summary>
    Public Enum eRelativePriceTarget
        eLimitPrice = 0
        eStopPrice = 1
        eTrailAmount = 2
        ePegOffset = 3
        eLimitOffset = 4
    End Enum

    ''' <summary>
    ''' Reference the price is measured from; eValue means the order's own stored value is used
    ''' unchanged.
    ''' </summary>
    Private mRelativeTo As ePriceRelativeTo = ePriceRelativeTo.eValue
    ''' <summary>
    ''' Rule that was active before the last switch to eValue, recorded by the RelativeTo setter so
    ''' GotoLastRule can bring it back; Nothing until such a switch happens.
    ''' </summary>
    Private mLastRelativeToRule As ePriceRelativeTo?
    ''' <summary>
    ''' Restores the recorded rule only while the current rule is eValue, going through the
    ''' RelativeTo setter so its update-type resets and change event apply; otherwise does nothing.
    ''' </summary>
    Public Sub GotoLastRule()
        If mRelativeTo = ePriceRelativeTo.eValue AndAlso mLastRelativeToRule.HasValue Then
            RelativeTo = mLastRelativeToRule.Value
        End If
    End Sub
    ''' <summary>
    ''' Whether RelativeOffset is an absolute amount (eValue) or a percentage of the reference price
    ''' (ePercent).
    ''' </summary>
    Private mValueMode As eRelPriceValMode = eRelPriceValMode.eValue
    ''' <summary>
    ''' Offset added to the reference price; for ePercentNatToFar it is instead the fraction of the
    ''' way from the far side to the natural side.
    ''' </summary>
    Private mRelativeOffset As Decimal = 0
    Private mTarget As eRelativePriceTarget
    Private mOrder As Order
    ''' <summary>
    ''' Time the relative price was last fixed; starts at construction time and is replaced by
    ''' CurDate in SetRelativeBeforeOrderIsMadeActive.
    ''' </summary>
    Private mBaseTime As DateTime = Date.Now
    ''' <summary>
    ''' Price computed when the order was made active; UpdateMax and UpdateMin never report a bound
    ''' that excludes it.
    ''' </summary>
    Private mBaseVal As Decimal = 0
    Private mMQL As String = ""
    Private mUpdateType As eRelPriceUpdateType = eRelPriceUpdateType.eNone
    Private mUpdateFrequency As TimeSpan = TimeSpan.FromMinutes(1)
    Private mUpdateSlope As Double = 0
    Private mUpdateEnforceMaxMin As Boolean = False
    Private mUpdateMax As Decimal?
    Private mUpdateMin As Decimal?
    ''' <summary>
    ''' Set by SetRelativeBeforeOrderIsMadeActive for the step-to modes and saved under the NPR
    ''' attribute.
    ''' </summary>
    Private mNaturalPrice As Decimal? 'This is the price that the order is kept at vs. the target price
    Private mUpdateOnlyIncreaseDecrease As Boolean = False
    ''' <summary>
    ''' Reference used by the eStepToTarget update type; defaults to eAsk, which is also the value
    ''' ToSaveString leaves out.
    ''' </summary>
    Private mStepToTarget As ePriceRelativeTo = ePriceRelativeTo.eAsk
    Private mStepToOffset As Decimal = 0
    Private mStepToOffsetMode As eRelPriceValMode = eRelPriceValMode.eValue
    Private mLastMQLRawVal As Decimal?

    ''' <summary>
    ''' The order may be Nothing; setters then skip their change events, but Value, Description's
    ''' peg branch and the calculations read the order directly and need one.
    ''' </summary>
    Public Sub New(aOrder As Order, aTarget As eRelativePriceTarget)
        mOrder = aOrder
        mTarget = aTarget
    End Sub

    Public Function Target() As eRelativePriceTarget
        Return mTarget
    End Function
    ''' <summary>
    ''' Event kind for a change to the settings themselves, as opposed to ValueEventTarget, which
    ''' reports a change to the resulting order field; both map the five targets one to one.
    ''' </summary>
    Private Function OrderEventTarget() As Order.eChangeType
        Select Case Target()
            Case eRelativePriceTarget.eLimitPrice
                Return Order.eChangeType.eRelativeLimitSettingsChanged
            Case eRelativePriceTarget.ePegOffset
                Return Order.eChangeType.eRelativePegOffsetSettingsChanged
            Case eRelativePriceTarget.eStopPrice
                Return Order.eChangeType.eRelativeStopSettingsChanged
            Case eRelativePriceTarget.eTrailAmount
                Return Order.eChangeType.eRelativeTrailSettingsChanged
            Case eRelativePriceTarget.eLimitOffset
                Return Order.eChangeType.eRelativeLimitOffsetSettingsChanged
        End Select
    End Function
    Public Function ValueEventTarget() As Order.eChangeType
        Select Case Target()
            Case eRelativePriceTarget.eLimitPrice
                Return Order.eChangeType.eLimit
            Case eRelativePriceTarget.ePegOffset
                Return Order.eChangeType.ePegOffset
            Case eRelativePriceTarget.eStopPrice
                Return Order.eChangeType.eStop
            Case eRelativePriceTarget.eTrailAmount
                Return Order.eChangeType.eTrailAmount
            Case eRelativePriceTarget.eLimitOffset
                Return Order.eChangeType.eLimitOffset
        End Select
    End Function

    ''' <summary>
    ''' Setting the same rule again returns at once, so no event is raised and no update type is
    ''' cleared.
    ''' </summary>
    Public Property RelativeTo() As ePriceRelativeTo
        Get
            Return mRelativeTo
        End Get
        Set(ByVal value As ePriceRelativeTo)
            If value = mRelativeTo Then
                Return
            End If
            ' Moving to a fixed value records the old rule for GotoLastRule and drops any
            ' automatic update, since there is no market reference left to follow.
            If value = ePriceRelativeTo.eValue Then
                mLastRelativeToRule = mRelativeTo
                mUpdateType = eRelPriceUpdateType.eNone
            End If
            mRelativeTo = value
            ' Slope updates are cleared for indicator-based pricing; any other update type is
            ' kept.
            If mRelativeTo = ePriceRelativeTo.eMQL AndAlso mUpdateType = eRelPriceUpdateType.Slope Then
                mUpdateType = eRelPriceUpdateType.eNone
            ElseIf mRelativeTo = ePriceRelativeTo.eValue AndAlso mUpdateType = eRelPriceUpdateType.eReapplyOriginal Then
                mUpdateType = eRelPriceUpdateType.eNone
            End If
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    Public Property StepToTarget() As ePriceRelativeTo
        Get
            Return mStepToTarget
        End Get
        Set(ByVal value As ePriceRelativeTo)
            If mStepToTarget = value Then
                Return
            End If
            mStepToTarget = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    Public Property StepToOffset() As Decimal
        Get
            Return mStepToOffset
        End Get
        Set(ByVal value As Decimal)
            If mStepToOffset = value Then
                Return
            End If
            mStepToOffset = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    Public Property StepToOffsetMode() As eRelPriceValMode
        Get
            Return mStepToOffsetMode
        End Get
        Set(ByVal value As eRelPriceValMode)
            If mStepToOffsetMode = value Then
                Return
            End If
            mStepToOffsetMode = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reports the stored update type only for a Limit order driving its limit price or a Stop
    ''' order driving its stop price; every other combination, or a missing order, reads as eNone
    ''' while the field itself keeps its value.
    ''' </summary>
    Public Property UpdateType() As eRelPriceUpdateType
        Get
            If mOrder Is Nothing Then
                Return RelativePriceSettings.eRelPriceUpdateType.eNone
            ElseIf mOrder.OrdrType = IOrder.OrderTypeEnum.Limit AndAlso Target() = RelativePriceSettings.eRelativePriceTarget.eLimitPrice Then
                Return Me.mUpdateType
            ElseIf mOrder.OrdrType = IOrder.OrderTypeEnum.Stop AndAlso Target() = RelativePriceSettings.eRelativePriceTarget.eStopPrice Then
                Return Me.mUpdateType
            Else
                Return RelativePriceSettings.eRelPriceUpdateType.eNone
            End If
        End Get
        Set(ByVal value As eRelPriceUpdateType)
            ' Compares against the raw field, not the getter, so a type hidden by the getter can
            ' still be changed and raises an event.
            If Me.mUpdateType = value Then
                Return
            End If
            mUpdateType = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property

    Public Property UpdateFrequency() As TimeSpan
        Get
            Return mUpdateFrequency
        End Get
        Set(ByVal value As TimeSpan)
            If mUpdateFrequency = value Then
                Return
            End If
            mUpdateFrequency = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    Public Property UpdateEnforceMaxMin() As Boolean
        Get
            Return mUpdateEnforceMaxMin
        End Get
        Set(ByVal value As Boolean)
            If value = mUpdateEnforceMaxMin Then
                Return
            End If
            mUpdateEnforceMaxMin = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    Public Property NaturalPrice() As Decimal?
        Get
            Return mNaturalPrice
        End Get
        Set(ByVal value As Decimal?)
            ' Object.Equals on the boxed nullables treats two Nothing values as equal and
            ' otherwise compares the decimals, so only a real change raises the event.
            If Object.Equals(value, mNaturalPrice) Then
                Return
            End If
            mNaturalPrice = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter widens the stored bound to include the base value: with a base of 10 and a stored
    ''' max of 9 it returns 10, and with no stored max it returns the base value itself.
    ''' </summary>
    Public Property UpdateMax() As Decimal?
        Get
            If mUpdateMax Is Nothing Then
                Return mBaseVal
            End If
            Return Math.Max(mBaseVal, mUpdateMax.Value)
        End Get
        Set(ByVal value As Decimal?)
            ' Unlike most setters, this one and UpdateMin store and raise the event even when the
            ' value is unchanged.
            mUpdateMax = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Mirror of UpdateMax: with a base of 10 and a stored min of 11 it returns 10, and with no
    ''' stored min it returns the base value.
    ''' </summary>
    Public Property UpdateMin() As Decimal?
        Get
            If mUpdateMin Is Nothing Then
                Return mBaseVal
            End If
            Return Math.Min(mBaseVal, mUpdateMin.Value)
        End Get
        Set(ByVal value As Decimal?)
            mUpdateMin = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    Public Property UpdateOnlyIncreaseDecrease() As Boolean
        Get
            Return mUpdateOnlyIncreaseDecrease
        End Get
        Set(ByVal value As Boolean)
            If mUpdateOnlyIncreaseDecrease = value Then
                Return
            End If
            mUpdateOnlyIncreaseDecrease = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property

    Public Property ValueMode() As eRelPriceValMode
        Get
            Return mValueMode
        End Get
        Set(ByVal value As eRelPriceValMode)
            If value = mValueMode Then
                Return
            End If
            mValueMode = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    Public Property RelativeOffset() As Decimal
        Get
            Return mRelativeOffset
        End Get
        Set(ByVal value As Decimal)
            If value = mRelativeOffset Then
                Return
            End If
            mRelativeOffset = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property
    Public Property UpdateSlope() As Double
        Get
            Return mUpdateSlope
        End Get
        Set(ByVal value As Double)
            ' Infinite slopes are rejected silently, leaving the previous slope in place with no
            ' event.
            If mUpdateSlope = value OrElse Double.IsInfinity(value) Then
                Return
            End If
            mUpdateSlope = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the raw update type rather than the UpdateType property, so it ignores the order-type
    ''' filtering that property applies.
    ''' </summary>
    Public Function IsStepTo() As Boolean
        Select Case mUpdateType
            Case eRelPriceUpdateType.eStepToMkt, eRelPriceUpdateType.eStepToTarget, eRelPriceUpdateType.eToNatural
                Return True
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' BaseTime and BaseVal expose the values fixed by SetRelativeBeforeOrderIsMadeActive or loaded
    ''' by FromSaveString.
    ''' </summary>
    Public Function BaseTime() As DateTime
        Return mBaseTime
    End Function
    Public Function BaseVal() As Decimal
        Return mBaseVal
    End Function
    ''' <summary>
    ''' Reads the driven field straight from the order; limit and stop prices of 0 come back as
    ''' Nothing, meaning unset, while trail amount, limit offset and peg offset are returned even
    ''' when 0.
    ''' </summary>
    Public Property Value() As Decimal?
        Get
            Select Case Target()
                Case eRelativePriceTarget.eLimitPrice
                    If mOrder.LimitPrice <> 0 Then
                        Return mOrder.LimitPrice
                    End If
                Case eRelativePriceTarget.eStopPrice
                    If mOrder.StopPrice <> 0 Then
                        Return mOrder.StopPrice
                    End If
                Case eRelativePriceTarget.eTrailAmount
                    Return mOrder.TrailingAmount
                Case eRelativePriceTarget.eLimitOffset
                    Return mOrder.LimitOffset
                Case eRelativePriceTarget.ePegOffset
                    Return mOrder.PegDifference
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Decimal?)
            ' Nothing is written as 0, which the getter then reads back as Nothing for limit and
            ' stop prices.
            Dim aVal As Decimal = 0
            If value IsNot Nothing Then
                ' Rounding happens before the comparison, so a value that rounds to the current
                ' one causes no write and no event.
                aVal = Order.RoundToPrecision(value.Value, mOrder)
            End If
            Dim aChanged As Boolean = False
            Select Case Target()
                Case eRelativePriceTarget.eLimitPrice
                    If mOrder.LimitPrice <> aVal Then
                        mOrder.LimitPrice = aVal
                        aChanged = True
                    End If
                Case eRelativePriceTarget.eStopPrice
                    If mOrder.StopPrice <> aVal Then
                        mOrder.StopPrice = aVal
                        aChanged = True
                    End If
                Case eRelativePriceTarget.eTrailAmount
                    ' Trail amount and peg offset cannot go negative: setting -0.05 stores 0.
                    aVal = Math.Max(0D, aVal)
                    If mOrder.TrailingAmount <> aVal Then
                        mOrder.TrailingAmount = aVal
                        aChanged = True
                    End If
                Case eRelativePriceTarget.eLimitOffset
                    If mOrder.LimitOffset <> aVal Then
                        mOrder.LimitOffset = aVal
                        aChanged = True
                    End If
                Case eRelativePriceTarget.ePegOffset
                    aVal = Math.Max(0D, aVal)
                    If mOrder.PegDifference <> aVal Then
                        mOrder.PegDifference = aVal
                        aChanged = True
                    End If
            End Select
            ' Raises the value-changed kind (for example eLimit) rather than the settings-changed
            ' kind, and only when the order field actually changed.
            If aChanged = True Then
                mOrder.RaiseDataChanged(ValueEventTarget)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigns and raises the event on every call, even with the same text; FromSaveString goes
    ''' through this property, so loading an MQL attribute also raises an event.
    ''' </summary>
    Public Property MQL() As String
        Get
            Return mMQL
        End Get
        Set(ByVal value As String)
            mMQL = value
            If Not mOrder Is Nothing Then
                mOrder.RaiseDataChanged(OrderEventTarget)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Resets the pricing rule and update settings without raising events; MQL, base time, base
    ''' value, the recorded last rule and the step-to settings keep their current values.
    ''' </summary>
    Public Sub SetToDefaultValues()
        mRelativeTo = ePriceRelativeTo.eValue
        mValueMode = eRelPriceValMode.eValue
        mUpdateType = eRelPriceUpdateType.eNone
        mUpdateMax = Nothing
        mUpdateMin = Nothing
        mNaturalPrice = Nothing
        mUpdateOnlyIncreaseDecrease = False
        mUpdateEnforceMaxMin = False
        Me.mUpdateFrequency = TimeSpan.FromMinutes(1)
        Me.mUpdateSlope = 0
        mRelativeOffset = 0
    End Sub

    ''' <summary>
    ''' Copies private fields directly so no change events fire; a Nothing source resets to defaults
    ''' instead.
    ''' </summary>
    Public Sub CopyFrom(aRelSet As RelativePriceSettings)
        If aRelSet Is Nothing Then
            SetToDefaultValues()
            Return
        End If
        ' Step-to settings, base time and base value are not copied, so they keep this instance's
        ' values.
        mRelativeTo = aRelSet.mRelativeTo
        mValueMode = aRelSet.mValueMode
        mRelativeOffset = aRelSet.mRelativeOffset
        mMQL = aRelSet.mMQL
        CopyUpdateSettingsFrom(aRelSet)
    End Sub
    ''' <summary>
    ''' Update type, enforce flag, frequency, slope and only-increase flag are read through the
    ''' source's public properties, so a source whose order filters its update type copies eNone;
    ''' max, min and natural price come from the private fields, so the base-value widening in
    ''' UpdateMax and UpdateMin is not copied in.
    ''' </summary>
    Public Sub CopyUpdateSettingsFrom(Source As RelativePriceSettings)
        mUpdateType = Source.UpdateType
        mUpdateEnforceMaxMin = Source.UpdateEnforceMaxMin
        mUpdateFrequency = Source.UpdateFrequency
        mUpdateMax = Source.mUpdateMax
        mNaturalPrice = Source.mNaturalPrice
        mUpdateMin = Source.mUpdateMin
        mUpdateSlope = Source.UpdateSlope
        mUpdateOnlyIncreaseDecrease = Source.UpdateOnlyIncreaseDecrease
    End Sub


#Region "Display Functions"
    ''' <summary>
    ''' Builds a label such as "Bid +0.05" or "Last -2%"; unlike TextRelativeTo it does not swap bid
    ''' and ask labels for multileg orders.
    ''' </summary>
    Public Function Description() As String
        Dim sDescription As String = ""
        Select Case mRelativeTo
            Case ePriceRelativeTo.eAsk
                sDescription = "Ask"
            Case ePriceRelativeTo.eAvgEntry
                sDescription = "Avg Entry"
            Case ePriceRelativeTo.eBid
                sDescription = "Bid"
            Case ePriceRelativeTo.eLast
                sDescription = "Last"
            Case ePriceRelativeTo.eSplit
                sDescription = "Mid"
            Case ePriceRelativeTo.ePercentNatToFar
                ' The offset here is the nat-to-far fraction, so the label comes entirely from
                ' NatToFarDescription and no offset is appended.
                Return NatToFarDescription(mRelativeOffset, mOrder)
            Case ePriceRelativeTo.eStopPrice
                sDescription = "Stop"
            Case ePriceRelativeTo.ePegMaxIncreaseDecrease
                If mOrder.isBuyOrCover Then
                    sDescription = "Max Inc."
                Else
                    sDescription = "Max Dec."
                End If
            Case ePriceRelativeTo.eValue
                Return ""
            Case ePriceRelativeTo.eMQL
                Return "Ind"
        End Select

        ' A zero offset adds nothing, so a rule of Bid with offset 0 reads just "Bid".
        If mRelativeOffset <> 0 AndAlso mRelativeTo <> ePriceRelativeTo.ePercentNatToFar Then
            Dim aOffsetStr As String = ""
            If mValueMode = eRelPriceValMode.ePercent Then
                aOffsetStr = DisplayUtils.formatLargeNumber(mRelativeOffset, 2)
            Else
                aOffsetStr = Order.FormatPriceToPrecision(mRelativeOffset, mOrder)
            End If
            ' Negative offsets carry their own minus sign from the formatter, so only positive
            ' ones get an explicit "+".
            If mRelativeOffset > 0 Then
                sDescription = sDescription & " +" & aOffsetStr
            Else
                sDescription = sDescription & " " & aOffsetStr
            End If
            If mValueMode = eRelPriceValMode.ePercent Then
                sDescription = sDescription & "%"
            End If
        End If
        Return sDescription
    End Function

    ''' <summary>
    ''' Step-to modes replace the rule label with "Step" plus the step target, for example "Step to
    ''' Ask"; other modes join the rule label, the offset text and the update text.
    ''' </summary>
    Public Function TicketDescription() As String
        If IsStepTo() Then
            Return "Step" & TextUpdate()
        End If
        ' For ePercentNatToFar the offset is the Nat-to-Far fraction, already shown by the label.
        Return TextRelativeTo() & If(mRelativeTo = ePriceRelativeTo.ePercentNatToFar, "", TextOffset()) & TextUpdate()
    End Function

    ''' <summary>
    ''' Returns the suffix describing the automatic update; an empty string when there is no order
    ''' or the update type is not one of the three step-to kinds.
    ''' </summary>
    Private Function TextUpdate() As String
        Dim sDescription As String = ""
        If Not mOrder Is Nothing Then
            Select Case mUpdateType
                Case eRelPriceUpdateType.eToNatural
                    ' For a multileg order the natural side is named "Nat"; for a single leg it is
                    ' the ask when buying or covering and the bid otherwise, matching
                    ' CalcPriceArgs.Nat.
                    If mOrder.isMultileg Then
                        sDescription = " to Nat"
                    ElseIf mOrder.isBuyOrCover Then
                        sDescription = " to Ask"
                    Else
                        sDescription = " to Bid"
                    End If
                Case eRelPriceUpdateType.eStepToMkt
                    sDescription = " to Mkt"
                Case eRelPriceUpdateType.eStepToTarget
                    ' eAvgEntry and eLast produce no label, so only an offset, if any, follows "
                    ' to".
                    Select Case mStepToTarget
                        Case ePriceRelativeTo.eAsk
                            sDescription = " to Ask"
                        Case ePriceRelativeTo.eBid
                            sDescription = " to Bid"
                        Case ePriceRelativeTo.eSplit
                            sDescription = " to Mid"
                        Case ePriceRelativeTo.ePercentNatToFar
                            Return " to " & NatToFarDescription(mStepToOffset, mOrder)
                        Case ePriceRelativeTo.eAvgEntry
                        Case ePriceRelativeTo.eLast
                    End Select
                    ' The offset text follows the same pattern as Description but uses
                    ' DisplayUtils.Format for percentages.
                    If mStepToOffset <> 0 AndAlso mStepToTarget <> ePriceRelativeTo.ePercentNatToFar Then
                        Dim offsetStr As String = ""
                        If mStepToOffsetMode = eRelPriceValMode.ePercent Then
                            offsetStr = DisplayUtils.Format(mStepToOffset, 2)
                        Else
                            offsetStr = Order.FormatPriceToPrecision(mStepToOffset, mOrder)
                        End If
                        If mStepToOffset > 0 Then
                            sDescription = sDescription & " +" & offsetStr
                        Else
                            sDescription = sDescription & " " & offsetStr
                        End If
                        If mStepToOffsetMode = eRelPriceValMode.ePercent Then
                            sDescription = sDescription & "%"
                        End If
                    End If
            End Select
        End If
        Return sDescription
    End Function
    ''' <summary>
    ''' Turns a nat-to-far fraction into a label: exactly 1, 0.5 and 0 map to "Nat", "Mid" and
    ''' "Far", and other values name the nearest anchor plus a direction sign.
    ''' </summary>
    Public Shared Function NatToFarDescription(aValue As Decimal, aOrder As Order) As String

        Select Case aValue
            Case 1
                Return "Nat"
            Case 0.5D
                Return "Mid"
            Case 0
                Return "Far"
            Case Else
                Dim aPositive As Boolean = True
                Dim sDesc As String = ""
                ' Bands: above 1 is Nat+, above 0.75 Nat-, above 0.5 Mid+, above 0.25 Mid-, above
                ' 0 Far+, and 0 or below Far-; for example 0.8 falls in the Nat- band and 0.3 in
                ' the Mid- band.
                If aValue > 1 Then
                    sDesc = "Nat"
                    aPositive = True
                ElseIf aValue > 0.75D Then
                    sDesc = "Nat"
                    aPositive = False
                ElseIf aValue > 0.5D Then
                    sDesc = "Mid"
                    aPositive = True
                ElseIf aValue > 0.25D Then
                    sDesc = "Mid"
                    aPositive = False
                ElseIf aValue > 0 Then
                    sDesc = "Far"
                    aPositive = True
                Else
                    sDesc = "Far"
                    aPositive = False
                End If
                ' Signs are stated from a buyer's view; for a sell order they flip, so 0.8 reads
                ' "Nat-" for a buy and "Nat+" for a sell, and a missing order is treated as a buy.
                If aOrder Is Nothing OrElse aOrder.isBuyOrCover Then
                    If aPositive Then
                        Return sDesc & "+"
                    End If
                    Return sDesc & "-"
                Else
                    If aPositive Then
                        Return sDesc & "-"
                    End If
                    Return sDesc & "+"
                End If
        End Select
    End Function
    ''' <summary>
    ''' Percent offsets are shown with two decimals and a %, value offsets of at least a dollar in
    ''' either direction as "+$" or "-$" amounts, and smaller ones as whole cents.
    ''' </summary>
    Public Function TextOffset() As String
        Dim sStr As String = ""
        If ValueMode = eRelPriceValMode.ePercent Then
            If RelativeOffset <> 0 Then
                If RelativeOffset > 0 Then
                    sStr = sStr & "+" & DisplayUtils.Format(RelativeOffset, 2) & "%"
                Else
                    sStr = sStr & DisplayUtils.Format(RelativeOffset, 2) & "%"
                End If
            End If
        ElseIf RelativeOffset >= 1 Then
            ' For example an offset of 1.5 becomes "+$" followed by DisplayUtils.Format of 1.5,
            ' and -2 becomes "-$" with the absolute value formatted.
            sStr = sStr & "+" & "$" & DisplayUtils.Format(RelativeOffset, 2)
        ElseIf RelativeOffset <= -1 Then
            sStr = sStr & "-" & "$" & DisplayUtils.Format(Math.Abs(RelativeOffset), 2)
        Else
            ' Sub-dollar offsets are converted to cents with Convert.ToInt32, which rounds half to
            ' even: 0.35 gives "+35¢", -0.05 gives "-5¢", 0.025 gives "+2¢", and 0 gives "+0¢".
            If RelativeOffset >= 0 Then
                sStr = sStr & "+" & Convert.ToInt32(RelativeOffset * 100).ToString & "¢"
            Else
                sStr = sStr & Convert.ToInt32(RelativeOffset * 100).ToString & "¢"
            End If
        End If
        Return sStr
    End Function
    ''' <summary>
    ''' Rule label used by TicketDescription; Nothing-safe for the order, treating a missing order
    ''' as single-leg and, for the peg rule, as a sell.
    ''' </summary>
    Private Function TextRelativeTo() As String
        Dim sDescription As String = ""
        Select Case mRelativeTo
            Case ePriceRelativeTo.eAsk
                ' For a multileg order the ask is the natural side when buying and the far side
                ' when selling; single-leg orders keep the plain "Ask" label.
                If Not mOrder Is Nothing AndAlso mOrder.isMultileg AndAlso mOrder.isBuyOrCover Then
                    sDescription = "Nat"
                ElseIf Not mOrder Is Nothing AndAlso mOrder.isMultileg Then
                    sDescription = "Far"
                Else
                    sDescription = "Ask"
                End If
            Case ePriceRelativeTo.eAvgEntry
                sDescription = "Avg Entry"
            Case ePriceRelativeTo.eBid
                ' The bid is the reverse of the ask: far when buying a multileg order, natural
                ' when selling it.
                If Not mOrder Is Nothing AndAlso mOrder.isMultileg AndAlso mOrder.isBuyOrCover Then
                    sDescription = "Far"
                ElseIf Not mOrder Is Nothing AndAlso mOrder.isMultileg Then
                    sDescription = "Nat"
                Else
                    sDescription = "Bid"
                End If
            Case ePriceRelativeTo.eLast
                sDescription = "Last"
            Case ePriceRelativeTo.eSplit
                sDescription = "Mid"
            Case ePriceRelativeTo.ePercentNatToFar
                ' As in Description, the nat-to-far rule is labelled entirely by its fraction.
                Return NatToFarDescription(mRelativeOffset, mOrder)
            Case ePriceRelativeTo.eStopPrice
                sDescription = "Stop"
            Case ePriceRelativeTo.ePegMaxIncreaseDecrease
                If Not mOrder Is Nothing AndAlso mOrder.isBuyOrCover Then
                    sDescription = "Max Inc."
                Else
                    sDescription = "Max Dec."
                End If
            Case ePriceRelativeTo.eValue
                Return ""
            Case ePriceRelativeTo.eMQL
                Return "Ind"
        End Select

        Return sDescription
    End Function
    ''' <summary>
    ''' Formats just the offset, with a leading space; with IncludeDollarSign and a value-mode
    ''' offset it adds "$", for example " +$" before the formatted 0.25.
    ''' </summary>
    Public Function OffsetString(IncludeDollarSign As Boolean) As String
        Dim sDescription As String = ""
        If mRelativeOffset <> 0 Then
            Dim aOffsetStr As String = ""
            If mValueMode = eRelPriceValMode.ePercent Then
                aOffsetStr = DisplayUtils.Format(mRelativeOffset, 2)
            Else
                aOffsetStr = Order.FormatPriceToPrecision(mRelativeOffset, mOrder)
            End If

            If IncludeDollarSign AndAlso mValueMode = eRelPriceValMode.eValue Then
                If mRelativeOffset > 0 Then
                    sDescription = sDescription & " +" & "$" & aOffsetStr
                Else
                    ' Drops the first character of the formatted negative amount and writes its
                    ' own " -$" in front of the rest.
                    sDescription = sDescription & " -" & "$" & aOffsetStr.Substring(1)
                End If
                If mValueMode = eRelPriceValMode.ePercent Then
                    sDescription = sDescription & "%"
                End If

            Else
                ' Without the dollar sign, positive offsets get " +" and negative ones rely on the
                ' formatter's own sign; percent offsets end in "%".
                If mRelativeOffset > 0 Then
                    sDescription = sDescription & " +" & aOffsetStr
                Else
                    sDescription = sDescription & " " & aOffsetStr
                End If
                If mValueMode = eRelPriceValMode.ePercent Then
                    sDescription = sDescription & "%"
                End If
            End If
        End If

        Return sDescription
    End Function
#End Region 'Display Functions

#Region "Inputs Required"
    ''' <summary>
    ''' True when the main rule needs quotes, or when a step-to update is active and its step target
    ''' needs them, for example a rule of Last with eStepToTarget aimed at ePercentNatToFar.
    ''' </summary>
    Public Function NeedsBidAsk() As Boolean
        Return RelToNeedsBidAsk(mRelativeTo) OrElse (IsStepTo AndAlso RelToNeedsBidAsk(mStepToTarget))
    End Function
    ''' <summary>
    ''' Mid, the peg limit and the nat-to-far rule all read both bid and ask, so they count as
    ''' needing bid and ask along with the two plain quote rules.
    ''' </summary>
    Private Function RelToNeedsBidAsk(aRelTo As ePriceRelativeTo) As Boolean
        Select Case aRelTo
            Case ePriceRelativeTo.eAsk
                Return True
            Case ePriceRelativeTo.eBid
                Return True
            Case ePriceRelativeTo.ePegMaxIncreaseDecrease
                Return True
            Case ePriceRelativeTo.ePercentNatToFar
                Return True
            Case ePriceRelativeTo.eSplit
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function NeedsLast() As Boolean
        Return (mRelativeTo = ePriceRelativeTo.eLast)
    End Function
    ''' <summary>
    ''' Checks the step target regardless of the update type, so a stored eAvgEntry step target asks
    ''' for the position even when no step-to update is active.
    ''' </summary>
    Public Function NeedsPosition() As Boolean
        Return (mRelativeTo = ePriceRelativeTo.eAvgEntry) OrElse (mStepToTarget = ePriceRelativeTo.eAvgEntry)
    End Function
    Public Function NeedsStop() As Boolean
        Return (mRelativeTo = ePriceRelativeTo.eStopPrice)
    End Function
    Public Function NeedsMQL() As Boolean
        Return (mRelativeTo = ePriceRelativeTo.eMQL)
    End Function

#End Region 'Inputs Required

#Region "Calculations"
    ''' <summary>
    ''' Inputs for one price calculation: quotes, the position, the order's stop price, the current
    ''' time and the indicator calculator; absent quotes are Nothing and make the rules that need
    ''' them return Nothing.
    ''' </summary>
    Public Class CalcPriceArgs
        Public Last As Decimal?
        Public Bid As Decimal?
        Public Ask As Decimal?
        Public Pos As Position
        Public StopPrice As Decimal
        Public CurDate As Date
        Public MQLCalc As IMQLCalculator
        ''' <summary>
        ''' The far side is the bid when buying or covering and the ask when selling; Nat is the
        ''' opposite, so a buy with bid 1.00 and ask 1.20 has Nat 1.20 and Far 1.00.
        ''' </summary>
        Public Function Far(aOrder As Order) As Decimal?
            If aOrder Is Nothing Then
                Return Nothing
            ElseIf aOrder.isBuyOrCover Then
                Return Bid
            Else
                Return Ask
            End If
        End Function
        Public Function Nat(aOrder As Order) As Decimal?
            If aOrder Is Nothing Then
                Return Nothing
            ElseIf aOrder.isBuyOrCover Then
                Return Ask
            Else
                Return Bid
            End If
        End Function

        ''' <summary>
        ''' Shortcut used for step targets: no indicator text and the limit-price target, so an
        ''' eValue step target resolves to the order's current limit price.
        ''' </summary>
        Friend Function CalculatePrice_Imp(RelativeTo As ePriceRelativeTo, Offset As Decimal, OffsetMode As eRelPriceValMode,
        Order As Order) As Decimal?
            Return CalculatePrice_Imp(RelativeTo, Offset, OffsetMode, Order, Nothing, Nothing, eRelativePriceTarget.eLimitPrice)
        End Function
        ''' <summary>
        ''' Returns the reference price plus offset, rounded to the order's precision, or Nothing
        ''' when the needed input is missing; LastMQLRawVal is accepted but not read here.
        ''' </summary>
        Friend Function CalculatePrice_Imp(RelativeTo As ePriceRelativeTo, Offset As Decimal, OffsetMode As eRelPriceValMode,
        Order As Order, MQL As String, LastMQLRawVal As Decimal?, Target As RelativePriceSettings.eRelativePriceTarget) As Decimal?
            Dim calcVal As Decimal? = Nothing
            Select Case RelativeTo
                ' A fixed value returns the order's current field as is, skipping the offset and
                ' the final rounding.
                Case RelativePriceSettings.ePriceRelativeTo.eValue
                    Select Case Target
                        Case eRelativePriceTarget.eLimitPrice
                            Return Order.LimitPrice
                        Case eRelativePriceTarget.ePegOffset
                            Return Order.PegDifference
                        Case eRelativePriceTarget.eStopPrice
                            Return Order.StopPrice
                        Case eRelativePriceTarget.eTrailAmount
                            Return Order.TrailingAmount
                        Case eRelativePriceTarget.eLimitOffset
                            Return Order.LimitOffset
                    End Select
                Case RelativePriceSettings.ePriceRelativeTo.eLast
                    If Last IsNot Nothing Then
                        calcVal = Last.Value
                    End If
                Case RelativePriceSettings.ePriceRelativeTo.eAsk
                    If Ask IsNot Nothing Then
                        calcVal = Ask.Value
                    End If
                Case RelativePriceSettings.ePriceRelativeTo.eStopPrice
                    ' The stop price in the arguments is not nullable, so this rule always yields
                    ' a value.
                    calcVal = StopPrice
                ' The peg limit returns its own rounded result, so the shared offset step below is
                ' skipped; with neither a peg start value nor the needed quote it returns 0 rather
                ' than Nothing.
                Case RelativePriceSettings.ePriceRelativeTo.ePegMaxIncreaseDecrease
                    '//Need to move the peg with the market
                    If Order.isBuyOrCover Then
                        If Order.PegStartValue Is Nothing AndAlso Bid Is Nothing Then
                            Return 0
                        End If
                        Dim sVal As Decimal
                        If Order.PegStartValue IsNot Nothing Then
                            sVal = Order.PegStartValue.Value
                        Else
                            ' With no stored start, a buy starts from bid plus peg difference: bid
                            ' 10 and peg difference 0.5 give 10.5, then a value offset of 0.25
                            ' gives 10.75, or a 2 percent offset gives 10.71.
                            sVal = Bid.Value + Order.PegDifference
                        End If
                        If OffsetMode = eRelPriceValMode.ePercent Then
                            Return Order.RoundToPrecision(sVal * (1D + Offset / 100), Order)
                        Else
                            Return Order.RoundToPrecision(sVal + Offset, Order)
                        End If
                    Else
                        If Order.PegStartValue Is Nothing AndAlso Ask Is Nothing Then
                            Return 0
                        End If
                        Dim sVal As Decimal
                        If Order.PegStartValue IsNot Nothing Then
                            sVal = Order.PegStartValue.Value
                        Else
                            ' A sell mirrors the buy case: it starts from ask minus peg difference
                            ' and moves the offset downward.
                            sVal = Ask.Value - Order.PegDifference
                        End If
                        If OffsetMode = eRelPriceValMode.ePercent Then
                            Return Order.RoundToPrecision(sVal * (1D - Offset / 100), Order)
                        Else
                            Return Order.RoundToPrecision(sVal - Offset, Order)
                        End If
                    End If
                Case RelativePriceSettings.ePriceRelativeTo.eSplit
                    If Bid IsNot Nothing AndAlso Ask IsNot Nothing Then
                        ' Midpoint of bid and ask, trimmed to cents toward the buyer's advantage:
                        ' bid 1.00 and ask 1.05 give 1.025, floored to 1.02 for a buy or cover and
                        ' ceiled to 1.03 otherwise.
                        calcVal = (Ask.Value + Bid.Value) / 2
                        If Order.Side = IOrder.OrderSide.Buy OrElse Order.Side = IOrder.OrderSide.Cover Then
                            calcVal = Math.Floor(calcVal.Value * 100) / 100
                        Else
                            calcVal = Math.Ceiling(calcVal.Value * 100) / 100
                        End If
                    End If
                Case RelativePriceSettings.ePriceRelativeTo.ePercentNatToFar
                    Dim aNat As Decimal? = Nat(Order)
                    Dim aFar As Decimal? = Far(Order)
                    If aNat IsNot Nothing AndAlso aFar IsNot Nothing Then
                        ' Interpolates from far toward natural by the offset fraction: for a buy
                        ' with bid 1.00 and ask 1.20, an offset of 0.25 gives 1.00 + 0.20 × 0.25 =
                        ' 1.05, and 1 gives the ask.
                        calcVal = Math.Round(aFar.Value + (aNat.Value - aFar.Value) * Offset, 2)
                        If Order.Side = IOrder.OrderSide.Buy OrElse Order.Side = IOrder.OrderSide.Cover Then
                            calcVal = Math.Floor(calcVal.Value * 100) / 100
                        Else
                            calcVal = Math.Ceiling(calcVal.Value * 100) / 100
                        End If
                    End If

                ' Average entry is the absolute cost per unit, so short positions with negative
                ' totals still give a positive price; a flat or missing position yields Nothing.
                Case RelativePriceSettings.ePriceRelativeTo.eAvgEntry
                    If Pos IsNot Nothing AndAlso Pos.TotalQuantity <> 0 Then
                        calcVal = Math.Abs(Pos.TotalCost / Pos.TotalQuantity)
                    End If

                Case RelativePriceSettings.ePriceRelativeTo.eBid
                    If Bid IsNot Nothing Then
                        calcVal = Bid.Value
                    End If
                Case RelativePriceSettings.ePriceRelativeTo.eMQL
                    ' The expression text is evaluated by the supplied calculator, so MQLCalc must
                    ' be set whenever the rule is eMQL.
                    calcVal = MQLCalc.CalcMQL(MQL)
            End Select
            ' The nat-to-far rule already used its offset as the fraction, so only the other
            ' market rules add it here.
            If calcVal IsNot Nothing AndAlso RelativeTo <> ePriceRelativeTo.eValue AndAlso RelativeTo <> ePriceRelativeTo.ePercentNatToFar Then
                Select Case OffsetMode
                    Case eRelPriceValMode.eValue
                        calcVal = calcVal + Offset
                    Case eRelPriceValMode.ePercent
                        ' Percent offsets scale the reference: a reference of 50 with an offset of
                        ' 2 gives 50 + 50 × 2 × 0.01 = 51.
                        calcVal = calcVal.Value + (calcVal.Value * Offset * 0.01D)
                End Select
            End If
            ' Every market-derived result is rounded to the order's precision last, after any cent
            ' trimming above.
            If calcVal IsNot Nothing Then
                calcVal = Order.RoundToPrecision(calcVal.Value, Order)
            End If
            Return calcVal
        End Function
    End Class

    Public Interface IMQLCalculator
        Function CalcMQL(ByVal MQL As String) As Decimal?
    End Interface

    ''' <summary>
    ''' Evaluates this instance's main rule against the given inputs without changing any state or
    ''' raising events.
    ''' </summary>
    Public Function CalculatePrice(Args As CalcPriceArgs) As Decimal?
        Return Args.CalculatePrice_Imp(mRelativeTo, mRelativeOffset, mValueMode, mOrder,
            mMQL, mLastMQLRawVal, Target)
    End Function

    ''' <summary>
    ''' Fixes the base time, base value and limit price, and for step-to modes the natural price,
    ''' before the order goes active; returns False when a needed price could not be computed.
    ''' </summary>
    Public Function SetRelativeBeforeOrderIsMadeActive(Args As CalcPriceArgs) As Boolean
        '//Do whatever needs to be done depending on price, but do NOT fire events
        Dim calcLimit As Decimal? = Args.CalculatePrice_Imp(mRelativeTo, mRelativeOffset, mValueMode, mOrder, mMQL, mLastMQLRawVal, Target)
        ' The base time is recorded even when the calculation fails and the method returns False.
        mBaseTime = Args.CurDate
        If calcLimit IsNot Nothing Then
            mBaseVal = calcLimit.Value
            ' Writes the order's limit price directly rather than through Value, so no rounding
            ' comparison or change event happens here.
            mOrder.LimitPrice = calcLimit.Value
        Else
            Return False
        End If
        ' For stepping to a target, the natural price is the target or the computed limit,
        ' whichever is farther toward the market: a buy with limit 1.00 and target 1.10 gets 1.10,
        ' a sell takes the lower of the two.
        If mUpdateType = eRelPriceUpdateType.eStepToTarget Then
            Dim aTargetVal As Decimal? = Args.CalculatePrice_Imp(mStepToTarget, mStepToOffset, mStepToOffsetMode, mOrder)
            If aTargetVal Is Nothing Then
                mNaturalPrice = Nothing
                Return False
            End If
            If mOrder.isBuyOrCover Then
                mNaturalPrice = Math.Max(calcLimit.Value, aTargetVal.Value)
            Else
                mNaturalPrice = Math.Min(calcLimit.Value, aTargetVal.Value)
            End If

        ElseIf IsStepTo Then
            ' For the other step modes the natural price follows the current natural quote,
            ' rounded to two decimals.
            Dim aNat As Decimal? = Args.Nat(mOrder)
            If aNat IsNot Nothing Then
                Dim aNewNat As Decimal = Decimal.Round(aNat.Value, 2)
                If mNaturalPrice Is Nothing OrElse aNewNat <> mNaturalPrice.Value Then
                    mNaturalPrice = aNewNat
                End If
            Else
                ' Without a natural quote, an existing natural price is cleared and the call
                ' fails; if none was set yet, the call still succeeds.
                If mNaturalPrice IsNot Nothing Then
                    mNaturalPrice = Nothing
                    Return False
                End If
            End If

        End If
        Return True
    End Function
#End Region 'Calculations

#Region "Save/Load"

    ''' <summary>
    ''' Stores enums as their integer values, so reordering enum members changes the meaning of
    ''' saved strings; fields at their defaults (step target eAsk, step mode eValue, step offset 0,
    ''' false flags, Nothing bounds) are left out.
    ''' </summary>
    Public Function ToSaveString() As String
        Dim aRoot As New XElement("RelPSet")
        aRoot.Add(New XAttribute("RT", CInt(mRelativeTo)))
        aRoot.Add(New XAttribute("UT", CInt(mUpdateType)))
        aRoot.Add(New XAttribute("VM", CInt(mValueMode)))
        If Not String.IsNullOrEmpty(Me.MQL) Then
            aRoot.Add(New XAttribute("MQL", MQL))
        End If
        ' Base time and update frequency are saved as tick counts, which FromSaveString turns back
        ' into a Date and a TimeSpan.
        aRoot.Add(New XAttribute("BT", mBaseTime.Ticks))
        aRoot.Add(New XAttribute("UF", mUpdateFrequency.Ticks))
        If mUpdateEnforceMaxMin Then
            aRoot.Add(New XAttribute("UMM", "1"))
        End If
        If mUpdateOnlyIncreaseDecrease Then
            aRoot.Add(New XAttribute("UOID", "1"))
        End If
        If (mStepToTarget <> ePriceRelativeTo.eAsk) Then
            aRoot.Add(New XAttribute("STRT", CInt(mStepToTarget)))
        End If
        If mStepToOffsetMode <> eRelPriceValMode.eValue Then
            aRoot.Add(New XAttribute("STM", CInt(mStepToOffsetMode)))
        End If

        ' Decimals and the slope are written with ToString and read back with Decimal.Parse and
        ' Double.TryParse, both under the current culture.
        aRoot.Add(New XAttribute("BV", mBaseVal.ToString))
        aRoot.Add(New XAttribute("OS", mRelativeOffset.ToString))
        aRoot.Add(New XAttribute("US", mUpdateSlope.ToString))
        If (mNaturalPrice IsNot Nothing) Then
            aRoot.Add(New XAttribute("NPR", mNaturalPrice.Value.ToString))
        End If
        If mUpdateMax IsNot Nothing Then
            aRoot.Add(New XAttribute("UMX", mUpdateMax.Value.ToString))
        End If
        If mUpdateMin IsNot Nothing Then
            aRoot.Add(New XAttribute("UMN", mUpdateMin.Value.ToString))
        End If
        If mStepToOffset <> 0 Then
            aRoot.Add(New XAttribute("STO", mStepToOffset.ToString))
        End If
        Return aRoot.ToString
    End Function

    ''' <summary>
    ''' Empty input resets to defaults; malformed XML or numbers throw from XElement.Parse or the
    ''' Parse calls, possibly after some fields were already assigned.
    ''' </summary>
    Public Sub FromSaveString(dat As String)
        If String.IsNullOrEmpty(dat) Then
            SetToDefaultValues()
            Return
        End If
        Dim aRoot As XElement = XElement.Parse(dat)
        Dim aAtt As XAttribute = aRoot.Attribute("RT")
        If (aAtt IsNot Nothing) Then
            ' RT, UT, VM, MQL, BT, UF, US, UMX, NPR, UMN, BV and OS keep the current value when
            ' missing, because only some of them are always written.
            mRelativeTo = Integer.Parse(aAtt.Value)
        End If

        aAtt = aRoot.Attribute("UT")
        If (aAtt IsNot Nothing) Then
            mUpdateType = Integer.Parse(aAtt.Value)
        End If

        aAtt = aRoot.Attribute("VM")
        If (aAtt IsNot Nothing) Then
            mValueMode = Integer.Parse(aAtt.Value)
        End If

        aAtt = aRoot.Attribute("MQL")
        If (aAtt IsNot Nothing) Then
            Me.MQL = aAtt.Value
        End If

        aAtt = aRoot.Attribute("BT")
        If (aAtt IsNot Nothing) Then
            mBaseTime = New Date(Long.Parse(aAtt.Value))
        End If

        aAtt = aRoot.Attribute("UF")
        If (aAtt IsNot Nothing) Then
            mUpdateFrequency = New TimeSpan(Long.Parse(aAtt.Value))
        End If

        ' Flags and step settings are written only when not at their defaults, so a missing
        ' attribute here means the default and is applied explicitly.
        aAtt = aRoot.Attribute("UMM")
        If (aAtt IsNot Nothing) Then
            mUpdateEnforceMaxMin = True
        Else
            mUpdateEnforceMaxMin = False
        End If
        aAtt = aRoot.Attribute("UOID")
        If (aAtt IsNot Nothing) Then
            mUpdateOnlyIncreaseDecrease = True
        Else
            mUpdateOnlyIncreaseDecrease = False
        End If

        aAtt = aRoot.Attribute("STRT")
        If (aAtt IsNot Nothing) Then
            mStepToTarget = Integer.Parse(aAtt.Value)
        Else
            mStepToTarget = ePriceRelativeTo.eAsk
        End If

        aAtt = aRoot.Attribute("STM")
        If (aAtt IsNot Nothing) Then
            mStepToOffsetMode = Integer.Parse(aAtt.Value)
        Else
            mStepToOffsetMode = eRelPriceValMode.eValue
        End If

        aAtt = aRoot.Attribute("US")
        If (aAtt IsNot Nothing) Then
            ' TryParse sets the slope to 0 if the text cannot be parsed, instead of throwing.
            Double.TryParse(aAtt.Value, mUpdateSlope)
        End If

        aAtt = aRoot.Attribute("UMX")
        If (aAtt IsNot Nothing) Then
            mUpdateMax = Decimal.Parse(aAtt.Value)
        End If
        aAtt = aRoot.Attribute("NPR")
        If (aAtt IsNot Nothing) Then
            mNaturalPrice = Decimal.Parse(aAtt.Value)
        End If

        aAtt = aRoot.Attribute("UMN")
        If (aAtt IsNot Nothing) Then
            mUpdateMin = Decimal.Parse(aAtt.Value)
        End If

        aAtt = aRoot.Attribute("BV")
        If (aAtt IsNot Nothing) Then
            mBaseVal = Decimal.Parse(aAtt.Value)
        End If

        aAtt = aRoot.Attribute("OS")
        If (aAtt IsNot Nothing) Then
            mRelativeOffset = Decimal.Parse(aAtt.Value)
        End If

        aAtt = aRoot.Attribute("STO")
        If aAtt IsNot Nothing Then
            mStepToOffset = Decimal.Parse(aAtt.Value)
        Else
            mStepToOffset = 0
        End If

    End Sub

#End Region 'Save/Load
    ''' <summary>
    ''' Members are numbered implicitly from 0 and saved as those numbers, so new members belong at
    ''' the end.
    ''' </summary>
    Public Enum ePriceRelativeTo
        eValue 'Use order val
        eAsk
        eBid
        eAvgEntry
        eLast
        eSplit
        eStopPrice

        ePegMaxIncreaseDecrease
        eMQL
        ePercentNatToFar
    End Enum

    ''' <summary>
    ''' Also saved as integers in the VM and STM attributes.
    ''' </summary>
    Public Enum eRelPriceValMode
        eValue
        ePercent
    End Enum

    ''' <summary>
    ''' Saved as integers in the UT attribute; the last three members are the ones IsStepTo treats
    ''' as step-to modes.
    ''' </summary>
    Public Enum eRelPriceUpdateType
        eNone
        eReapplyOriginal
        Slope
        eToNatural
        eStepToMkt
        eStepToTarget
    End Enum

End Class
