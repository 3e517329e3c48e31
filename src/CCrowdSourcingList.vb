''' <summary>
''' A typed list of CCrowdSourcing items that adds paging, sorting, text search, cloning, CSV export
''' and bulk save or delete, plus lookups by id and by submission type, product, language and
''' accepted flag that are built on first use. The Add and Remove overloads keep the id dictionary
''' in step and clear the id list and the group lookups, which are then rebuilt from the current
''' items on their next read. Save, delete and clone either take a data source or transaction, or
''' use the first item's data source. Group lookups hand out shared list instances, so a key returns
''' the same list object until the next Add or Remove.
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Public Class CCrowdSourcingList
    Inherits List(Of CCrowdSourcing)

#Region "Enums"


#End Region

#Region "Constructors"

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal capacity As Int32)
      MyBase.New(capacity)
    End Sub

    ''' <summary>
    ''' The copy gets its own copy of the source list's id dictionary, so Add or Remove on either
    ''' list leaves the other's index alone.
    ''' </summary>
    Public Sub New(ByVal list As CCrowdSourcingList)
      MyBase.New(list)
      If Not IsNothing(list._index) Then _index = New Dictionary(Of Integer, CCrowdSourcing)(list._index)
    End Sub

    ''' <summary>
    ''' Each element is cast to CCrowdSourcing as it is enumerated, so any other element type
    ''' throws. Items go in through MyBase.Add, so no id dictionary exists yet; it is built on the
    ''' first lookup.
    ''' </summary>
    Public Sub New(ByVal list As IList)
      MyBase.New(list.Count)
      For Each obj As CCrowdSourcing In list
        MyBase.Add(obj)
      Next
    End Sub

#End Region

#Region "Paging"

    ''' <summary>
    ''' When count covers the whole list this returns the list itself, not a copy. Otherwise it
    ''' returns a new list holding page 0 of size count.
    ''' </summary>
    Public Function Top(ByVal count As Integer) As CCrowdSourcingList
      If count >= Me.Count Then Return Me
      Return New CCrowdSourcingList(Framework.CUtilities.Page(Me, count, 0))
    End Function

    ''' <summary>
    ''' With 10 items, Bottom(3) copies GetRange(7, 3), which is items 7 to 9. Bottom(20) is clamped
    ''' to 10 and copies the whole list.
    ''' </summary>
    Public Function Bottom(ByVal count As Integer) As CCrowdSourcingList
      If count > Me.Count Then count = Me.Count
      Return New CCrowdSourcingList(GetRange(Me.Count - count, count))
    End Function

    ''' <summary>
    ''' The framework helper does the slicing. The result is wrapped in a new list, so its lookups
    ''' are built separately from this one's.
    ''' </summary>
    Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CCrowdSourcingList
      Return New CCrowdSourcingList(Framework.CUtilities.Page(Me, pageSize, pageIndex))
    End Function
#End Region

#Region "Sorting and Filtering"

    ''' <summary>
    ''' Both helpers find the property by name through the framework's reflection code and apply it
    ''' to every item in this list.
    ''' </summary>
    Public Function HaveSameValue(ByVal propertyName As String) As Boolean
      Return Framework.CReflection.HaveSameValue(Me, propertyName)
    End Function

    Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
      Framework.CReflection.SetSameValue(Me, propertyName, value)
    End Sub

    Private Class CCrowdSourcingList_SortBy
      Inherits Framework.CReflection.GenericSortBy
      Implements IComparer(Of CCrowdSourcing)

      Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
        MyBase.New(propertyName, descending, list)
      End Sub

      Public Overloads Function Compare(ByVal x As CCrowdSourcing, ByVal y As CCrowdSourcing) As Integer Implements IComparer(Of CCrowdSourcing).Compare
        Return MyBase.Compare(x, y)
      End Function
    End Class

    ''' <summary>
    ''' The sort runs on a copy, so this list keeps its order. List.Sort is not stable, so items
    ''' with equal keys may change their relative order.
    ''' </summary>
    Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CCrowdSourcingList
      Dim newList As New CCrowdSourcingList(Me)
      If Me.Count = 0 Then Return newList
      ' The comparer also receives the original list, in addition to the property name and the
      ' direction.
      newList.Sort(New CCrowdSourcingList_SortBy(propertyName, descending, Me))
      Return newList
    End Function

    ''' <summary>
    ''' A null term counts as empty, and the term is trimmed and lowercased. An empty term returns
    ''' this list itself. Any other term returns a new list of the matching items, in their original
    ''' order.
    ''' </summary>
    Public Function Search(ByVal nameOrId As String) As CCrowdSourcingList

      If IsNothing(nameOrId) Then nameOrId = String.Empty
      nameOrId = nameOrId.Trim.ToLower


      If String.IsNullOrEmpty(nameOrId) Then
        Return Me
      Else
        Dim l As New CCrowdSourcingList
        For Each o As CCrowdSourcing In Me
          If Match(nameOrId, o) Then l.Add(o)
        Next
        Return l
      End If
    End Function

    ''' <summary>
    ''' The match is a case-insensitive substring test against the name, email, file name and text
    ''' fields, and null fields are skipped. For example, " NOTES " becomes "notes", which matches a
    ''' CrowdFileName of "Field_Notes.pdf".
    ''' </summary>
    Private Function Match(ByVal name As String, ByVal obj As CCrowdSourcing) As Boolean
      If Not String.IsNullOrEmpty(name) Then
        If Not IsNothing(obj.CrowdName) AndAlso obj.CrowdName.ToLower.Contains(name) Then Return True
        If Not IsNothing(obj.CrowdEmail) AndAlso obj.CrowdEmail.ToLower.Contains(name) Then Return True
        If Not IsNothing(obj.CrowdFileName) AndAlso obj.CrowdFileName.ToLower.Contains(name) Then Return True
        If Not IsNothing(obj.CrowdText) AndAlso obj.CrowdText.ToLower.Contains(name) Then Return True

        Return False
      Else
        Return True
      End If
    End Function

#End Region

#Region "Clone"

    ''' <summary>
    ''' For a remote target, each item is cloned without a transaction. For a local target, every
    ''' clone shares one transaction. It commits only after the last item succeeds; any failure
    ''' rolls back all the clones and rethrows, and the connection is closed either way.
    ''' </summary>
    Public Function Clone(ByVal target As Framework.CDataSrc) As CCrowdSourcingList
      If TypeOf target Is Framework.CDataSrcRemote Then
        Return Clone(target, Nothing)
      Else
        Dim connection As IDbConnection = target.Local.Connection()
        Dim tx As IDbTransaction = connection.BeginTransaction
        Try
          Dim l As CCrowdSourcingList = Clone(target, tx)
          tx.Commit()
          Return l
        Catch
          tx.Rollback()
          Throw
        Finally
          connection.Close()
        End Try
      End If
    End Function

    ''' <summary>
    ''' Items are cloned in list order into a list presized to this count. txOrNull is passed to
    ''' each item's Clone unchanged.
    ''' </summary>
    Public Function Clone(ByVal target As Framework.CDataSrc, ByVal txOrNull As IDbTransaction) As CCrowdSourcingList
      Dim l As New CCrowdSourcingList(Me.Count)
      For Each o As CCrowdSourcing In Me
        l.Add(o.Clone(target, txOrNull))
      Next
      Return l
    End Function

#End Region

#Region "Export to CSV"

    Public Sub ExportToCsv(ByVal response As System.Web.HttpResponse)
      ExportToCsv(response, "CrowdSourcings.csv")
    End Sub

    ''' <summary>
    ''' The response and file name go to the framework before any rows are written. The CSV text is
    ''' then written straight to the response's output stream.
    ''' </summary>
    Public Sub ExportToCsv(ByVal response As System.Web.HttpResponse, ByVal fileName As String)
      Framework.CDataSrc.ExportToCsv(response, fileName)
      Dim sw As New IO.StreamWriter(response.OutputStream)
      ExportToCsv(sw)
      ' The writer buffers its text, so it must be flushed before response.End ends the request,
      ' or the tail of the CSV would be lost.
      sw.Flush()
      response.End()
    End Sub

    Public Sub ExportToCsv(ByVal filePath As String)
      Using sw As New IO.StreamWriter(filePath)
        ExportToCsv(sw)
      End Using
    End Sub

    ''' <summary>
    ''' The header names and the per-row values are matched by position, so both arrays must keep
    ''' the same order. CrowdText and CrowdLanguageId are not among the exported columns.
    ''' </summary>
    Protected Sub ExportToCsv(ByVal sw As IO.StreamWriter)
      Dim sa() As String
      Dim oa() As Object

      sa = New String() {"CrowdId", "CrowdSubmissionTypeId", "CrowdProductId", "CrowdName", "CrowdEmail", "CrowdFileName", "CrowdIsAccepted", "CrowdCreated"}
      Framework.CDataSrc.ExportToCsv(sa, sw)

      For Each obj As CCrowdSourcing In Me
          oa = New Object() {obj.CrowdId, obj.CrowdSubmissionTypeId, obj.CrowdProductId, obj.CrowdName, obj.CrowdEmail, obj.CrowdFileName, obj.CrowdIsAccepted, obj.CrowdCreated}
          Framework.CDataSrc.ExportToCsv(oa, sw)
      Next
      
    End Sub
#End Region

#Region "CountItems"

#End Region

#Region "Save/Delete All"

  ''' <summary>
  ''' The whole list is saved or deleted through the first item's data source. An empty list does
  ''' nothing, since there is no item to take a data source from.
  ''' </summary>
  Public Sub SaveAll()
    If Me.Count = 0 Then Exit Sub
    SaveAll(Me.Item(0).DataSrc)
  End Sub

  Public Sub DeleteAll()
    If Me.Count = 0 Then Exit Sub
    DeleteAll(Me.Item(0).DataSrc)
  End Sub


  Public Sub SaveAll(ByVal dataSrc As Framework.CDataSrc)
    dataSrc.BulkSave(Me)
  End Sub

  Public Sub DeleteAll(ByVal dataSrc As Framework.CDataSrc)
    dataSrc.BulkDelete(Me)
  End Sub

  ''' <summary>
  ''' Items are handled one at a time in list order with the given transaction. An exception stops
  ''' the loop, so the items after the failing one are not processed.
  ''' </summary>
  Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
    For Each obj As CCrowdSourcing In Me
      obj.Save(txOrNull)
    Next
  End Sub

  Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
    For Each obj As CCrowdSourcing In Me
      obj.Delete(txOrNull)
    Next
  End Sub

  ''' <summary>
  ''' As with the parameterless overloads, the first item supplies the data source, and an empty
  ''' list does nothing.
  ''' </summary>
  Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
    If Me.Count = 0 Then Exit Sub
    SaveAll(Me.Item(0).DataSrc, txIsolationLevel)
  End Sub

  Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
    If Me.Count = 0 Then Exit Sub
    DeleteAll(Me.Item(0).DataSrc, txIsolationLevel)
  End Sub


  Public Sub SaveAll(ByVal dataSrc As Framework.CDataSrc, ByVal txIsolationLevel As IsolationLevel)
    dataSrc.BulkSave(Me, txIsolationLevel)
  End Sub

  Public Sub DeleteAll(ByVal dataSrc As Framework.CDataSrc, ByVal txIsolationLevel As IsolationLevel)
    dataSrc.BulkDelete(Me, txIsolationLevel)
  End Sub

#End Region

#Region "CrowdId"

  Private m_ids As List(Of Integer)

  Public ReadOnly Property Ids As List(Of Integer)
    Get
      ' Built from the items present at first read, and again after Add or Remove.
      If (m_ids Is Nothing) Then
        Dim l As New List(Of Integer)(Me.Count)
        Dim item As CCrowdSourcing
        For Each item In Me
          l.Add(item.CrowdId)
        Next
        m_ids = l
      End If
      Return m_ids
    End Get
  End Property

  ''' <summary>
  ''' Results follow the order of ids, and ids with no item are skipped. A repeated id yields the
  ''' same item again: ids {5, 9, 5}, with 9 absent, gives two entries for item 5.
  ''' </summary>
  Public Function GetByIds(ByVal ids As List(Of Integer)) As CCrowdSourcingList
    Dim l As New CCrowdSourcingList(ids.Count)
    For Each id As Integer In ids
      If Not GetById(id) Is Nothing Then l.Add(GetById(id))
    Next
    Return l
  End Function

  ''' <summary>
  ''' When the id dictionary already exists and already holds this id, the earlier item stays
  ''' indexed. The new item is still appended to the list.
  ''' </summary>
  Public Overloads Sub Add(ByVal item As CCrowdSourcing)
    If Not IsNothing(_index) AndAlso Not _index.ContainsKey(item.CrowdId) Then
      _index(item.CrowdId) = item
    End If
    MyBase.Add(item)
    ResetIndexes()
  End Sub

  ''' <summary>
  ''' The id entry is dropped from the dictionary even if another item in the list shares that id.
  ''' </summary>
  Public Overloads Sub Remove(ByVal item As CCrowdSourcing)
    If Not IsNothing(_index) AndAlso _index.ContainsKey(item.CrowdId) Then
      _index.Remove(item.CrowdId)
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
    _indexBySubmissionTypeId = Nothing
    _indexByProductId = Nothing
    _indexByLanguageId = Nothing
    _indexByIsAccepted = Nothing
  End Sub

  Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CCrowdSourcing))
    For Each obj As CCrowdSourcing In itemsToAdd
      Add(obj)
    Next
  End Sub

  Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CCrowdSourcing))
    For Each obj As CCrowdSourcing In itemsToRemove
      Remove(obj)
    Next
  End Sub

  ''' <summary>
  ''' Returns Nothing when no item has this id.
  ''' </summary>
  Public Function GetById(ByVal crowdId As Int32) As CCrowdSourcing
    Dim result As CCrowdSourcing = Nothing
    Me.Index.TryGetValue(crowdId, result)
    Return result
  End Function

  ''' <summary>
  ''' Because the field is not serialized, it is Nothing after deserialization and is rebuilt on the
  ''' first lookup. The same holds for the group index fields below.
  ''' </summary>
  <NonSerialized()> _
  Private _index As Dictionary(Of Integer, CCrowdSourcing)

  Private ReadOnly Property Index As Dictionary(Of Integer, CCrowdSourcing)
    Get
      ' The dictionary is reused only while its entry count equals the list count. Otherwise it is
      ' rebuilt from the current items.
      If Not IsNothing(_index) AndAlso _index.Count = Me.Count Then
        Return _index
      End If

      ' Filled before it is stored, so a reader on another thread never sees a part-built index.
      Dim result As New Dictionary(Of Integer, CCrowdSourcing)(Me.Count)

      'build the index
      For Each obj As CCrowdSourcing In Me
        ' If two items share an id, the later item overwrites the earlier one in the rebuilt
        ' index.
        result(obj.CrowdId) = obj
      Next

      _index = result
      Return _index
    End Get
  End Property

#End Region

#Region "CrowdSubmissionTypeId"

  ''' <summary>
  ''' On a miss, an empty list is created and stored under the key, so later calls return that same
  ''' instance. Callers get the shared group list, not a copy.
  ''' </summary>
  Public Function GetBySubmissionTypeId(ByVal submissionTypeId As Byte) As CCrowdSourcingList
    Dim result As CCrowdSourcingList = Nothing
    If (Not Me.IndexBySubmissionTypeId.TryGetValue(submissionTypeId, result)) Then
      result = New CCrowdSourcingList
      Me.IndexBySubmissionTypeId(submissionTypeId) = result
    End If
    Return result
  End Function

  ''' <summary>
  ''' Returns the group whose submission type id equals ESubmissionType.Transcription.
  ''' </summary>
  Public ReadOnly Property Transcripts() As CCrowdSourcingList
    Get
      Return GetBySubmissionTypeId(ESubmissionType.Transcription)
    End Get
  End Property

  <NonSerialized()> _
  Private _indexBySubmissionTypeId As Dictionary(Of Byte, CCrowdSourcingList)

  Private ReadOnly Property IndexBySubmissionTypeId As Dictionary(Of Byte, CCrowdSourcingList)
    Get
      ' Grouped on first use and reused until Add or Remove drops the groups.
      If (_indexBySubmissionTypeId Is Nothing) Then
        ' Items are grouped in list order. Product-style values 7, 3, 7 on items a, b, c give 7 →
        ' [a, c] and 3 → [b].
        Dim index As New Dictionary(Of Byte, CCrowdSourcingList)
        Dim list As CCrowdSourcingList = Nothing
        Dim obj As CCrowdSourcing
        For Each obj In Me
          If Not index.TryGetValue(obj.CrowdSubmissionTypeId, list) Then
            list = New CCrowdSourcingList
            index(obj.CrowdSubmissionTypeId) = list
          End If
          list.Add(obj)
        Next
        _indexBySubmissionTypeId = index
      End If
      Return _indexBySubmissionTypeId
    End Get
  End Property

#End Region

#Region "CrowdProductId"

  ''' <summary>
  ''' Works the same way as GetBySubmissionTypeId, keyed on product id, with an empty group stored
  ''' on a miss.
  ''' </summary>
  Public Function GetByProductId(ByVal productId As Int32) As CCrowdSourcingList
    Dim result As CCrowdSourcingList = Nothing
    If (Not Me.IndexByProductId.TryGetValue(productId, result)) Then
      result = New CCrowdSourcingList
      Me.IndexByProductId(productId) = result
    End If
    Return result
  End Function

  <NonSerialized()> _
  Private _indexByProductId As Dictionary(Of Int32, CCrowdSourcingList)

  Private ReadOnly Property IndexByProductId As Dictionary(Of Int32, CCrowdSourcingList)
    Get
      ' Grouped on first use, and again after Add or Remove.
      If (_indexByProductId Is Nothing) Then
        Dim index As New Dictionary(Of Int32, CCrowdSourcingList)
        Dim list As CCrowdSourcingList = Nothing
        Dim obj As CCrowdSourcing
        For Each obj In Me
          If Not index.TryGetValue(obj.CrowdProductId, list) Then
            list = New CCrowdSourcingList
            index(obj.CrowdProductId) = list
          End If
          list.Add(obj)
        Next
        _indexByProductId = index
      End If
      Return _indexByProductId
    End Get
  End Property

#End Region

#Region "CrowdLanguageId"

  ''' <summary>
  ''' Keyed on CrowdLanguageId. This value is used for lookup but is not part of the CSV export.
  ''' </summary>
  Public Function GetByLanguageId(ByVal languageId As Byte) As CCrowdSourcingList
    Dim result As CCrowdSourcingList = Nothing
    If (Not Me.IndexByLanguageId.TryGetValue(languageId, result)) Then
      result = New CCrowdSourcingList
      Me.IndexByLanguageId(languageId) = result
    End If
    Return result
  End Function

  <NonSerialized()> _
  Private _indexByLanguageId As Dictionary(Of Byte, CCrowdSourcingList)

  Private ReadOnly Property IndexByLanguageId As Dictionary(Of Byte, CCrowdSourcingList)
    Get
      ' Grouped on first use, and again after Add or Remove.
      If (_indexByLanguageId Is Nothing) Then
        Dim index As New Dictionary(Of Byte, CCrowdSourcingList)
        Dim list As CCrowdSourcingList = Nothing
        Dim obj As CCrowdSourcing
        For Each obj In Me
          If Not index.TryGetValue(obj.CrowdLanguageId, list) Then
            list = New CCrowdSourcingList
            index(obj.CrowdLanguageId) = list
          End If
          list.Add(obj)
        Next
        _indexByLanguageId = index
      End If
      Return _indexByLanguageId
    End Get
  End Property

#End Region

#Region "CrowdIsAccepted"

  ''' <summary>
  ''' There are at most two groups, for True and for False. Asking for a missing one stores an empty
  ''' list under that value.
  ''' </summary>
  Public Function GetByIsAccepted(ByVal isAccepted As Boolean) As CCrowdSourcingList
    Dim result As CCrowdSourcingList = Nothing
    If (Not Me.IndexByIsAccepted.TryGetValue(isAccepted, result)) Then
      result = New CCrowdSourcingList
      Me.IndexByIsAccepted(isAccepted) = result
    End If
    Return result
  End Function

  <NonSerialized()> _
  Private _indexByIsAccepted As Dictionary(Of Boolean, CCrowdSourcingList)

  Private ReadOnly Property IndexByIsAccepted As Dictionary(Of Boolean, CCrowdSourcingList)
    Get
      ' Grouped on first use, and again after Add or Remove.
      If (_indexByIsAccepted Is Nothing) Then
        Dim index As New Dictionary(Of Boolean, CCrowdSourcingList)
        Dim list As CCrowdSourcingList = Nothing
        Dim obj As CCrowdSourcing
        For Each obj In Me
          If Not index.TryGetValue(obj.CrowdIsAccepted, list) Then
            list = New CCrowdSourcingList
            index(obj.CrowdIsAccepted) = list
          End If
          list.Add(obj)
        Next
        _indexByIsAccepted = index
      End If
      Return _indexByIsAccepted
    End Get
  End Property

  ''' <summary>
  ''' Returns the shared group of items whose CrowdIsAccepted is True.
  ''' </summary>
  Public ReadOnly Property Approved As CCrowdSourcingList
    Get
      Return GetByIsAccepted(True)
    End Get
  End Property

#End Region

End Class
