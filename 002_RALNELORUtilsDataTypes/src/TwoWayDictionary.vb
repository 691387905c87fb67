''' <summary>
''' Special Dictionary that allows indexing by both the Left or The Right Types
''' or vice Versa
''' </summary>
''' <remarks></remarks>
Public Class TwoWayDictionary(Of A, B)

    Private mLeft As New Dictionary(Of A, B)
    Private mRight As New Dictionary(Of B, A)
    ''' <summary>
    ''' Add the left to the right and the Right to the Left
    ''' </summary>
    ''' <param name="left"></param>
    ''' <param name="right"></param>
    ''' <remarks></remarks>
    Public Sub Add(left As A, right As B)
        ' Indexer assignment replaces an entry instead of throwing on a duplicate. The older
        ' pairing of either value is first dropped from the other map, so Add(1,"a") then
        ' Add(1,"b") leaves no "a".
        Dim oldRight As B
        If mLeft.TryGetValue(left, oldRight) Then mRight.Remove(oldRight)
        Dim oldLeft As A
        If mRight.TryGetValue(right, oldLeft) Then mLeft.Remove(oldLeft)
        mLeft(left) = right
        mRight(right) = left

    End Sub
    ''' <summary>
    ''' return The Item indexed in Right
    ''' </summary>
    ''' <param name="left"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getRight(left As A) As B
        ' A missing key throws KeyNotFoundException. Check containsLeft first.
        Return mLeft(left)
    End Function

    ''' <summary>
    ''' return The Item indexed in Left
    ''' </summary>
    ''' <param name="right"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getLeft(right As B) As A
        Return mRight(right)
    End Function

    Public Function containsLeft(left As A) As Boolean
        Return mLeft.ContainsKey(left)
    End Function

    Public Function containsRight(right As B) As Boolean
        Return mRight.ContainsKey(right)
    End Function


    ''' <summary>
    ''' Remove form both indexes based on the left type
    ''' </summary>
    ''' <param name="left"></param>
    ''' <remarks></remarks>
    Public Sub RemoveLeft(left As A)
        ' The lookup runs first, so a missing key throws before either map is changed.
        Dim rightValue As B = mLeft(left)
        mLeft.Remove(left)
        mRight.Remove(rightValue)
    End Sub

    ''' <summary>
    ''' Remove form both indexes based on the right type
    ''' </summary>
    ''' <param name="right"></param>
    ''' <remarks></remarks>
    Public Sub RemoveRight(right As B)
        Dim leftValue As A = mRight(right)
        mLeft.Remove(leftValue)
        mRight.Remove(right)
    End Sub

End Class
