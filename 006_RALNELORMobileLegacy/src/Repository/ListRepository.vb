' Fetches symbol lists from an IListService and builds SymbolList objects from the replies. Each
' public call describes its request as a ListData. That request is either built fresh at page 1 or
' derived from an existing list through dataMapper, and SetSort then fills in the sort column and
' direction. The private Load picks the service call by list type, maps each returned row through
' symMapper, and appends it after the rows the list already holds. Both mappers are built once in
' the constructor and shared by every call.
Imports RALNELOR.Utils.DataMap
Imports RALNELOR.Mobile.Interfaces

Namespace Repository
Public Class ListRepository
    Implements IListRepository

    Sub New(listService As IListService)
        If listService Is Nothing Then
            Throw New ArgumentNullException("listService")
        End If

        svc = listService

        map = New MappingManager
        ' Must come after map is assigned, because both mappers are registered on that instance.
        SetDataMap()
    End Sub

    Private svc As IListService
    Private map As New MappingManager
    Private dataMapper As TypeMapping(Of ISymbolList, ListData)
    Private symMapper As TypeMapping(Of SymbolDataJsonReturn, SymbolSnapshot)

    ''' <summary>
    ''' Gives the mode string sent to the service for each list type. Any other enum value throws,
    ''' so both the public Load and the one-way dataMapper mapping fail on it.
    ''' </summary>
    Private Function ListTypeToString(type As ISymbolList.ListTypeEnum) As String
        Select Case type
            Case ISymbolList.ListTypeEnum.Index : Return "Index"
            Case ISymbolList.ListTypeEnum.List : Return "List"
            Case ISymbolList.ListTypeEnum.WatchList : Return "WatchList"
            Case ISymbolList.ListTypeEnum.Scan : Return "Scan"
            Case Else : Throw New Exception("ListType" & type.ToString & " not supported")
        End Select
    End Function

    Private Sub SetDataMap()

        ' ID and Page map both ways, while mode is filled one way from ListType. Sort and dir are
        ' not mapped here, so LoadMore and ReLoad call SetSort after dataMapper.CreateFrom.
        dataMapper = map.Map(Of ISymbolList, ListData)
        dataMapper.AddMapping(Function(x) x.ID, Function(x) x.ListID)
        dataMapper.AddMapping(Function(x) CObj(x.Page), Function(x) x.page)
        dataMapper.AddOneWayMap(Function(x) ListTypeToString(x.ListType), Function(x) x.mode)

        ' AutoMap covers members with matching names, and the lines below pair the service's short
        ' field names with the snapshot properties.
        symMapper = map.Map(Of SymbolDataJsonReturn, SymbolSnapshot).AutoMap
        symMapper.AddMapping(Function(x) x.nme, Function(x) x.Description)
        symMapper.AddMapping(Function(x) x.i, Function(x) x.ID)
        symMapper.AddMapping(Function(x) x.Net, Function(x) x.NetChange)
        symMapper.AddMapping(Function(x) x.Perc, Function(x) x.PercentChange)
        symMapper.AddMapping(Function(x) x.Pr, Function(x) x.Price)
        symMapper.AddMapping(Function(x) CObj(x.vol), Function(x) x.Volume) 'CObj needed to force numeric to long

    End Sub

    ''' <summary>
    ''' Overwrites ld.sort and ld.dir from the list. A sort column outside the three cases throws
    ''' instead of falling back to a default.
    ''' </summary>
    Private Sub SetSort(ld As ListData, symList As ISymbolList)
        Dim sortCol As String

        Select Case symList.SortColumn
            Case SortColumns.Symbols : sortCol = "sym"
            Case SortColumns.LastPrice : sortCol = "price"
            Case SortColumns.PercentChange : sortCol = "percent"
            Case Else : Throw New Exception("Unsupported sort column" & symList.SortColumn)
        End Select

        ld.sort = sortCol
        ' Any direction other than Asc is sent as "desc".
        If symList.SortDir = ISymbolList.SortEnum.Asc Then
            ld.dir = "asc"
        Else
            ld.dir = "desc"
        End If

    End Sub

    ''' <summary>
    ''' Copies ID, list type, sort settings, as-of date and page from the source list, and takes the
    ''' count, rows, name and filter from the caller.
    ''' </summary>
    Private Function CreateFrom(list As ISymbolList, name As String, count As Integer, data As IEnumerable(Of ISymbolSnapshot), filter As String) As SymbolList
        Dim nList As New SymbolList(list.ID, count, list.ListType, data, list.SortColumn, list.SortDir, name, filter, list.AsOfDate)
        nList.Page = list.Page
        Return nList
    End Function


    Public Async Function Load(listID As String, name As String, type As ISymbolList.ListTypeEnum) As Task(Of ISymbolList) Implements IListRepository.Load
        Return Await Load(listID, name, type, Nothing)
    End Function

    ''' <summary>
    ''' Only List and WatchList requests pass the filter on; Scan and Index requests ignore it.
    ''' Every service call gets an empty callback.
    ''' </summary>
    Private Async Function LoadRemote(type As ISymbolList.ListTypeEnum, ld As ListData, Optional filter As String = Nothing) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn)))
        Select Case type
            Case ISymbolList.ListTypeEnum.List, ISymbolList.ListTypeEnum.WatchList : Return Await svc.ListDataAsync(ld, Sub() Return, filter)
            Case ISymbolList.ListTypeEnum.Scan : Return Await svc.EasyScanDataAsync(ld, Sub() Return)
            Case ISymbolList.ListTypeEnum.Index : Return Await svc.MarketIndexes(ld, Sub() Return)
            Case Else : Throw New Exception("Unsupported list type " & type.ToString)
        End Select
    End Function


    Public Async Function Load(listID As String, name As String, type As ISymbolList.ListTypeEnum, filter As String) As Task(Of ISymbolList) Implements IListRepository.Load

        Dim ld As New ListData
        ld.ListID = listID
        ld.page = 1
        ld.mode = ListTypeToString(type)
        ' SetSort below replaces this value with the one for the new list's sort column.
        ld.sort = "price"

        ' Built with count 0 and no as-of date, only to carry type, name, filter and sort settings
        ' into the private Load.
        Dim list As New SymbolList(listID, 0, type, name, filter, Nothing)

        SetSort(ld, list)

        Return Await Load(ld, name, list, filter)

    End Function

    Private Async Function Load(ld As ListData, name As String, list As ISymbolList, filter As String) As Task(Of ISymbolList)

        Dim resp = Await LoadRemote(list.ListType, ld, filter)
        Dim l As SymbolList
        If resp IsNot Nothing Then
            Dim nSymList As New List(Of ISymbolSnapshot)
            nSymList.AddRange(list.SymbolData) 'start with what we already have

            ' Rows are appended in the order the service returns them, so the rows of page 2
            ' follow those of page 1.
            For Each row In resp.data
                nSymList.Add(symMapper.CreateFrom(row))
            Next

            ' Count comes from resp.RowCount rather than from the number of rows held. LoadMore
            ' compares it with VirtualCount to decide whether another page exists.
            l = CreateFrom(list, name, resp.RowCount, nSymList, filter)
            l.AsOfDate = resp.asOf
            ' Records the page just fetched, so a later LoadMore or ReLoad derives its next
            ' request from it.
            l.Page = ld.page
            Return l
        Else 'return existing list, not sure this should ever happen
            Return list
        End If
    End Function
    

    Public Async Function LoadMore(list As ISymbolList) As Task(Of ISymbolList) Implements IListRepository.LoadMore
        ' When VirtualCount has reached Count, the list comes back unchanged with no service call.
        ' Otherwise a list on page 2 gets ld.page 3, and that page's rows are appended after the
        ' current ones.
        If list.VirtualCount < list.Count Then
            Dim ld = dataMapper.CreateFrom(list)
            SetSort(ld, list)
            ld.page += 1
            Return Await Load(ld, list.Name, list, Nothing)
        Else
            Return list
        End If
    End Function


    Public Async Function RefreshSymbols(list As ISymbolList, startIndex As Integer, endIndex As Integer, filter As String) As Task(Of ISymbolList) Implements IListRepository.RefreshSymbols
        Dim ids As New List(Of Integer)

        Dim symList As New List(Of ISymbolSnapshot)

        symList.AddRange(list.SymbolData) 'start with what we already have

        ' endIndex is exclusive. With startIndex 5 and endIndex 8, the IDs at positions 5, 6 and 7
        ' are collected; an endIndex not above startIndex sends an empty ID list.
        For i = startIndex To endIndex - 1
            ids.Add(list.SymbolData(i).ID)
        Next

        Dim resp = Await svc.SymbolDataAsync(ids, Sub() Return)

        If resp IsNot Nothing Then
            Dim index = 0
            ' Replies are matched to positions by order, so resp.data(0) replaces position 5 in
            ' the example above. When resp is Nothing, the copied rows stay as they were.
            For i = startIndex To endIndex - 1
                symList(i) = symMapper.CreateFrom(resp.data(index))
                index += 1
            Next i
        End If

        ' The input list's count is kept, since only existing rows were replaced.
        Return CreateFrom(list, list.Name, list.Count, symList, filter)

    End Function

    Public Async Function ReLoad(list As ISymbolList, filter As String) As Task(Of ISymbolList) Implements IListRepository.ReLoad
        Dim ld = dataMapper.CreateFrom(list)
        SetSort(ld, list)
        ' Empties the caller's list so the first Load starts from no rows. Each pass then feeds in
        ' the list returned by the previous one, so a list on page 3 fetches pages 1, 2 and 3 in
        ' turn and ends on page 3.
        list.ClearData()
        ' Every page loaded so far is asked again from the first (the bound is read once).
        For p = 1 To Math.Max(ld.page, 1)
            ld.page = p
            list = Await Load(ld, list.Name, list, filter)
        Next
        Return list
    End Function


End Class
End Namespace
