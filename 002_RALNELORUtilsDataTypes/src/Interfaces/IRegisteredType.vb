Namespace Interfaces
    ''' <summary>
    ''' Create a registered Types by Key Mechanism. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IRegisteredType

        ''' <summary>
        ''' The type of the Object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Type As Type

        ''' <summary>
        ''' The Key to which the Type is indexed by from the Registered Types method
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Key As String

    End Interface
End Namespace
