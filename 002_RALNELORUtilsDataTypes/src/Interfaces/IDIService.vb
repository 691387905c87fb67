' Declares a dependency container contract. Register methods bind a type to an instance, a target
' type, a key or a ConstructorInjection and return an IRegistration. Resolve methods produce a T,
' optionally by key or with arguments. isRegistered methods check by type, generic type or key.
Namespace Interfaces
    Public Interface IDIService

#Region "Register "

        ''' <summary>
        ''' Note that this only registers 
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="item"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function RegisterSingleton(Of T)(ByVal item As T) As Interfaces.IRegistration

        Function Register(Of T, T1)() As Interfaces.IRegistration

        Function Register(Of T)(ByVal item As Object) As Interfaces.IRegistration

        ''' <summary>
        ''' Passing a Type value binds to this overload rather than Register(Of T)(item As Object),
        ''' because Type is the more specific parameter type.
        ''' </summary>
        Function Register(Of T)(ByVal item As Type) As Interfaces.IRegistration

        Function Register(ByVal type As Type, ByVal targetType As Type) As Interfaces.IRegistration

        Function Register(Of T, T1)(ByVal constructor As ConstructorInjection) As Interfaces.IRegistration

        Function Register(Of T, T1)(ByVal key As String) As Interfaces.IRegistration

        Function Register(Of T, T1)(ByVal key As String, ByVal constructor As ConstructorInjection) As Interfaces.IRegistration

        Function Register(Of T)(ByVal item As Object, ByVal key As String) As Interfaces.IRegistration

        Function RegisterSingleton(Of T)(ByVal item As T, ByVal key As String) As Interfaces.IRegistration

#End Region

#Region "Resolve "

        Function Resolve(Of T)() As T

        ''' <summary>
        ''' A call with a single String binds to this keyed overload, not to the ParamArray one; to
        ''' pass one string as an argument, wrap it in an Object array.
        ''' </summary>
        Function Resolve(Of T)(ByVal key As String) As T

        Function Resolve(Of T)(ParamArray params() As Object) As T

        Function Resolve(Of T)(ByVal key As String, ParamArray params() As Object) As T

#End Region

#Region "IsResolvable"

        Function isRegistered(Of T)() As Boolean

        Function isRegisteredSingle(Of T)() As Boolean

        Function isRegisteredSingle(Of T)(key As String) As Boolean

        Function isRegistered(type As Type) As Boolean

        Function isRegistered(Of T)(key As String) As Boolean

        Function isRegistered(ByVal type As Type, key As String) As Boolean

#End Region

    End Interface
End Namespace
