' Holds CTopic objects as a generic list and adds name search, id lookup, paging, sorted copies,
' CSV export, cloning into another data source, and bulk save or delete. Three derived views sit
' beside the items: the Names and Ids lists, built on first read and dropped by ResetIndexes, and
' an id dictionary. The Add and Remove overloads patch that dictionary when it exists, and Index
' rebuilds it whenever its size differs from the list. Only those overloads reset the views;
' inherited members such as Insert or Clear, and the IList constructor, go around them.
Imports Framework
Imports System.Web
Imports System.IO

<Serializable(), CLSCompliant(True)> Public Class CTopicList
  Inherits List(Of CTopic)

#Region " List Fields "

  ' Non-unique set of columns -- for lists
  Private m_names As List(Of String)
  Private m_ids As List(Of Int32)
  <NonSerialized()> Private _index As Dictionary(Of Int32, CTopic)

#End Region

#Region " Including "

  ''' <summary>
  ''' Each check reads the topic's Products through the product-topic cache; kept topics stay in
  ''' their original order.
  ''' </summary>
  Public Function HavingProducts() As CTopicList
    Dim result As New CTopicList(Me.Count)
    For Each obj As CTopic In Me
      If obj.Products.Count > 0 Then result.Add(obj)
    Next
    Return result
  End Function

#End Region

#Region " Distinct Column Values (Non-unique Set) "

  ''' <summary>A non-unique set of objs</summary>
  Public ReadOnly Property Names() As List(Of String)
    Get
      ' Built on first read, and again after Add or Remove.
      If IsNothing(m_names) Then
        Dim result As New List(Of String)(Me.Count)
        For Each obj As CTopic In Me
          result.Add(obj.TopicName)
        Next
        m_names = result
      End If
      Return m_names
    End Get
  End Property

#End Region

#Region " Filtering "

  ''' <summary>
  ''' The term is trimmed and lower-cased once, then matched as a substring of each lower-cased
  ''' TopicName; ids are never compared. An empty or Nothing term returns this same list, not a
  ''' copy. Example: " Math " becomes "math" and matches "Applied Mathematics".
  ''' </summary>
  Public Function Search(ByVal nameOrId As String) As CTopicList
    If IsNothing(nameOrId) Then nameOrId = String.Empty
    nameOrId = nameOrId.Trim.ToLower

    If String.IsNullOrEmpty(nameOrId) Then Return Me

    Dim result As New CTopicList
    For Each obj As CTopic In Me
      If Match(nameOrId, obj) Then
        result.Add(obj)
        Continue For
      End If
    Next
    Return result
  End Function

  ''' <summary>
  ''' A topic whose TopicName is Nothing never matches a non-empty term; an empty term matches
  ''' everything.
  ''' </summary>
  Private Overloads Function Match(ByVal name As String, ByVal obj As CTopic) As Boolean
    If Not String.IsNullOrEmpty(name) Then
      If Not IsNothing(obj.TopicName) AndAlso obj.TopicName.ToLower.Contains(name) Then Return True
      Return False
    End If
    Return True
  End Function

#End Region

#Region " Clone "

  ''' <summary>
  ''' A remote data source gets no transaction. A local one clones every topic inside one
  ''' transaction on its own connection: it commits on success, rolls back and rethrows on any
  ''' error, and closes the connection either way.
  ''' </summary>
  Public Function Clone(ByVal target As CDataSrc) As CTopicList
    If TypeOf target Is CDataSrcRemote Then
      Return Clone(target, Nothing)
    Else
      Dim conn As IDbConnection = target.Local.Connection()
      Dim tx As IDbTransaction = conn.BeginTransaction
      Try
        Dim list As CTopicList = Clone(target, tx)
        tx.Commit()
        Return list
      Catch
        tx.Rollback()
        Throw
      Finally
        conn.Close()
      End Try
    End If
  End Function

  Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As System.Data.IDbTransaction) As CTopicList
    Dim result As New CTopicList(Me.Count)
    For Each obj As CTopic In Me
      result.Add(obj.Clone(target, txOrNull))
    Next
    Return result
  End Function

#End Region

#Region " Export to CSV "

  Public Sub ExportToCsv(ByVal response As HttpResponse)
    ExportToCsv(response, "Topics.csv")
  End Sub

  ''' <summary>
  ''' The writer is flushed before response.End, because End stops the request, so text still
  ''' buffered in the StreamWriter would never be sent.
  ''' </summary>
  Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
    CDataSrc.ExportToCsv(response, fileName)
    Dim sw As New StreamWriter(response.OutputStream)
    ExportToCsv(sw)
    sw.Flush()
    response.End()
  End Sub

  Public Sub ExportToCsv(ByVal filePath As String)
    Using sw As New StreamWriter(filePath)
      ExportToCsv(sw)
    End Using
  End Sub

  ''' <summary>
  ''' Writes one header row of the two column names, then one row per topic in the list's current
  ''' order.
  ''' </summary>
  Protected Sub ExportToCsv(ByVal sw As StreamWriter)
    Dim colNames() As String = New String() {"TopicId", "TopicName"}
    CDataSrc.ExportToCsv(colNames, sw)
    For Each obj As CTopic In Me
      Dim colValues As Object() = New Object() {obj.TopicId, obj.TopicName}
      CDataSrc.ExportToCsv(colValues, sw)
    Next
  End Sub

#End Region

#Region " List Constructors - just wrappers "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal capacity As Integer)
    MyBase.New(capacity)
  End Sub

  ''' <summary>
  ''' The copy gets its own copy of the source list's id index dictionary, so Add or Remove on
  ''' either list leaves the other's index alone.
  ''' </summary>
  Public Sub New(ByVal list As CTopicList)
    MyBase.New(list)
    If Not IsNothing(list._index) Then Me._index = New Dictionary(Of Int32, CTopic)(list._index)
  End Sub

  ''' <summary>
  ''' Every element must be a CTopic or the loop throws InvalidCastException; items go through
  ''' MyBase.Add, so no dictionary or view is touched.
  ''' </summary>
  Public Sub New(ByVal list As IList)
    MyBase.New(list.Count)
    For Each obj As CTopic In list
      MyBase.Add(obj)
    Next
  End Sub

#End Region

#Region " Limiting "

  ''' <summary>
  ''' A count at or above the size returns this same list rather than a copy; otherwise the first
  ''' page of that size is copied.
  ''' </summary>
  Public Function Top(ByVal count As Integer) As CTopicList
    If count >= Me.Count Then Return Me
    Return New CTopicList(CUtilities.Page(Me, count, 0))
  End Function

  ''' <summary>
  ''' The count is clamped to the size, so the range starts at Count - count: with 10 topics,
  ''' Bottom(3) copies items 7 to 9 and Bottom(20) copies all 10.
  ''' </summary>
  Public Function Bottom(ByVal count As Integer) As CTopicList
    If count > Me.Count Then count = Me.Count
    Return New CTopicList(Me.GetRange(Me.Count - count, count))
  End Function

#End Region

#Region " Paging "

  Public Function Page(ByVal pageSize As Int32, ByVal pageIndex As Int32) As CTopicList
    Return New CTopicList(CUtilities.Page(Me, pageSize, pageIndex))
  End Function

#End Region

#Region " Generic Property / Method "

  Public Function HaveSameValue(ByVal propertyName As String) As Boolean
    Return CReflection.HaveSameValue(Me, propertyName)
  End Function

  Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
    CReflection.SetSameValue(Me, propertyName, value)
  End Sub

#End Region

#Region " Sort "

  ''' <summary>
  ''' Sorts a copy by the named property through reflection, leaving this list's order unchanged; an
  ''' empty list returns its empty copy at once.
  ''' </summary>
  Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CTopicList
    Dim sorted As New CTopicList(Me)
    If Me.Count = 0 Then Return sorted
    sorted.Sort(New CTopicList_SortBy(propertyName, descending, Me))
    Return sorted
  End Function

  Private Class CTopicList_SortBy
    Inherits CReflection.GenericSortBy
    Implements IComparer(Of CTopic)
    Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As System.Collections.IList)
      MyBase.New(propertyName, descending, list)
    End Sub
    Public Function Compare(ByVal x As CTopic, ByVal y As CTopic) As Integer Implements System.Collections.Generic.IComparer(Of CTopic).Compare
      Return MyBase.Compare(x, y)
    End Function
  End Class

#End Region

#Region " Persist "

  ''' <summary>
  ''' The first item's DataSrc receives the whole list through the data-source overload; an empty
  ''' list does nothing.
  ''' </summary>
  Public Sub SaveAll()
    If Me.Count = 0 Then Exit Sub
    SaveAll(Me(0).DataSrc)
  End Sub

  Public Sub DeleteAll()
    If Me.Count = 0 Then Exit Sub
    DeleteAll(Me(0).DataSrc)
  End Sub

  Public Sub SaveAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkSave(Me)
  End Sub

  Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkDelete(Me)
  End Sub

  ''' <summary>
  ''' The transaction overloads save or delete items one at a time, in list order, on the given
  ''' transaction instead of going through BulkSave or BulkDelete.
  ''' </summary>
  Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
    For Each obj As CTopic In Me
      obj.Save(txOrNull)
    Next
  End Sub

  Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
    For Each obj As CTopic In Me
      obj.Delete(txOrNull)
    Next
  End Sub

  Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
    If Me.Count = 0 Then Exit Sub
    SaveAll(Me(0).DataSrc, txIsolationLevel)
  End Sub

  Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
    If Me.Count = 0 Then Exit Sub
    DeleteAll(Me(0).DataSrc, txIsolationLevel)
  End Sub

  Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
    dataSrc.BulkSave(Me, txIsolationLevel)
  End Sub

  Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
    dataSrc.BulkDelete(Me, txIsolationLevel)
  End Sub


#End Region

#Region " Ids "

  Public ReadOnly Property Ids() As List(Of Int32)
    Get
      ' Cached on first read like Names, until Add or Remove.
      If m_ids Is Nothing Then
        Dim result As New List(Of Int32)(Me.Count)
        For Each obj As CTopic In Me
          result.Add(obj.TopicId)
        Next
        m_ids = result
      End If
      Return m_ids
    End Get
  End Property

  ''' <summary>
  ''' Results follow the order of ids; ids with no topic are skipped, and a repeated id adds the
  ''' same topic again.
  ''' </summary>
  Public Function GetByIds(ByVal ids As List(Of Int32)) As CTopicList
    Dim list As New CTopicList(ids.Count)
    For Each id As Int32 In ids
      If GetById(id) Is Nothing = False Then list.Add(GetById(id))
    Next
    Return list
  End Function

#End Region

#Region " Unique Column Values (Unique Set) "

  ''' <summary>
  ''' The dictionary is patched only when it has already been built, and an id already in it keeps
  ''' its first topic; Index rebuilds it later if its size drifts from the list.
  ''' </summary>
  Public Overloads Sub Add(ByVal item As CTopic)
    If Not IsNothing(_index) Then
      If Not _index.ContainsKey(item.TopicId) Then
        _index(item.TopicId) = item
      End If
    End If
    MyBase.Add(item)
    ResetIndexes()
  End Sub

  ''' <summary>
  ''' The id leaves the dictionary even when another item with that id remains; the resulting size
  ''' mismatch makes Index rebuild it.
  ''' </summary>
  Public Overloads Sub Remove(ByVal item As CTopic)
    If Not IsNothing(_index) Then
      If _index.ContainsKey(item.TopicId) Then
        _index.Remove(item.TopicId)
      End If
    End If
    MyBase.Remove(item)
    ResetIndexes()
  End Sub

  ''' <summary>
  ''' Add and Remove drop the name and id lists, so each is built
  ''' afresh from the current items on its next read.
  ''' </summary>
  Private Sub ResetIndexes()
    m_names = Nothing
    m_ids = Nothing
  End Sub

  Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CTopic))
    For Each item As CTopic In itemsToAdd
      Add(item)
    Next
  End Sub

  Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CTopic))
    For Each item As CTopic In itemsToRemove
      Remove(item)
    Next
  End Sub

  Public Function GetById(ByVal topicId As Int32) As CTopic
    Dim item As CTopic = Nothing
    If Index.TryGetValue(topicId, item) Then Return item
    Return Nothing
  End Function

  Private ReadOnly Property Index() As Dictionary(Of Int32, CTopic)
    Get
      ' When two topics share an id, the dictionary holds fewer entries than the list, so it is
      ' rebuilt on each read and the later topic wins.
      If Not IsNothing(_index) AndAlso _index.Count = Me.Count Then Return _index

      ' Filled before it is stored, so a reader on another thread never sees a part-built index.
      Dim result As New Dictionary(Of Int32, CTopic)(Me.Count)
      For Each obj As CTopic In Me
        result(obj.TopicId) = obj
      Next
      _index = result
      Return _index
    End Get
  End Property

#End Region


End Class
