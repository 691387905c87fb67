Namespace Interfaces
    ''' <summary>
    ''' This Interface is for registering types with an injector
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IRegistration

        ''' <summary>
        ''' Any SinleTon
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Singleton() As Object

        ''' <summary>
        ''' the Target Type.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property TargetType() As Type

        ''' <summary>
        ''' The Constructor Information used to instantiate the object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Constructor() As ConstructorInjection

    End Interface
End Namespace
