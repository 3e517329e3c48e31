' Maps one row of the tblMcm_Topics table to an object with an integer TopicId key and a
' TopicName. It gives typed access to the framework's load, select, save, delete, clone and XML
' routines by casting base results to CTopicList. All topics are also kept as one sorted
' CTopicList in the shared CCache under CACHE_KEY. The Cache property loads that list on first
' use, and the CacheInsert, CacheUpdate and CacheDelete overrides replace it with an edited copy
' instead of changing it in place. A topic's products are reached through the CProductTopic cache,
' but deletion inside a transaction queries the product-topic rows on that same transaction and
' removes them before the topic.
Imports Framework
Imports SchemaAudit
Imports System.Xml

<Serializable(), CLSCompliant(True)> Public Class CTopic
  Inherits CBaseDynamicAudited
  Implements IComparable(Of CTopic)

  Protected m_topicId As Int32
  Protected m_topicName As String

#Region " Boilerplate CDbEntity code "

  Public Const TABLE_NAME As String = "tblMcm_Topics"
  Public Const VIEW_NAME As String = ""
  ''' <summary>
  ''' ORDER_BY_COLS doubles as the TopicName column name in ReadColumns, ColumnNameValues and
  ''' ToXml_Autogenerated, so renaming it changes which column is read and written, not only the
  ''' sort order.
  ''' </summary>
  Public Const ORDER_BY_COLS As String = "TopicName"
  Public Const SORTING_COLUMN As String = ""
  Public Const PRIMARY_KEY_NAME As String = "TopicId"

  ''' <summary>
  ''' Besides keying the entry in CCache, this string is the object every cache accessor locks on,
  ''' so all of them wait on the same monitor.
  ''' </summary>
  Friend Shared CACHE_KEY As String = GetType(CTopic).ToString

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal dataSrc As CDataSrc)
    MyBase.New(dataSrc)
  End Sub

  ''' <summary>
  ''' Creates a new CTopic and loads the record identified by primary key from the database
  ''' </summary>
  Protected Friend Sub New(ByVal topicId As Int32)
    MyBase.New(topicId)
  End Sub

  ''' <summary>
  ''' Creates a new CTopic (connected to the provided dataSrc) and loads the record identified by primary key from the database
  ''' </summary>
  Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal topicId As Int32)
    MyBase.New(dataSrc, topicId)
  End Sub

  ''' <summary>
  ''' Creates a new CTopic (connected to the provided dataSrc) and loads the record identified by primary key from the provided transaction
  ''' </summary>
  Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal topicId As Int32, ByVal txOrNull As System.Data.IDbTransaction)
    MyBase.New(dataSrc, topicId, txOrNull)
  End Sub

  Protected Overrides Sub InitValues_Custom()
  End Sub

  Protected Overrides Function DefaultDataSrc() As Framework.CDataSrc
    Return CDataSrc.Default
  End Function

#End Region

#Region " Linked Child "

  ''' <summary>
  ''' Read from CProductTopic's shared cache rather than queried, so it reflects whatever that cache
  ''' holds; ProductTopics_ is the path that queries the database on a given transaction.
  ''' </summary>
  Public ReadOnly Property ProductTopics() As CProductTopicList
    Get
      Return CProductTopic.Cache.GetByTopicId(TopicId)
    End Get
  End Property

  ''' <summary>
  ''' Creates a throwaway CProductTopic on this topic's data source only to run SelectByTopicId, so
  ''' the rows come back through the caller's transaction, which Delete relies on.
  ''' </summary>
  Protected Function ProductTopics_(ByVal tx As System.Data.IDbTransaction) As CProductTopicList
    Dim mgr As New CProductTopic(DataSrc)
    Return mgr.SelectByTopicId(TopicId, tx)
  End Function

  ''' <summary>
  ''' Derived from the cached product-topic links on each read; nothing is stored on the topic
  ''' itself.
  ''' </summary>
  Public ReadOnly Property Products() As CProductList
    Get
      Return ProductTopics.Products
    End Get
  End Property

  ''' <summary>
  ''' Filters pass straight through to the product-topic list; a Nothing value for isFree or
  ''' isActive is handed on unchanged.
  ''' </summary>
  Public Function RemainingProducts(ByVal typeId As Byte, ByVal languageId As Byte, ByVal search As String, ByVal isFree As Boolean?, ByVal isActive As Boolean?) As CProductList
    Return ProductTopics.RemainingProducts(typeId, languageId, search, isFree, isActive)
  End Function

  Public ReadOnly Property ProductTopicsCount() As Int32
    Get
      Return ProductTopics.Count
    End Get
  End Property

  ''' <summary>
  ''' The name is cut to 100 characters before CUtilities.NameAndCount pairs it with the
  ''' product-topic list; NameAndCountActive counts only Products.Active, and NameAndCountLong
  ''' allows 150 characters and passes the extra word product.
  ''' </summary>
  Public ReadOnly Property NameAndCount() As String
    Get
      Return CUtilities.NameAndCount(CUtilities.Truncate(TopicName, 100), ProductTopics)
    End Get
  End Property

  Public ReadOnly Property NameAndCountActive() As String
    Get
      Return CUtilities.NameAndCount(CUtilities.Truncate(TopicName, 100), ProductTopics.Products.Active)
    End Get
  End Property

  Public ReadOnly Property NameAndCountLong() As String
    Get
      Return CUtilities.NameAndCount(CUtilities.Truncate(TopicName, 150), ProductTopics, "product")
    End Get
  End Property

  ''' <summary>
  ''' With a transaction, the children are removed first on that same transaction, so no
  ''' product-topic rows for this TopicId outlive the topic row, and a rollback undoes both
  ''' together. Without one, the whole job is handed to BulkDelete with this single object.
  ''' </summary>
  Public Overrides Sub Delete(ByVal txOrNull As System.Data.IDbTransaction)
    If txOrNull Is Nothing Then
      BulkDelete(Me)
    Else
      ProductTopics_(txOrNull).DeleteAll(txOrNull)
      MyBase.Delete(txOrNull)
    End If

  End Sub

#End Region

#Region " Casting Helpers "

  ''' <summary>
  ''' Builds an unsaved CTopic only as a handle for SelectAll; the result becomes the full cached
  ''' list.
  ''' </summary>
  Private Shared Function LoadCache() As CTopicList
    Return New CTopic().SelectAll()
  End Function

  ''' <summary>
  ''' Sorts the list in place through CompareTo, that is by TopicName, before storing it, so each
  ''' insert, update or delete leaves the cached list in name order; a Nothing value skips the sort
  ''' and is passed to CCache.Set as it is.
  ''' </summary>
  Private Shared Sub SetCache(ByVal value As CTopicList)
    If Not IsNothing(value) Then value.Sort()
    CCache.Set(CACHE_KEY, value)
  End Sub

#End Region

  ''' <summary>
  ''' Finds the cached entry carrying this object's TopicId, for the cases where removing or
  ''' matching this exact object found nothing.
  ''' </summary>
  Private Function CacheGetById(ByVal list As CTopicList) As CTopic
    Return list.GetById(TopicId)
  End Function

#Region " Clone "

  ''' <summary>
  ''' Only TopicName reaches the copy, through the clone constructor; the id is not copied, and Save
  ''' runs on the given transaction, which may be Nothing.
  ''' </summary>
  Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As System.Data.IDbTransaction) As CTopic
    ' Shallow copy (linked children are not cloned)
    Dim objTarget As New CTopic(Me, target)
    objTarget.Save(txOrNull)
    Return objTarget
  End Function

#End Region

#Region " ToExportableXml "

  Protected Overrides Sub ToXml_Custom(ByVal w As System.Xml.XmlWriter)
  End Sub

#End Region

#Region " Clone Constructor "

  ''' <summary>
  ''' Copy the original into an object that is bound to the specified data source
  ''' </summary>
  Public Sub New(ByVal original As CTopic, ByVal target As CDataSrc)
    ' MyBase.New() takes no data source, so the target is set on m_dataSrc directly afterwards.
    MyBase.New()
    Me.m_dataSrc = target
    Me.m_topicName = original.TopicName
  End Sub

#End Region

#Region " Boilerplate CEntity code "

  ''' <summary>
  ''' Connects to the database, and loads the specified Topic
  ''' </summary>
  Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As System.Data.IDataReader)
    MyBase.New(dataSrc, dr)
  End Sub

  ''' <summary>
  ''' Connects to the database, and loads the specified Topic
  ''' </summary>
  Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As System.Data.DataRow)
    MyBase.New(dataSrc, dr)
  End Sub

  ''' <summary>
  ''' Called when a new object is instantiated
  ''' </summary>
  Protected Overrides Sub InitValues_Auto()
    ' A new topic starts with Integer.MinValue as its id and an empty name until ReadColumns, the
    ' TopicName setter or PrimaryKeyValue replaces them.
    m_topicId = Integer.MinValue
    m_topicName = String.Empty
  End Sub

  Public ReadOnly Property TopicId() As Int32
    Get
      Return m_topicId
    End Get
  End Property

  Public Property TopicName() As String
    Get
      Return m_topicName
    End Get
    Set(ByVal Value As String)
      m_topicName = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns table name.
  ''' </summary>
  Public Overrides ReadOnly Property TableName() As String
    Get
      Return TABLE_NAME
    End Get
  End Property

  Protected Overrides ReadOnly Property OrderByColumns() As String
    Get
      Return ORDER_BY_COLS
    End Get
  End Property

  ''' <summary>
  ''' Compares names with String.CompareTo, which is culture-sensitive; this is the order SetCache's
  ''' Sort gives the cached list. If the other topic's name is Nothing, this one sorts after it,
  ''' since String.CompareTo returns 1 for a Nothing argument.
  ''' </summary>
  Public Function CompareTo(ByVal other As CTopic) As Integer Implements IComparable(Of CTopic).CompareTo
    Return Me.TopicName.CompareTo(other.TopicName)
  End Function

  Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean
    Get
      Return False
    End Get
  End Property

  Protected Overrides ReadOnly Property PrimaryKeyName() As String
    Get
      Return PRIMARY_KEY_NAME
    End Get
  End Property

  Protected Overrides Property PrimaryKeyValue() As Object
    Get
      Return m_topicId
    End Get
    Set(ByVal Value As Object)
      ' CType converts the boxed key, so a value of another numeric type is narrowed to Int32, and
      ' one that cannot be converted throws InvalidCastException.
      m_topicId = CType(Value, Int32)
    End Set
  End Property

  ''' <summary>
  ''' Each row or reader record becomes a CTopic bound to this object's DataSrc.
  ''' </summary>
  Protected Overrides Function MakeFrom(ByVal row As System.Data.DataRow) As CBase
    Return New CTopic(DataSrc, row)
  End Function

  Protected Overrides Function MakeFrom(ByVal dr As System.Data.IDataReader) As CBase
    Return New CTopic(DataSrc, dr)
  End Function

  ''' <summary>
  ''' The typed Select and MakeList wrappers below cast base results to CTopicList, which works
  ''' because these overrides supply that type as the list.
  ''' </summary>
  Protected Overrides Function MakeList() As System.Collections.IList
    Return New CTopicList
  End Function

  Protected Overrides Function MakeList(ByVal capacity As Integer) As System.Collections.IList
    Return New CTopicList(capacity)
  End Function

  ''' <summary>
  ''' Populate fields from the data reader
  ''' </summary>
  Protected Overrides Sub ReadColumns(ByVal dr As System.Data.IDataReader)
    ' Reads the id and the name by the constant column names, the name via ORDER_BY_COLS; the
    ' DataRow overload below must stay in step with this one.
    m_topicId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
    m_topicName = CAdoData.GetStr(dr, ORDER_BY_COLS)
  End Sub

  Protected Overrides Sub ReadColumns(ByVal dr As System.Data.DataRow)
    m_topicId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
    m_topicName = CAdoData.GetStr(dr, ORDER_BY_COLS)
  End Sub

  ''' <summary>
  ''' The same two column names are paired with values for writing; NullVal receives each field,
  ''' including the Integer.MinValue id of a new topic.
  ''' </summary>
  Protected Overrides Function ColumnNameValues() As Framework.CNameValueList
    Dim p As New CNameValueList()
    p.Add(PRIMARY_KEY_NAME, NullVal(m_topicId))
    p.Add(ORDER_BY_COLS, NullVal(m_topicName))
    Return p
  End Function

  Public Shadows Function SelectAll() As CTopicList
    Return CType(MyBase.SelectAll(), CTopicList)
  End Function

  Public Shadows Function SelectAll(ByVal orderBy As String) As CTopicList
    Return CType(MyBase.SelectAll(orderBy), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal colName As String, ByVal sign As Framework.ESign, ByVal colValue As Object) As CTopicList
    Return CType(MyBase.SelectWhere(colName, sign, colValue), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal [where] As Framework.CCriteria) As CTopicList
    Return CType(MyBase.SelectWhere([where]), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal [where] As Framework.CCriteriaList) As CTopicList
    Return CType(MyBase.SelectWhere([where]), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal [where] As Framework.CCriteriaList, ByVal tableNameOrJoinExpression As String) As CTopicList
    ' This overload supplies OrderByColumns, so its results are ordered by TopicName.
    Return CType(MyBase.SelectWhere([where], tableNameOrJoinExpression, Me.OrderByColumns), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal [where] As Framework.CCriteriaList, ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As CTopicList
    Return CType(MyBase.SelectWhere([where], tableNameOrJoinExpression, orderBy), CTopicList)
  End Function

  <Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")>
  Protected Shadows Function SelectWhere(ByVal unsafeWhereClause As String) As CTopicList
    Return CType(MyBase.SelectWhere(unsafeWhereClause), CTopicList)
  End Function

  Protected Shadows Function SelectById(ByVal topicId As Int32) As CTopicList
    Return CType(MyBase.SelectById(topicId), CTopicList)
  End Function

  Protected Shadows Function SelectByIds(ByVal ids As System.Collections.Generic.List(Of Int32)) As CTopicList
    Return CType(MyBase.SelectByIds(ids), CTopicList)
  End Function

  Public Shadows Function SelectAll(ByVal pi As Framework.CPagingInfo) As CTopicList
    Return CType(MyBase.SelectAll(pi), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal pi As Framework.CPagingInfo, ByVal colName As String, ByVal sign As Framework.ESign, ByVal colValue As Object) As CTopicList
    Return CType(MyBase.SelectWhere(pi, colName, sign, colValue), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal pi As Framework.CPagingInfo, ByVal criteria As Framework.CCriteria) As CTopicList
    Return CType(MyBase.SelectWhere(pi, criteria), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal pi As Framework.CPagingInfo, ByVal criteria As Framework.CCriteriaList) As CTopicList
    Return CType(MyBase.SelectWhere(pi, criteria), CTopicList)
  End Function

  Protected Shadows Function SelectWhere(ByVal pi As Framework.CPagingInfo, ByVal criteria As Framework.CCriteriaList, ByVal tableViewOrJoinExpr As String) As CTopicList
    Return CType(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CTopicList)
  End Function

  Protected Shadows Function SelectByIds(ByVal pi As Framework.CPagingInfo, ByVal ids As System.Collections.Generic.List(Of Int32)) As CTopicList
    Return CType(MyBase.SelectByIds(pi, ids), CTopicList)
  End Function

  ''' <summary>
  ''' The Friend overloads take a transaction, so callers in this assembly can read rows written
  ''' earlier in the same uncommitted transaction.
  ''' </summary>
  Friend Shadows Function SelectAll(ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectAll(tx), CTopicList)
  End Function

  Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectWhere(columnName, columnValue, tx), CTopicList)
  End Function

  Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectWhere(columnName, sign, columnValue, tx), CTopicList)
  End Function

  Friend Shadows Function SelectWhere(ByVal criteria As CCriteria, ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectWhere(criteria, tx), CTopicList)
  End Function

  Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectWhere(criteria, tx), CTopicList)
  End Function

  Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectWhere(criteria, tableOrJoin, tx), CTopicList)
  End Function

  Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CTopicList)
  End Function

  Friend Shadows Function SelectById(ByVal topicId As Int32, ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectById(topicId, tx), CTopicList)
  End Function

  Friend Shadows Function SelectByIds(ByVal ids As System.Collections.Generic.List(Of Int32), ByVal tx As IDbTransaction) As CTopicList
    Return CType(MyBase.SelectByIds(ids, tx), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As IDbTransaction) As CTopicList
    Return CType(MyBase.MakeList(storedProcName, txOrNull), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As [Object], ByVal txOrNull As IDbTransaction) As CTopicList
    Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, ByVal txOrNull As IDbTransaction) As CTopicList
    Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As System.Collections.Generic.List(Of Object), ByVal txOrNull As IDbTransaction) As CTopicList
    Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Integer, ByVal txOrNull As IDbTransaction) As CTopicList
    Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As IDbTransaction) As CTopicList
    Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal ds As System.Data.DataSet) As CTopicList
    Return CType(MyBase.MakeList(ds), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal dt As System.Data.DataTable) As CTopicList
    Return CType(MyBase.MakeList(dt), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal rows As System.Data.DataRowCollection) As CTopicList
    Return CType(MyBase.MakeList(rows), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal dr As System.Data.IDataReader) As CTopicList
    Return CType(MyBase.MakeList(dr), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal drOrDs As Object) As CTopicList
    Return CType(MyBase.MakeList(drOrDs), CTopicList)
  End Function

  Protected Overloads Function MakeList(ByVal gzip() As Byte) As CTopicList
    Return CType(MyBase.MakeList(gzip), CTopicList)
  End Function

#End Region

#Region " Manual Cache "

  ''' <summary>
  ''' Get all records in the cache, or put the full list in the cache
  ''' </summary>
  ''' <remarks>All cache accessors for this object should use this function, for thread-safety.</remarks>
  Public Shared Property Cache() As CTopicList
    Get
      ' Double-checked loading: the first read takes no lock, and only a miss takes the lock and
      ' reads again, so threads queued behind the loader reuse its list instead of each calling
      ' LoadCache.
      Dim lst As CTopicList = CType(CCache.Get(CACHE_KEY), CTopicList)
      If IsNothing(lst) Then
        SyncLock CACHE_KEY
          lst = CType(CCache.Get(CACHE_KEY), CTopicList)
          If IsNothing(lst) Then
            lst = LoadCache()
            ' Assigning through the property sends the list through SetCache, which sorts it by
            ' name before storing it.
            CTopic.Cache = lst
          End If
        End SyncLock
      End If
      Return lst
    End Get
    Set(ByVal value As CTopicList)
      SetCache(value)
    End Set
  End Property

  ''' <summary>
  ''' Removes the current item
  ''' </summary>
  ''' <remarks> All cache accessors should use the SyncLock statement, for thread-safety.</remarks>
  Protected Overrides Sub CacheDelete()
    ' Each cache edit copies the list, changes the copy under the lock and stores it with
    ' SetCache, so a caller still holding the earlier list from Cache never sees it change. When
    ' nothing is cached, the edit is skipped, because the next read of Cache loads every row
    ' anyway.
    If CacheIsNull Then Exit Sub
    SyncLock CACHE_KEY
      Dim list As New CTopicList(Cache)
      Dim before As Int32 = list.Count
      list.Remove(Me)
      ' If Remove(Me) changed nothing, the cached entry is another instance with the same id, so
      ' it is looked up by TopicId and removed instead.
      If before = list.Count Then list.Remove(CacheGetById(list)) 'delete by id
      SetCache(list)
    End SyncLock
  End Sub

  Protected Overrides Sub CacheInsert()
    If CacheIsNull Then Exit Sub
    SyncLock CACHE_KEY
      Dim list As New CTopicList(Cache)
      ' SetCache re-sorts after the Add, so the new topic lands in name order rather than at the
      ' end.
      list.Add(Me)
      SetCache(list)
    End SyncLock
  End Sub

  Protected Overrides Sub CacheUpdate()
    If CacheIsNull Then Exit Sub
    SyncLock CACHE_KEY
      Dim list As New CTopicList(Cache)
      ' When the list already contains this object, only the re-sort is needed, and that moves a
      ' renamed topic. Otherwise the older instance is swapped out: if the cache holds A with id 5
      ' and a separately loaded B with id 5 is saved, and A and B do not compare equal, A is
      ' removed and B added.
      If Not list.Contains(Me) Then
        list.Remove(CacheGetById(list))
        list.Add(Me)
      End If
      SetCache(list)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Assigns Nothing through the setter, so SetCache skips sorting and hands Nothing to CCache.Set;
  ''' if CCache.Get then returns Nothing, the next read of Cache reloads every topic.
  ''' </summary>
  Protected Overrides Sub CacheClear()
    Cache = Nothing
  End Sub

  ''' <summary>
  ''' Checks CCache directly instead of reading Cache, so asking never triggers LoadCache.
  ''' </summary>
  Public Shared ReadOnly Property CacheIsNull() As Boolean
    Get
      Return IsNothing(CCache.Get(CACHE_KEY))
    End Get
  End Property

#End Region

#Region " ToExportableXml "

  ''' <summary>
  ''' Elements are named after the column constants, so ORDER_BY_COLS also names the TopicName
  ''' element.
  ''' </summary>
  Protected Overrides Sub ToXml_Autogenerated(ByVal w As System.Xml.XmlWriter)
    Store(w, PRIMARY_KEY_NAME, TopicId)
    Store(w, ORDER_BY_COLS, TopicName)
  End Sub

#End Region

#Region " Audit History "

  ''' <summary>
  ''' Retrieves a read-only copy of the unmodified values of this object
  ''' </summary>
  Protected Overrides Function OriginalState(ByVal txOrNull As IDbTransaction) As CBaseDynamicAudited
    ' Reloads this topic's row by TopicId through the data-loading constructor, on the given
    ' transaction when there is one, leaving this object's pending changes untouched.
    Return New CTopic(DataSrc, TopicId, txOrNull)
  End Function

#End Region

End Class
