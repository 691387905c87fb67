''' <summary>
''' Computes a table-driven 32-bit cyclic redundancy check of a byte array. The shared constructor
''' builds the 256-entry table once: each byte value is shifted right through eight rounds, XORing
''' in the polynomial whenever the low bit is 1. ComputeChecksum starts from all ones, folds in each
''' byte through the table entry picked by the low byte of the running value, and returns the
''' complement. An empty array therefore yields 0.
''' </summary>
Public Class Crc32
    Private Shared ReadOnly table() As UInteger
    Private Shared ReadOnly [lock] As New Object
    Shared Sub New()
        If table Is Nothing Then
            SyncLock [lock]
                If table Is Nothing Then
                    Dim poly As UInteger = &HEDB88320UI
                    table = New UInteger(255) {}
                    Dim temp As UInteger = 0
                    For i As UInteger = 0 To table.Length - 1
                        temp = i
                        For j As Integer = 8 To 1 Step -1
                            If ((temp And 1) = 1) Then
                                temp = (temp >> 1) Xor poly
                            Else
                                temp >>= 1
                            End If
                        Next
                        table(i) = temp
                    Next
                End If
            End SyncLock
        End If
    End Sub
    Public Shared Function ComputeChecksum(ByVal bytes As Byte()) As UInteger
        Dim crc32Result As UInteger = &HFFFFFFFFUI
        For i As Integer = 0 To bytes.Length - 1
            Dim index As Byte = CByte((crc32Result And &HFFUI) Xor bytes(i))
            crc32Result = ((crc32Result >> 8) Xor table(index))
        Next
        Return Not crc32Result
    End Function
End Class
