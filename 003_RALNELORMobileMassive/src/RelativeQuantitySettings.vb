' Converts a quantity rule into a share count for its owning Order. The rule is a fixed value, a
' percent of the position, a percent of buying power or cash, or a dollar amount. Callers use the
' Needs functions to decide which inputs to put in CalcQtyArgs, then call CalculateQuantity. It
' turns dollar amounts into shares through an estimated price with optional lot rounding, then
' adds RoundTo100PercentAdd. Setters notify the order only on a real change, while CopyFrom and
' FromSaveString write fields directly. ToSaveString and FromSaveString round-trip the settings
' through one XML element.
Option Explicit On

Imports System.Xml.Linq

Public Class RelativeQuantitySettings
  Public Enum eQuantityRelativeTo
    eValue = 0
    ePercentPosition = 1
    ePercentBuyPower = 2
    ePercentCash = 3
    eDollars = 4
  End Enum

  Private mRelativeTo As eQuantityRelativeTo = eQuantityRelativeTo.eValue
  Private mRelativePercent As Decimal = 100
  Private mRelativeDollars As Decimal = 0
  Private mEvenLots As Boolean = False
  Private mRoundDown As Boolean = False
  ''' <summary>
  ''' Nothing means no offset; otherwise it is added to every calculated quantity.
  ''' </summary>
  Private mRoundTo100PercentAdd As Decimal?
  Private mOrder As Order
  ''' <summary>
  ''' Holds the result of the last calculation before the RoundTo100PercentAdd offset is added.
  ''' </summary>
  Private mLastCalculatedQuantity As Decimal?

  Public Sub New(aOrder As Order)
    mOrder = aOrder
  End Sub

  ''' <summary>
  ''' Restores the field initializer values except mRoundTo100PercentAdd, which keeps whatever it
  ''' holds.
  ''' </summary>
  Private Sub SetDefaultValues()
    mRelativeTo = eQuantityRelativeTo.eValue
    mRelativePercent = 100
    mRelativeDollars = 0
    mEvenLots = False
    mRoundDown = False
  End Sub

  ''' <summary>
  ''' Leaves RoundTo100PercentAdd as it was, and raises no change on the order.
  ''' </summary>
  Public Sub CopyFrom(aRelSet As RelativeQuantitySettings)
    If aRelSet Is Nothing Then
      SetDefaultValues()
      Return
    End If
    mRelativeTo = aRelSet.mRelativeTo
    mRelativePercent = aRelSet.mRelativePercent
    mRelativeDollars = aRelSet.mRelativeDollars
    mEvenLots = aRelSet.mEvenLots
    mRoundDown = aRelSet.mRoundDown
  End Sub


  ''' <summary>
  ''' For example, 50 with ePercentCash gives "50% of cash", and a mode outside the enum gives an
  ''' empty string.
  ''' </summary>
  Public Function Description() As String
    Dim ret As String = ""
    Select Case mRelativeTo
      Case eQuantityRelativeTo.ePercentPosition
        ret = CStr(mRelativePercent) & "% of current position"
      Case eQuantityRelativeTo.ePercentBuyPower
        ret = CStr(mRelativePercent) & "% of current buying power"
      Case eQuantityRelativeTo.ePercentCash
        ret = CStr(mRelativePercent) & "% of cash"
      Case eQuantityRelativeTo.eDollars
        ret = "$" + DisplayUtils.formatLargeNumber(CDbl(mRelativeDollars), 2)
      Case eQuantityRelativeTo.eValue
        Return ""
    End Select
    Return ret
  End Function


  Public Property RelativeTo As eQuantityRelativeTo
    Get
      Return mRelativeTo
    End Get
    Set(value As eQuantityRelativeTo)
      ' Assigning the value already held raises nothing, so repeated assignments don't flood the
      ' order with change events.
      If (mRelativeTo <> value) Then
        mRelativeTo = value
        If mOrder IsNot Nothing Then
          mOrder.RaiseDataChanged(Order.eChangeType.eRelativeQuantitySettingsChanged)
        End If
      End If
    End Set
  End Property


  Public Property RelativePercent As Decimal
    Get
      Return mRelativePercent
    End Get
    Set(value As Decimal)
      If (mRelativePercent <> value) Then
        mRelativePercent = value
        If mOrder IsNot Nothing Then
          mOrder.RaiseDataChanged(Order.eChangeType.eRelativeQuantitySettingsChanged)
        End If
      End If
    End Set
  End Property


  Public Property RelativeDollars As Decimal
    Get
      Return mRelativeDollars
    End Get
    Set(value As Decimal)
      If (mRelativeDollars <> value) Then
        mRelativeDollars = value
        If mOrder IsNot Nothing Then
          mOrder.RaiseDataChanged(Order.eChangeType.eRelativeQuantitySettingsChanged)
        End If
      End If
    End Set
  End Property


  Public Property EvenLots As Boolean
    Get
      Return mEvenLots
    End Get
    Set(value As Boolean)
      If (mEvenLots <> value) Then
        mEvenLots = value
        If mOrder IsNot Nothing Then
          mOrder.RaiseDataChanged(Order.eChangeType.eRelativeQuantitySettingsChanged)
        End If
      End If
    End Set
  End Property


  Public Property RoundDown As Boolean
    Get
      Return mRoundDown
    End Get
    Set(value As Boolean)
      If (mRoundDown <> value) Then
        mRoundDown = value
        If mOrder IsNot Nothing Then
          mOrder.RaiseDataChanged(Order.eChangeType.eRelativeQuantitySettingsChanged)
        End If
      End If
    End Set
  End Property


  Public Property RoundTo100PercentAdd As Decimal?
    Get
      Return mRoundTo100PercentAdd
    End Get
    Set(value As Decimal?)
      ' Two Nothings count as equal, and OrElse stops before .Value is read on a Nothing side.
      If (mRoundTo100PercentAdd.HasValue <> value.HasValue OrElse (value.HasValue AndAlso value.Value <> mRoundTo100PercentAdd.Value)) Then
        mRoundTo100PercentAdd = value
        If mOrder IsNot Nothing Then
          mOrder.RaiseDataChanged(Order.eChangeType.eRelativeQuantitySettingsChanged)
        End If
      End If
    End Set
  End Property

  Public Function NeedsEstimatedPrice() As Boolean
    ' Each mode that goes through a dollar amount needs a price to turn dollars into shares, while
    ' eValue and position modes do not.
    Return ((mRelativeTo = eQuantityRelativeTo.ePercentBuyPower) OrElse (mRelativeTo = eQuantityRelativeTo.ePercentCash) OrElse (mRelativeTo = eQuantityRelativeTo.eDollars))
  End Function
  Public Function NeedsBuyingPower() As Boolean
    Return (mRelativeTo = eQuantityRelativeTo.ePercentBuyPower)
  End Function
  Public Function NeedsCash() As Boolean
    Return (mRelativeTo = eQuantityRelativeTo.ePercentCash)
  End Function
  Public Function NeedsPosition() As Boolean
    Return (mRelativeTo = eQuantityRelativeTo.ePercentPosition)
  End Function

  Public Function CalculateQuantity(Args As CalcQtyArgs) As Decimal?
    ' With VB's lifted arithmetic, a Nothing result stays Nothing even when an offset is set. A
    ' result of 150 with an offset of -3 returns 147.
    mLastCalculatedQuantity = CalculateQuantity_Imp(Args)
    If mRoundTo100PercentAdd.HasValue Then
      Return mLastCalculatedQuantity + mRoundTo100PercentAdd.Value
    End If
    Return mLastCalculatedQuantity
  End Function

  Private Function CalculateQuantity_Imp(Args As CalcQtyArgs) As Decimal?
    ' Nothing args give Nothing even in eValue mode.
    If Args Is Nothing Then Return Nothing
    Dim lDollars As Decimal? = Nothing
    Select Case mRelativeTo
      Case eQuantityRelativeTo.eValue
        Return mOrder.Quantity
      Case eQuantityRelativeTo.ePercentPosition
        ' The absolute size is used, so a short position of -250 at 33% gives floor(82.5) = 82. A
        ' missing or flat position gives 0 rather than Nothing.
        If Args.Pos IsNot Nothing AndAlso (Args.Pos.TotalQuantity <> 0) Then
          Dim lRetDec As Decimal = Decimal.Multiply(Decimal.Multiply(mRelativePercent, 0.01D), Math.Abs(Args.Pos.TotalQuantity))
          lRetDec = Math.Floor(lRetDec)
          Return lRetDec
        Else
          Return 0
        End If
      Case eQuantityRelativeTo.eDollars
        lDollars = mRelativeDollars
      Case eQuantityRelativeTo.ePercentCash
        lDollars = Args.Cash
      Case eQuantityRelativeTo.ePercentBuyPower
        lDollars = Args.BuyingPower
    End Select
    ' A missing cash or buying-power input, or a mode outside the enum, leaves lDollars as Nothing
    ' and returns Nothing.
    If lDollars IsNot Nothing Then
      If mRelativeTo <> eQuantityRelativeTo.eDollars Then
        ' Percent modes scale the amount, and eDollars uses its amount as is. For example, cash of
        ' 10,000 at 25% gives 2,500, which at a price of 12 is 208.33 and rounds to 208 shares.
        lDollars = Decimal.Multiply(Decimal.Multiply(lDollars.Value, mRelativePercent), 0.01D)
      End If
      If Args.EstimatedPrice.HasValue Then
        Return GetSharesForDollars(lDollars.Value, Args.EstimatedPrice.Value)
      End If
      Return Nothing
    End If
    Return Nothing
  End Function

  Private Function GetSharesForDollars(Dollars As Decimal, inLimit As Decimal) As Decimal
    Dim lLimit As Decimal = inLimit

    ' A zero price returns 0 before any division.
    If lLimit = 0 Then Return 0

    If mEvenLots Then
      ' CInt already rounds to the nearest whole share, half to even, so RoundDown then acts only
      ' on the lot step.
      Dim lRetVal As Decimal = CInt(Dollars / lLimit)
      ' At 100 shares or more it rounds to hundreds, otherwise to tens. For example, $9,000 at $60
      ' is 150, which becomes 200 with Math.Round's half-to-even (1.5 to 2) or 100 with RoundDown.
      ' Below 100, 45 becomes 40, and anything under 5 becomes 0.
      If lRetVal >= 100 Then
        If mRoundDown Then
          lRetVal = Math.Floor(lRetVal / 100D) * 100D
        Else
          lRetVal = Math.Round(lRetVal / 100D, 0) * 100D
        End If
      Else
        If mRoundDown Then
          lRetVal = Math.Floor(lRetVal / 10D) * 10D
        Else
          lRetVal = Math.Round(lRetVal / 10D, 0) * 10D
        End If
      End If
      Return lRetVal
    Else
      ' Without lots, 208.6 shares becomes 209, or 208 with RoundDown.
      Dim lRetVal As Decimal = Dollars / lLimit
      If mRoundDown Then
        lRetVal = Math.Floor(lRetVal)
      Else
        lRetVal = Math.Round(lRetVal, 0)
      End If
      Return lRetVal
    End If
  End Function

  ''' <summary>
  ''' Each field is read only by the modes that need it, as reported by the Needs functions, so the
  ''' others may stay Nothing.
  ''' </summary>
  Public Class CalcQtyArgs
    Public EstimatedPrice As Decimal?
    Public BuyingPower As Decimal?
    Public Cash As Decimal?
    Public Pos As Position
  End Class

  Public Function ToSaveString() As String
    Dim lRoot As New XElement("RelPSet")
    ' The mode is stored as its integer value. EL, RD and PAd are written only when set, and
    ' numbers use the current culture's format.
    lRoot.Add(New XAttribute("RT", CInt(mRelativeTo)))
    If mEvenLots Then lRoot.Add(New XAttribute("EL", "1"))
    If mRoundDown Then lRoot.Add(New XAttribute("RD", "1"))
    lRoot.Add(New XAttribute("RP", mRelativePercent.ToString))
    lRoot.Add(New XAttribute("Dol", mRelativeDollars.ToString))
    If mRoundTo100PercentAdd.HasValue Then lRoot.Add(New XAttribute("PAd", mRoundTo100PercentAdd.Value.ToString))
    Return lRoot.ToString
  End Function

  ''' <summary>
  ''' Fields are set directly, so no change notification is raised. An absent EL or RD turns its
  ''' flag off, as ToSaveString writes them only when set, and an absent PAd clears it. An empty
  ''' string resets to defaults but leaves RoundTo100PercentAdd. Malformed text throws from Parse.
  ''' </summary>
  Public Sub FromSaveString(dat As String)
    If String.IsNullOrEmpty(dat) Then
      SetDefaultValues()
      Return
    End If
    Dim lElem = XElement.Parse(dat)

    Dim lAttr = lElem.Attribute("RT")
    ' Without RT the current mode stays. An integer outside the enum is stored unchecked and then
    ' calculates to Nothing.
    If lAttr IsNot Nothing Then mRelativeTo = CType(Integer.Parse(lAttr.Value), eQuantityRelativeTo)

    lAttr = lElem.Attribute("EL")
    mEvenLots = lAttr IsNot Nothing

    lAttr = lElem.Attribute("RD")
    mRoundDown = lAttr IsNot Nothing

    lAttr = lElem.Attribute("RP")
    ' A missing RP or Dol keeps the current value rather than resetting it, unlike EL, RD and PAd.
    If lAttr IsNot Nothing Then mRelativePercent = Decimal.Parse(lAttr.Value)

    lAttr = lElem.Attribute("Dol")
    If lAttr IsNot Nothing Then mRelativeDollars = Decimal.Parse(lAttr.Value)

    lAttr = lElem.Attribute("PAd")
    If lAttr IsNot Nothing Then
      mRoundTo100PercentAdd = Decimal.Parse(lAttr.Value)
    Else
      mRoundTo100PercentAdd = Nothing
    End If

  End Sub
End Class
