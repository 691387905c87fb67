''' <summary>
''' Declares the properties of one fill record: its quantity and price, the running total and
''' average price, what remains, the trade time, optional cancel and correction times, identifiers,
''' commission, realized profit or loss, and yield.
''' </summary>
Public Interface ISharesTraded

  Property Filled As Decimal
  Property FilledPrice As Decimal
  Property TotalFilled As Decimal
  Property AveragePrice As Decimal
  Property Remaining As Decimal
  Property Traded As Date

  Property Cancelled As Date?
  Property Corrected As Date?

  Property OrderID As Int64
  Property SymbolID As Integer

  Property EventID As String
  Property AccountID As Integer
  Property CommisionCurrency As String

  Property Commision As Decimal?
  Property RelizedProfitLoss As Decimal?
  Property aYield As Decimal?
  Property YieldRedemptionDate As Date?

End Interface
