Namespace Interfaces
    ''' <summary>
    ''' IDataContext Defines an object that manages a data source
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IDataContext

        ''' <summary>
        ''' Gets the Connection String 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property ConnectionString() As String

    End Interface

End Namespace
