' A list of CFile items that adds lookups by file id and by product id, extension checks, text
' search, paging, sorting, CSV export and bulk save or delete. GetById reads a dictionary keyed by
' FileId that is kept in step by Add and Remove and is rebuilt whenever its count differs from the
' list's count. Add and Remove also drop the cached id list and the product-id grouping, which are
' rebuilt from the current items on their next read. Save, delete and clone either take a data
' source and transaction from the caller or use the DataSrc of the first item for the whole list.
Option Explicit On
Option Strict On
''' <summary>
''' Provides indexing and file extension searching.
''' </summary>
<Serializable> _
<CLSCompliant(True)> _
Public Class CFileList
    Inherits List(Of CFile)

#Region " Friend "

    ''' <summary>
    ''' Serialized with the list; once built it is returned as is until Add or Remove.
    ''' </summary>
    Private m_ids As List(Of Integer)

    ''' <summary>
    ''' Neither lookup is serialized, so after deserialization both are Nothing and are rebuilt on
    ''' first use.
    ''' </summary>
    <NonSerialized()> Private _index As Dictionary(Of Integer, CFile)
    <NonSerialized()> Private _indexByProductId As Dictionary(Of Integer, CFileList)

#End Region

#Region " *** Extensions *** "
    Public ReadOnly Property HasMp3() As Boolean
        Get
            Return Has(".mp3")
        End Get
    End Property

    Public ReadOnly Property HasHtm() As Boolean
        Get
            Return Has(".htm")
        End Get
    End Property

    Public ReadOnly Property HasTxt() As Boolean
        Get
            Return Has(".txt")
        End Get
    End Property

    Public ReadOnly Property HasJpg() As Boolean
        Get
            Return Has(".jpg")
        End Get
    End Property

    Public ReadOnly Property HasPdf() As Boolean
        Get
            Return Has(".pdf")
        End Get
    End Property

    Public ReadOnly Property FirstMp3() As CFile
        Get
            Return First(".mp3")
        End Get
    End Property

    Public ReadOnly Property FirstHtm() As CFile
        Get
            Return First(".htm")
        End Get
    End Property

    Public ReadOnly Property FirstTxt() As CFile
        Get
            Return First(".txt")
        End Get
    End Property

    Public ReadOnly Property FirstJpg() As CFile
        Get
            Return First(".jpg")
        End Get
    End Property

    Public ReadOnly Property FirstPdf() As CFile
        Get
            Return First(".pdf")
        End Get
    End Property

    ''' <summary>
    ''' The argument must already be lower case, because only the file name is lowercased, so ".mp3"
    ''' matches "Song.MP3" but ".MP3" would match nothing.
    ''' </summary>
    Private Function Has(ByVal extensionLcase As String) As Boolean
        For Each item As CFile In Me
            If item.FileName.ToLower.EndsWith(extensionLcase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the earliest match in list order, or Nothing when no file name ends with the
    ''' extension.
    ''' </summary>
    Private Function First(ByVal extensionLcase As String) As CFile
        For Each item As CFile In Me
            If item.FileName.ToLower.EndsWith(extensionLcase) Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the name of each file and it's size on each line as a string.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NamesAndSizes() As String
        Get
            Dim printer As New System.Text.StringBuilder
            For Each item As CFile In Me
                printer.AppendLine(item.FileNameAndSize)
            Next
            Return printer.ToString
        End Get
    End Property

    Public ReadOnly Property NamesAndSizesShort() As String
        Get
            Dim printer As New System.Text.StringBuilder
            For Each item As CFile In Me
                printer.AppendLine(item.FileNameAndSizeShort)
            Next
            Return printer.ToString
        End Get
    End Property


    ''' <summary>
    ''' Returns the item(s) if the name is found in any of the contents.
    ''' </summary>
    ''' <param name="nameOrId"></param>
    ''' <returns></returns>
    ''' <remarks>Accepts input value of a name or integer id.</remarks>
    Public Function Search(ByVal nameOrId As String) As CFileList
        If IsNothing(nameOrId) Then nameOrId = String.Empty
        ' Matching is case-insensitive because both the input and, in Match, the file and product
        ' names are lowercased.
        nameOrId = nameOrId.Trim.ToLower
        Dim list As CFileList = Me
        If Not String.IsNullOrEmpty(nameOrId) Then
            Dim id As Integer
            ' A numeric input is tried as a FileId first; if no file has that id, the digits fall
            ' through to name matching, so "42" with no file 42 returns files or products whose
            ' names contain "42".
            If Integer.TryParse(nameOrId, id) Then
                Dim item As CFile = GetById(id)
                If Not IsNothing(item) Then
                    list = New CFileList(1)
                    list.Add(item)
                    Return list
                End If
            End If
        End If
        ' On empty or blank input the list itself is returned rather than a copy, so changes to
        ' the result change this list.
        If String.IsNullOrEmpty(nameOrId) Then Return list
        Dim matches As New CFileList
        For Each item As CFile In list
            If Match(nameOrId, item) Then matches.Add(item)
        Next
        Return matches
    End Function

    Private Function Match(ByVal name As String, ByVal obj As CFile) As Boolean
        If Not String.IsNullOrEmpty(name) Then
            ' A hit on either the file name or its product's name is enough to include the file.
            If obj.FileName.ToLower.Contains(name) Then Return True
            If obj.Product.ProductName.ToLower.Contains(name) Then Return True
            Return False
        End If
        ' Reached only on an empty name, which Search never passes because it returns before
        ' calling Match.
        Return True
    End Function

    ''' <summary>
    ''' Same as calling cfile.clone on each item in the collection.
    ''' </summary>
    Public Function Clone(ByVal target As Framework.CDataSrc) As CFileList
        ' A remote data source gets no transaction; a local one wraps all item clones in one
        ' transaction, so a failure on any item rolls back every earlier clone.
        If TypeOf target Is Framework.CDataSrcRemote Then
            Return Clone(target, Nothing)
        Else
            Dim cn As IDbConnection = target.Local.Connection
            Dim tx As IDbTransaction = cn.BeginTransaction
            Try
                ' Assigning to the function name sets the return value, which is only handed back
                ' after Commit succeeds.
                Clone = Clone(target, tx)
                tx.Commit()
            Catch
                tx.Rollback()
                Throw
            Finally
                ' The connection is closed whether the clone committed or rolled back.
                cn.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Same as calling cfile.clone on each item in the collection.
    ''' </summary>
    Public Function Clone(ByVal target As Framework.CDataSrc, ByVal txOrNull As IDbTransaction) As CFileList
        Dim copy As New CFileList(Me.Count)
        For Each item As CFile In Me
            copy.Add(item.Clone(target, txOrNull))
        Next
        Return copy
    End Function

#End Region

#Region " Exporting "
    Public Sub ExportToCsv(ByVal response As System.Web.HttpResponse)
        ExportToCsv(response, "Files.csv")
    End Sub
    Public Sub ExportToCsv(ByVal response As System.Web.HttpResponse, ByVal fileName As String)
        Framework.CDataSrc.ExportToCsv(response, fileName)
        Dim writer As New System.IO.StreamWriter(response.OutputStream)
        ExportToCsv(writer)
        ' The writer is flushed before response.End so the buffered rows reach the output stream
        ' before the response is ended.
        writer.Flush()
        response.End()
    End Sub
    Public Sub ExportToCsv(ByVal filePath As String)
        Using sw As New System.IO.StreamWriter(filePath)
            ExportToCsv(sw)
        End Using
    End Sub
    Protected Sub ExportToCsv(ByVal sw As System.IO.StreamWriter)
        ' The header names must stay in the same order as the values written for each record
        ' below.
        Dim columnNames() As String = _
            {"FileId" _
            , "FileProductId" _
            , "FileSize" _
            , "FileName" _
}
        Framework.CDataSrc.ExportToCsv(columnNames, sw)
        For Each record As CFile In Me
            Dim values() As Object = _
                {record.FileId _
                , record.FileProductId _
                , record.FileSize _
                , record.FileName _
}
            Framework.CDataSrc.ExportToCsv(values, sw)
        Next
    End Sub
#End Region

#Region " Construction "

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub

    ''' <summary>
    ''' Copy constructor.
    ''' </summary>
    ''' <param name="list"></param>
    Public Sub New(ByVal list As CFileList)
        ' The base constructor copies the items into a new list, so the two lists share CFile
        ' objects but not their order or membership.
        MyBase.New(list)
        ' The copy gets its own copy of the source's dictionary, so an Add or Remove on either list
        ' leaves the other's index alone.
        If Not IsNothing(list._index) Then _index = New Dictionary(Of Integer, CFile)(list._index)
    End Sub

    Public Sub New(ByVal list As IList)
        MyClass.New(list.Count)
        For Each item As CFile In list
            ' MyBase.Add is used because a freshly built list has no index or caches to keep in
            ' step.
            MyBase.Add(item)
        Next
    End Sub
#End Region

#Region " Paging "

    Public Function Top(ByVal count As Integer) As CFileList
        ' Returns this same list, not a copy, when the count covers every item.
        If count >= Me.Count Then Return Me
        Return New CFileList(Framework.CUtilities.Page(Me, count, 0))
    End Function

    Public Function Bottom(ByVal count As Integer) As CFileList
        ' The count is clamped to the list size; with 10 items, Bottom(3) takes GetRange(7, 3),
        ' the last three items, and Bottom(20) returns all 10.
        If count > Me.Count Then count = Me.Count
        Return New CFileList(Me.GetRange(Me.Count - count, count))
    End Function

    Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CFileList
        Return New CFileList(Framework.CUtilities.Page(Me, pageSize, pageIndex))
    End Function

#End Region

#Region " Same Property Values "
    Public Function HaveSameValue(ByVal propertyName As String) As Boolean
        Return Framework.CReflection.HaveSameValue(Me, propertyName)
    End Function
    Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
        Framework.CReflection.SetSameValue(Me, propertyName, value)
    End Sub
#End Region

#Region " Sorting "

    Private Class CFileList_SortBy : Inherits Framework.CReflection.GenericSortBy : Implements IComparer(Of CFile)
        Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
            MyBase.New(propertyName, descending, list)
        End Sub
        ''' <summary>
        ''' The typed Compare satisfies IComparer(Of CFile) by forwarding to the base
        ''' reflection-based comparison.
        ''' </summary>
        Public Shadows Function Compare(ByVal x As CFile, ByVal y As CFile) As Integer Implements System.Collections.Generic.IComparer(Of CFile).Compare
            Return MyBase.Compare(x, y)
        End Function
    End Class

    Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CFileList
        ' Sorting works on a copy, so this list keeps its order and an empty list returns an empty
        ' copy.
        SortBy = New CFileList(Me)
        If Me.Count = 0 Then Return SortBy
        SortBy.Sort(New CFileList_SortBy(propertyName, descending, Me))
    End Function

#End Region

#Region " Data Source "

    Public Sub SaveAll()
        If Me.Count = 0 Then Exit Sub
        ' The first item's data source is used for every item, so an empty list does nothing.
        SaveAll(Me(0).DataSrc)
    End Sub

    Public Sub DeleteAll()
        If Me.Count = 0 Then Exit Sub
        DeleteAll(Me(0).DataSrc)
    End Sub

    Public Sub SaveAll(ByVal dataSrc As Framework.CDataSrc)
        ' The whole list is passed to the data source in one call instead of saving item by item.
        dataSrc.BulkSave(Me)
    End Sub

    Public Sub DeleteAll(ByVal dataSrc As Framework.CDataSrc)
        dataSrc.BulkDelete(Me)
    End Sub

    Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
        For Each item As CFile In Me
            ' Each item saves itself in the caller's transaction, or without one when Nothing is
            ' passed.
            item.Save(txOrNull)
        Next
    End Sub

    Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
        For Each item As CFile In Me
            item.Delete(txOrNull)
        Next
    End Sub

    Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
        If Me.Count = 0 Then Exit Sub
        ' Like SaveAll(), this takes the data source from the first item and does nothing on an
        ' empty list.
        SaveAll(Me(0).DataSrc, txIsolationLevel)
    End Sub

    Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
        If Me.Count = 0 Then Exit Sub
        DeleteAll(Me(0).DataSrc, txIsolationLevel)
    End Sub

    Public Sub SaveAll(ByVal dataSrc As Framework.CDataSrc, ByVal txIsolationLevel As IsolationLevel)
        dataSrc.BulkSave(Me, txIsolationLevel)
    End Sub

    Public Sub DeleteAll(ByVal dataSrc As Framework.CDataSrc, ByVal txIsolationLevel As IsolationLevel)
        dataSrc.BulkDelete(Me, txIsolationLevel)
    End Sub

#End Region

#Region " Objects "

    ''' <summary>
    ''' Lazy-loaded list of ids.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Ids() As List(Of Integer)
        Get
            ' Built once in list order and cached until the next Add or Remove through this class.
            If m_ids Is Nothing Then
                Dim buffer As New List(Of Integer)(Me.Count)
                For Each item As CFile In Me
                    buffer.Add(item.FileId)
                Next
                m_ids = buffer
            End If
            Return m_ids
        End Get
    End Property

    Public Function GetByIds(ByVal ids As List(Of Integer)) As CFileList
        Dim buffer As New CFileList(ids.Count)
        For Each id As Integer In ids
            ' Ids with no matching file are skipped, so the result may be shorter than the input
            ' and follows the order of the ids given.
            If Not GetById(id) Is Nothing Then
                buffer.Add(GetById(id))
            End If
        Next
        Return buffer
    End Function

#End Region

#Region " Add & Remove Synchronization "

    Public Overloads Sub Add(ByVal item As CFile)
        If Not IsNothing(_index) Then
            ' A duplicate FileId is not stored again; the index then has fewer entries than the
            ' list, so the next Index read rebuilds it.
            If Not _index.ContainsKey(item.FileId) Then
                _index(item.FileId) = item
            End If
        End If
        MyBase.Add(item)
        ' Reset after the base add so the cached id list and product grouping reflect the new item
        ' on their next read.
        ResetIndexes()
    End Sub

    Public Overloads Sub Remove(ByVal item As CFile)
        If Not IsNothing(_index) Then
            If _index.ContainsKey(item.FileId) Then
                ' The entry is dropped by FileId even if this exact item is not in the list, and
                ' the resulting count mismatch makes the next Index read rebuild it.
                _index.Remove(item.FileId)
            End If
        End If
        MyBase.Remove(item)
        ResetIndexes()
    End Sub

    ''' <summary>
    ''' Add and Remove drop the id list and the lookups built from the items, so each is built
    ''' afresh from the current items on its next read.
    ''' </summary>
    Private Sub ResetIndexes()
        m_ids = Nothing
        _indexByProductId = Nothing
    End Sub

    Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CFile))
        For Each item As CFile In itemsToAdd
            ' Each item goes through the single-item Add, so the index and caches stay in step for
            ' every one.
            Add(item)
        Next
    End Sub

    Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CFile))
        For Each item As CFile In itemsToRemove
            Remove(item)
        Next
    End Sub

#End Region

#Region " Get File By Keys "

    Public Function GetById(ByVal fileId As Integer) As CFile
        GetById = Nothing
        ' TryGetValue leaves the result as Nothing when the id is absent.
        Index.TryGetValue(fileId, GetById)
    End Function

    ''' <summary>
    ''' Returns the Index.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>If the index doesn't exist or the counts are out of sync, the Index is (re)built.</remarks>
    Private ReadOnly Property Index() As Dictionary(Of Integer, CFile)
        Get
            ' Return the existing index if it is in sync.
            If Not IsNothing(_index) AndAlso _index.Count = Me.Count Then Return _index
            ' Rebuild the index.
            ' Filled before it is stored, so a reader on another thread never sees a part-built index.
            Dim result As New Dictionary(Of Integer, CFile)(Me.Count)
            For Each item As CFile In Me
                ' When two items share a FileId the later one wins, and the dictionary stays
                ' smaller than the list, so it is rebuilt on every read while duplicates remain.
                result(item.FileId) = item
            Next
            _index = result
            Return _index
        End Get
    End Property

#End Region
    
#Region " Product Id Index "

    Public Function GetByProductId(ByVal productId As Integer) As CFileList
        GetByProductId = Nothing
        ' A product with no files gets a new empty list that is stored in the grouping, so
        ' repeated calls return the same instance until the next Add or Remove.
        If Not IndexByProductId.TryGetValue(productId, GetByProductId) Then
            GetByProductId = New CFileList
            ' Callers receive the cached group list itself, so changing it changes what later
            ' calls for that product return.
            IndexByProductId(productId) = GetByProductId
        End If
    End Function

#End Region

#Region " IndexByProductId "

    ''' <summary>
    ''' Lazy-loaded index of CFileLists by ProductId.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property IndexByProductId() As Dictionary(Of Integer, CFileList)
        Get
            ' The grouping is built on first use and after Add or Remove; items in each group keep
            ' their order in this list.
            If IsNothing(_indexByProductId) Then
                Dim index As New Dictionary(Of Integer, CFileList)
                Dim itemsFound As CFileList = Nothing
                For Each item As CFile In Me
                    ' Each item is appended to its product's group, creating the group the first
                    ' time that product id appears.
                    If Not index.TryGetValue(item.FileProductId, itemsFound) Then
                        itemsFound = New CFileList
                        index(item.FileProductId) = itemsFound
                    End If
                    ' The group list's own Add keeps that group's index and caches in step as it
                    ' is filled.
                    itemsFound.Add(item)
                Next
                _indexByProductId = index
            End If
            Return _indexByProductId
        End Get
    End Property

#End Region

End Class
