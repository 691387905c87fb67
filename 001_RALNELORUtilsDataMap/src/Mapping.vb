' Links one property pair, or one whole-object copy action, between two types and copies it in
' either direction. Expression constructors compile getters and build setters through
' ExpressionUtils.PropertySetter, while delegate constructors store what they are given. When
' CopyFunc is set, it takes precedence over the four delegates.
Imports System.Linq.Expressions
Imports RALNELOR.Utils.DataMap.Utils

Public Class Mapping(Of LeftType, RightType)
    Public Sub New(leftExpression As Expression(Of Func(Of LeftType, Object)), rightExpression As Expression(Of Func(Of RightType, Object)))
        If leftExpression Is Nothing Then Throw New System.ArgumentNullException("LeftExpression")
        If rightExpression Is Nothing Then Throw New System.ArgumentNullException("RightExpression")
        ' The getter compiles as is, but the left setter goes through getLeftSet so a left
        ' property with no setter gets a no-op instead of a null delegate.
        Me.LeftGet = leftExpression.Compile()
        Me.LeftSet = getLeftSet(leftExpression)
        Me.RightGet = rightExpression.Compile()
        ' Unlike the left side, no no-op fallback is applied to the right setter here.
        Me.RightSet = ExpressionUtils.PropertySetter(rightExpression).Compile()
    End Sub

    Public Sub New(LeftGet As Func(Of LeftType, Object), LeftSet As Action(Of LeftType, Object), RightExpression As Expression(Of Func(Of RightType, Object)))
        If LeftGet Is Nothing Then Throw New System.ArgumentNullException("LeftGet")
        If LeftSet Is Nothing Then Throw New System.ArgumentNullException("LeftSet")
        If RightExpression Is Nothing Then Throw New System.ArgumentNullException("RightExpression")
        Me.LeftGet = LeftGet
        Me.LeftSet = LeftSet
        Me.RightGet = RightExpression.Compile()
        Me.RightSet = ExpressionUtils.PropertySetter(RightExpression).Compile()
    End Sub

    Public Sub New(LeftExpression As Expression(Of Func(Of LeftType, Object)), RightGet As Func(Of RightType, Object), RightSet As Action(Of RightType, Object))
        If LeftExpression Is Nothing Then Throw New System.ArgumentNullException("LeftExpression")
        If RightGet Is Nothing Then Throw New System.ArgumentNullException("RightGet")
        If RightSet Is Nothing Then Throw New System.ArgumentNullException("RightSet")
        Me.LeftGet = LeftExpression.Compile()
        Me.LeftSet = getLeftSet(LeftExpression)
        Me.RightGet = RightGet
        Me.RightSet = RightSet
    End Sub

    Public Sub New(LeftGet As Func(Of LeftType, Object), LeftSet As Action(Of LeftType, Object), RightGet As Func(Of RightType, Object), RightSet As Action(Of RightType, Object))
        If LeftGet Is Nothing Then Throw New System.ArgumentNullException("LeftGet")
        If LeftSet Is Nothing Then Throw New System.ArgumentNullException("LeftSet")
        If RightGet Is Nothing Then Throw New System.ArgumentNullException("RightGet")
        If RightSet Is Nothing Then Throw New System.ArgumentNullException("RightSet")
        Me.LeftGet = LeftGet
        Me.LeftSet = LeftSet
        Me.RightGet = RightGet
        Me.RightSet = RightSet
    End Sub

    ''' <summary>
    ''' LeftGet, LeftSet, RightGet and RightSet stay Nothing here, which is fine because both copy
    ''' directions check CopyFunc before touching them.
    ''' </summary>
    Public Sub New(CopyFunc As Action(Of LeftType, RightType))
        Me.CopyFunc = CopyFunc
    End Sub

    ''' <summary>
    ''' These delegates are Overridable, so subclasses can supply other getters and setters.
    ''' </summary>
    Protected Overridable Property LeftGet As Func(Of LeftType, Object)
    Protected Overridable Property RightGet As Func(Of RightType, Object)
    Protected Overridable Property LeftSet As Action(Of LeftType, Object)
    Protected Overridable Property RightSet As Action(Of RightType, Object)
    Protected Overridable Property CopyFunc As Action(Of LeftType, RightType)

    Public Overridable Sub Copy(Source As LeftType, Destination As RightType)
        CopyLeftToRight(Source, Destination)
    End Sub

    Public Overridable Sub Copy(Source As RightType, Destination As LeftType)
        CopyRightToLeft(Source, Destination)
    End Sub

    Public Overridable Sub CopyLeftToRight(Source As LeftType, Destination As RightType)
        If CopyFunc IsNot Nothing Then
            CopyFunc.Invoke(Source, Destination)
        Else
            ' The value travels as Object: the getter boxes it, and a setter built by
            ' PropertySetter converts it back. For example, an Integer 5 becomes an Object and is
            ' then cast back to Integer before the right setter is called.
            RightSet.Invoke(Destination, LeftGet.Invoke(Source))
        End If
    End Sub

    Public Overridable Sub CopyRightToLeft(Source As RightType, Destination As LeftType)
        ' A copy action runs left to right only, so right-to-left copies skip it.
        If CopyFunc IsNot Nothing Then Return
        LeftSet.Invoke(Destination, RightGet.Invoke(Source))
    End Sub

    ''' <summary>
    ''' PropertySetter returns Nothing when the first path segment is not a property of LeftType or
    ''' the final property has no setter. Either case becomes a no-op, so such a left property is
    ''' only ever read.
    ''' </summary>
    Private Function getLeftSet(leftExpression As Expression(Of Func(Of LeftType, Object))) As Action(Of LeftType, Object)
        Dim expr = ExpressionUtils.PropertySetter(leftExpression)
        If expr Is Nothing Then
            Return Sub(x, o)
                       ' Do nothing
                   End Sub
        Else
            Return expr.Compile()
        End If
    End Function
End Class
