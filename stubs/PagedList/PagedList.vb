' Stand-in for PagedList: cuts one page out of a sequence and tells where that page sits.
Imports System.Runtime.CompilerServices

Namespace PagedList
    ''' <summary>Where a page sits among all pages of a sequence.</summary>
    Public Interface IPagedList
        ReadOnly Property PageCount As Integer
        ReadOnly Property TotalItemCount As Integer
        ReadOnly Property PageNumber As Integer
        ReadOnly Property PageSize As Integer
        ReadOnly Property HasPreviousPage As Boolean
        ReadOnly Property HasNextPage As Boolean
        ReadOnly Property IsFirstPage As Boolean
        ReadOnly Property IsLastPage As Boolean
        ReadOnly Property FirstItemOnPage As Integer
        ReadOnly Property LastItemOnPage As Integer
    End Interface

    ''' <summary>
    ''' The library's IPagedList(Of T) also declares an indexer, Count and GetMetaData.
    ''' </summary>
    Public Interface IPagedList(Of T)
        Inherits IPagedList, IEnumerable(Of T)
    End Interface

    ''' <summary>
    ''' The library's PagedList keeps its page in a private list, but this one is a List(Of T). Add
    ''' or Remove therefore change Count, FirstItemOnPage and LastItemOnPage, but not TotalItemCount
    ''' or PageCount.
    ''' </summary>
    Public Class PagedList(Of T)
        Inherits List(Of T)
        Implements IPagedList(Of T)

        ''' <summary>Page pageNumber (from 1) of superset, pageSize items a page.</summary>
        Public Sub New(superset As IEnumerable(Of T), pageNumber As Integer, pageSize As Integer)
            If pageNumber < 1 Then Throw New ArgumentOutOfRangeException(NameOf(pageNumber), pageNumber, "PageNumber cannot be below 1.")
            If pageSize < 1 Then Throw New ArgumentOutOfRangeException(NameOf(pageSize), pageSize, "PageSize cannot be less than 1.")
            superset = If(superset, Enumerable.Empty(Of T)())
            Me.PageNumber = pageNumber
            Me.PageSize = pageSize
            TotalItemCount = superset.Count()
            PageCount = CInt(Math.Ceiling(TotalItemCount / pageSize))
            AddRange(superset.Skip((pageNumber - 1) * pageSize).Take(pageSize))
        End Sub

        Public ReadOnly Property PageCount As Integer Implements IPagedList.PageCount
        Public ReadOnly Property TotalItemCount As Integer Implements IPagedList.TotalItemCount
        Public ReadOnly Property PageNumber As Integer Implements IPagedList.PageNumber
        Public ReadOnly Property PageSize As Integer Implements IPagedList.PageSize
        Public ReadOnly Property HasPreviousPage As Boolean Implements IPagedList.HasPreviousPage
            Get
                Return PageNumber > 1
            End Get
        End Property
        Public ReadOnly Property HasNextPage As Boolean Implements IPagedList.HasNextPage
            Get
                Return PageNumber < PageCount
            End Get
        End Property
        Public ReadOnly Property IsFirstPage As Boolean Implements IPagedList.IsFirstPage
            Get
                Return PageNumber = 1
            End Get
        End Property
        Public ReadOnly Property IsLastPage As Boolean Implements IPagedList.IsLastPage
            Get
                Return PageNumber >= PageCount
            End Get
        End Property
        Public ReadOnly Property FirstItemOnPage As Integer Implements IPagedList.FirstItemOnPage
            Get
                Return If(Count = 0, 0, (PageNumber - 1) * PageSize + 1)
            End Get
        End Property
        Public ReadOnly Property LastItemOnPage As Integer Implements IPagedList.LastItemOnPage
            Get
                Return If(Count = 0, 0, FirstItemOnPage + Count - 1)
            End Get
        End Property
    End Class

    Public Module PagedListExtensions
        <Extension>
        Public Function ToPagedList(Of T)(superset As IEnumerable(Of T), pageNumber As Integer, pageSize As Integer) As IPagedList(Of T)
            Return New PagedList(Of T)(superset, pageNumber, pageSize)
        End Function
    End Module
End Namespace
