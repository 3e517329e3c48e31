' Maps rows of tblSyravia_SubmissionTypes to objects keyed by a single Byte id, on top of the
' CBaseDynamicAudited persistence base. Rows are read through the two ReadColumns overloads and
' written through ColumnNameValues, and the typed Select and MakeList wrappers narrow each base
' result to CSubmissionTypeList. A shared list of all rows lives in CCache under CACHE_KEY. The
' Cache getter loads it lazily with SelectAll, SetCache sorts it by id through CompareTo, and
' CacheInsert, CacheUpdate and CacheDelete build a new list, edit it and store it while holding a
' lock on CACHE_KEY. Related crowd-sourcing rows come either from that type's own cache or from a
' query inside a transaction.
Imports Framework
Imports System.Xml
Imports SchemaAudit

''' <summary>
''' One row of tblSyravia_SubmissionTypes, keyed by a Byte id, so at most 256 distinct ids. All
''' rows are also kept in a shared cached list that is sorted by id.
''' </summary>
<Serializable(), CLSCompliant(true)>
Public Class CSubmissionType
    Inherits CBaseDynamicAudited
    Implements IComparable(Of CSubmissionType)

    '<CodeGen>
    Protected m_submissionTypeId As Byte
    Protected m_submissionTypeName As String
    ''' <summary>
    ''' Flag read and written under the column SubmissionTypeAllowUpload; SelectByAllowUpload and
    ''' SelectCountByAllowUpload filter on it.
    ''' </summary>
    Protected m_submissionTypeAllowUpload As Boolean
    Protected m_submissionTypeHelpText As String
    '</CodeGen>


#Region "Declarations - TableName, OrderByCols"
    '<CodeGen>
    Public Const TABLE_NAME As String = "tblSyravia_SubmissionTypes"
    Public Const VIEW_NAME As String = ""
    ''' <summary>
    ''' Returned by OrderByColumns, and also supplied as the default sort by the SelectWhere
    ''' overload that takes a criteria list and a table or join expression but no orderBy.
    ''' </summary>
    Public Const ORDER_BY_COLS As String = "SubmissionTypeId"
    Public Const SORTING_COLUMN As String = ""
    Public Const PRIMARY_KEY_NAME As String = "SubmissionTypeId"
    '</CodeGen>
#End Region

#Region "Declarations - Cache Key"
    '<CodeGen>
    Friend Shared CACHE_KEY As String = GetType(CSubmissionType).ToString()
    '</CodeGen>
#End Region

#Region "Constructors"
    '<CodeGen>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Binds the instance to the given data source; the parameterless constructor passes none, and
    ''' DefaultDataSrc below supplies CDataSrc.Default to the base class.
    ''' </summary>
    Public Sub New(ByVal dataSrc As CDataSrc)
        MyBase.New(dataSrc)
    End Sub

    Protected Friend Sub New(ByVal submissionTypeId As Byte)
        MyBase.New(submissionTypeId)
    End Sub

    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal submissionTypeId As Byte)
        MyBase.New(dataSrc, submissionTypeId)
    End Sub

    ''' <summary>
    ''' Takes the id together with an optional transaction; OriginalState uses it to build the
    ''' stored copy inside the caller's transaction.
    ''' </summary>
    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal submissionTypeId As Byte, ByVal txOrNull As IDbTransaction)
        MyBase.New(dataSrc, submissionTypeId, txOrNull)
    End Sub

    Protected Overrides Sub InitValues_Custom()

    End Sub

    Protected Overrides Function DefaultDataSrc() As CDataSrc
        Return CDataSrc.Default
    End Function

#End Region


#Region "Parent/Child Relationships"

    ''' <summary>
    ''' Reads from CCrowdSourcing's shared cache, not from the database, so the result may lag
    ''' behind rows written since that cache was filled.
    ''' </summary>
    Public ReadOnly Property CrowdSourcings() As CCrowdSourcingList
        Get
            Return CCrowdSourcing.Cache.GetBySubmissionTypeId(SubmissionTypeId)
        End Get
    End Property

    ''' <summary>
    ''' Runs a direct query through this instance's DataSrc inside tx, so it sees rows written
    ''' earlier in the same transaction that the cached CrowdSourcings property would not show.
    ''' </summary>
    Protected Function CrowdSourcings_(ByVal tx As IDbTransaction) As CCrowdSourcingList
        Dim c As New CCrowdSourcing(Me.DataSrc)
        Return c.SelectBySubmissionTypeId(SubmissionTypeId, tx)
    End Function


    ''' <summary>
    ''' Counts the cached list, so each read goes through CCrowdSourcing.Cache and shares its
    ''' staleness.
    ''' </summary>
    Public ReadOnly Property SubmissionCount() As Integer
        Get
            Return Me.CrowdSourcings.Count
        End Get

    End Property

#End Region

#Region "Cache"

    ''' <summary>
    ''' Uses a fresh parameterless instance, so the query runs against the default data source, not
    ''' against the DataSrc of whichever instance triggered the load.
    ''' </summary>
    Private Shared Function LoadCache() As CSubmissionTypeList
        Return New CSubmissionType().SelectAll()
    End Function
    Private Shared Sub SetCache(ByVal value As CSubmissionTypeList)
        ' Sorting here keeps the cached list in ascending id order after every load, insert or
        ' update; a Nothing value skips the sort and is stored as is, which is how CacheClear
        ' empties the slot.
        If Not IsNothing(value) Then value.Sort()
        CCache.Set(CACHE_KEY, value)
    End Sub
    ''' <summary>
    ''' Finds the entry in the given list with this instance's id, so a different object holding the
    ''' same key can be found when removal by reference or equality fails.
    ''' </summary>
    Private Function CacheGetById(ByVal list As CSubmissionTypeList) As CSubmissionType
        Return list.GetById(SubmissionTypeId)
    End Function

    ''' <summary>
    ''' Return a copy of this item that is saved to a specific datasrc
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="txOrNull"></param>
    ''' <remarks></remarks>
    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CSubmissionType
          ' The copy is built against target and saved there in txOrNull before being returned, so
          ' the caller gets an object already persisted to the other data source.
          Dim c As New CSubmissionType(Me, target)
          c.Save(txOrNull)
          Return c
    End Function

    '</CodeGen>

#End Region


    ' Optionally specify custom XML to serialise.
    Protected Overrides Sub ToXml_Custom(ByVal w As XmlWriter)
    End Sub

#Region "Deserializing Constructor"
    ''' <summary>
    ''' Copies name, upload flag and help text from original; the id is not copied, so the new
    ''' object's key comes from its own initialisation and later save, not from the source row.
    ''' </summary>
    Public Sub New(ByVal original As CSubmissionType, ByVal target As CDataSrc)
        ' Setting m_dataSrc first makes the later Save in Clone write to the target data source.
        m_dataSrc = target
  '<Codegen>
              m_submissionTypeName = original.SubmissionTypeName
            m_submissionTypeAllowUpload = original.SubmissionTypeAllowUpload
            m_submissionTypeHelpText = original.SubmissionTypeHelpText

  '</Codegen>

    End Sub
#End Region


#Region "Autogenerated - DO NOT UPDATE MANUALLY"

#Region "Constructors"

    '<CodeGen>

    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
        MyBase.New(dataSrc, dr)
    End Sub
    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
        MyBase.New(dataSrc, dr)
    End Sub

    ''' <summary>
    ''' Resets every field to a neutral value: id 0, empty strings and False for the upload flag.
    ''' </summary>
    Protected Overrides Sub InitValues_Auto()
        '</CodeGen>
        m_submissionTypeId = 0
            m_submissionTypeName = String.Empty
            m_submissionTypeAllowUpload = False
            m_submissionTypeHelpText = String.Empty

        '<CodeGen>
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Read-only to callers; the id changes only through ReadColumns or the PrimaryKeyValue setter,
    ''' both inside the class.
    ''' </summary>
    Public ReadOnly Property SubmissionTypeId() As Byte
        Get
            Return m_submissionTypeId
        End Get
    End Property

    Public Property SubmissionTypeName() As String
        Get
            Return m_submissionTypeName
        End Get
        Set(ByVal Value As String)
            m_submissionTypeName = Value
        End Set
    End Property

    Public Property SubmissionTypeAllowUpload() As Boolean
        Get
            Return m_submissionTypeAllowUpload
        End Get
        Set(ByVal Value As Boolean)
            m_submissionTypeAllowUpload = Value
        End Set
    End Property

    Public Property SubmissionTypeHelpText() As String
        Get
            Return m_submissionTypeHelpText
        End Get
        Set(ByVal Value As String)
            m_submissionTypeHelpText = Value
        End Set
    End Property


    '</CodeGen>

#End Region

#Region "Database Persistence"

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
    ''' Orders by id alone, so ids 3 and 7 give 3.CompareTo(7), a negative number, and 3 sorts
    ''' first; this is the order SetCache imposes on the cached list.
    ''' </summary>
    Public Function CompareTo(ByVal other As CSubmissionType) As Integer Implements IComparable(Of CSubmissionType).CompareTo
        Return Me.SubmissionTypeId.CompareTo(other.SubmissionTypeId)
    End Function

    ''' <summary>
    ''' Reports False to the base persistence logic; ColumnNameValues still lists SubmissionTypeId,
    ''' so any leaving out of the key on insert depends on how the base uses this flag.
    ''' </summary>
    Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides ReadOnly Property PrimaryKeyName() As String
        Get
            Return "SubmissionTypeId"
        End Get
    End Property

    Protected Overrides Property PrimaryKeyValue() As Object
        Get
            Return m_submissionTypeId
        End Get
        Set(ByVal Value As Object)
            ' CByte raises an OverflowException for values outside 0 to 255, and rounds fractional
            ' input to the nearest even number, so 2.5 becomes 2.
            m_submissionTypeId = CByte(Value)
        End Set
    End Property

    ''' <summary>
    ''' Lets the base class turn each fetched DataRow or reader row into a CSubmissionType that
    ''' shares this instance's DataSrc.
    ''' </summary>
    Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
        Return New CSubmissionType(Me.DataSrc, row)
    End Function
    Protected Overrides Function MakeFrom(ByVal dr As IDataReader) As CBase
        Return New CSubmissionType(Me.DataSrc, dr)
    End Function

    ''' <summary>
    ''' Every typed wrapper below casts its base result to CSubmissionTypeList, so these factories
    ''' must keep returning that type or those casts will fail.
    ''' </summary>
    Protected Overrides Function MakeList() As System.Collections.IList
        Return New CSubmissionTypeList()
    End Function
    Protected Overrides Function MakeList(ByVal capacity As Integer) As System.Collections.IList
        Return New CSubmissionTypeList(capacity)
    End Function

    ''' <summary>
    ''' Column names here must match the DataRow overload below and ColumnNameValues, or rows will
    ''' not round-trip between reads and saves.
    ''' </summary>
    Protected Overrides Sub ReadColumns(ByVal dr As System.Data.IDataReader)
        m_submissionTypeId = GetByte(dr, "SubmissionTypeId")
        m_submissionTypeName = GetStr(dr, "SubmissionTypeName")
        m_submissionTypeAllowUpload = GetBool(dr, "SubmissionTypeAllowUpload")
        m_submissionTypeHelpText = GetStr(dr, "SubmissionTypeHelpText")
    End Sub

    Protected Overrides Sub ReadColumns(ByVal dr As System.Data.DataRow)
        m_submissionTypeId = GetByte(dr, "SubmissionTypeId")
        m_submissionTypeName = GetStr(dr, "SubmissionTypeName")
        m_submissionTypeAllowUpload = GetBool(dr, "SubmissionTypeAllowUpload")
        m_submissionTypeHelpText = GetStr(dr, "SubmissionTypeHelpText")
    End Sub

    ''' <summary>
    ''' Each field is passed through CBase.NullVal before being added, and the key column is
    ''' included along with the three data columns.
    ''' </summary>
    Protected Overrides Function ColumnNameValues() As CNameValueList
        Dim params As New CNameValueList
        params.Add("SubmissionTypeId", CBase.NullVal(m_submissionTypeId))
        params.Add("SubmissionTypeName", CBase.NullVal(m_submissionTypeName))
        params.Add("SubmissionTypeAllowUpload", CBase.NullVal(m_submissionTypeAllowUpload))
        params.Add("SubmissionTypeHelpText", CBase.NullVal(m_submissionTypeHelpText))
        Return params
    End Function

    ''' <summary>
    ''' Narrows the base result with CType; the cast works only because the base builds its lists
    ''' through the MakeList overrides above.
    ''' </summary>
    Public Shadows Function SelectAll() As CSubmissionTypeList
        Return CType(MyBase.SelectAll, CSubmissionTypeList)
    End Function

     Public Shadows Function SelectAll(ByVal orderBy As String) As CSubmissionTypeList
            Return CType(MyBase.SelectAll(orderBy), CSubmissionTypeList)
        End Function

    Protected Shadows Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(colName, sign, colValue), CSubmissionTypeList)
    End Function
    Protected Shadows Function SelectWhere(ByVal where As CCriteria) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(where), CSubmissionTypeList)
    End Function
    Protected Shadows Function SelectWhere(ByVal where As CCriteriaList) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(where), CSubmissionTypeList)
    End Function
    Protected Shadows Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String) As CSubmissionTypeList
        ' Fills in OrderByColumns, so results come back ordered by SubmissionTypeId unless the
        ' orderBy overload below is used.
        Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns), CSubmissionTypeList)
    End Function
    Protected Shadows Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy), CSubmissionTypeList)
    End Function

    <Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")>
    Protected Shadows Function SelectWhere(ByVal unsafeWhereClause As String) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(unsafeWhereClause), CSubmissionTypeList)
    End Function

    Protected Shadows Function SelectById(ByVal submissionTypeId As Byte) As CSubmissionTypeList
        Return CType(MyBase.SelectById(New Object() {submissionTypeId}), CSubmissionTypeList)
    End Function

    Protected Shadows Function SelectByIds(ByVal ids As List(Of Byte)) As CSubmissionTypeList
        Return CType(MyBase.SelectByIds(ids), CSubmissionTypeList)
    End Function


        Public Shadows Function SelectAll(ByVal pi As CPagingInfo) As CSubmissionTypeList
            Return CType(MyBase.SelectAll(pi), CSubmissionTypeList)
        End Function
    Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(pi, colName, sign, colValue), CSubmissionTypeList)
    End Function
    Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteria) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(pi, criteria), CSubmissionTypeList)
    End Function
    Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(pi, criteria), CSubmissionTypeList)
    End Function
    Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, ByVal tableViewOrJoinExpr As String) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CSubmissionTypeList)
    End Function
    Protected Shadows Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As List(Of Byte)) As CSubmissionTypeList
        Return CType(MyBase.SelectByIds(pi, ids), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectAll(ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectAll(tx), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(columnName, columnValue, tx), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(columnName, sign, columnValue, tx), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectWhere(ByVal criteria As CCriteria, ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(criteria, tx), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(criteria, tx), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(criteria, tableOrJoin, tx), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectById(ByVal submissionTypeId As Byte, ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectById(New Object() {submissionTypeId, tx}), CSubmissionTypeList)
    End Function
    Friend Shadows Function SelectByIds(ByVal ids As List(Of Byte), ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.SelectByIds(ids, tx), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As IDbTransaction) As CSubmissionTypeList
      Return CType(MyBase.MakeList(storedProcName, txOrNull), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, ByVal txOrNull As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, ByVal txOrNull As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), ByVal txOrNull As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Integer, ByVal txOrNull As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As IDbTransaction) As CSubmissionTypeList
        Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal ds As DataSet) As CSubmissionTypeList
        Return CType(MyBase.MakeList(ds), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal dt As DataTable) As CSubmissionTypeList
        Return CType(MyBase.MakeList(dt), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal rows As DataRowCollection) As CSubmissionTypeList
        Return CType(MyBase.MakeList(rows), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal dr As IDataReader) As CSubmissionTypeList
        Return CType(MyBase.MakeList(dr), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal drOrDs As Object) As CSubmissionTypeList
        Return CType(MyBase.MakeList(drOrDs), CSubmissionTypeList)
    End Function
    Protected Overloads Function MakeList(ByVal gzip() As Byte) As CSubmissionTypeList
        Return CType(MyBase.MakeList(gzip), CSubmissionTypeList)
    End Function

    ''' <summary>
    ''' Builds a one-condition criteria list matching SubmissionTypeAllowUpload against the given
    ''' value and returns every row that matches.
    ''' </summary>
    Protected Function SelectByAllowUpload(ByVal submissionTypeAllowUpload As Boolean) As CSubmissionTypeList
        Return Me.SelectWhere(New CCriteriaList("SubmissionTypeAllowUpload", submissionTypeAllowUpload))
    End Function
    Protected Function SelectByAllowUpload( _
       ByVal pi As CPagingInfo, _
       ByVal submissionTypeAllowUpload As Boolean) As CSubmissionTypeList
        Return Me.SelectWhere(pi, New CCriteriaList("SubmissionTypeAllowUpload", submissionTypeAllowUpload))
    End Function
    ''' <summary>
    ''' Same filter as SelectByAllowUpload but asks only for the number of matching rows.
    ''' </summary>
    Protected Function SelectCountByAllowUpload(ByVal submissionTypeAllowUpload As Boolean) As Integer
       Return Me.SelectCount(New CCriteriaList("SubmissionTypeAllowUpload", submissionTypeAllowUpload))
    End Function
    Friend Function SelectByAllowUpload(ByVal submissionTypeAllowUpload As Boolean, ByVal tx As IDbTransaction) As CSubmissionTypeList
        Return Me.SelectWhere(New CCriteriaList("SubmissionTypeAllowUpload", submissionTypeAllowUpload), tx)
    End Function


#End Region

    ''''''<CodeGen>CACHE

#Region "Cache"
        ''' <summary>
        ''' Return the cached version of this submissionType
        ''' </summary>
        ''' <value></value>
        ''' <remarks>
        ''' The cache is not backed by persistent storage so changes are not written to the database.  
        ''' In addition, there is no guarantee that the cached version contains the latest version
        ''' in the database.  
        ''' </remarks>
        Public Shared Property Cache() As CSubmissionTypeList
            Get
                ' Checks without the lock first, so reads that find a stored list never wait on
                ' the lock.
                Dim list As CSubmissionTypeList = CType(CCache.Get(CACHE_KEY), CSubmissionTypeList)
                If IsNothing(list) Then
                    SyncLock CACHE_KEY
                        ' Reads again inside the lock because another thread may have loaded the
                        ' list while this one waited; without the second check the table could be
                        ' queried twice.
                        list = CType(CCache.Get(CACHE_KEY), CSubmissionTypeList)
                        If IsNothing(list) Then
                            list = LoadCache()
                            ' Storing through the property setter routes the fresh list through
                            ' SetCache, so it is sorted before other threads can read it.
                            CSubmissionType.Cache = list
                        End If
                    End SyncLock
                End If
                Return list
            End Get
            Set(ByVal value As CSubmissionTypeList)
                SetCache(value)
            End Set
        End Property

        ''' <summary>
        ''' Remove this item from the cache.  If present, other copies of this object
        ''' will remain in the cache.
         ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub CacheDelete()
            ' Returns early when nothing is cached, so a delete never triggers a database load
            ' just to edit a list that would be reloaded anyway.
            If CacheIsNull Then Return
            SyncLock CACHE_KEY
                ' Edits a new list built from the current one and stores it through SetCache at
                ' the end.
                Dim list As New CSubmissionTypeList(Cache)
                Dim count As Integer = list.Count
                list.Remove(Me)
                ' If removing this exact object changed nothing, another object with the same id
                ' is cached, so that entry is removed by id instead.
                If count = list.Count Then list.Remove(CacheGetById(list))
                SetCache(list)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Add this item to the cache, replacing other copies already present.
         ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub CacheInsert()
            If CacheIsNull Then Return
            SyncLock CACHE_KEY
                Dim list As New CSubmissionTypeList(Cache)
                ' Appends without first removing an entry with the same id; SetCache then re-sorts
                ' the list so the new item lands in id order.
                list.Add(Me)
                SetCache(list)
            End SyncLock
        End Sub

        ''' <summary>
        ''' If this item is older than what is present in the cache then update the cache.
         ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub CacheUpdate()
            If CacheIsNull Then Return
            SyncLock CACHE_KEY
                Dim list As New CSubmissionTypeList(Cache)
                ' When this object is not already in the list, the cached entry with the same id
                ' is replaced by this one; in either case the list is re-sorted and stored again.
                If Not list.Contains(Me) Then
                    list.Remove(CacheGetById(list))
                    list.Add(Me)
                End If
                SetCache(list)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The cached list is out-of-date.  Clear it.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub CacheClear()
            ' Stores Nothing through SetCache; if CCache then reads back Nothing, the next Cache
            ' read reloads the table from the database.
            Cache = Nothing
        End Sub

        ''' <summary>
        ''' Return true if the cache contains no items
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property CacheIsNull() As Boolean
            Get
                ' True only when no value is stored under CACHE_KEY; a stored empty list counts as
                ' not null.
                Return IsNothing(CCache.Get(CACHE_KEY))
            End Get
        End Property
   
    ''' '</CodeGen>

#End Region


#Region "Serialisation"

    Protected Overrides Sub ToXml_Autogenerated(ByVal w As System.Xml.XmlWriter)
        ' The Byte id is widened to Integer with CInt before Store is called, so it is written the
        ' same way as other integer values.
        Me.Store(w, "SubmissionTypeId", CInt(SubmissionTypeId))
        Me.Store(w, "SubmissionTypeName", SubmissionTypeName)
        Me.Store(w, "SubmissionTypeAllowUpload", SubmissionTypeAllowUpload)
        Me.Store(w, "SubmissionTypeHelpText", SubmissionTypeHelpText)
    End Sub

#End Region

    Protected Overrides Function OriginalState(txOrNull As IDbTransaction) As CBaseDynamicAudited
        ' Builds a second instance from this item's id inside txOrNull, giving the audited base
        ' class the stored row to set against the values held in memory.
        Return New CSubmissionType(Me.DataSrc, Me.SubmissionTypeId, txOrNull)
    End Function

#End Region

End Class
