Imports System.Linq.Expressions
Imports System.Reflection
Imports RALNELOR.Utils.DataMap.Extensions
Imports RALNELOR.Utils.DataTypes.Extensions

Namespace Utils
    ''' <summary>
    ''' Builds getter and setter expressions from property paths or PropertyInfo values.
    ''' </summary>
    Public Class ExpressionUtils
        ''' <summary>
        ''' Creates a setter expression for the field with the given name of the class passed as the generic type
        ''' </summary>
        ''' <param name="Property">The property you want the setter generated for it</param>
        ''' <returns>A setter expression for the given property</returns>
        ''' <remarks>Property must be provided through input arguments so that type inference can deduce the class type</remarks>
        Public Shared Function PropertySetter(Of ClassType)([Property] As Expression(Of Func(Of ClassType, Object))) As Expression(Of Action(Of ClassType, Object))
            Return PropertySetter(Of ClassType, Object)([Property])
        End Function

        ''' <summary>
        ''' Creates a setter expression for the field with the given name of the class passed as the generic type
        ''' </summary>
        ''' <typeparam name="DataType">The property data type</typeparam>
        ''' <param name="Property">The property you want the setter generated for it</param>
        ''' <returns>A setter expression for the given property</returns>
        ''' <remarks>Property must be provided through input arguments so that type inference can deduce the class type</remarks>
        Public Shared Function PropertySetter(Of ClassType, DataType)([Property] As Expression(Of Func(Of ClassType, DataType))) As Expression(Of Action(Of ClassType, DataType))
            If [Property] Is Nothing Then
                Throw New System.ArgumentNullException("Type")
            End If
            ' Example: x => x.Order.Customer.Name splits into Order, Customer and Name. Only the
            ' first segment is looked up on ClassType here.
            Dim curPropertyArray = PropertyName([Property]).Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)
            Dim currentProperty = GetType(ClassType).GetRuntimeProperty(curPropertyArray(0))

            ' Nothing tells callers that the path does not start with a property of ClassType.
            If currentProperty Is Nothing Then
                Return Nothing
            End If

            Dim parameterX = Expression.Parameter(currentProperty.DeclaringType, "x") '  (x)
            Dim parameterY = Expression.Parameter(GetType(DataType), "y") '  (y)
            Dim setterCall As MethodCallExpression = Nothing
            'if the mapping is not a direct property
            Dim endProperty As Expression = Nothing
            ' For the example, the loop builds x.Order.Customer and currentProperty ends as Name,
            ' so the setter becomes x.Order.Customer.set_Name(y). Every intermediate object must
            ' be non-null when the setter runs.
            If curPropertyArray.Length > 1 Then
                'if the mapping is to a property deeper in the structure
                'first create a chain of properties
                endProperty = Expression.Property(parameterX, currentProperty)
                For x = 1 To curPropertyArray.Length - 2
                    currentProperty = currentProperty.PropertyType.GetRuntimeProperty(curPropertyArray(x))
                    endProperty = Expression.Property(endProperty, currentProperty)
                Next
                currentProperty = currentProperty.PropertyType.GetRuntimeProperty(curPropertyArray(curPropertyArray.Length - 1))
            End If
            'now create the assignment method
            If currentProperty.SetMethod IsNot Nothing Then
                'now create the method call
                'if the datatype must be converted
                If currentProperty.PropertyType IsNot GetType(DataType) Then
                    ' With DataType Object and an Int32 property, y is unboxed to Int32 before the
                    ' call; a value of another type throws InvalidCastException at run time.
                    Dim convExp = Expression.Convert(parameterY, currentProperty.PropertyType)
                    ' No chain means a direct property, so the setter is called on x itself.
                    If endProperty Is Nothing Then
                        setterCall = Expression.Call(parameterX, currentProperty.SetMethod, New Expression() {convExp})
                    Else
                        setterCall = Expression.Call(endProperty, currentProperty.SetMethod, New Expression() {convExp})
                    End If
                    Return Expression.Lambda(Of Action(Of ClassType, DataType))(setterCall, New ParameterExpression() {parameterX, parameterY})
                Else
                    If endProperty Is Nothing Then
                        setterCall = Expression.Call(parameterX, currentProperty.SetMethod, New Expression() {parameterY})
                    Else
                        setterCall = Expression.Call(endProperty, currentProperty.SetMethod, New Expression() {parameterY})
                    End If
                    Return Expression.Lambda(Of Action(Of ClassType, DataType))(setterCall, New ParameterExpression() {parameterX, parameterY})
                End If
            End If
            ' Reached when the final property has no setter; callers treat Nothing as read-only.
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds x =&gt; x.Property for a PropertyInfo, typed to return DataType.
        ''' </summary>
        Public Shared Function PropertyGetter(Of ClassType, DataType)([Property] As System.Reflection.PropertyInfo) As Expression(Of Func(Of ClassType, DataType))
            If Not [Property].PropertyType.Is(GetType(DataType)) Then
                Throw New ArgumentException("Property is not of the type specified")
            End If
            ' The property's declaring type and ClassType must be related by Is in at least one
            ' direction.
            If Not [Property].DeclaringType.Is(GetType(ClassType)) AndAlso Not GetType(ClassType).Is([Property].DeclaringType) Then
                Throw New ArgumentException("Property is not from the declaring class type specified")
            End If

            Dim parameterX = Expression.Parameter([Property].DeclaringType, "x") '  x
            Dim memExp As Expression = Expression.Property(parameterX, [Property])
            ' A differing DataType needs an explicit Convert, e.g. boxing an Int32 property when
            ' DataType is Object, because the lambda body must match the delegate's return type.
            If [Property].PropertyType IsNot GetType(DataType) Then
                memExp = Expression.Convert(memExp, GetType(DataType))
            End If
            Return Expression.Lambda(Of Func(Of ClassType, DataType))(memExp, New ParameterExpression() {parameterX})
        End Function

        Public Shared Function PropertyGetter(Of ClassType)([Property] As System.Reflection.PropertyInfo) As Expression(Of Func(Of ClassType, Object))
            Return PropertyGetter(Of ClassType, Object)([Property])
        End Function
    End Class
End Namespace
