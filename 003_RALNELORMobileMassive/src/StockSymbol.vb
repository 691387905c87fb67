' Carries a listed stock's numeric ID, ticker, company name and exchange for data contract
' serialization under one-letter member names.
Imports System.Runtime.Serialization

<DataContract()>
Public Class StockSymbol
    Public Sub New()

    End Sub

    <DataMember(Name:="I")>
    Public Property ID As Integer

    <DataMember(Name:="S")>
    Public Property Symbol As String

    <DataMember(Name:="C")>
    Public Property CompanyName As String

    <DataMember(Name:="E")>
    Public Property Exch As String
End Class
