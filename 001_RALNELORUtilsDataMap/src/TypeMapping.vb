' Holds an ordered collection of Mapping objects between two types and exposes fluent methods,
' each returning Me, that append to it. Every copy runs each stored mapping in insertion order
' against the same destination. AutoMap fills the collection by pairing same-named properties, and
' CreateFrom builds a fresh right-side object from a left one.
Imports System.Linq.Expressions
Imports System.Reflection
Imports RALNELOR.Utils.DataMap.Interfaces
Imports RALNELOR.Utils.DataMap.Utils
Imports RALNELOR.Utils.DataTypes.Extensions

Public Class TypeMapping(Of LeftType, RightType)
    Implements ITypeMapping

    Private m_Mappings As ICollection(Of Mapping(Of LeftType, RightType))

    Public Sub New()
        ' A List keeps insertion order, so when two mappings write the same destination property,
        ' the later one wins.
        Mappings = New List(Of Mapping(Of LeftType, RightType))
    End Sub

    Public Overridable Function AutoMap() As TypeMapping(Of LeftType, RightType)
        ' Calling AutoMap more than once appends every pair again; the copies then simply repeat.
        Dim properties = GetType(LeftType).GetRuntimeProperties.ToArray
        Dim rightClassType = GetType(RightType)
        For x = 0 To properties.Length - 1
            Dim rightProperty = rightClassType.GetRuntimeProperty(properties(x).Name)
            ' Left properties with no same-named right property, or one whose type fails the Is
            ' check, are skipped.
            If rightProperty Is Nothing OrElse Not rightProperty.PropertyType.Is(properties(x).PropertyType) Then Continue For
            Dim leftGet = ExpressionUtils.PropertyGetter(Of LeftType)(properties(x))
            ' The setter is derived from the getter expression and is Nothing when the left
            ' property cannot be written.
            Dim leftSet = ExpressionUtils.PropertySetter(Of LeftType)(leftGet)
            Dim rightGet = ExpressionUtils.PropertyGetter(Of RightType)(rightProperty)
            Dim rightSet = ExpressionUtils.PropertySetter(Of RightType)(rightGet)
            ' A right property without a setter gets a no-op, so left-to-right copies leave it
            ' unchanged.
            Dim rightSetAction As Action(Of RightType, Object) =
                Sub(t, o)
                    ' Do nothing
                End Sub
            If rightSet IsNot Nothing Then rightSetAction = rightSet.Compile()
            ' A read-only left property still copies left to right, but right-to-left copies hit a
            ' no-op instead of a null delegate.
            If leftSet Is Nothing Then
                Dim leftSetAction As Action(Of LeftType, Object) =
                    Sub(t, o)
                        ' Do nothing
                    End Sub
                Mappings.Add(New Mapping(Of LeftType, RightType)(leftGet.Compile, leftSetAction, rightGet.Compile(), rightSetAction))
            Else
                ' Both branches end up in the four-delegate Mapping constructor; this overload
                ' just adds the Mapping itself.
                AddMapping(leftGet.Compile(), leftSet.Compile(), rightGet.Compile(), rightSetAction)
            End If
        Next
        Return Me
    End Function

    Public Overridable Function AddMapping(LeftExpression As Expression(Of Func(Of LeftType, Object)), RightExpression As Expression(Of Func(Of RightType, Object))) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftExpression, RightExpression))
        Return Me
    End Function

    Public Overridable Function AddMapping(LeftGet As Func(Of LeftType, Object), LeftSet As Action(Of LeftType, Object), RightExpression As Expression(Of Func(Of RightType, Object))) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftGet, LeftSet, RightExpression))
        Return Me
    End Function

    ''' <summary>
    ''' The left setter is a no-op, so right-to-left copies read the right value and discard it,
    ''' making the link effectively one-way.
    ''' </summary>
    Public Overridable Function AddOneWayMap(LeftGet As Func(Of LeftType, Object), RightExpression As Expression(Of Func(Of RightType, Object))) As TypeMapping(Of LeftType, RightType)
        Dim defLeftSet As Action(Of LeftType, Object) =
            Sub(t, o)
                ' Do nothing
            End Sub
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftGet, defLeftSet, RightExpression))
        Return Me
    End Function

    Public Overridable Function AddMapping(LeftExpression As Expression(Of Func(Of LeftType, Object)), RightGet As Func(Of RightType, Object), RightSet As Action(Of RightType, Object)) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftExpression, RightGet, RightSet))
        Return Me
    End Function

    Public Overridable Function AddMapping(LeftGet As Func(Of LeftType, Object), LeftSet As Action(Of LeftType, Object), RightGet As Func(Of RightType, Object), RightSet As Action(Of RightType, Object)) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(LeftGet, LeftSet, RightGet, RightSet))
        Return Me
    End Function

    Public Overridable Function AddCopyAction(CopyAction As Action(Of LeftType, RightType)) As TypeMapping(Of LeftType, RightType)
        Mappings.Add(New Mapping(Of LeftType, RightType)(CopyAction))
        Return Me
    End Function

    Public Function CreateFrom(Source As LeftType) As RightType
        ' The function name acts as the return variable. Activator.CreateInstance needs RightType
        ' to have a public parameterless constructor or be a value type.
        CreateFrom = Activator.CreateInstance(Of RightType)()
        CopyLeftToRight(Source, CreateFrom)
    End Function

    ''' <summary>
    ''' The setter is private, so only the constructor replaces the collection; subclasses can read
    ''' it and add to it.
    ''' </summary>
    Protected Property Mappings As ICollection(Of Mapping(Of LeftType, RightType))
        Get
            Return m_Mappings
        End Get
        Private Set(value As ICollection(Of Mapping(Of LeftType, RightType)))
            m_Mappings = value
        End Set
    End Property

    Public Overloads Sub Copy(Source As LeftType, Destination As RightType)
        CopyLeftToRight(Source, Destination)
    End Sub

    Public Overloads Sub Copy(Source As RightType, Destination As LeftType)
        For Each m In Mappings
            m.Copy(Source, Destination)
        Next
    End Sub

    Public Sub CopyLeftToRight(Source As LeftType, Destination As RightType)
        For Each m In Mappings
            ' Mappings run in the order they were added, each writing into the same Destination
            ' instance.
            m.CopyLeftToRight(Source, Destination)
        Next
    End Sub

    Public Sub CopyRightToLeft(Source As RightType, Destination As LeftType)
        For Each m In Mappings
            m.CopyRightToLeft(Source, Destination)
        Next
    End Sub
End Class
