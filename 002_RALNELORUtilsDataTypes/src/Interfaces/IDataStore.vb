Namespace Interfaces
    ''' <summary>
    ''' Provides a Generic Way to Persist Data or write Objects of A Specific type.
    ''' </summary>
    ''' <typeparam name="Key">A HashKey used to reference the object</typeparam>
    ''' <typeparam name="Obj">The Object to Be persisted</typeparam>
    ''' <remarks></remarks>
    Public Interface IDataStore(Of Key, Obj)

        ''' <summary>
        ''' This is a Streaming complement to the Object So the Object can be easily added or updated
        ''' </summary>
        ''' <param name="key">The hash key or Key of the Object</param>
        ''' <param name="obj">the Object to be written</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function WriteAsync(key As Key, obj As Obj) As System.Threading.Tasks.Task

        ''' <summary>
        ''' This is a Non Thread Operation that Writes The Object or Updates
        ''' </summary>
        ''' <param name="key">The hash key or Key of the Object</param>
        ''' <param name="obj">the Object to be written</param>
        ''' <remarks></remarks>
        Sub Write(key As Key, obj As Obj)

        ''' <summary>
        ''' Read The Object from persistance
        ''' </summary>
        ''' <param name="key">Hash Key to Lookup the Object</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function Read(key As Key) As Obj

        ''' <summary>
        ''' Read the object from perssiance in a Non Thread block way.
        ''' </summary>
        ''' <param name="key">Has Key to lookup The object</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function ReadAsync(key As Key) As Task(Of Obj)

        ''' <summary>
        ''' Notifies a listener that somethingh chaanged in the store
        ''' Note: that accessing the store may not send this event, this
        ''' indicates that an object M has been changed in the store where
        ''' one of more objects has been removed added or updated. by the store
        ''' direct write this event willl be thrown by this class.
        ''' </summary>
        ''' <param name="key"></param>
        ''' <remarks></remarks>
        Event StoreChanged(key As Key)

        ''' <summary>
        ''' Read all objects from store in a Non Streaming model
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function ReadAll() As IEnumerable(Of KeyValuePair(Of Key, Obj))

        ''' <summary>
        ''' ReadAll operation in a Asyncronus model. 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function ReadAllAsync() As Task(Of IEnumerable(Of KeyValuePair(Of Key, Obj)))

    End Interface
End Namespace
