' Copies property values between objects of two types, in either direction. ExpressionUtils turns
' property-access lambdas or PropertyInfo values into setter and getter expression trees. Mapping
' compiles one such pair into delegates when it is constructed, or holds a whole-object copy
' action instead. TypeMapping keeps an ordered list of Mapping instances, built by AutoMap or the
' fluent Add methods, and each copy call runs them all in insertion order. MappingManager caches
' one TypeMapping per ordered pair of types, so repeated Map calls configure and reuse the same
' instance.
Imports System.Reflection
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports System.Reflection.IntrospectionExtensions
Imports RALNELOR.Utils.DataTypes.Extensions

''' <summary>
''' PropertySetter returns Nothing rather than throwing when the first name is not found or the
''' property has no setter; PropertyGetter throws ArgumentException on a type mismatch.
''' </summary>
Public Class ExpressionUtils
    ''' <summary>
    ''' Will find the Setter of a property defined on an expression
    ''' </summary>
    ''' <typeparam name="ClassType"></typeparam>
    ''' <param name="Property"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PropertySetter(Of ClassType)(ByVal [Property] As Expression(Of Func(Of ClassType, Object))) As Expression(Of Action(Of ClassType, Object))
        ' Object-typed form used by Mapping and AutoMap; because DataType is Object, any
        ' non-Object property takes the Convert branch below.
        Return PropertySetter(Of ClassType, Object)([Property])
    End Function


    ''' <summary>
    ''' Will convert an expression of a property and compile it expressions into an action setter
    ''' </summary>
    ''' <param name="Property"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PropertySetter(Of ClassType, DataType)(ByVal [Property] As Expression(Of Func(Of ClassType, DataType))) As Expression(Of Action(Of ClassType, DataType))
        If [Property] Is Nothing Then
            Throw New ArgumentNullException("Type")
        End If


        ' The dotted name from PropertyName is split into segments, so "Address.City" gives
        ' {"Address", "City"}; empty segments are dropped.
        Dim names As String() = [Property].PropertyName.Split(New String() {"."}, System.StringSplitOptions.RemoveEmptyEntries)
        Dim Prop As PropertyInfo
        Prop = GetType(ClassType).GetRuntimeProperty(names(0))
        If Prop Is Nothing Then
            Return Nothing
        End If

        Dim x = System.Linq.Expressions.Expression.Parameter(Prop.DeclaringType, "x")
        Dim y = System.Linq.Expressions.Expression.Parameter(GetType(DataType), "y")

        Dim innerBind As MethodCallExpression = Nothing
        Dim mbe As MemberExpression = Nothing

        ' For a nested path, mbe reads every segment except the last, and Prop ends on the last
        ' one. Tracing "A.B.C": mbe = x.A, the loop (i = 1) gives x.A.B, and Prop becomes C on B's
        ' type, so the call is x.A.B.set_C(y). With two segments the loop runs zero times.
        If names.Length > 1 Then

            mbe = System.Linq.Expressions.Expression.[Property](x, Prop)
            For i = 1 To names.Length - 2 Step 1
                Prop = Prop.PropertyType.GetRuntimeProperty(names(i))
                mbe = System.Linq.Expressions.Expression.[Property](mbe, Prop)
            Next
            Prop = Prop.PropertyType.GetRuntimeProperty(names(names.Length - 1))
        End If

        ' A property without a setter yields Nothing; getLeftSet and AutoMap treat that as
        ' read-only and substitute a no-op action.
        If Prop.SetMethod Is Nothing Then
            Return Nothing
        Else

            ' With DataType Object and an Integer property, a boxed 5 passed as y is unboxed to 5,
            ' while a boxed value of another type throws InvalidCastException when the compiled
            ' setter runs.
            If Prop.PropertyType IsNot GetType(DataType) Then
                Dim convertedValue = Expression.Convert(y, Prop.PropertyType)
                If mbe Is Nothing Then
                    innerBind = Expression.[Call](x, Prop.SetMethod, New System.Linq.Expressions.Expression() {convertedValue})
                Else
                    innerBind = Expression.[Call](mbe, Prop.SetMethod, New Expression() {convertedValue})
                End If
                Return Expression.Lambda(Of Action(Of ClassType, DataType))(innerBind, New System.Linq.Expressions.ParameterExpression() {x, y})
            Else

                If mbe Is Nothing Then
                    innerBind = Expression.[Call](x, Prop.SetMethod, New System.Linq.Expressions.Expression() {y})
                Else
                    innerBind = Expression.[Call](mbe, Prop.SetMethod, New Expression() {y})
                End If
                Return Expression.Lambda(Of Action(Of ClassType, DataType))(innerBind, New System.Linq.Expressions.ParameterExpression() {x, y})


            End If
        End If
    End Function

    ''' <summary>
    ''' Attempt to create a Type-Safe Property Getter.
    ''' </summary>
    ''' <typeparam name="ClassType">Class Type</typeparam>
    ''' <typeparam name="DataType">Prioperty Type</typeparam>
    ''' <param name="Property">Property Information</param>
    ''' <returns>Returns and Expression or nothing</returns>
    ''' <remarks></remarks>
    Public Shared Function PropertyGetter(Of ClassType, DataType)(ByVal [Property] As PropertyInfo) As Expression(Of Func(Of ClassType, DataType))
        If (Not [Property].PropertyType.Is(GetType(DataType))) Then
            Throw New ArgumentException("Property is not of the type specified")
        End If


        ' Passes when Is holds in either direction between the property's declaring type and
        ' ClassType.
        If ((Not [Property].DeclaringType.Is(GetType(ClassType))) _
                    AndAlso (Not GetType(ClassType).Is([Property].DeclaringType))) Then
            Throw New ArgumentException("Property is not from the declaring class type specified")
        End If

        Dim x = Expression.Parameter([Property].DeclaringType, "x")
        Dim propertyAccess As MemberExpression = Expression.[Property](x, [Property])
        ' With DataType Object, an Integer property gets a Convert node that boxes it; a property
        ' already of type DataType is read directly.
        If [Property].PropertyType IsNot GetType(DataType) Then
            Return Expression.Lambda(Of Func(Of ClassType, DataType))(Expression.Convert(propertyAccess, GetType(DataType)), New ParameterExpression() {x})
        Else

            Return Expression.Lambda(Of Func(Of ClassType, DataType))(propertyAccess, New ParameterExpression() {x})

        End If

    End Function

    ''' <summary>
    ''' Attempt to create a Type-Safe Property getter.
    ''' </summary>
    ''' <typeparam name="ClassType">Class Type</typeparam>
    ''' <param name="Property">Property Information</param>
    ''' <returns>Returns and Expression or nothing Note: this requires that the property type convert to an Object, ex Integer,Boolean, Decimal. if this creates casting issues or the type does not convert use the overload that specifies the property type and only use as type object.</returns>
    ''' <remarks></remarks>
    Public Shared Function PropertyGetter(Of ClassType)(ByVal [Property] As PropertyInfo) As Expression(Of Func(Of ClassType, Object))
        Return PropertyGetter(Of ClassType, Object)([Property])
    End Function

End Class

''' <summary>
''' One property pair between LeftType and RightType. It holds compiled getter and setter delegates
''' that pass values as Object, or a single CopyFunc that replaces them for left-to-right copies.
''' </summary>
Public Class Mapping(Of LeftType, RightType)

    Public Sub New(ByVal leftExpression As Expression(Of Func(Of LeftType, Object)), ByVal rightExpression As Expression(Of Func(Of RightType, Object)))
        If leftExpression Is Nothing Then
            Throw New ArgumentNullException("LeftExpression")
        End If
        If rightExpression Is Nothing Then
            Throw New ArgumentNullException("RightExpression")
        End If
        ' Expressions are compiled once here, so each later copy only invokes delegates; the left
        ' setter goes through getLeftSet, which tolerates a read-only property.
        LeftGet = leftExpression.Compile
        LeftSet = getLeftSet(leftExpression)
        RightGet = rightExpression.Compile
        ' The right expression must name a settable property: PropertySetter returns Nothing
        ' otherwise, and Compile is called on its result directly.
        RightSet = ExpressionUtils.PropertySetter(Of RightType)(rightExpression).Compile
    End Sub
    Public Sub New(ByVal LeftGet As Func(Of LeftType, Object), ByVal LeftSet As Action(Of LeftType, Object), ByVal RightExpression As Expression(Of Func(Of RightType, Object)))
        If LeftGet Is Nothing Then
            Throw New ArgumentNullException("LeftGet")
        End If
        If LeftSet Is Nothing Then
            Throw New ArgumentNullException("LeftSet")
        End If
        If RightExpression Is Nothing Then
            Throw New ArgumentNullException("RightExpression")
        End If
        Me.LeftGet = LeftGet
        Me.LeftSet = LeftSet
        RightGet = RightExpression.Compile
        RightSet = ExpressionUtils.PropertySetter(Of RightType)(RightExpression).Compile
    End Sub
    Public Sub New(ByVal LeftExpression As Expression(Of Func(Of LeftType, Object)), ByVal RightGet As Func(Of RightType, Object), ByVal RightSet As Action(Of RightType, Object))
        If LeftExpression Is Nothing Then
            Throw New ArgumentNullException("LeftExpression")
        End If
        If RightGet Is Nothing Then
            Throw New ArgumentNullException("RightGet")
        End If
        If RightSet Is Nothing Then
            Throw New ArgumentNullException("RightSet")
        End If
        LeftGet = LeftExpression.Compile
        LeftSet = getLeftSet(LeftExpression)
        Me.RightGet = RightGet
        Me.RightSet = RightSet
    End Sub
    Public Sub New(ByVal LeftGet As Func(Of LeftType, Object), ByVal LeftSet As Action(Of LeftType, Object), ByVal RightGet As Func(Of RightType, Object), ByVal RightSet As Action(Of RightType, Object))
        If LeftGet Is Nothing Then
            Throw New ArgumentNullException("LeftGet")
        End If
        If LeftSet Is Nothing Then
            Throw New ArgumentNullException("LeftSet")
        End If
        If RightGet Is Nothing Then
            Throw New ArgumentNullException("RightGet")
        End If
        If RightSet Is Nothing Then
            Throw New ArgumentNullException("RightSet")
        End If
        Me.LeftGet = LeftGet
        Me.LeftSet = LeftSet
        Me.RightGet = RightGet
        Me.RightSet = RightSet
    End Sub
    ''' <summary>
    ''' In this form, getters and setters stay unset. CopyLeftToRight runs CopyFunc and
    ''' CopyRightToLeft skips it, so use it for left-to-right copies only.
    ''' </summary>
    Public Sub New(ByVal CopyFunc As Action(Of LeftType, RightType))
        Me.CopyFunc = CopyFunc
    End Sub

    ''' <summary>
    ''' Set only by the constructors and overridable by subclasses; in the CopyFunc form all four
    ''' delegates stay Nothing.
    ''' </summary>
    Protected Overridable Property LeftGet As Func(Of LeftType, Object)
    Protected Overridable Property RightGet As Func(Of RightType, Object)
    Protected Overridable Property LeftSet As Action(Of LeftType, Object)
    Protected Overridable Property RightSet As Action(Of RightType, Object)
    Protected Overridable Property CopyFunc As Action(Of LeftType, RightType)

    Public Overridable Sub Copy(ByVal Source As LeftType, ByVal Destination As RightType)
        CopyLeftToRight(Source, Destination)
    End Sub
    Public Overridable Sub Copy(ByVal Source As RightType, ByVal Destination As LeftType)
        CopyRightToLeft(Source, Destination)
    End Sub
    ''' <summary>
    ''' CopyFunc, when present, replaces the getter/setter pair; otherwise the value read from
    ''' Source is passed as Object to the right setter, which casts it to the property type.
    ''' </summary>
    Public Overridable Sub CopyLeftToRight(ByVal Source As LeftType, ByVal Destination As RightType)
        If CopyFunc IsNot Nothing Then
            CopyFunc.Invoke(Source, Destination)
        Else
            RightSet.Invoke(Destination, LeftGet.Invoke(Source))
        End If
    End Sub
    Public Overridable Sub CopyRightToLeft(ByVal Source As RightType, ByVal Destination As LeftType)
        ' CopyFunc runs left to right only, so right-to-left copies skip it.
        If CopyFunc IsNot Nothing Then Return
        LeftSet.Invoke(Destination, RightGet.Invoke(Source))
    End Sub
    ''' <summary>
    ''' A left property with no setter becomes a no-op, so right-to-left copies leave that property
    ''' unchanged instead of failing.
    ''' </summary>
    Private Function getLeftSet(ByVal leftExpression As Expression(Of Func(Of LeftType, Object))) As Action(Of LeftType, Object)
        Dim lsExpr As Expression(Of Action(Of LeftType, Object)) = ExpressionUtils.PropertySetter(Of LeftType)(leftExpression)
        If lsExpr IsNot Nothing Then
            Return lsExpr.Compile
        Else
            Return Sub(x As LeftType, o As Object)
                       ' Do Nothing because there is no set Mechanism
                   End Sub
        End If
    End Function
End Class

Public Class MappingManager

    Public Overridable Property Mappings As New Dictionary(Of Tuple(Of Type, Type), Interfaces.ITypeMapping)

    Public Overridable Function Map(Of Left, Right)() As TypeMapping(Of Left, Right)
        ' Tuple compares its items by value, so every call with the same two types finds the same
        ' entry; Map(Of A, B) and Map(Of B, A) are separate entries.
        Dim key As New Tuple(Of Type, Type)(GetType(Left), GetType(Right))
        If Not Mappings.ContainsKey(key) Then
            ' The first call stores an empty TypeMapping and returns that same instance, so
            ' configuration such as AutoMap done on the result is kept for later calls.
            Return CType(Mappings.AddAndReturn(New KeyValuePair(Of Tuple(Of Type, Type), Interfaces.ITypeMapping)(key, New TypeMapping(Of Left, Right))).Value, TypeMapping(Of Left, Right))
        Else
            ' A value stored under this key through the settable Mappings property must be a
            ' TypeMapping(Of Left, Right), or this cast throws InvalidCastException.
            Return CType(Mappings(key), TypeMapping(Of Left, Right))
        End If
    End Function

End Class

''' <summary>
''' Because every copy runs all entries in order, a later mapping that writes the same destination
''' property overwrites an earlier one.
''' </summary>
Public Class TypeMapping(Of LeftType, RightType)
    Implements Interfaces.ITypeMapping

    Private m_Mappings As ICollection(Of Mapping(Of LeftType, RightType))

    Public Sub New()
        Mappings = New List(Of Mapping(Of LeftType, RightType))
    End Sub

    Protected Property Mappings As ICollection(Of Mapping(Of LeftType, RightType))
        Get
            Return m_Mappings
        End Get
        Private Set(value As ICollection(Of Mapping(Of LeftType, RightType)))
            m_Mappings = value
        End Set
    End Property


    ''' <summary>
    ''' Pairs each left property with the same-named right property when the Is test on their types
    ''' passes; calling this twice adds every pair again, so each copy then runs twice.
    ''' </summary>
    Public Overridable Function AutoMap() As TypeMapping(Of LeftType, RightType)
        Dim lProps() As PropertyInfo
        lProps = GetType(LeftType).GetRuntimeProperties.ToArray
        Dim rType As Type = GetType(RightType)
        For I = 0 To lProps.Length - 1
            Dim rProp = rType.GetRuntimeProperty(lProps(I).Name)
            If rProp IsNot Nothing AndAlso rProp.PropertyType.Is(lProps(I).PropertyType) Then
                ' Setters are derived from these getter expressions, so each side's setter is
                ' Nothing when its property is read-only.
                Dim LeftGet As Expression(Of Func(Of LeftType, Object)) = ExpressionUtils.PropertyGetter(Of LeftType)(lProps(I))
                Dim LeftSet As Expression(Of Action(Of LeftType, Object)) = ExpressionUtils.PropertySetter(Of LeftType)(LeftGet)
                Dim rightGet As Expression(Of Func(Of RightType, Object)) = ExpressionUtils.PropertyGetter(Of RightType)(rProp)
                Dim rightset As Expression(Of Action(Of RightType, Object)) = ExpressionUtils.PropertySetter(Of RightType)(rightGet)
                ' A read-only right property becomes a one-way, right-to-left mapping.
                Dim rightSetAction As New Action(Of RightType, Object)(Sub(t As RightType, o As Object)
                                                                           ' empty body because there is no right set
                                                                       End Sub)
                If rightset IsNot Nothing Then rightSetAction = rightset.Compile
                ' A read-only left property gets a no-op left setter, making the pair
                ' left-to-right only; if both sides are read-only the pair is still added but
                ' copies nothing.
                If LeftSet Is Nothing Then
                    Dim leftSetAction As New Action(Of LeftType, Object)(Sub(t As LeftType, o As Object)
                                                                             ' empty body because their is no left set
                                                                         End Sub)
                    Mappings.Add(New Mapping(Of LeftType, RightType)(LeftGet.Compile, leftSetAction, rightGet.Compile, rightSetAction))
                Else
                    ' Only writable left properties go through the overridable AddMapping; the
                    ' read-only case above adds to the list directly, so a subclass override does
                    ' not see it.
                    AddMapping(LeftGet.Compile, LeftSet.Compile, rightGet.Compile, rightSetAction)
                End If

            End If
        Next
        Return Me
    End Function

    Public Overridable Function AddMapping(ByVal LeftExpression As Expression(Of Func(Of LeftType, Object)), ByVal RightExpression As Expression(Of Func(Of RightType, Object))) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftExpression, RightExpression))
        Return Me
    End Function
    Public Overridable Function AddMapping(ByVal LeftGet As Func(Of LeftType, Object), ByVal LeftSet As Action(Of LeftType, Object), ByVal RightExpression As Expression(Of Func(Of RightType, Object))) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftGet, LeftSet, RightExpression))
        Return Me
    End Function

    Public Overridable Function AddOneWayMap(ByVal LeftGet As Func(Of LeftType, Object), ByVal RightExpression As Expression(Of Func(Of RightType, Object))) As TypeMapping(Of LeftType, RightType)
        Dim LeftSet As New Action(Of LeftType, Object)(Sub(t As LeftType, o As Object)
                                                           ' empty because this is a one way map from left to right
                                                       End Sub)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftGet, LeftSet, RightExpression))
        Return Me
    End Function

    Public Overridable Function AddMapping(ByVal LeftExpression As Expression(Of Func(Of LeftType, Object)), ByVal RightGet As Func(Of RightType, Object), ByVal RightSet As Action(Of RightType, Object)) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftExpression, RightGet, RightSet))
        Return Me
    End Function

    Public Overridable Function AddMapping(ByVal LeftGet As Func(Of LeftType, Object), ByVal LeftSet As Action(Of LeftType, Object), ByVal RightGet As Func(Of RightType, Object), ByVal RightSet As Action(Of RightType, Object)) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftGet, LeftSet, RightGet, RightSet))
        Return Me
    End Function

    Public Overridable Function AddCopyAction(ByVal CopyAction As Action(Of LeftType, RightType)) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(CopyAction))
        Return Me
    End Function

    Public Function CreateFrom(ByVal Source As LeftType) As RightType
        ' Requires a public parameterless constructor, or CreateInstance throws
        ' MissingMethodException.
        Dim ret As RightType = Activator.CreateInstance(Of RightType)()
        CopyLeftToRight(Source, ret)
        Return ret
    End Function


    Public Sub Copy(ByVal Source As LeftType, ByVal Destination As RightType)
        CopyLeftToRight(Source, Destination)
    End Sub
    Public Sub Copy(ByVal Source As RightType, ByVal Destination As LeftType)

        For Each m In Mappings
            m.Copy(Source, Destination)
        Next

    End Sub
    Public Sub CopyLeftToRight(ByVal Source As LeftType, ByVal Destination As RightType)
        For Each m In Mappings
            m.CopyLeftToRight(Source, Destination)
        Next
    End Sub
    Public Sub CopyRightToLeft(ByVal Source As RightType, ByVal Destination As LeftType)
        For Each m In Mappings
            m.CopyRightToLeft(Source, Destination)
        Next
    End Sub
End Class
