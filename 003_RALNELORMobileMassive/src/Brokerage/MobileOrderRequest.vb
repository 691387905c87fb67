Namespace Brokerage
''' <summary>
''' Data holder only; Order, TargetModifyId and Hash are not checked here.
''' </summary>
Public Class MobileOrderRequest
    Public Property Order As Order
    Public Property TargetModifyId As Integer?
    ''' <summary>
    ''' Make sure the service side settings match on what we are setting
    ''' </summary>
    Public Property Hash As String

End Class
End Namespace
