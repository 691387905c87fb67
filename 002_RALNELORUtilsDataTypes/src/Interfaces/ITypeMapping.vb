Namespace Interfaces

    ''' <summary>
    ''' Declares no members, so a class can implement it without adding any code.
    ''' </summary>
    Public Interface ITypeMapping

    End Interface

End Namespace
