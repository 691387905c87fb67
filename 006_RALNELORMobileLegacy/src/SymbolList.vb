' Implements ISymbolList by holding its own copy of the snapshots along with the id, count, list
' type, sort state, filter, name and date. The constructors chain: the shortest passes an empty
' list, the middle one defaults to SortColumns.PercentChange descending, and the last one stores
' everything. Count reports the number passed in, while VirtualCount reports the entries actually
' held, so the two can differ. SortBy only records the new column and direction and resets Page;
' it does not reorder data.
Imports RALNELOR.Mobile.Interfaces

Public Class SymbolList
    Implements ISymbolList
    Public Sub New(id As String, count As Integer, listtype As ISymbolList.ListTypeEnum, name As String, filter As String, asOfDate As String)
        ' With an empty list, VirtualCount starts at 0 whatever count says.
        Me.New(id, count, listtype, New List(Of ISymbolSnapshot), name, filter, asOfDate)
    End Sub
    Public Property Page As Integer Implements ISymbolList.Page
    Public Property TotalPages As Integer Implements ISymbolList.TotalPages
    Private mID As String, mCount As Integer, mListType As ISymbolList.ListTypeEnum
    Private data As List(Of ISymbolSnapshot)
    Public Sub New(id As String, count As Integer, listtype As ISymbolList.ListTypeEnum, symbolData As IEnumerable(Of ISymbolSnapshot), name As String, filter As String, asOfDate As String)
        Me.New(id, count, listtype, symbolData, SortColumns.PercentChange, ISymbolList.SortEnum.Desc, name, filter, asOfDate)
    End Sub
    Public Sub New(id As String, count As Integer, listtype As ISymbolList.ListTypeEnum, symbolData As IEnumerable(Of ISymbolSnapshot), sortCol As Integer, sortDir As ISymbolList.SortEnum, name As String, filter As String, asOfDate As String)
        MyBase.New()
        mID = id
        mCount = count
        mListType = listtype
        data = New List(Of ISymbolSnapshot)
        ' AddRange copies the items into a new list, so later changes to the caller's sequence do
        ' not show here; a Nothing symbolData throws ArgumentNullException.
        data.AddRange(symbolData)
        mSortColumn = sortCol
        mSortDir = sortDir
        mFilter = filter
        Me.AsOfDate = asOfDate
        Me.Name = name
    End Sub
    Public ReadOnly Property Count As Integer Implements ISymbolList.Count
        Get
            Return mCount
        End Get
    End Property


    Public ReadOnly Property ID As String Implements ISymbolList.ID
        Get
            Return mID
        End Get
    End Property

    Public ReadOnly Property ListType As ISymbolList.ListTypeEnum Implements ISymbolList.ListType
        Get
            Return mListType
        End Get
    End Property

    ''' <summary>
    ''' Returns the internal list itself, so callers who add or remove entries change VirtualCount.
    ''' </summary>
    Public ReadOnly Property SymbolData As IList(Of ISymbolSnapshot) Implements ISymbolList.SymbolData
        Get
            Return data
        End Get
    End Property

    Public ReadOnly Property VirtualCount As Integer Implements ISymbolList.VirtualCount
        Get
            If data IsNot Nothing Then
                Return data.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public Sub SortBy(sortColumn As Integer, sortDir As ISymbolList.SortEnum) Implements ISymbolList.SortBy
        mSortColumn = sortColumn
        mSortDir = sortDir
        ' Page returns to 1 after a new sort, so a caller on page 3 starts again from the first
        ' page.
        Page = 1
    End Sub
    Private mSortColumn As Integer
    Public ReadOnly Property SortColumn As Integer Implements ISymbolList.SortColumn
        Get
            Return mSortColumn
        End Get
    End Property
    ''' <summary>
    ''' The constructor overwrites this initial value with its sortDir argument.
    ''' </summary>
    Private mSortDir As ISymbolList.SortEnum = ISymbolList.SortEnum.Desc
    Public ReadOnly Property SortDir As ISymbolList.SortEnum Implements ISymbolList.SortDir
        Get
            Return mSortDir
        End Get
    End Property
    Public Property Name As String Implements ISymbolList.Name
    ''' <summary>
    ''' Set once in the constructor and exposed through Filtered.
    ''' </summary>
    Private ReadOnly mFilter As String

    Public ReadOnly Property Filtered As String Implements ISymbolList.Filtered
        Get
            Return mFilter
        End Get
    End Property

    Public Property AsOfDate As String Implements ISymbolList.AsOfDate

    Public Sub ClearData() Implements ISymbolList.ClearData
        ' Empties only the held snapshots: Count, Page and TotalPages keep their values, so a
        ' Count of 50 stays 50 while VirtualCount drops to 0.
        data.Clear()
    End Sub
End Class
