' An order record that holds one trading order's fields and answers what its type, security type
' and status allow. It also keeps extra values as strings in a dictionary keyed by setting ID.
' Relative price, relative quantity and trigger-condition objects are built lazily from those
' strings and written back by BeforeToBytes, which toBytes runs first, so the dictionary is how
' they travel in binary form. fromBytes and toBytes share one field order for format 6, and the
' save-string methods wrap those bytes as Base64 in an XML attribute. CopyFrom reuses that round
' trip, and a separate reader and writer handle format 5.
Imports System.Xml.Linq
Imports System.IO
Imports System.Runtime.Serialization
Imports RALNELOR.Utils.Cache.Externals
Imports RALNELOR.Mobile.Interfaces
Imports OrderTypeEnum = RALNELOR.Mobile.Interfaces.IOrder.OrderTypeEnum
Imports StatusType = RALNELOR.Mobile.Interfaces.IOrder.StatusType
Imports eOrderSetting = RALNELOR.Mobile.Interfaces.IOrder.eOrderSetting

''' <summary>
''' Instances are created through NewOrder, since the parameterless constructor is marked Obsolete
''' with the error flag set and fails at compile time. Members outside the byte format, such as
''' Version, ClientID and the Attach values, are not carried by toBytes, CopyFrom or the save
''' strings.
''' </summary>
Public Class Order
    Implements IOrder
    Implements IFromToBytes


    ''' <summary>
    ''' NewOrder stamps this value into Version; toBytes writes its own format byte and does not
    ''' read this constant.
    ''' </summary>
    Public Const CURRENT_VERSION As Byte = 2
    ''' <summary>
    ''' Backing field shared by Status and the read-only OrderStatus, so both always report the same
    ''' value.
    ''' </summary>
    Private mOrderStatus As StatusType
    ''' <summary>
    ''' Starts False and can only move to True through the isStopTriggered setter.
    ''' </summary>
    Private _StopTriggered As Boolean = False
    Public Property AccountID As Integer Implements IOrder.AccountID
        Get
            Return _AccountID
        End Get
        Set(value As Integer)
            _AccountID = value
        End Set
    End Property
    Private _AccountID As Integer
    Public Property BFCID As Integer Implements IOrder.BFCID
        Get
            Return _symbolID
        End Get
        Set(value As Integer)
            _symbolID = value
        End Set
    End Property
    Private _symbolID As Integer
    Public Property Side As IOrder.OrderSide Implements IOrder.Side
        Get
            Return _Side
        End Get
        Set(value As IOrder.OrderSide)
            _Side = value
        End Set
    End Property
    Private _Side As IOrder.OrderSide
    ''' <summary>
    ''' The order type drives NeedsLimit, NeedsStop, NeedsTrail, NeedsOffset, CanModify, IsAutoTrack
    ''' and ValueRelativeTo.
    ''' </summary>
    Public Property OrdrType As OrderTypeEnum Implements IOrder.OrdrType
        Get
            Return _OrdrType
        End Get
        Set(value As OrderTypeEnum)
            _OrdrType = value
        End Set
    End Property
    Private _OrdrType As OrderTypeEnum
    Public Property Quantity As Decimal Implements IOrder.Quantity
        Get
            Return _Quantity
        End Get
        Set(value As Decimal)
            _Quantity = value
        End Set
    End Property
    Private _Quantity As Decimal
    Public Property StopPrice As Decimal Implements IOrder.StopPrice
        Get
            Return _StopPrice
        End Get
        Set(value As Decimal)
            _StopPrice = value
        End Set
    End Property
    Private _StopPrice As Decimal
    Public Property TimeInForce As IOrder.TIFEnum Implements IOrder.TimeInForce
        Get
            Return _TimeInForce
        End Get
        Set(value As IOrder.TIFEnum)
            _TimeInForce = value
        End Set
    End Property
    Private _TimeInForce As IOrder.TIFEnum
    Public Property LimitPrice As Decimal Implements IOrder.LimitPrice
        Get
            Return _LimitPrice
        End Get
        Set(value As Decimal)
            _LimitPrice = value
        End Set
    End Property
    Private _LimitPrice As Decimal
    ''' <summary>
    ''' Defaults to the UTC clock at construction; fromBytes replaces it with a DateTime built from
    ''' stored ticks, whose Kind is Unspecified.
    ''' </summary>
    Public Property ClientTimeUTC As Date = Date.UtcNow Implements IOrder.ClientTimeUTC
    Public Property ContactID As Integer Implements IOrder.ContactID
    ''' <summary>
    ''' DoInitVariables fills this from the local clock, and the byte format keeps it as ticks only,
    ''' without the Kind.
    ''' </summary>
    Public Property CreateDate As Date Implements IOrder.CreateDate
    Public Property LastStatusDate As Date Implements IOrder.LastStatusDate
    Public Property AllowAfterHours As Boolean = False Implements IOrder.AllowAfterHours
    Public Property Source As String = "TC2000" Implements IOrder.Source
    Public Property CancelDate As Date Implements IOrder.CancelDate
    Public Property OneCancelsAllGroup As String Implements IOrder.OneCancelsAllGroup
    Public Property OrderID As Long Implements IOrder.OrderID
    Public Property ParentDBOrderID As Long Implements IOrder.ParentDBOrderID
    Public Property PegDifference As Decimal Implements IOrder.PegDifference
    Public Property UnsupportedOrderDesc As String Implements IOrder.UnsupportedOrderDesc
    Public Property Symbol As String Implements IOrder.Symbol
    Public Property SecurityTypeRaw As String Implements IOrder.SecurityTypeRaw
    Public Property LimitOffset As Decimal Implements IOrder.LimitOffset
    Public Property Currency As String Implements IOrder.Currency


    Public Property Version As Byte Implements IOrder.Version
    Public Property TrailingAmount As Decimal Implements IOrder.TrailingAmount
    Public Property TrailingStopTriggerPrice As Decimal? Implements IOrder.TrailingStopTriggerPrice
    Public Property TrailingType As IOrder.TrailingTypeEnum = IOrder.TrailingTypeEnum.AbsoluteAmount Implements IOrder.TrailingType
    Public Property MaxFloor As Decimal? = Nothing Implements IOrder.MaxFloor
    Public Property LimitDiscretionOffset As Decimal? Implements IOrder.LimitDiscretionOffset
    Public Property CashOrderQty As Decimal? Implements IOrder.CashOrderQty


    Public Property ExchangeDestination As String = "SMART" Implements IOrder.ExchangeDestination
    Public Property WorkingExchange As String Implements IOrder.WorkingExchange

    ''' <summary>
    ''' Starts as an empty list. fromBytes clears and refills it only when the stream still holds a
    ''' leg section, so a buffer without one keeps the current legs.
    ''' </summary>
    Public Property Legs As List(Of OrderLeg) = New List(Of OrderLeg) Implements IOrder.Legs

    ''' <summary>
    ''' Holding exactly ConditionalOrderEffectiveTime marks an order that waits for conditions;
    ''' fromBytes resets this to Nothing before reading its section.
    ''' </summary>
    Public Property EffectiveTime As Date? Implements IOrder.EffectiveTime


    Public Property ClearingFirmOrderID As String Implements IOrder.ClearingFirmOrderID


    ''' <summary>
    ''' This is the local Order Entry time.  It is different than CreateDate which is the time the order
    ''' is created on the server
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CreatedUTCFormat() As String

        Get
            ' ToUniversalTime treats a Local or Unspecified Kind as local time, so a CreateDate
            ' loaded by fromBytes is shifted by the machine's UTC offset before formatting to
            ' whole seconds with a literal Z.
            Return CreateDate.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ")
        End Get
    End Property

    ''' <summary>
    ''' This is the local last status.  It is different than LastStatusDate which is the time the order
    ''' status changed on the server
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastStatusUTCFormat() As String
        Get
            ' Same conversion as CreatedUTCFormat: a value with Unspecified Kind after fromBytes
            ' is taken as local time.
            Return LastStatusDate.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ")
        End Get
    End Property

    Public Property isStopTriggered As Boolean Implements IOrder.isStopTriggered
        Get
            Return _StopTriggered
        End Get
        Set(value As Boolean)
            ' Latching setter: once the flag is True, assigning False is ignored, so neither
            ' callers nor fromBytes, which assigns through this property, can clear it on the same
            ' instance.
            If Not _StopTriggered Then _StopTriggered = value
        End Set
    End Property


    Public Property AllOrNone As Boolean = False Implements IOrder.allOrNone

    ''' <summary>
    ''' Each extra order value is kept as a string under the integer of an eOrderSetting. Through
    ''' the Settings setter a present key always holds a non-empty string, because empty values
    ''' remove the key instead.
    ''' </summary>
    Public Property SettingsBYID As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) Implements IOrder.SettingsBYID

    ''' <summary>
    ''' Changed only by SetModifyIDFromDB and by fromBytes; ModifyID itself has no setter.
    ''' </summary>
    Private mModifyID As Nullable(Of Integer) = Nothing
    Public ReadOnly Property ModifyID As Nullable(Of Integer) Implements IOrder.ModifyID
        Get
            Return mModifyID
        End Get
    End Property

    Public Sub SetModifyIDFromDB(aModifyID As Nullable(Of Integer)) Implements IOrder.SetModifyIDFromDB
        mModifyID = aModifyID
    End Sub

    ''' <summary>
    ''' IgnoreDataMember affects data-contract serialization only; toBytes still writes Status as an
    ''' Int32 and fromBytes restores it.
    ''' </summary>
    <IgnoreDataMember>
    Public Property Status As IOrder.StatusType Implements IOrder.Status
        Get
            Return mOrderStatus
        End Get
        Set(value As IOrder.StatusType)
            mOrderStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of the same field that Status sets.
    ''' </summary>
    Public ReadOnly Property OrderStatus As StatusType Implements IOrder.OrderStatus
        Get
            Return mOrderStatus
        End Get
    End Property

    Private _ClientID As Integer
    Public Property ClientID As Integer Implements IOrder.ClientID
        Get
            Return _ClientID
        End Get
        Set(value As Integer)
            _ClientID = value
        End Set
    End Property

    ''' <summary>
    ''' Stands in for the obsolete public constructor. It runs DoInitVariables through the private
    ''' constructor and then sets Version to CURRENT_VERSION, which the constructor does not do.
    ''' </summary>
    Public Shared Function NewOrder() As Order
        Dim lNewOrder = New Order(CURRENT_VERSION)
        lNewOrder.Version = CURRENT_VERSION
        Return lNewOrder
    End Function

    <Obsolete("Use Order.NewOrder", True)>
    Public Sub New()
        DoInitVariables()
    End Sub

    Private Sub New(ByVal aVersion As Byte)
        DoInitVariables()
    End Sub

    ''' <summary>
    ''' Defaults for a fresh order: common stock, US dollars, both dates from the local clock and
    ''' status Generated. A format 6 buffer loaded by fromBytes overwrites all of these.
    ''' </summary>
    Private Sub DoInitVariables()
        SecurityTypeRaw = "CS"
        Currency = "USD"
        CreateDate = Date.Now
        LastStatusDate = Date.Now
        Status = StatusType.Generated
    End Sub

    ''' <summary>
    ''' Copies by serializing aOrder with toBytes and loading the bytes with fromBytes. Only format
    ''' 6 fields come across, the cached settings objects are rebuilt from the copied strings, and
    ''' legs become new OrderLeg objects. Because toBytes runs BeforeToBytes, aOrder's own
    ''' SettingsBYID is refreshed as a side effect. A True isStopTriggered on this order stays True
    ''' even when aOrder's flag is False.
    ''' </summary>
    Public Sub CopyFrom(aOrder As Order)

        If aOrder.OrdrType = OrderTypeEnum.Market AndAlso OrdrType <> OrderTypeEnum.Market Then
            aOrder = aOrder
        End If

        Me.fromBytes(aOrder.toBytes())
    End Sub

    ''' <summary>
    ''' Cover counts as the buying side here, alongside Buy.
    ''' </summary>
    Public Function isBuyOrCover() As Boolean Implements IOrder.isBuyOrCover
        Return Side = IOrder.OrderSide.Buy OrElse Side = IOrder.OrderSide.Cover
    End Function
    ''' <summary>
    ''' Maps the raw code case-insensitively: "mleg" becomes "MLEG" and yields Options, the same as
    ''' "OPT". An empty string counts as Stock, and any unlisted code gives Unsupported.
    ''' SecurityTypeRaw must not be Nothing, since ToUpper is called on it.
    ''' </summary>
    Public Function SecurityType() As IOrder.SecurityTypeEnum Implements IOrder.SecurityType
        Select Case SecurityTypeRaw.ToUpper
            Case "MF", "FUND"
                Return IOrder.SecurityTypeEnum.MutualFunds
            Case "CS"
                Return IOrder.SecurityTypeEnum.Stock
            Case "FOR"
                Return IOrder.SecurityTypeEnum.Forex
            Case "OPT"
                Return IOrder.SecurityTypeEnum.Options
            Case "FUT"
                Return IOrder.SecurityTypeEnum.Futures
            Case "MULTILEG", "MLEG"
                Return IOrder.SecurityTypeEnum.Options
            Case "PS"
                Return IOrder.SecurityTypeEnum.PreferredStock
            Case ""
                Return IOrder.SecurityTypeEnum.Stock
        End Select
        Return IOrder.SecurityTypeEnum.Unsupported
    End Function
    ''' <summary>
    ''' Accepts the same eight statuses that IsActive treats as active; any other status returns
    ''' False.
    ''' </summary>
    Public Function CanCancel() As Boolean Implements IOrder.CanCancel
        Select Case Status
            Case StatusType.Generated, StatusType.Submitted, StatusType.PartialFill, StatusType.Replaced, StatusType.PendingNew, StatusType.Restated, StatusType.PendingReplace, StatusType.WaitingForCondition
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Three gates come in order: a nonzero BFCID, an order type outside the two primary-peg types,
    ''' Unsupported and Liquidation, and a security type of Stock, Options or PreferredStock. Only
    ''' then is status checked, with a narrower set than CanCancel, so PendingNew, PendingReplace
    ''' and Restated are cancellable but not modifiable. Example: a Limit order with SecurityTypeRaw
    ''' "FUT" and status Submitted fails the security gate and returns False.
    ''' </summary>
    Public Function CanModify() As Boolean Implements IOrder.CanModify
        If BFCID = 0 Then Return False
        Select Case OrdrType
            Case OrderTypeEnum.RelaviteOrderPrimaryPeg, OrderTypeEnum.RelaviteOrderPrimaryPegLimit, OrderTypeEnum.Unsupported, OrderTypeEnum.Liquidation
                Return False
        End Select
        Select Case SecurityType()
            Case IOrder.SecurityTypeEnum.Stock, IOrder.SecurityTypeEnum.Options, IOrder.SecurityTypeEnum.PreferredStock
                Select Case Status
                    Case StatusType.Generated, StatusType.Submitted, StatusType.PartialFill, StatusType.Replaced, StatusType.WaitingForCondition
                        Return True
                    Case Else
                        Return False
                End Select
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Any status not listed below leaves the starting value False.
    ''' </summary>
    Public Function IsActive() As Boolean Implements IOrder.IsActive
        Dim lReturnVal = False
        Select Case Status
            Case StatusType.Generated
                lReturnVal = True
            Case StatusType.PartialFill
                lReturnVal = True
            Case StatusType.PendingNew
                lReturnVal = True
            Case StatusType.PendingReplace
                lReturnVal = True
            Case StatusType.Replaced
                lReturnVal = True
            Case StatusType.Restated
                lReturnVal = True
            Case StatusType.Submitted
                lReturnVal = True
            Case StatusType.WaitingForCondition
                lReturnVal = True
        End Select
        Return lReturnVal
    End Function
    ''' <summary>
    ''' StopLimit is the only type for which both NeedsLimit and NeedsStop return True.
    ''' </summary>
    Public Function NeedsLimit() As Boolean Implements IOrder.NeedsLimit
        Select Case OrdrType
            Case OrderTypeEnum.Limit, OrderTypeEnum.MarketPegLimit, OrderTypeEnum.MidpointPegLimit, OrderTypeEnum.RelaviteOrderPrimaryPegLimit, OrderTypeEnum.StopLimit
                Return True
            Case Else
                Return False
        End Select
    End Function
    Public Function NeedsStop() As Boolean Implements IOrder.NeedsStop
        Select Case OrdrType
            Case OrderTypeEnum.Stop, OrderTypeEnum.StopLimit
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' TrailingStopLimit is not in the NeedsLimit list, so this set of checks does not ask for a
    ''' limit price on it.
    ''' </summary>
    Public Function NeedsTrail() As Boolean Implements IOrder.NeedsTrail
        Select Case OrdrType
            Case OrderTypeEnum.TrailingStop, OrderTypeEnum.TrailingStopLimit
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Every peg type needs an offset; the three peg types ending in Limit also return True from
    ''' NeedsLimit.
    ''' </summary>
    Public Function NeedsOffset() As Boolean Implements IOrder.NeedsOffset
        Select Case OrdrType
            Case OrderTypeEnum.MarketPeg, OrderTypeEnum.MarketPegLimit, OrderTypeEnum.MidpointPeg, OrderTypeEnum.MidpointPegLimit, OrderTypeEnum.RelaviteOrderPrimaryPeg, OrderTypeEnum.RelaviteOrderPrimaryPegLimit
                Return True
            Case Else
                Return False
        End Select
    End Function

#Region "Settings"
    ''' <summary>
    ''' Returns whether a value is set for the given settings ID
    ''' </summary>
    ''' <param name="aID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettingHasValue(aID As IOrder.eOrderSetting) As Boolean
        ' Values written through Settings never leave an empty string under a key. Values loaded
        ' by fromBytes are stored exactly as read.
        Return SettingsBYID.ContainsKey(aID)
    End Function

    ''' <summary>
    ''' Fetchs the String Valued related to the Order Setting Id passed by
    ''' </summary>
    ''' <param name="aID"> Setting of the Order to be extract information </param>
    ''' <returns>Value of the Order Setting related to </returns>
    ''' <remarks></remarks>
    <IgnoreDataMember>
    Default Public Property Settings(aID As IOrder.eOrderSetting) As String Implements IOrder.Settings
        Get
            Dim lKey = aID
            ' A missing key yields Nothing instead of the KeyNotFoundException a direct dictionary
            ' lookup would raise.
            If Not SettingsBYID.ContainsKey(lKey) Then
                Return Nothing
            End If
            Return SettingsBYID(lKey)
        End Get
        Set(value As String)
            Dim lKey = aID
            ' Empty and Nothing both remove the key, so writing "" and reading back gives Nothing,
            ' and SettingHasValue turns False.
            If String.IsNullOrEmpty(value) Then
                SettingsBYID.Remove(lKey)
            Else
                SettingsBYID(lKey) = value
            End If
        End Set
    End Property

    <IgnoreDataMember>
    Public Property RequestType As Nullable(Of IOrderRequest.OrderRequestTypeEnum) Implements IOrder.RequestType
        Get
            If SettingHasValue(eOrderSetting.eRequestTypeStr) Then
                ' The stored text must be the integer the setter writes, because Integer.Parse
                ' throws on anything else.
                Return CType(Integer.Parse(Me.Settings(eOrderSetting.eRequestTypeStr)), IOrderRequest.OrderRequestTypeEnum)
            End If
            Return Nothing
        End Get
        Set(value As Nullable(Of IOrderRequest.OrderRequestTypeEnum))
            If Not value.HasValue Then
                Me.Settings(eOrderSetting.eRequestTypeStr) = Nothing
            Else
                ' Stored as the enum's integer in text, so a member whose value is 2 is kept as
                ' "2".
                Me.Settings(eOrderSetting.eRequestTypeStr) = CInt(value.Value).ToString
            End If
        End Set
    End Property

    <IgnoreDataMember>
    Public Property OCAColorStr As String Implements IOrder.OCAColorStr
        Get
            ' Plain pass-through to the settings entry; empty input clears the key. OTAColorStr
            ' and MQLTrigger below follow the same pattern.
            If SettingHasValue(eOrderSetting.eOCAColorStr) Then
                Return Me.Settings(eOrderSetting.eOCAColorStr)
            End If
            Return Nothing
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                Me.Settings(eOrderSetting.eOCAColorStr) = Nothing
            Else
                Me.Settings(eOrderSetting.eOCAColorStr) = value
            End If
        End Set
    End Property

    <IgnoreDataMember>
    Public Property OTAColorStr As String Implements IOrder.OTAColorStr
        Get
            If SettingHasValue(eOrderSetting.eOTAColorStr) Then
                Return Me.Settings(eOrderSetting.eOTAColorStr)
            End If
            Return Nothing
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                Me.Settings(eOrderSetting.eOTAColorStr) = Nothing
            Else
                Me.Settings(eOrderSetting.eOTAColorStr) = value
            End If
        End Set
    End Property

    <IgnoreDataMember>
    Public Property MQLTrigger As String Implements IOrder.MQLTrigger
        Get
            If SettingHasValue(eOrderSetting.eMQLTrigger) Then
                Return Me.Settings(eOrderSetting.eMQLTrigger)
            End If
            Return Nothing
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                Me.Settings(eOrderSetting.eMQLTrigger) = Nothing
            Else
                Me.Settings(eOrderSetting.eMQLTrigger) = value
            End If
        End Set
    End Property

    <IgnoreDataMember>
    Public Property DelayedAutoTrack As Boolean Implements IOrder.DelayedAutoTrack
        Get
            ' Only True is stored, as the text of True.ToString. False removes the key, so absence
            ' and False read back the same, and Boolean.Parse sees only stored text.
            If SettingHasValue(eOrderSetting.eDelayedAutoTrack) Then
                Return Boolean.Parse(Me.Settings(eOrderSetting.eDelayedAutoTrack))
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                Me.Settings(eOrderSetting.eDelayedAutoTrack) = True.ToString
            Else
                Me.Settings(eOrderSetting.eDelayedAutoTrack) = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turns off automatic updating for both limit and stop relative settings. It then runs
    ''' BeforeToBytes so the change reaches SettingsBYID at once, without waiting for the next
    ''' toBytes.
    ''' </summary>
    Public Sub ClearAutoTrack()
        RelativeLimitSettings.UpdateType = RelativePriceSettings.eRelPriceUpdateType.eNone
        RelativeStopSettings.UpdateType = RelativePriceSettings.eRelPriceUpdateType.eNone
        BeforeToBytes()

    End Sub

#End Region

    ''' <summary>
    ''' Limit orders look at the limit settings, while Stop and StopLimit look at the stop settings,
    ''' building that lazy object if needed. Every other type returns False.
    ''' </summary>
    Public Function IsAutoTrack() As Boolean
        Select Case OrdrType
            Case IOrder.OrderTypeEnum.Limit
                Return RelativeLimitSettings.UpdateType <> RelativePriceSettings.eRelPriceUpdateType.eNone
            Case IOrder.OrderTypeEnum.StopLimit, IOrder.OrderTypeEnum.Stop
                Return RelativeStopSettings.UpdateType <> RelativePriceSettings.eRelPriceUpdateType.eNone

        End Select

        Return False
    End Function
    Public Function IsWaitingForConditions() As Boolean
        ' Needs both the sentinel EffectiveTime and a non-empty stored conditions string. This
        ' reads SettingsBYID, so conditions added to the Conditions object count only after
        ' BeforeToBytes has written them.
        If EffectiveTime.HasValue AndAlso EffectiveTime.Value = ConditionalOrderEffectiveTime Then
            Return Not String.IsNullOrEmpty(Settings(eOrderSetting.eConditions))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Market shares the limit settings with Limit, and StopLimit shares the stop settings with
    ''' Stop. For any other type the function reaches its end and returns Nothing.
    ''' </summary>
    Public Function ValueRelativeTo() As RelativePriceSettings

        Select Case OrdrType
            Case IOrder.OrderTypeEnum.Limit
                Return RelativeLimitSettings()
            Case IOrder.OrderTypeEnum.Market
                Return RelativeLimitSettings()
            Case IOrder.OrderTypeEnum.Stop
                Return RelativeStopSettings()
            Case IOrder.OrderTypeEnum.StopLimit
                Return RelativeStopSettings()
        End Select

    End Function

    ''' <summary>
    ''' One lock serves all lazy builders and the cache reset in fromBytes, so a reload cannot
    ''' interleave with building a cached object.
    ''' </summary>
    Private mSettingObjectSync As Object = New Object

    ''' <summary>
    ''' Double-checked build: the outer test skips the lock once the object exists, and the inner
    ''' test stops two threads that both saw Nothing from building it twice. The eRelPeg string is
    ''' parsed only on the first call; later direct edits to that string are not seen until
    ''' fromBytes clears the cache, and BeforeToBytes overwrites them with the object's state.
    ''' </summary>
    Public Function RelativePegOffsetSettings() As RelativePriceSettings Implements RALNELOR.Mobile.Interfaces.IOrder.RelativePegOffsetSettings
        If (m_dnu_RelativePegOffsetSettings Is Nothing) Then
            SyncLock mSettingObjectSync
                If (m_dnu_RelativePegOffsetSettings Is Nothing) Then
                    Dim lSettings As New RelativePriceSettings(Me, RelativePriceSettings.eRelativePriceTarget.ePegOffset)
                    lSettings.FromSaveString(Settings(eOrderSetting.eRelPeg))
                    m_dnu_RelativePegOffsetSettings = lSettings

                End If
            End SyncLock
        End If
        Return m_dnu_RelativePegOffsetSettings
    End Function
    ''' <summary>
    ''' Cached peg offset settings; Nothing means not yet built, or reset by fromBytes.
    ''' </summary>
    Private m_dnu_RelativePegOffsetSettings As RelativePriceSettings

    ''' <summary>
    ''' Same lazy pattern, parsed from the eRelTrail entry with target eTrailAmount.
    ''' </summary>
    Public Function RelativeTrailAmountSettings() As RelativePriceSettings Implements RALNELOR.Mobile.Interfaces.IOrder.RelativeTrailAmountSettings
        If (m_dnu_RelativeTrailAmountSettings Is Nothing) Then
            SyncLock mSettingObjectSync
                If (m_dnu_RelativeTrailAmountSettings Is Nothing) Then
                    Dim lSettings As New RelativePriceSettings(Me, RelativePriceSettings.eRelativePriceTarget.eTrailAmount)
                    lSettings.FromSaveString(Settings(eOrderSetting.eRelTrail))
                    m_dnu_RelativeTrailAmountSettings = lSettings

                End If
            End SyncLock
        End If
        Return m_dnu_RelativeTrailAmountSettings
    End Function
    Private m_dnu_RelativeTrailAmountSettings As RelativePriceSettings

    ''' <summary>
    ''' Same lazy pattern, parsed from the eRelLimitOffset entry with target eLimitOffset.
    ''' </summary>
    Public Function RelativeLimitOffsetSettings() As RelativePriceSettings Implements RALNELOR.Mobile.Interfaces.IOrder.RelativeLimitOffsetSettings
        If (m_dnu_RelativeLimitOffsetSettings Is Nothing) Then
            SyncLock mSettingObjectSync
                If (m_dnu_RelativeLimitOffsetSettings Is Nothing) Then
                    Dim lSettings As New RelativePriceSettings(Me, RelativePriceSettings.eRelativePriceTarget.eLimitOffset)
                    lSettings.FromSaveString(Settings(eOrderSetting.eRelLimitOffset))
                    m_dnu_RelativeLimitOffsetSettings = lSettings

                End If
            End SyncLock
        End If
        Return m_dnu_RelativeLimitOffsetSettings
    End Function
    Private m_dnu_RelativeLimitOffsetSettings As RelativePriceSettings

    ''' <summary>
    ''' Same lazy pattern, parsed from the eRelLmt entry with target eLimitPrice; IsAutoTrack,
    ''' ValueRelativeTo and the CopyLimit helpers all use this object.
    ''' </summary>
    Public Function RelativeLimitSettings() As RelativePriceSettings Implements RALNELOR.Mobile.Interfaces.IOrder.RelativeLimitSettings
        If (m_dnu_RelativeLimitSettings Is Nothing) Then
            SyncLock mSettingObjectSync
                If (m_dnu_RelativeLimitSettings Is Nothing) Then
                    Dim lSettings As New RelativePriceSettings(Me, RelativePriceSettings.eRelativePriceTarget.eLimitPrice)
                    lSettings.FromSaveString(Settings(eOrderSetting.eRelLmt))
                    m_dnu_RelativeLimitSettings = lSettings

                End If
            End SyncLock
        End If
        Return m_dnu_RelativeLimitSettings
    End Function
    Private m_dnu_RelativeLimitSettings As RelativePriceSettings

    Private mConditions As OrderTriggerConditions

    ''' <summary>
    ''' Same lazy pattern for the trigger conditions, parsed from the eConditions entry.
    ''' BeforeToBytes writes them back only when at least one condition is present.
    ''' </summary>
    Public Function Conditions() As OrderTriggerConditions Implements IOrder.Conditions
        If mConditions Is Nothing Then
            SyncLock mSettingObjectSync
                If mConditions Is Nothing Then
                    Dim lConditions As New OrderTriggerConditions(Me)
                    lConditions.FromSaveString(Settings(eOrderSetting.eConditions))
                    mConditions = lConditions
                End If
            End SyncLock

        End If
        Return mConditions
    End Function

    ''' <summary>
    ''' WGI-366, In order to generate orders visible without account ID in web orders table, conditions need to be able to be read from this string. 
    ''' </summary>
    Public Function ConditionsMQL() As String Implements IOrder.ConditionsMQL
        ' Returns the stored string, not the cached Conditions object, so edits to the conditions
        ' show here only after BeforeToBytes has run through toBytes, PrepareToSerialize or
        ' ClearAutoTrack.
        Return Me.Settings(eOrderSetting.eConditions)
    End Function
    ''' <summary>
    ''' Conditions are allowed only on a top-level order with ParentDBOrderID zero, no legs, and
    ''' type Limit or Market.
    ''' </summary>
    Public Function ConditionsAllowed() As Boolean
        If ParentDBOrderID <> 0 Then
            Return False
        End If
        If isMultileg() Then
            Return False
        End If
        Return OrdrType = OrderTypeEnum.Limit OrElse OrdrType = OrderTypeEnum.Market
    End Function
    ''' <summary>
    ''' Loads the limit settings saved under aFrom into the live RelativeLimitSettings. When
    ''' LastRelativeLimitSetting returns Nothing, as for eLastRelLimit with nothing saved, the live
    ''' settings stay unchanged.
    ''' </summary>
    Private Sub CopyLimitReltiveFrom(aFrom As IOrder.eOrderSetting)
        Dim lRelativeSettings As RelativePriceSettings = Me.LastRelativeLimitSetting(aFrom)
        If lRelativeSettings IsNot Nothing Then
            Me.RelativeLimitSettings.CopyFrom(lRelativeSettings)
        End If
    End Sub
    ''' <summary>
    ''' Snapshots the live limit settings into a new object and stores it under aTo. The setter
    ''' writes the save string of RelativeLimitSettings, which matches the snapshot because the
    ''' snapshot was just copied from it.
    ''' </summary>
    Private Sub CopyLimitReltiveTo(aTo As IOrder.eOrderSetting)
        Dim lNewSettings As New RelativePriceSettings(Me, RelativePriceSettings.eRelativePriceTarget.eLimitPrice)
        lNewSettings.CopyFrom(Me.RelativeLimitSettings())
        Me.LastRelativeLimitSetting(aTo) = lNewSettings
    End Sub

    ''' <summary>
    ''' Each read builds a fresh object with target eLimitPrice, parsed from the stored string when
    ''' one exists. With nothing stored, eLastRelLimit yields Nothing. eLastRelStopOffset gets
    ''' offset 0 from the stop price, and eLastRelPegOffset gets 0.05 from the peg max
    ''' increase/decrease, both in value mode. Any other key gets the constructor's defaults.
    ''' </summary>
    Private Property LastRelativeLimitSetting(aType As IOrder.eOrderSetting) As RelativePriceSettings
        Get
            Dim lData As String = Me.Settings(aType)
            Dim lSettings As RelativePriceSettings = New RelativePriceSettings(Me, RelativePriceSettings.eRelativePriceTarget.eLimitPrice)

            If lData IsNot Nothing Then
                lSettings.FromSaveString(lData)
            Else
                Select Case aType
                    Case IOrder.eOrderSetting.eLastRelLimit
                        Return Nothing
                    Case IOrder.eOrderSetting.eLastRelStopOffset
                        lSettings.RelativeTo = RelativePriceSettings.ePriceRelativeTo.eStopPrice
                        lSettings.RelativeOffset = 0D
                        lSettings.ValueMode = RelativePriceSettings.eRelPriceValMode.eValue
                    Case IOrder.eOrderSetting.eLastRelPegOffset
                        lSettings.RelativeTo = RelativePriceSettings.ePriceRelativeTo.ePegMaxIncreaseDecrease
                        lSettings.RelativeOffset = 0.05D
                        lSettings.ValueMode = RelativePriceSettings.eRelPriceValMode.eValue
                End Select
            End If
            Return lSettings
        End Get
        Set(value As RelativePriceSettings)
            ' Nothing clears the entry; otherwise the stored text comes from
            ' RelativeLimitSettings.ToSaveString.
            If value Is Nothing Then
                Me.Settings(aType) = Nothing
            Else
                Me.Settings(aType) = Me.RelativeLimitSettings.ToSaveString()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern, parsed from the eRelStop entry with target eStopPrice.
    ''' </summary>
    Public Function RelativeStopSettings() As RelativePriceSettings Implements RALNELOR.Mobile.Interfaces.IOrder.RelativeStopSettings
        If (m_dnu_RelativeStopSettings Is Nothing) Then
            SyncLock mSettingObjectSync
                If (m_dnu_RelativeStopSettings Is Nothing) Then
                    Dim lSettings As New RelativePriceSettings(Me, RelativePriceSettings.eRelativePriceTarget.eStopPrice)
                    lSettings.FromSaveString(Settings(eOrderSetting.eRelStop))
                    m_dnu_RelativeStopSettings = lSettings

                End If
            End SyncLock
        End If
        Return m_dnu_RelativeStopSettings
    End Function
    Private m_dnu_RelativeStopSettings As RelativePriceSettings

    ''' <summary>
    ''' Same lazy pattern for quantity, parsed from the eRelQty entry.
    ''' </summary>
    Public Function RelativeQuantitySettings() As RelativeQuantitySettings Implements RALNELOR.Mobile.Interfaces.IOrder.RelativeQuantitySettings
        If (m_dnu_RelativeQuantitySettings Is Nothing) Then
            SyncLock mSettingObjectSync
                If (m_dnu_RelativeQuantitySettings Is Nothing) Then
                    Dim lSettings As New RelativeQuantitySettings(Me)
                    lSettings.FromSaveString(Settings(eOrderSetting.eRelQty))
                    m_dnu_RelativeQuantitySettings = lSettings

                End If
            End SyncLock
        End If
        Return m_dnu_RelativeQuantitySettings
    End Function
    Private m_dnu_RelativeQuantitySettings As RelativeQuantitySettings


    ''' <summary>
    ''' Runs at the end of every fromBytes call, including when the version byte is not 6.
    ''' </summary>
    Private Sub AfterFromBytes()
    End Sub

    ''' <summary>
    ''' Public route to BeforeToBytes for callers that read SettingsBYID or serialize the order
    ''' outside toBytes and need the settings strings current first.
    ''' </summary>
    Public Sub PrepareToSerialize() Implements RALNELOR.Mobile.Interfaces.IOrder.PrepareToSerialize
        Me.BeforeToBytes()
    End Sub

    ''' <summary>
    ''' Pushes each cached object's save string back into SettingsBYID. Each accessor builds its
    ''' object if needed by parsing the current string, so untouched objects still rewrite their
    ''' strings in their own form. An empty save string removes the key through the Settings setter.
    ''' </summary>
    Private Sub BeforeToBytes()
        Dim lSetting As String
        lSetting = Me.RelativeLimitSettings.ToSaveString
        Settings(eOrderSetting.eRelLmt) = lSetting
        lSetting = Me.RelativeStopSettings.ToSaveString
        Settings(eOrderSetting.eRelStop) = lSetting
        lSetting = Me.RelativePegOffsetSettings.ToSaveString
        Settings(eOrderSetting.eRelPeg) = lSetting
        lSetting = Me.RelativeTrailAmountSettings.ToSaveString
        Settings(eOrderSetting.eRelTrail) = lSetting
        lSetting = Me.RelativeQuantitySettings.ToSaveString
        Settings(eOrderSetting.eRelQty) = lSetting
        lSetting = Me.RelativeLimitOffsetSettings.ToSaveString
        Settings(eOrderSetting.eRelLimitOffset) = lSetting

        Dim lConditions = Me.Conditions
        ' Conditions are kept only when at least one exists; an empty set removes the key, which
        ' keeps IsWaitingForConditions False.
        If lConditions.Count > 0 Then
            Settings(eOrderSetting.eConditions) = lConditions.ToSaveString()
        Else
            Settings(eOrderSetting.eConditions) = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Check to see if the order is linked to a MQL work ID.
    ''' If so then it will return the work ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <IgnoreDataMember>
    Public Property MQLWorkID As Long? Implements IOrder.MQLWorkID
        Get
            ' The setter stores plain digits, so Long.Parse reads back the same number; Nothing
            ' removes the key.
            If SettingHasValue(eOrderSetting.eMQLWorkID) Then
                Dim lWorkIDText As String
                lWorkIDText = Me.Settings(eOrderSetting.eMQLWorkID)

                Return Long.Parse(lWorkIDText)
            End If
            Return Nothing
        End Get
        Set(value As Long?)
            If Not value.HasValue Then
                Me.Settings(eOrderSetting.eMQLWorkID) = Nothing
            Else
                Me.Settings(eOrderSetting.eMQLWorkID) = value.ToString
            End If

        End Set
    End Property

    <IgnoreDataMember>
    Public Property PegStartValue As Decimal? Implements IOrder.PegStartValue
        Get
            If SettingHasValue(eOrderSetting.ePegStartVal) Then
                ' Decimal.ToString and Decimal.Parse both use the current culture, so text written
                ' under one decimal separator reads back correctly only under a culture with the
                ' same separator.
                Return Decimal.Parse(Me.Settings(eOrderSetting.ePegStartVal))
            End If
            Return Nothing
        End Get
        Set(value As Decimal?)
            If Not value.HasValue Then
                Me.Settings(eOrderSetting.ePegStartVal) = Nothing
            Else
                Me.Settings(eOrderSetting.ePegStartVal) = value.Value.ToString
            End If

        End Set
    End Property

    ''' <summary>
    ''' Instance event. OrderChanged below is Shared, so one handler sees changes from every Order
    ''' and gets the sender as aOrder.
    ''' </summary>
    Public Event DataChanged(aChange As eChangeType)
    Public Shared Event OrderChanged(aOrder As Order, aChange As Order.eChangeType)

    ''' <summary>
    ''' Raises the instance event, then the shared event, with eNotSpecified. Each raise has its own
    ''' Try, so a throwing handler of the first still lets the second fire. Once a handler throws,
    ''' later handlers on the same event are skipped, and the exception is discarded.
    ''' </summary>
    Public Sub RaiseDataChanged()
        Try
            RaiseEvent DataChanged(eChangeType.eNotSpecified)
        Catch ex As Exception

        End Try
        Try
            RaiseEvent OrderChanged(Me, eChangeType.eNotSpecified)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Same two raises with the caller's change kind.
    ''' </summary>
    Public Sub RaiseDataChanged(aChange As eChangeType)
        Try
            RaiseEvent DataChanged(aChange)
        Catch ex As Exception

        End Try
        Try
            RaiseEvent OrderChanged(Me, aChange)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts at eAll = 0 and each later member takes the next integer, so inserting a member
    ''' shifts the values of all members after it.
    ''' </summary>
    Enum eChangeType
        eAll = 0
        eNotSpecified
        eSide
        eSymbol
        eQuantity
        eOrderType
        eTrailAmount
        eTrailType
        ePegOffset
        eStop
        eLimit
        eTIF
        eOCA
        eAdvanced
        eEstimatedPrice
        eRelativeQuantitySettingsChanged
        eRelativeLimitSettingsChanged
        eRelativeStopSettingsChanged
        eRelativeTrailSettingsChanged
        eRelativePegOffsetSettingsChanged
        eRelativeSlidingLimitSettingsChanged
        eSlidingLimitMaxMin
        eTrailTriggerPrice
        eLimitOffset
        eRelativeLimitOffsetSettingsChanged
        ePegStartValue
        eOTA
        eConditionsChanged
    End Enum

    Public Function isMultileg() As Boolean Implements IOrder.isMultilegOrder
        ' A single leg already counts as multileg.
        Return Legs IsNot Nothing AndAlso Legs.Count > 0
    End Function
    ''' <summary>
    ''' Takes the first leg's position effect as reference and returns True at the first leg that
    ''' differs; effects A, A, B return True on the third leg. No legs, or all legs alike, give
    ''' False.
    ''' </summary>
    Public Function IsMixedPositionEffect() As Boolean Implements IOrder.IsMixedPositionEffect
        If Legs IsNot Nothing AndAlso Legs.Count > 0 Then
            Dim lCur As OrderLeg.ePositionEffect? = Nothing
            For Each lLeg In Legs
                If lCur Is Nothing Then
                    lCur = lLeg.PositionEffect
                Else
                    If lCur.Value <> lLeg.PositionEffect Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function

#Region "WGI-1652 Added for unifing eBroker and Massive in one single repository"

    ''' <summary>
    ''' These six values and their defaults, 10 for profit target, 5 for stop loss and 10 for
    ''' trailing stop, live only in memory. toBytes does not write them, so CopyFrom and the save
    ''' strings do not carry them.
    ''' </summary>
    <IgnoreDataMember>
    Public Property AttachProfitTargetOn As Boolean
        Get
            Return _AttachProfitTargetOn
        End Get
        Set(value As Boolean)
            _AttachProfitTargetOn = value
        End Set
    End Property
    Private _AttachProfitTargetOn As Boolean = False
    <IgnoreDataMember>
    Public Property AttachProfitTargetPercent As Decimal
        Get
            Return _AttachProfitTargetPercent
        End Get
        Set(value As Decimal)
            _AttachProfitTargetPercent = value
        End Set
    End Property
    Private _AttachProfitTargetPercent As Decimal = 10
    <IgnoreDataMember>
    Public Property AttachStopLossOn As Boolean
        Get
            Return _AttachStopLossOn
        End Get
        Set(value As Boolean)
            _AttachStopLossOn = value
        End Set
    End Property
    Private _AttachStopLossOn As Boolean = False
    <IgnoreDataMember>
    Public Property AttachStopLossPercent As Decimal
        Get
            Return _AttachStopLossPercent
        End Get
        Set(value As Decimal)
            _AttachStopLossPercent = value
        End Set
    End Property
    Private _AttachStopLossPercent As Decimal = 5
    <IgnoreDataMember>
    Public Property AttachTrailingOn As Boolean
        Get
            Return _AttachTrailingOn
        End Get
        Set(value As Boolean)
            _AttachTrailingOn = value
        End Set
    End Property
    Private _AttachTrailingOn As Boolean = False
    <IgnoreDataMember>
    Public Property AttachTrailingStopPercent As Decimal
        Get
            Return _AttachTrailingStopPercent
        End Get
        Set(value As Decimal)
            _AttachTrailingStopPercent = value
        End Set
    End Property
    Private _AttachTrailingStopPercent As Decimal = 10

#End Region


#Region "ToFromByte"
    ''' <summary>
    ''' Errors are passed on to the caller. If fromBytes throws partway through, the fields read
    ''' before the failure have already been overwritten, so the order can be left partly loaded.
    ''' </summary>
    Public Sub FromSaveString(dat As String)
        Try
            ' XElement.Parse throws on malformed XML and on Nothing.
            Dim el As XElement = XElement.Parse(dat)
            Me.FromSaveXML(el)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub FromSaveXML(xEl As XElement)
        Try
            ' A missing dat attribute leaves the order unchanged. Invalid Base64 throws.
            Dim dat = xEl.Attribute("dat")
            If dat IsNot Nothing Then
                Dim b = Convert.FromBase64String(dat.Value)
                Me.fromBytes(b)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Text form of ToSaveXML; passing it to FromSaveString restores the order's format 6 fields.
    ''' </summary>
    Public Function ToSaveString() As String
        Return ToSaveXML().ToString
    End Function

    Public Function ToSaveXML() As XElement
        ' FromSaveXML does not check the element name; only the dat attribute matters on reading.
        Dim lElement As New XElement("OrdTmp")
        lElement.Add(New XAttribute("dat", Convert.ToBase64String(Me.toBytes)))
        Return lElement
    End Function

    ''' <summary>
    ''' Reads format 6 only: any other first byte leaves every field as it was and just runs
    ''' AfterFromBytes. Fields must be read in exactly the order toBytes writes them. Enumerations
    ''' arrive as Int32 and are assigned back directly.
    ''' </summary>
    Public Sub fromBytes(bytes() As Byte) Implements IFromToBytes.fromBytes
        Using lStream As New MemoryStream(bytes)
            Using lReader As New BinaryReader(lStream)
                Dim lversion = lReader.ReadByte()
                If lversion = 6 Then
                    AccountID = lReader.ReadInt32
                    BFCID = lReader.ReadInt32
                    Side = lReader.ReadInt32
                    OrdrType = lReader.ReadInt32
                    Quantity = IOUtils.ReadDecimalSilverlight(lReader)
                    StopPrice = IOUtils.ReadDecimalSilverlight(lReader)
                    TimeInForce = lReader.ReadInt32
                    LimitPrice = IOUtils.ReadDecimalSilverlight(lReader)
                    ' Ticks keep the instant but not the Kind, so every date loaded here has Kind
                    ' Unspecified.
                    ClientTimeUTC = New DateTime(lReader.ReadInt64)
                    ContactID = lReader.ReadInt32
                    CreateDate = New DateTime(lReader.ReadInt64)
                    LastStatusDate = New DateTime(lReader.ReadInt64)
                    AllowAfterHours = lReader.ReadBoolean
                    Source = IOUtils.ReadStringNullable(lReader)
                    CancelDate = New DateTime(lReader.ReadInt64)
                    OneCancelsAllGroup = IOUtils.ReadStringNullable(lReader)
                    OrderID = lReader.ReadInt64
                    ParentDBOrderID = lReader.ReadInt64
                    PegDifference = IOUtils.ReadDecimalSilverlight(lReader)
                    UnsupportedOrderDesc = IOUtils.ReadStringNullable(lReader)
                    Symbol = IOUtils.ReadStringNullable(lReader)
                    SecurityTypeRaw = IOUtils.ReadStringNullable(lReader)
                    LimitOffset = IOUtils.ReadDecimalSilverlight(lReader)
                    Currency = IOUtils.ReadStringNullable(lReader)
                    TrailingAmount = IOUtils.ReadDecimalSilverlight(lReader)
                    TrailingType = lReader.ReadInt32
                    MaxFloor = IOUtils.ReadNullableDecimalSilverlight(lReader)
                    LimitDiscretionOffset = IOUtils.ReadNullableDecimalSilverlight(lReader)
                    Status = lReader.ReadInt32
                    ' Each later section is read only if bytes remain, so a shorter buffer still
                    ' loads. A missing section leaves that field's current value in place.
                    If lStream.Position < lStream.Length Then
                        CashOrderQty = IOUtils.ReadNullableDecimalSilverlight(lReader)
                    End If
                    If lStream.Position < lStream.Length Then
                        ExchangeDestination = IOUtils.ReadStringNullable(lReader)
                        AllOrNone = lReader.ReadBoolean()
                    End If

                    ' Three values that toBytes always writes as Nothing; they are read only to
                    ' move the stream past them and are then discarded.
                    If lStream.Position < lStream.Length Then
                        IOUtils.ReadStringNullable(lReader)
                        IOUtils.ReadLongNullable(lReader)
                        IOUtils.ReadStringNullable(lReader)
                    End If
                    ' The dictionary and every cached settings object are reset together under the
                    ' lock, so the next access to a relative settings object or Conditions
                    ' rebuilds from the newly loaded strings. The dictionary is cleared even when
                    ' the buffer ends before the settings section.
                    SyncLock mSettingObjectSync
                        SettingsBYID.Clear()
                        m_dnu_RelativePegOffsetSettings = Nothing
                        m_dnu_RelativeTrailAmountSettings = Nothing
                        m_dnu_RelativeLimitSettings = Nothing
                        m_dnu_RelativeStopSettings = Nothing
                        m_dnu_RelativeQuantitySettings = Nothing
                        m_dnu_RelativeLimitOffsetSettings = Nothing
                        mConditions = Nothing
                        If lStream.Position < lStream.Length Then
                            Dim lSettingCount = lReader.ReadInt32()
                            For i = 1 To lSettingCount
                                Dim lKey As Integer = lReader.ReadInt32
                                Dim lVal As String = IOUtils.ReadStringNullable(lReader)
                                ' Stored as read, without the empty-value removal of the Settings
                                ' setter.
                                SettingsBYID(lKey) = lVal
                            Next

                        End If

                    End SyncLock
                    If lStream.Position < lStream.Length Then
                        WorkingExchange = IOUtils.ReadStringNullable(lReader)
                        ' Assigned through the latching property, so a stored False cannot clear a
                        ' flag already True on this instance.
                        isStopTriggered = lReader.ReadBoolean
                    End If
                    If lStream.Position < lStream.Length Then
                        TrailingStopTriggerPrice = IOUtils.ReadNullableDecimalSilverlight(lReader)
                    End If
                    If lStream.Position < lStream.Length Then
                        ' Written to the backing field because ModifyID has no setter.
                        Me.mModifyID = IOUtils.ReadIntegerNullable(lReader)

                    End If


                    ' Each leg is length-prefixed, and exactly that many bytes go to
                    ' OrderLeg.fromBytes, so a leg's inner layout does not move the fields after
                    ' it.
                    If lStream.Position < lStream.Length Then
                        Dim lLegCount = lReader.ReadInt32
                        Me.Legs.Clear()
                        For i = 1 To lLegCount
                            Dim lLeg As OrderLeg = New OrderLeg
                            Dim llegLen = lReader.ReadInt32
                            Dim lLegBytes = lReader.ReadBytes(llegLen)
                            lLeg.fromBytes(lLegBytes)
                            Me.Legs.Add(lLeg)
                        Next
                    End If
                    ' Cleared first, so a buffer without this section, or with its flag False,
                    ' yields Nothing instead of keeping the old value.
                    EffectiveTime = Nothing
                    If lStream.Position < lStream.Length AndAlso lReader.ReadBoolean Then
                        EffectiveTime = New Date(lReader.ReadInt64)
                    End If
                End If
                AfterFromBytes()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Always writes every section, so fromBytes reads a buffer from here to its end. BeforeToBytes
    ''' must run before SettingsBYID.Count is written, because it adds and removes keys and running
    ''' it later would make the count disagree with the pairs that follow.
    ''' </summary>
    Public Function toBytes() As Byte() Implements IFromToBytes.toBytes
        Dim lBuff() As Byte

        Using lStream As New MemoryStream
            Using lWriter As New BinaryWriter(lStream)
                BeforeToBytes()
                ' The only format byte fromBytes accepts.
                lWriter.Write(CByte(6))
                lWriter.Write(AccountID)
                lWriter.Write(BFCID)
                lWriter.Write(Side)
                lWriter.Write(OrdrType)
                IOUtils.WriteDecimalSilverlight(Quantity, lWriter)
                IOUtils.WriteDecimalSilverlight(StopPrice, lWriter)
                lWriter.Write(TimeInForce)
                IOUtils.WriteDecimalSilverlight(LimitPrice, lWriter)
                lWriter.Write(ClientTimeUTC.Ticks)
                lWriter.Write(ContactID)
                lWriter.Write(CreateDate.Ticks)
                lWriter.Write(LastStatusDate.Ticks)
                lWriter.Write(AllowAfterHours)
                IOUtils.WriteStringNullable(Source, lWriter)
                lWriter.Write(CancelDate.Ticks)
                IOUtils.WriteStringNullable(OneCancelsAllGroup, lWriter)
                lWriter.Write(OrderID)
                lWriter.Write(ParentDBOrderID)
                IOUtils.WriteDecimalSilverlight(PegDifference, lWriter)
                IOUtils.WriteStringNullable(UnsupportedOrderDesc, lWriter)
                IOUtils.WriteStringNullable(Symbol, lWriter)
                IOUtils.WriteStringNullable(SecurityTypeRaw, lWriter)
                IOUtils.WriteDecimalSilverlight(LimitOffset, lWriter)
                IOUtils.WriteStringNullable(Currency, lWriter)
                IOUtils.WriteDecimalSilverlight(TrailingAmount, lWriter)
                lWriter.Write(TrailingType)
                IOUtils.WriteNullableDecimalSilverlight(MaxFloor, lWriter)
                IOUtils.WriteNullableDecimalSilverlight(LimitDiscretionOffset, lWriter)
                lWriter.Write(Status)
                IOUtils.WriteNullableDecimalSilverlight(CashOrderQty, lWriter)
                IOUtils.WriteStringNullable(ExchangeDestination, lWriter)
                lWriter.Write(AllOrNone)

                ' These three placeholders pair with the discarded reads in fromBytes; dropping
                ' them would shift every later field.
                IOUtils.WriteStringNullable(Nothing, lWriter)
                IOUtils.WriteLongNullable(Nothing, lWriter)
                IOUtils.WriteStringNullable(Nothing, lWriter)

                lWriter.Write(SettingsBYID.Count)
                ' Pairs follow the dictionary's enumeration order; fromBytes reinserts them by
                ' key, so their order does not matter.
                For Each lKey In SettingsBYID.Keys
                    lWriter.Write(lKey)
                    IOUtils.WriteStringNullable(SettingsBYID(lKey), lWriter)
                Next
                IOUtils.WriteStringNullable(WorkingExchange, lWriter)
                lWriter.Write(isStopTriggered)
                IOUtils.WriteNullableDecimalSilverlight(TrailingStopTriggerPrice, lWriter)
                IOUtils.WriteIntegerNullable(mModifyID, lWriter)
                ' The leg count comes first, then each leg's byte length and bytes, matching the
                ' length-prefixed read.
                lWriter.Write(Legs.Count)
                For Each lLeg In Legs
                    Dim lLegBytes() = lLeg.toBytes
                    lWriter.Write(lLegBytes.Length)
                    lWriter.Write(lLegBytes)
                Next

                ' A flag byte, followed by ticks only when a value is set.
                lWriter.Write(EffectiveTime.HasValue)
                If EffectiveTime.HasValue Then
                    lWriter.Write(EffectiveTime.Value.Ticks)
                End If
                lBuff = lStream.ToArray()

            End Using
        End Using
        Return lBuff
    End Function

    ''' <summary>
    ''' Reads format 5, whose order differs from format 6: OrderID comes first and Status comes
    ''' before the prices. Any other first byte leaves the order unchanged, and no settings, legs or
    ''' later fields are read.
    ''' </summary>
    Public Sub fromBytesOldVersion(bytes() As Byte)
        Using lStream As New MemoryStream(bytes)
            Using lReader As New BinaryReader(lStream)
                Dim lversion = lReader.ReadByte()
                If lversion = 5 Then

                    OrderID = lReader.ReadInt64
                    AccountID = lReader.ReadInt32
                    BFCID = lReader.ReadInt32
                    Side = lReader.ReadInt32
                    OrdrType = lReader.ReadInt32
                    Quantity = IOUtils.ReadDecimalSilverlight(lReader)
                    Status = lReader.ReadInt32
                    LimitPrice = IOUtils.ReadDecimalSilverlight(lReader)
                    TimeInForce = lReader.ReadInt32
                    ' One more price follows by order type. Stop and StopLimit read StopPrice; all
                    ' other types read LimitPrice again, over the value just read. A StopLimit
                    ' order therefore takes its limit from the first price and its stop from this
                    ' one.
                    Select Case OrdrType
                        Case OrderTypeEnum.Limit
                            LimitPrice = IOUtils.ReadDecimalSilverlight(lReader)
                        Case OrderTypeEnum.Stop
                            StopPrice = IOUtils.ReadDecimalSilverlight(lReader)
                        Case OrderTypeEnum.StopLimit
                            StopPrice = IOUtils.ReadDecimalSilverlight(lReader)
                        Case Else
                            LimitPrice = IOUtils.ReadDecimalSilverlight(lReader)
                    End Select
                    ClientTimeUTC = New Date(lReader.ReadInt64)
                    CreateDate = New Date(lReader.ReadInt64)
                    LastStatusDate = New Date(lReader.ReadInt64)
                    AllowAfterHours = lReader.ReadBoolean
                    ContactID = lReader.ReadInt32
                    ' ReadString expects the length-prefixed string from
                    ' BinaryWriter.Write(String), which toBytesOldVersion uses, rather than the
                    ' nullable helper of format 6.
                    Source = lReader.ReadString
                    CancelDate = New Date(lReader.ReadInt64)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes format 5 in the order fromBytesOldVersion reads, including the type-dependent second
    ''' price. Source must not be Nothing here, since BinaryWriter.Write(String) throws
    ''' ArgumentNullException for it.
    ''' </summary>
    Public Function toBytesOldVersion() As Byte()
        Dim lBuff() As Byte

        Using lStream As New MemoryStream
            Using lWriter As New BinaryWriter(lStream)
                lWriter.Write(CByte(5))
                lWriter.Write(OrderID)
                lWriter.Write(AccountID)
                lWriter.Write(BFCID)
                lWriter.Write(Side)
                lWriter.Write(OrdrType)
                IOUtils.WriteDecimalSilverlight(Quantity, lWriter)
                lWriter.Write(Status)
                IOUtils.WriteDecimalSilverlight(LimitPrice, lWriter)
                lWriter.Write(TimeInForce)
                Select Case OrdrType
                    Case OrderTypeEnum.Limit
                        IOUtils.WriteDecimalSilverlight(LimitPrice, lWriter)
                    Case OrderTypeEnum.Stop
                        IOUtils.WriteDecimalSilverlight(StopPrice, lWriter)
                    Case OrderTypeEnum.StopLimit
                        IOUtils.WriteDecimalSilverlight(StopPrice, lWriter)
                    Case Else
                        IOUtils.WriteDecimalSilverlight(LimitPrice, lWriter)
                End Select
                lWriter.Write(ClientTimeUTC.Ticks)
                lWriter.Write(CreateDate.Ticks)
                lWriter.Write(LastStatusDate.Ticks)
                lWriter.Write(AllowAfterHours)
                lWriter.Write(ContactID)
                lWriter.Write(Source)
                lWriter.Write(CancelDate.Ticks)
                lBuff = lStream.ToArray()
            End Using
        End Using
        Return lBuff
    End Function

    ''' <summary>
    ''' One-line summary. A ModifyID of Nothing formats as empty text, and any exception while
    ''' formatting gives an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim lStr As String

        Try
            lStr = String.Format("ACC:{0} BFC:{1} Sym:{2} Side:{3} Type:{4} Limit:{5} Stop:{6} TIF:{7} Status:{8} ID:{9} Mod:{10} CID:{11}", Me.AccountID,
                                 Me.BFCID, Me.Symbol, Me.Side.ToString, Me.OrdrType.ToString, Me.LimitPrice, Me.StopPrice, Me.TimeInForce.ToString(), Me.Status.ToString(), Me.OrderID, Me.ModifyID, Me.ContactID)
        Catch ex As Exception
            lStr = ""
        End Try
        Return lStr
    End Function

    Public Function FullDescriptionShort() As String

    End Function
#End Region

    ''' <summary>
    ''' Delegates to the shared form, which always asks DisplayUtils.formatLargeNumber for 2
    ''' decimals, whatever order is passed.
    ''' </summary>
    Public Function FormatPriceToPrecision(ByVal aPrice As Decimal) As String Implements IOrder.FormatPriceToPrecision
        Return FormatPriceToPrecision(aPrice, Me)
    End Function

    Public Shared Function FormatPriceToPrecision(ByVal aPrice As Decimal, ByVal aOrder As Order) As String
        Return DisplayUtils.formatLargeNumber(CDbl(aPrice), 2)
    End Function

    Public Function RoundToPrecision(ByVal aVal As Decimal) As Decimal Implements IOrder.RoundToPrecision
        Return RoundToPrecision(aVal, Me)
    End Function

    ''' <summary>
    ''' Math.Round on a Decimal to 2 places rounds halves to even: 1.005 gives 1.00, 1.015 gives
    ''' 1.02 and 1.025 gives 1.02. The order argument does not change the place count.
    ''' </summary>
    Public Shared Function RoundToPrecision(ByVal aVal As Decimal, ByVal aOrder As Order) As Decimal
        Return System.Math.Round(aVal, 2)
    End Function

    ''' <summary>
    ''' Sentinel EffectiveTime value; only an exact match counts in IsWaitingForConditions.
    ''' </summary>
    Public Const ConditionalOrderEffectiveTime As Date = #7/3/2037 10:37:37 AM#

End Class
