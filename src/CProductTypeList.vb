' Holds a typed list of CProductType records and adds lookups, filtering, paging, sorting, CSV
' export, cloning to another data source, and bulk save or delete. Lookup by TypeId goes through a
' dictionary that is built lazily and rebuilt whenever its size no longer matches the list. The
' Plural names, the ids and the grouping by TypeIsSet are built on first read and cleared by the
' Add and Remove overloads. Changes made through other List members, such as Insert or the
' indexer, leave those cached values as they were. Bulk save and delete use either a given data
' source or the first item's DataSrc.
Imports System.Collections
Imports System.Collections.Generic
Imports System.CodeDom.Compiler
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports System.Web.HttpContext
Imports System.IO
Imports Framework
Imports Framework.CUtilities
Imports Framework.CDataSrc
Imports Framework.CReflection
<System.Serializable(), _
System.CLSCompliant(True) > _
Public Class CProductTypeList
  Inherits List(Of CProductType)
  ''' <summary>
  ''' Returns a new list of the items whose Products collection is not empty, in the original order;
  ''' this list is left unchanged.
  ''' </summary>
  Public Function HavingProducts() As CProductTypeList
    Dim list As New CProductTypeList(Me.Count)
    For Each item As CProductType In Me
      If (item.Products.Count > 0) Then
        list.Add(item)
      End If
    Next
    Return list
  End Function
  Private m_names As List(Of String)
  ''' <summary>
  ''' Built on first read and dropped by Add or Remove. It holds Plural, not TypeName.
  ''' </summary>
  Public ReadOnly Property Names() As List(Of String)
    Get
      If IsNothing(m_names) Then
        Dim result As New List(Of String)(Me.Count)
        For Each obj As CProductType In Me
          result.Add(obj.Plural)
        Next
        m_names = result
      End If
      Return m_names
    End Get
  End Property
  ''' <summary>
  ''' Matches TypeName by case-insensitive substring after trimming the term. A null, empty or
  ''' all-space term returns this same list rather than a copy. Example: " Box " becomes "box" and
  ''' matches a TypeName of "Gift Boxes".
  ''' </summary>
  Public Function Search(ByVal nameOrId As String) As CProductTypeList
    If IsNothing(nameOrId) Then
      nameOrId = String.Empty
    End If
    nameOrId = nameOrId.Trim.ToLower
    If String.IsNullOrEmpty(nameOrId) Then
      Return Me
    End If
    Dim searchResult As New CProductTypeList
    For Each _obj As CProductType In Me
      If Match(nameOrId, _obj) Then
        searchResult.Add(_obj)
      End If
    Next
    Return searchResult
  End Function
  Private Function Match(ByVal name As String, ByVal obj As CProductType) As Boolean
    If Not String.IsNullOrEmpty(name) Then
      ' An item whose TypeName is null never matches a non-empty term.
      If Not IsNothing(obj.TypeName) AndAlso obj.TypeName.ToLower.Contains(name) Then
        Return True
      Else
        Return False
      End If
    Else
      Return True
    End If
  End Function
  ''' <summary>
  ''' Against a remote data source the items are cloned without a transaction. Otherwise all clones
  ''' share one transaction on the target's local connection. It is committed only if every clone
  ''' succeeds, rolled back and rethrown on the first failure, and the connection is closed either
  ''' way.
  ''' </summary>
  Public Function Clone(ByVal target As CDataSrc) As CProductTypeList
    If TypeOf target Is CDataSrcRemote Then
      Return Clone(target, Nothing)
    Else
      Dim cn As IDbConnection = target.Local.Connection
      Dim tx As IDbTransaction = cn.BeginTransaction
      Try
        Dim result As CProductTypeList = Clone(target, tx)
        tx.Commit()
        Return result
      Catch
        tx.Rollback()
        Throw
      Finally
        cn.Close()
      End Try
    End If
  End Function
  Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CProductTypeList
    Dim result As New CProductTypeList(Me.Count)
    For Each obj As CProductType In Me
      ' Each item clones itself, and the result keeps the source order.
      result.Add(obj.Clone(target, txOrNull))
    Next
    Return result
  End Function
  Public Sub ExportToCsv(ByVal response As HttpResponse)
    ExportToCsv(response, "ProductTypes.csv")
  End Sub
  Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
    ' CDataSrc is given the response and file name before the rows are written to its output
    ' stream.
    CDataSrc.ExportToCsv(response, fileName)
    Dim sw As New StreamWriter(response.OutputStream)
    Me.ExportToCsv(sw)
    sw.Flush()
    ' Ends the response once the rows are flushed, so nothing else is sent after the CSV.
    response.End()
  End Sub
  Public Sub ExportToCsv(ByVal filePath As String)
    Using sw As New StreamWriter(filePath)
      ExportToCsv(sw)
    End Using
  End Sub
  ''' <summary>
  ''' Writes one header row, then one row per item holding only TypeId and TypeName, in that order.
  ''' </summary>
  Protected Sub ExportToCsv(ByVal sw As StreamWriter)
    Dim headerRow As String() = _
     {"TypeId", _
      "TypeName"}
    CDataSrc.ExportToCsv(headerRow, sw)
    For Each obj As CProductType In Me
      Dim row As Object() = _
       {obj.TypeId, _
        obj.TypeName}
      CDataSrc.ExportToCsv(row, sw)
    Next
  End Sub
  Public Sub New()
    MyBase.New()
  End Sub
  Public Sub New(ByVal capacity As Integer)
    MyBase.New(capacity)
  End Sub
  Public Sub New(ByVal list As CProductTypeList)
    MyBase.New(list)
    ' The copy gets its own copy of the source's index dictionary, so changes made through either
    ' list stay out of the other.
    If Not IsNothing(list._index) Then Me._index = New Dictionary(Of Byte, CProductType)(list._index)
  End Sub
  ''' <summary>
  ''' Each element is cast to CProductType as it is read, so an element of another type makes the
  ''' constructor throw.
  ''' </summary>
  Public Sub New(ByVal list As IList)
    MyBase.New(list.Count)
    For Each obj As CProductType In list
      MyBase.Add(obj)
    Next
  End Sub
  ''' <summary>
  ''' When count is at least the number of items, this same list is returned, not a copy. Otherwise
  ''' page 0 of size count is taken through CUtilities.Page.
  ''' </summary>
  Public Function Top(ByVal count As Integer) As CProductTypeList
    If count >= Me.Count Then
      Return Me
    Else
      Return New CProductTypeList(CUtilities.Page(Me, count, 0))
    End If
  End Function
  ''' <summary>
  ''' A count above the number of items is cut down to it, and the last count items are copied in
  ''' order. Example: with 5 items and count 2, GetRange(3, 2) returns the items at positions 3 and
  ''' 4.
  ''' </summary>
  Public Function Bottom(ByVal count As Integer) As CProductTypeList
    If count > Me.Count Then
      count = Me.Count
    End If
    Return New CProductTypeList(Me.GetRange(Me.Count - count, count))
  End Function
  Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CProductTypeList
    Return New CProductTypeList(CUtilities.Page(Me, pageSize, pageIndex))
  End Function
  Public Function HaveSameValue(ByVal propertyName As String) As Boolean
    Return CReflection.HaveSameValue(Me, propertyName)
  End Function
  Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
    CReflection.SetSameValue(Me, propertyName, value)
  End Sub
  ''' <summary>
  ''' Sorts a copy made by the copy constructor, so this list keeps its order; an empty list gives
  ''' an empty copy.
  ''' </summary>
  Public Function SortBy(ByVal propertyName As String, _
  Optional ByVal descending As Boolean = False _
  ) As CProductTypeList
    Dim _return As CProductTypeList = New CProductTypeList(Me)
    If Me.Count = 0 Then
      Return _return
    End If
    _return.Sort(New CProductTypeList_SortBy(propertyName, descending, Me))
    Return _return
  End Function
  Private Class CProductTypeList_SortBy
    Inherits GenericSortBy
    Implements IComparer(Of CProductType)
    Public Sub New(ByVal propertyName As String, _
                            ByVal descending As Boolean, _
                           ByVal list As IList)
      MyBase.New(propertyName, descending, list)
    End Sub
    ''' <summary>
    ''' Shadows the base Compare so the typed IComparer(Of CProductType) can be handed to List.Sort.
    ''' Each pair is passed on to GenericSortBy with the property name and direction given at
    ''' construction.
    ''' </summary>
    Public Shadows Function Compare(ByVal x As CProductType, _
                                    ByVal y As CProductType) As Integer Implements IComparer(Of CProductType).Compare
      Return MyBase.Compare(x, y)
    End Function
  End Class
  ''' <summary>
  ''' These overloads take the data source from the first item and do nothing on an empty list,
  ''' since there is no item to ask.
  ''' </summary>
  Public Sub SaveAll()
    If Me.Count = 0 Then Return
    SaveAll(Me(0).DataSrc)
  End Sub
  Public Sub DeleteAll()
    If Me.Count = 0 Then Return
    DeleteAll(Me(0).DataSrc)
  End Sub
  Public Sub SaveAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkSave(Me)
  End Sub
  Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkDelete(Me)
  End Sub
  ''' <summary>
  ''' Saves items one at a time in list order, under the given transaction or with none when it is
  ''' Nothing. A failure stops the loop after the earlier items' Save calls have already run.
  ''' </summary>
  Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
    For Each _obj As CProductType In Me
      _obj.Save(txOrNull)
    Next
  End Sub
  Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
    For Each _obj As CProductType In Me
      _obj.Delete(txOrNull)
    Next
  End Sub
  Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
    If Me.Count = 0 Then Return
    SaveAll(Me(0).DataSrc, txIsolationLevel)
  End Sub
  Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
    If Me.Count = 0 Then Return
    DeleteAll(Me(0).DataSrc, txIsolationLevel)
  End Sub
  Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
    dataSrc.BulkSave(Me, txIsolationLevel)
  End Sub
  Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
    dataSrc.BulkDelete(Me, txIsolationLevel)
  End Sub
  Private m_ids As List(Of Byte)
  ''' <summary>
  ''' Built on first read and returned as is until Add or Remove.
  ''' </summary>
  Public ReadOnly Property Ids() As List(Of Byte)
    Get
      If m_ids Is Nothing Then
        Dim result As New List(Of Byte)(Me.Count)
        For Each obj As CProductType In Me
          result.Add(obj.TypeId)
        Next
        m_ids = result
      End If
      Return m_ids
    End Get
  End Property
  ''' <summary>
  ''' Looks each id up through the Index dictionary, in the order of ids. Ids with no item are
  ''' skipped, and repeated ids give repeated items. Example: ids {3, 3, 9} with no item 9 returns
  ''' item 3 twice.
  ''' </summary>
  Public Function GetByIds(ByVal ids As List(Of Byte)) As CProductTypeList
    Dim _return As New CProductTypeList(ids.Count)
    For Each id As Byte In ids
      If Not GetById(id) Is Nothing Then
        _return.Add(GetById(id))
      End If
    Next
    Return _return
  End Function
  ''' <summary>
  ''' If the id dictionary already exists, it gains the item only when its TypeId is new. So the
  ''' first item with a given id stays the one GetById returns until the dictionary is rebuilt.
  ''' </summary>
  Public Overloads Sub Add(ByVal item As CProductType)
    If Not IsNothing(_index) Then
      If (Not _index.ContainsKey(item.TypeId)) Then
        _index(item.TypeId) = item
      End If
    End If
    MyBase.Add(item)
    ResetIndexes()
  End Sub
  ''' <summary>
  ''' Drops the item's TypeId from the id dictionary, then removes the first matching item from the
  ''' list.
  ''' </summary>
  Public Overloads Sub Remove(ByVal item As CProductType)
    If Not IsNothing(_index) Then
      If (_index.ContainsKey(item.TypeId)) Then
        _index.Remove(item.TypeId)
      End If
    End If
    MyBase.Remove(item)
    ResetIndexes()
  End Sub

  ''' <summary>
  ''' Add and Remove drop the name and id lists and the lookup built from the items, so each is built
  ''' afresh from the current items on its next read.
  ''' </summary>
  Private Sub ResetIndexes()
    m_names = Nothing
    m_ids = Nothing
    _indexByIsSet = Nothing
  End Sub
  ''' <summary>
  ''' Adds each item through the single-item Add, so the caches are cleared once per item.
  ''' </summary>
  Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CProductType))
    For Each item As CProductType In itemsToAdd
      Add(item)
    Next
  End Sub
  Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CProductType))
    For Each item As CProductType In itemsToRemove
      Remove(item)
    Next
  End Sub
  ''' <summary>
  ''' Returns Nothing for an id that is not in the list.
  ''' </summary>
  Public Function GetById(ByVal typeId As Byte) As CProductType
    Dim _return As CProductType = Nothing
    Index.TryGetValue(typeId, _return)
    Return _return
  End Function
  <NonSerialized()> _
  Dim _index As Dictionary(Of Byte, CProductType)
  Private ReadOnly Property Index() As Dictionary(Of Byte, CProductType)
    Get
      ' The stored dictionary is reused only while its count equals the list count. If two items
      ' share a TypeId, the later one fills the slot and the counts differ, so the dictionary is
      ' rebuilt on each read.
      If Not IsNothing(_index) Then
        If (_index.Count = Me.Count) Then
          Return _index
        End If
      End If
      ' Filled before it is stored, so a reader on another thread never sees a part-built index.
      Dim result As New Dictionary(Of Byte, CProductType)(Me.Count)
      For Each obj As CProductType In Me
        result(obj.TypeId) = obj
      Next
      _index = result
      Return _index
    End Get
  End Property
  <NonSerialized()> _
  Private _indexByIsSet As Dictionary(Of Boolean, CProductTypeList)
  ''' <summary>
  ''' A flag with no items gets a new empty list stored under it. Later calls for that flag return
  ''' the same list until Add or Remove clears the grouping.
  ''' </summary>
  Public Function GetByIsSet(ByVal isSet As Boolean) As CProductTypeList
    Dim _return As CProductTypeList = Nothing
    If Not IndexByIsSet.TryGetValue(isSet, _return) Then
      _return = New CProductTypeList()
      IndexByIsSet.Add(isSet, _return)
    End If
    Return _return
  End Function
  ''' <summary>
  ''' The index is built from the current items, and again after Add or Remove.
  ''' </summary>
  Private ReadOnly Property IndexByIsSet() As Dictionary(Of Boolean, CProductTypeList)
    Get
      If IsNothing(_indexByIsSet) Then
        Dim _new_indexByIsSet As New Dictionary(Of Boolean, CProductTypeList)
        Dim list As CProductTypeList = Nothing
        For Each obj As CProductType In Me
          ' Items are grouped by TypeIsSet in list order, so the grouping has at most two keys.
          If Not _new_indexByIsSet.TryGetValue(obj.TypeIsSet, list) Then
            list = New CProductTypeList()
            _new_indexByIsSet.Add(obj.TypeIsSet, list)
          End If
          list.Add(obj)
        Next
        _indexByIsSet = _new_indexByIsSet
      End If
      Return _indexByIsSet
    End Get
  End Property
End Class
