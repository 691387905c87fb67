Namespace Global.RALNELOR.Mobile.Interfaces

    ''' <summary>
    ''' An order as Order implements it. The enums are Integer-based; toBytes writes them as Int32.
    ''' </summary>
    Public Interface IOrder

        ''' <summary>
        ''' The members take implicit values from zero (Buy 0, Sell 1, Cover 2). Because toBytes
        ''' writes these numbers, inserting or reordering members changes what bytes already stored
        ''' mean.
        ''' </summary>
        Enum OrderSide
            Buy
            Sell
            Cover
        End Enum

        ''' <summary>
        ''' Values run from Market 0 to Unsupported 13, in declaration order. A new member must go
        ''' at the end to keep the numbers that were already written.
        ''' </summary>
        Enum OrderTypeEnum
            Market
            Limit
            ''' <summary>
            ''' Stop is bracketed because it is a Visual Basic keyword; its value is 2.
            ''' </summary>
            [Stop]
            StopLimit
            TrailingStop
            TrailingStopLimit
            MarketPeg
            MarketPegLimit
            MidpointPeg
            MidpointPegLimit
            RelaviteOrderPrimaryPeg
            RelaviteOrderPrimaryPegLimit
            Liquidation
            Unsupported
        End Enum

        ''' <summary>
        ''' DAY is 0 and PointAndFigure is 3, so a TIFEnum field that was never set reads as DAY.
        ''' </summary>
        Enum TIFEnum
            DAY
            GTC
            GTD
            PointAndFigure
        End Enum

        ''' <summary>
        ''' The only member is AbsoluteAmount, with value 0, so a field that was never set already
        ''' holds it.
        ''' </summary>
        Enum TrailingTypeEnum
            AbsoluteAmount
        End Enum

        ''' <summary>
        ''' Generated is 0 and is therefore the default for a StatusType that was never assigned.
        ''' </summary>
        Enum StatusType
            Generated
            PendingNew
            Submitted
            PartialFill
            PendingReplace
            Replaced
            Restated
            WaitingForCondition
        End Enum

        ''' <summary>
        ''' Unsupported is 6 here but 13 in OrderTypeEnum, so the two enums cannot be compared or
        ''' cast by number.
        ''' </summary>
        Enum SecurityTypeEnum
            Stock
            Options
            Futures
            Forex
            MutualFunds
            PreferredStock
            Unsupported
        End Enum

        ''' <summary>
        ''' Keys of SettingsBYID.
        ''' </summary>
        Enum eOrderSetting
            ''' <summary>
            ''' Numbering starts at 1, so the keys run from eRelLmt 1 to eLastRelPegOffset 17, and 0
            ''' is no setting key.
            ''' </summary>
            eRelLmt = 1
            eRelStop
            eRelPeg
            eRelTrail
            eRelQty
            eRelLimitOffset
            eConditions
            eRequestTypeStr
            eOCAColorStr
            eOTAColorStr
            eMQLTrigger
            eDelayedAutoTrack
            eMQLWorkID
            ePegStartVal
            eLastRelLimit
            eLastRelStopOffset
            eLastRelPegOffset
        End Enum

        Property AccountID As Integer
        Property BFCID As Integer
        Property Side As OrderSide
        Property OrdrType As OrderTypeEnum
        Property Quantity As Decimal
        Property StopPrice As Decimal
        Property TimeInForce As TIFEnum
        Property LimitPrice As Decimal
        Property ClientTimeUTC As Date
        Property ContactID As Integer
        Property CreateDate As Date
        Property LastStatusDate As Date
        Property AllowAfterHours As Boolean
        Property Source As String
        Property CancelDate As Date
        Property OneCancelsAllGroup As String
        Property OrderID As Long
        Property ParentDBOrderID As Long
        Property PegDifference As Decimal
        Property UnsupportedOrderDesc As String
        Property Symbol As String
        Property SecurityTypeRaw As String
        Property LimitOffset As Decimal
        Property Currency As String
        Property Version As Byte
        Property TrailingAmount As Decimal
        ''' <summary>
        ''' The nullable members use Nothing to mean unset, which is distinct from a value of zero.
        ''' </summary>
        Property TrailingStopTriggerPrice As Decimal?
        Property TrailingType As TrailingTypeEnum
        Property MaxFloor As Decimal?
        Property LimitDiscretionOffset As Decimal?
        Property CashOrderQty As Decimal?
        Property ExchangeDestination As String
        Property WorkingExchange As String
        Property Legs As List(Of Massive.OrderLeg)
        Property EffectiveTime As Date?
        Property ClearingFirmOrderID As String
        Property isStopTriggered As Boolean
        Property allOrNone As Boolean
        ''' <summary>
        ''' Values are strings keyed by the Integer value of an eOrderSetting. For example,
        ''' eConditions is stored under key 7.
        ''' </summary>
        Property SettingsBYID As Dictionary(Of Integer, String)
        ''' <summary>
        ''' The interface exposes no setter for this property; SetModifyIDFromDB is its only writer
        ''' here.
        ''' </summary>
        ReadOnly Property ModifyID As Integer?
        Sub SetModifyIDFromDB(aModifyID As Integer?)
        Property Status As StatusType
        ''' <summary>
        ''' Status can be read and written, while OrderStatus is read-only; both use StatusType.
        ''' </summary>
        ReadOnly Property OrderStatus As StatusType
        Property ClientID As Integer
        Function isBuyOrCover() As Boolean
        Function SecurityType() As SecurityTypeEnum
        Function CanCancel() As Boolean
        Function CanModify() As Boolean
        Function IsActive() As Boolean
        Function NeedsLimit() As Boolean
        Function NeedsStop() As Boolean
        Function NeedsTrail() As Boolean
        Function NeedsOffset() As Boolean
        ''' <summary>
        ''' As the default property, it lets a caller index an IOrder directly by setting, as in
        ''' order(eOrderSetting.eRelLmt).
        ''' </summary>
        Default Property Settings(aID As eOrderSetting) As String
        ''' <summary>
        ''' IOrderRequest.OrderRequestTypeEnum has only eNew (0), so this property holds either
        ''' Nothing or eNew.
        ''' </summary>
        Property RequestType As IOrderRequest.OrderRequestTypeEnum?
        Property OCAColorStr As String
        Property OTAColorStr As String
        Property MQLTrigger As String
        Property DelayedAutoTrack As Boolean
        Function RelativePegOffsetSettings() As Massive.RelativePriceSettings
        Function RelativeTrailAmountSettings() As Massive.RelativePriceSettings
        Function RelativeLimitOffsetSettings() As Massive.RelativePriceSettings
        Function RelativeLimitSettings() As Massive.RelativePriceSettings
        Function RelativeStopSettings() As Massive.RelativePriceSettings
        Function RelativeQuantitySettings() As Massive.RelativeQuantitySettings
        Function Conditions() As Massive.OrderTriggerConditions
        Function ConditionsMQL() As String
        Sub PrepareToSerialize()
        Property MQLWorkID As Long?
        Property PegStartValue As Decimal?
        Function isMultilegOrder() As Boolean
        Function IsMixedPositionEffect() As Boolean
        Function FormatPriceToPrecision(aPrice As Decimal) As String
        Function RoundToPrecision(aVal As Decimal) As Decimal

    End Interface

    ''' <summary>
    ''' Declares only the request-type enum that IOrder.RequestType uses, and no members.
    ''' </summary>
    Public Interface IOrderRequest
        Enum OrderRequestTypeEnum
            eNew
        End Enum
    End Interface

End Namespace
