' Defines an order leg that turns itself into a compact binary record and back, and a holder for
' trigger conditions kept as XML elements. fromBytes reads the fields in the same order toBytes
' writes them: id, side as Int32, ratio through IOUtils, then the position-effect byte. The
' conditions holder loads from and saves to a single string wrapped in a Conds element.
Imports System.IO

''' <summary>
''' Easy way to create a Leg for IOrder
''' </summary>
Public Class OrderLeg
    Implements IFromToBytes
    Public Enum ePositionEffect As Byte
        eToOpen = 0
        eToClose = 1
    End Enum

    Public Property BFCID As Integer
    Public Property Side As IOrder.OrderSide
    Public Property RatioQuantity As Decimal = 1
    Public Property PositionEffect As ePositionEffect = ePositionEffect.eToOpen
    Public Function IsBuyOrCover() As Boolean
        ' Only Buy and Cover count as buying-direction sides; every other side returns False.
        Return (Me.Side = IOrder.OrderSide.Buy) OrElse (Me.Side = IOrder.OrderSide.Cover)
    End Function


    Public Sub fromBytes(bytes() As Byte) Implements IFromToBytes.fromBytes
        Using ms As New MemoryStream(bytes)
            Using ad As New BinaryReader(ms)
                Me.BFCID = ad.ReadInt32
                Me.Side = CType(ad.ReadInt32, IOrder.OrderSide)
                Me.RatioQuantity = IOUtils.ReadDecimal(ad)
                ' The position-effect byte is optional on read: a buffer that ends after the ratio
                ' keeps the current value, eToOpen unless set earlier.
                If ms.Position < ms.Length Then
                    Me.PositionEffect = CType(ad.ReadByte, ePositionEffect) 'TOPEN default value
                End If
            End Using
        End Using
    End Sub

    Public Function toBytes() As Byte() Implements IFromToBytes.toBytes
        Using ms As New MemoryStream
            Using ad As New BinaryWriter(ms)
                ad.Write(Me.BFCID)
                ad.Write(CInt(Me.Side))
                IOUtils.WriteDecimal(Me.RatioQuantity, ad)
                ' Always written, so output from toBytes always carries the optional byte.
                ad.Write(CByte(Me.PositionEffect))
                Return ms.ToArray
            End Using
        End Using
    End Function
End Class

Public Class OrderTriggerConditions
    Private mOwner As Order
    Public ConditionXMLs As New List(Of XElement)

    Sub New(Owner As Order)
        Me.mOwner = Owner
    End Sub
    ''' <summary>
    ''' Null or empty input clears the list, but non-empty input appends without clearing, so
    ''' repeated loads accumulate conditions.
    ''' </summary>
    Public Sub FromSaveString(dat As String)
        If String.IsNullOrEmpty(dat) Then
            Me.ConditionXMLs.Clear()
        Else
            Dim el = XElement.Parse(dat)
            For Each ch In el.Elements
                ' Children not named Condition are silently dropped.
                If ch.Name = "Condition" Then
                    Me.ConditionXMLs.Add(ch)
                End If
            Next
        End If
    End Sub
    Public Function Count() As Integer
        Return Me.ConditionXMLs.Count
    End Function

    ''' <summary>
    ''' An empty list still yields an empty Conds element, which FromSaveString parses back to no
    ''' conditions.
    ''' </summary>
    Public Function ToSaveString() As String
        Dim xg As New XElement("Conds")
        For Each xel In Me.ConditionXMLs
            xg.Add(xel)
        Next
        Return xg.ToString
    End Function

End Class
