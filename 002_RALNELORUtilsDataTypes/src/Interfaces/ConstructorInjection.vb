Namespace Interfaces
''' <summary>
''' Serves to register the default parameters needed to build a Type instance 
''' </summary>
Public Class ConstructorInjection
  Dim mParams() As IRegisteredType

  ''' <summary>
  ''' Keeps the array as passed, so later changes to an explicitly passed array show in Parameters.
  ''' No arguments gives an empty array.
  ''' </summary>
  Public Sub New(ByVal ParamArray args As IRegisteredType())
    mParams = args
  End Sub

  Public ReadOnly Property Parameters() As IEnumerable(Of IRegisteredType)
    Get
      Return mParams
    End Get
  End Property

End Class
End Namespace
