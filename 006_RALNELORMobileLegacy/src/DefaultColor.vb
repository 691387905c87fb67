' Defines RGBA colours as plain byte fields, plus a shared palette of them. The three-argument
' constructor chains to the four-argument one with alpha 255, so every palette colour is opaque.
' The parameterless constructor leaves all four channels at 0.
Imports System
Public Class DefaultColors
    ''' <summary>
    ''' These shared fields are not ReadOnly, so any code can replace a palette entry for the whole
    ''' app.
    ''' </summary>
    Public Shared NetGreen As DefaultColor = New DefaultColor(34, 121, 13)
    Public Shared NetRed As DefaultColor = New DefaultColor(130, 13, 13)
    Public Shared NetGreenTint As DefaultColor = New DefaultColor(0, 255, 0)
    Public Shared NetRedTint As DefaultColor = New DefaultColor(255, 0, 0)
    Public Shared SortedColumnHeader As DefaultColor = New DefaultColor(255, 255, 255)
End Class

Public Class DefaultColor
    Public R As Byte
    Public G As Byte
    Public B As Byte
    Public A As Byte
    Public Sub New()

    End Sub
    Public Sub New(r As Byte, g As Byte, b As Byte)
        Me.New(r, g, b, 255)
    End Sub
    Public Sub New(r As Byte, g As Byte, b As Byte, a As Byte)
        Me.R = r
        Me.G = g
        Me.B = b
        Me.A = a
    End Sub
End Class
