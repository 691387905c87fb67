Namespace Externals
    ''' <summary>
    ''' An object that writes itself to bytes and reads itself back from them.
    ''' </summary>
    Public Interface IFromToBytes
        Sub fromBytes(bytes() As Byte)
        Function toBytes() As Byte()
    End Interface
End Namespace
