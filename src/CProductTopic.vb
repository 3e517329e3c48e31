Imports Framework

''' <summary>
''' Contains a collection of the topics that are covered in a given product. Each row represents a different topic. This implements a
''' many-to-many relationship between the Product and Topic tables.
''' </summary>
<Serializable(),CLSCompliant(true)> _
Public Class CProductTopic
Inherits SchemaAudit.CBaseDynamicAuditedM2M
Implements IComparable(Of CProductTopic)
#Region "Member Variables"
	Protected m_pTProductId As Integer
	Protected m_pTTopicId As Integer
#End Region
#Region "Constructors"
	Public Const TABLE_NAME As String = "tblMcm_ProductTopics"
	Public Const VIEW_NAME As String = ""
	Public Const ORDER_BY_COLS As String = ""
	Public Const SORTING_COLUMN As String = ""
	''' <summary>
	''' The type's full name is used both as the cache key and as the object every cache load and
	''' edit locks on, so all of them run one at a time.
	''' </summary>
	Friend Shared CACHE_KEY As String = GetType(CProductTopic).ToString
	''' <summary>
	''' A default constructor that sets nothing
	''' </summary>
	''' <remarks>Constructor</remarks>
	Public Sub New()
		MyBase.New()
	End Sub
	''' <summary>
	''' Constructor
	''' </summary>
	''' <remarks>Constructor</remarks>
	Public Sub New(ByVal dataSrc As CDataSrc)
		MyBase.New(dataSrc)
	End Sub
	''' <summary>
	''' Constructor
	''' </summary>
	''' <remarks>Constructor</remarks>
	Protected Friend Sub New( _
		ByVal pTProductId As Integer, _
		ByVal pTTopicId As Integer)
		MyBase.new( _
			pTProductId, _
			pTTopicId)
	End Sub
	''' <summary>
	''' Constructor
	''' </summary>
	''' <remarks>Constructor</remarks>
	Protected Friend Sub New( _
		ByVal dataSrc As  CDataSrc, _
		ByVal pTProductId As Integer, _
		ByVal pTTopicId As Integer)
		MyBase.new( _
			dataSrc, _
			pTProductId, _
			pTTopicId)
	End Sub
	''' <summary>
	''' Constructor
	''' </summary>
	''' <remarks>Constructor</remarks>
	Protected Friend Sub New( _
		ByVal dataSrc As  CDataSrc, _
		ByVal pTProductId As Integer, _
		ByVal pTTopicId As Integer, _
		ByVal txOrNull As IDbTransaction)
		MyBase.new( _
			dataSrc, _
			pTProductId, _
			pTTopicId, _
			txOrNull)
	End Sub
#End Region
#Region "Custom Initialise Values"
	''' <summary>
	''' Inits all values to defaults
	''' </summary>
	''' <remarks>Default Values</remarks>
	Protected Overrides Sub InitValues_Custom()

	End Sub
#End Region
#Region "Default Data Src"
	Protected Overrides Function DefaultDataSrc() As CDataSrc
		Return CDataSrc.Default
	End Function
#End Region
#Region "Foreign keys"
	''' <summary>
	''' Access the Product table
	''' </summary>
	''' <remarks>Foreign key property accessor</remarks>
	Public ReadOnly Property Product() As CProduct
		Get
			' The product comes from the CProduct cache by id, not from a query, so it reflects
			' that cache's current contents.
			Return CProduct.Cache.GetById(Me.PTProductId)
		End Get
	End Property
	''' <summary>
	''' Access the Topic table
	''' </summary>
	''' <remarks>Foreign key property accessor</remarks>
	Public ReadOnly Property Topic() As CTopic
		Get
			' The topic comes from the CTopic cache by id, not from a query.
			Return CTopic.Cache.GetById(Me.PTTopicId)
		End Get
	End Property
#End Region
#Region "Caching"
	''' <summary>
	''' Retreive a dictionary (hashtable) of the entire contents of the table
	''' </summary>
	''' <remarks>If not already done, loads the cache with an entire table</remarks>
	Private Shared Function LoadCache() As CProductTopicList
		' The parameterless constructor is used, and DefaultDataSrc here returns CDataSrc.Default,
		' so the cache always holds that source's table.
		Return New CProductTopic().SelectAll()
	End Function
	''' <summary>
	''' Sets the cache to the specified value
	''' </summary>
	''' <remarks>This is called whenever the cache is reloaded</remarks>
	Private Shared Sub SetCache(ByVal value As CProductTopicList)
		' A null value is allowed. CacheClear passes Nothing, sorting is skipped, and the next
		' Cache read finds no list and reloads the whole table.
		If IsNothing(value) = False Then value.Sort()
		CCache.Set(CACHE_KEY, value)
	End Sub
	''' <summary>
	''' If the cache is loaded retreive a single object or null
	''' </summary>
	''' <remarks>Will always and only return null if the object could not be found OR if the cache is not loaded</remarks>
	Private Function CacheGetById(ByVal list As CProductTopicList) As CProductTopic
		' Lookup is by both key columns. The result is null when the pair is not in the given
		' list.
		Return list.GetById(Me.PTProductId, Me.PTTopicId)
	End Function
	''' <summary>
	''' Clone
	''' </summary>
	''' <returns>A clone of the current object</returns>
	Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CProductTopic
		' The copy is saved into the target source using the given transaction, which may be
		' Nothing.
		Dim copy As CProductTopic = New  CProductTopic(Me, target)
		copy.Save(txOrNull)
		Return copy
	End Function
#End Region
#Region "Manual XML"
	''' <summary>
	''' Helper function to convert the data into an xml form
	''' </summary>
	''' <remarks>Called by ToXml</remarks>
	Protected Overrides Sub ToXml_Custom(ByVal w As System.Xml.XmlWriter)
	End Sub
	''' <summary>
	''' Used by the Clone method to create a clone.  Does the extra items beyond normal Save
	''' </summary>
	''' <remarks>Constructor for Clone</remarks>
	Public Sub New(ByVal original As CProductTopic, target As CDataSrc)
		' Only the target data source and the two key columns are carried over. The clone shares
		' no other state with the original.
		m_dataSrc = target
		Me.m_pTProductId = original.PTProductId 
		Me.m_pTTopicId = original.PTTopicId 
	End Sub
	''' <summary>
	''' Constructor when loading from a DataReader
	''' </summary>
	''' <remarks>Constructor for DataReader</remarks>
	Protected Sub New(ByVal dataSrc As  CDataSrc, ByVal dr As IDataReader)
		MyBase.New(dataSrc, dr)
	End Sub
	''' <summary>
	''' Constructor when loading from a DataRow
	''' </summary>
	''' <remarks>Constructor for DataRow</remarks>
	Protected Sub New(ByVal dataSrc As  CDataSrc, ByVal dr As DataRow)
		MyBase.New(dataSrc, dr)
	End Sub
#End Region
#Region "Initialise Values"
	''' <summary>
	''' Inits all values to defaults
	''' </summary>
	''' <remarks>Default Values</remarks>
	Protected Overrides Sub InitValues_Auto()

		' Integer.MinValue is the not-set value for both ids until they are assigned or read from
		' a row.
		Me.m_pTProductId = Integer.MinValue
		Me.m_pTTopicId = Integer.MinValue

	End Sub
#End Region
#Region "Properties"
	''' <summary>
	''' Collection member -- PTProductId
	''' </summary>
	''' <remarks>Property Accessor</remarks>
	Public Property PTProductId() As Integer
		Get
			Return m_pTProductId
		End Get
		Set(ByVal value As Integer)
			m_pTProductId = value
		End Set
	End Property
	''' <summary>
	''' Collection member -- PTTopicId
	''' </summary>
	''' <remarks>Property Accessor</remarks>
	Public Property PTTopicId() As Integer
		Get
			Return m_pTTopicId
		End Get
		Set(ByVal value As Integer)
			m_pTTopicId = value
		End Set
	End Property

#End Region
#Region "IComparable"
	''' <summary>
	''' Retreive the table name
	''' </summary>
	''' <remarks>Property Accessor</remarks>
	Public Overrides ReadOnly Property TableName() As String
		Get
			return TABLE_NAME
		End Get
	End Property
	''' <summary>
	''' An expression to sort by
	''' </summary>
	Protected Overrides ReadOnly Property OrderByColumns() As String
		Get
			Return CProductTopic.ORDER_BY_COLS
		End Get
	End Property
	''' <summary>
	''' Since the array implements IComparable you can sort it without explicitly assigning an IComparer
	''' </summary>
	''' <remarks>Interface abstract method implementation</remarks>
	Public Function CompareTo(ByVal other As CProductTopic) As Integer Implements System.IComparable(Of CProductTopic).CompareTo
		' Only the product id is compared. Two rows with the same product and different topics,
		' such as (3, 9) and (3, 2), compare as 0, so a sort leaves their relative order to the
		' list. If other is Nothing, reading its id throws.
		Return Me.PTProductId.CompareTo(other.PTProductId)
	End Function


#End Region
#Region "Keys"
	''' <summary>
	''' Primary key name
	''' </summary>
	Protected Overrides ReadOnly Property PrimaryKeyName() As String
		Get
			' This must match the column name used in ReadColumns and ColumnNameValues.
			return "PTProductId" 
		End Get
	End Property
	''' <summary>
	''' Secondary key name
	''' </summary>
	Protected Overrides ReadOnly Property SecondaryKeyName() As String
		Get
			return "PTTopicId" 
		End Get
	End Property
	Protected Overrides Property PrimaryKeyValue() As Object
		Get
			Return Me.m_pTProductId
		End Get
		Set(ByVal value As Object)
			' CType converts the boxed key to Integer and throws if the value cannot be converted.
			Me.m_pTProductId = CType(value, Integer)
		End Set
	End Property
	Protected Overrides Property SecondaryKeyValue() As Object
		Get
			Return Me.m_pTTopicId
		End Get
		Set(ByVal value As Object)
			Me.m_pTTopicId = CType(value, Integer)
		End Set
	End Property
#End Region
#Region "General Object Management"
	''' <summary>
	''' Return a new object constructed from a DataRow
	''' </summary>
	''' <param name="row">DataRow to read</param>
	Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
		Return New  CProductTopic(Me.DataSrc, row)
	End Function
	''' <summary>
	''' Return a new object constructed from a DataReader
	''' </summary>
	Protected Overrides Function MakeFrom(ByVal dr As  IDataReader) As CBase
       Return New CProductTopic(Me.DataSrc, dr)
	End Function
	''' <summary>
	''' Return a strongly typed empty list
	''' </summary>
	Protected Overrides Function MakeList() As IList
		Return New CProductTopicList()
	End Function
	''' <summary>
	''' Return a strongly typed empty list
	''' </summary>
	Protected Overrides Function MakeList(ByVal capacity As Integer) As IList
        Return New CProductTopicList(capacity)
	End Function
	''' <summary>
	''' Read row values from a DataRecord into the memory (member) variables
	''' </summary>
	''' <remarks>Copy values into the memory variables</remarks>
	Protected Overrides Sub ReadColumns(ByVal dr As IDataReader)
		m_pTProductId = CAdoData.GetInt(dr, "PTProductId")
		m_pTTopicId = CAdoData.GetInt(dr, "PTTopicId")
	End Sub
	''' <summary>
	''' Read row values from a DataRow into the memory (member) variables
	''' </summary>
	''' <remarks>Copy values into the memory variables</remarks>
	Protected Overrides Sub ReadColumns(ByVal dr As DataRow)
		m_pTProductId = CAdoData.GetInt(dr, "PTProductId")
		m_pTTopicId = CAdoData.GetInt(dr, "PTTopicId")
	End Sub
	''' <summary>
	''' Return the contents of the member variables in collection form
	''' </summary>
	''' <remarks>Used in insert and update calls</remarks>
	Protected Overrides Function ColumnNameValues() As CNameValueList
		Dim nvc As CNameValueList = New CNameValueList()
		' The column names here must match those in ReadColumns and the key names, or the insert
		' and update would not line up with reads.
		nvc.Add("PTProductId", CBaseCommon.NullVal(Me.m_pTProductId))
		nvc.Add("PTTopicId", CBaseCommon.NullVal(Me.m_pTTopicId))
		return nvc
	End Function
#End Region
#Region "Load"
	''' <summary>
	''' Return all objects
	''' </summary>
	''' <remarks>Select all; Should this even be used?</remarks>
	Public Overloads Function SelectAll() As CProductTopicList
        Return CType(MyBase.SelectAll, CProductTopicList)
	End Function
	''' <summary>
	''' Return all objects
	''' </summary>
    ''' <remarks>Retreive objects providing it's sort order</remarks>
	Public Overloads Function SelectAll(ByVal orderBy As string) As CProductTopicList
        Return CType(MyBase.SelectAll(orderBy), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive based on a column/value
	''' </summary>
	''' <remarks>Specify a column / value</remarks>
	Protected Overloads Function SelectWhere(ByVal colName as String, ByVal sign As ESign, ByVal colValue As Object) As CProductTopicList
        Return CType(MyBase.SelectWhere(colName, sign, colValue), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive based on criteria
	''' </summary>
	''' <remarks>Specify criteria</remarks>
	Protected Overloads Function SelectWhere(ByVal where As CCriteria) As CProductTopicList
        Return CType(MyBase.SelectWhere(where), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive based on criteria
	''' </summary>
	''' <remarks>Specify criteria as a list of criteria</remarks>
	Protected Overloads Function SelectWhere(ByVal where As CCriteriaList) As CProductTopicList
        Return CType(MyBase.SelectWhere(where), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive based on criteria
	''' </summary>
	''' <remarks>Specify criteria as a list of criteria</remarks>
	Protected Overloads Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String) As CProductTopicList
        ' OrderByColumns is an empty string for this class, so no ordering is requested.
        Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns), CProductTopicList)
	End Function

	''' <summary>
	''' Retreive based on criteria
	''' </summary>
	''' <remarks>Specify criteria as a list of criteria</remarks>
	Protected Overloads Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String, orderBy as String) As CProductTopicList
        Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy), CProductTopicList)
	End Function
	''' <summary>
	''' Retrieve based on a provided where expression.
	''' </summary>
	''' <param name="unsafeWhereClause">where expression</param>
	''' <remarks>
	''' The safe Procedure should be used [preferred] instead of this unsafe function. This is used only for those that really need
	''' arbitrary sql.
	''' </remarks>
	<Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")> Protected Overloads Function SelectWhere(ByVal unsafeWhereClause as String) As CProductTopicList
        Return CType(MyBase.SelectWhere(unsafeWhereClause), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive by using index(es)
	''' </summary>
	''' <remarks>Use indexes</remarks>
    Protected Overloads Function SelectById( _
		ByVal pTProductId as Integer, _
		ByVal pTTopicId as Integer) As CProductTopicList
        ' In VB the upper bound 1 gives two slots: index 0 is the product id and index 1 is the
        ' topic id, in the same order as PrimaryKeyName and SecondaryKeyName.
        Dim pk(1) As Object
        pk(0) = pTProductId
        pk(1) = pTTopicId


        Return CType(MyBase.SelectById(pk), CProductTopicList)
	End Function
	''' <summary>
	''' Retrieve based on list of ids
	''' </summary>
	Protected Overloads Function SelectByIds(ByVal ids As List(Of Integer)) As CProductTopicList
        Return CType(MyBase.SelectByIds(ids), CProductTopicList)
	End Function
#End Region
#Region "Load with Paging"
	''' <summary>
	''' Return all objects
	''' </summary>
	''' <remarks>Select all; Should this even be used?</remarks>
	Public Overloads Function SelectAll(ByVal pi As CPagingInfo) As CProductTopicList
        Return CType(MyBase.SelectAll(pi), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive based on a column/value
	''' </summary>
	''' <remarks>Specify a column / value with paging information</remarks>
	Protected Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName as String, ByVal sign As ESign, ByVal colValue As Object) As CProductTopicList
        Return CType(MyBase.SelectWhere(pi, colName, sign, colValue), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive based on criteria
	''' </summary>
	''' <remarks>Specify criteria with paging information</remarks>
	Protected Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteria) As CProductTopicList
        Return CType(MyBase.SelectWhere(pi, criteria), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive based on criteria
	''' </summary>
	''' <remarks>Specify criteria with paging information</remarks>
	Protected Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList) As CProductTopicList
        Return CType(MyBase.SelectWhere(pi, criteria), CProductTopicList)
	End Function
	''' <summary>
	''' Retreive based on criteria
	''' </summary>
	''' <remarks>Specify criteria with paging information</remarks>
	Protected Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, ByVal tableViewOrJoinExpr As String) As CProductTopicList
        Return CType(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CProductTopicList)
	End Function

	''' <summary>
	''' Retreive based on a list of ids
	''' </summary>
	''' <remarks>Specify ids with paging information</remarks>
	Protected Overloads Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As List(Of Integer)) As CProductTopicList
        Return CType(MyBase.SelectByIds(pi, ids), CProductTopicList)
	End Function
#End Region
#Region "Load with optional Transaction"
	''' <summary>
	''' Return all objects
	''' <remarks>Select all using a specific transaction</remarks>
	''' </summary>
	Friend Overloads Function SelectAll( ByVal tx As IDbTransaction) As CProductTopicList
        Return CType(MyBase.SelectAll(tx), CProductTopicList)
	End Function
	''' <summary>
	''' Return all objects
	''' <remarks>Select all using a specific transaction</remarks>
	''' </summary>
	Friend Overloads Function SelectWhere(ByVal columnName As  String, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CProductTopicList
        Return CType(MyBase.SelectWhere(columnName, columnValue, tx), CProductTopicList)
	End Function
	''' <summary>
	''' Return all objects
	''' <remarks>Select all using a specific transaction</remarks>
	''' </summary>
	Friend Overloads Function SelectWhere(ByVal columnName As  String, byVal sign as ESign, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CProductTopicList
        Return CType(MyBase.SelectWhere(columnName, sign, columnValue, tx), CProductTopicList)
	End Function
	''' <summary>
	''' Return all objects
	''' <remarks>Select all using a specific transaction</remarks>
	''' </summary>
	Friend Overloads Function SelectWhere(ByVal criteria As  CCriteria, ByVal tx As IDbTransaction) As CProductTopicList
        Return CType(MyBase.SelectWhere(criteria, tx), CProductTopicList)
	End Function
	''' <summary>
	''' Return all objects
	''' <remarks>Selecting records meeting specific criteria, using a given transaction</remarks>
	''' </summary>
	Friend Overloads Function SelectWhere(ByVal criteria As  CCriteriaList, ByVal tx As IDbTransaction) As CProductTopicList
        Return CType(MyBase.SelectWhere(criteria, tx), CProductTopicList)
        End Function
	''' <summary>
	''' Return all objects
	''' <remarks>Selecting records meeting specific criteria, using a given transaction</remarks>
	''' </summary>
	Friend Overloads Function SelectWhere(ByVal criteria As  CCriteriaList, tableOrJoin As String,  ByVal tx As IDbTransaction) As CProductTopicList
        Return CType(MyBase.SelectWhere(criteria, tableOrJoin, tx), CProductTopicList)
	End Function
	''' <summary>
	''' <remarks>Selecting records meeting specific criteria, using a given transaction</remarks>
	''' </summary>
	Friend Overloads Function SelectWhere(ByVal criteria As  CCriteriaList, tableOrJoin As String, orderBy as String, ByVal tx As IDbTransaction) As CProductTopicList
        Return CType(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CProductTopicList)
	End Function
	''' <summary>
	''' <remarks>Selecting records using the primary key(s), using a given transaction</remarks>
	''' </summary>
    Friend Overloads Function SelectById( _
		ByVal pTProductId as Integer, _
		ByVal pTTopicId as Integer, _
		ByVal tx As IDbTransaction) As CProductTopicList
        ' The upper bound 2 gives three slots: product id, topic id, then the transaction, all
        ' passed together in one key array.
        Dim pk(2) As Object
        pk(0) = pTProductId
        pk(1) = pTTopicId

        pk(2) = tx

        Return CType(MyBase.SelectById(pk), CProductTopicList)
	End Function
	''' <summary>
	''' <remarks>Selecting records using the primary key(s) provided as a list of keys, using a given transaction</remarks>
	''' </summary>
	Friend Overloads Function SelectByIds( _
		ByVal ids As List(Of Integer), ByVal tx As IDbTransaction) As CProductTopicList
        Return CType(MyBase.SelectByIds(ids, tx), CProductTopicList)
	End Function

#End Region
#Region "Load Featuring Stored Procedures"
   	'
	' Using a storedProcName with an optional transaction cannot be made friend, as it is cross-component.
	'
	''' <summary>
	''' <remarks>Selecting records using a specific stored procedure</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal storedProcName As String, txOrNull As IDbTransaction) As CProductTopicList
        Return CType(MyBase.MakeList(storedProcName, txOrNull), CProductTopicList)
    End Function
	''' <summary>
	''' <remarks>Selecting records using a specific stored procedure</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, txOrNull As IDbTransaction) As CProductTopicList
		Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CProductTopicList)
    End Function

	''' <summary>
	''' <remarks>Selecting records using a specific stored procedure</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, txOrNull As IDbTransaction) As CProductTopicList
	Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CProductTopicList)
    End Function

	''' <summary>
	''' <remarks>Selecting records using a specific stored procedure</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), txOrNull As IDbTransaction) As CProductTopicList
		Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CProductTopicList)
    End Function
	''' <summary>
	''' <remarks>Selecting records using a specific stored procedure with one parameter</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Integer, txOrNull As IDbTransaction) As CProductTopicList
        Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CProductTopicList)
    End Function

	''' <summary>
	''' <remarks>Selecting records using a specific stored procedure with one parameter</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, txOrNull As IDbTransaction) As CProductTopicList
    return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CProductTopicList)
    End Function
	''' <summary>
	''' <remarks>Load from a dataset (must be in the format of a standard dataset response from this class)</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal ds As DataSet) As CProductTopicList
        Return CType(MyBase.MakeList(ds), CProductTopicList)
    End Function
	''' <summary>
	''' <remarks>Load from a DataTable</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal dt As DataTable) As CProductTopicList
        Return CType(MyBase.MakeList(dt), CProductTopicList)
    End Function
	''' <summary>
	''' <remarks>Load from a DataRowCollection</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal rows As DataRowCollection) As CProductTopicList
        Return CType(MyBase.MakeList(rows), CProductTopicList)
    End Function
	''' <summary>
	''' <remarks>Load from a DataReader</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal dr As IDataReader) As CProductTopicList
        Return CType(MyBase.MakeList(dr), CProductTopicList)
    End Function
	''' <summary>
	''' <remarks>Load from a DataReader or DataSet</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal drOrDs As Object) As CProductTopicList
        Return CType(MyBase.MakeList(drOrDs), CProductTopicList)
    End Function
	''' <summary>
	''' <remarks>Load from a gzip'd binary serialisation</remarks>
	''' </summary>
    Protected Overloads Function MakeList(ByVal gzip() As Byte) As CProductTopicList
        Return CType(MyBase.MakeList(gzip), CProductTopicList)
    End Function
#End Region
#Region "Load from non-Primary indices"
	''' <summary>
	''' Select objects based on a foreign key
	''' </summary>
	Protected Function SelectByProductId(ByVal pTProductId As Integer) As CProductTopicList
        ' This filters on the single product column, so every topic row for that product is
        ' returned.
        Return SelectWhere(New CCriteriaList("PTProductId",pTProductId))
	End Function
	''' <summary>
	''' Select objects based on a foreign key
	''' </summary>
	Protected Function SelectByTopicId(ByVal pTTopicId As Integer) As CProductTopicList
        ' This filters on the single topic column, so every product row for that topic is
        ' returned.
        Return SelectWhere(New CCriteriaList("PTTopicId",pTTopicId))
	End Function
	''' <summary>
	''' Select objects based on a foreign key
	''' </summary>
	Protected Function SelectByProductId(ByVal pi As CPagingInfo, ByVal pTProductId As Integer) As CProductTopicList
        Return SelectWhere(pi, New CCriteriaList("PTProductId",pTProductId))
	End Function
	''' <summary>
	''' Select objects based on a foreign key
	''' </summary>
	Protected Function SelectByTopicId(ByVal pi As CPagingInfo, ByVal pTTopicId As Integer) As CProductTopicList
        Return SelectWhere(pi, New CCriteriaList("PTTopicId",pTTopicId))
	End Function
	''' <summary>
	''' Count objects based on a foreign key
	''' </summary>
	Protected Function SelectCountByProductId(ByVal pTProductId As Integer) As Integer
        Return SelectCount(New CCriteriaList("PTProductId",pTProductId))
	End Function
	''' <summary>
	''' Count objects based on a foreign key
	''' </summary>
	Protected Function SelectCountByTopicId(ByVal pTTopicId As Integer) As Integer
        Return SelectCount(New CCriteriaList("PTTopicId",pTTopicId))
	End Function
	''' <summary>
	''' Select objects based on a foreign key
	''' </summary>
    Friend Function SelectByProductId(ByVal pTProductId As Integer, ByVal tx As IDbTransaction) As CProductTopicList
        Return SelectWhere(New CCriteriaList("PTProductId",pTProductId),tx)
	End Function
	''' <summary>
	''' Select objects based on a foreign key
	''' </summary>
    Friend Function SelectByTopicId(ByVal pTTopicId As Integer, ByVal tx As IDbTransaction) As CProductTopicList
        Return SelectWhere(New CCriteriaList("PTTopicId",pTTopicId),tx)
	End Function
#End Region
#Region "Pair Insert / Delete / Check Exists"
	''' <summary>
	''' Create a pair
	''' </summary>
	''' <remarks>Returns either 1 (true) or 0 (false)</remarks>
	Public Shared Function InsertPair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer) As Integer
		Return InsertPair( pTProductId , pTTopicId , Nothing)
    End Function
	''' <summary>
	''' Remove a pair
	''' </summary>
	''' <returns>The number of affected rows</returns>
	Public Shared Function DeletePair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer) As Integer
		Return DeletePair( pTProductId , pTTopicId , Nothing)
    End Function
	''' <summary>
	''' Shows the existance of a pair
	''' </summary>
    Public Shared Function ExistsPair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer) As Boolean
		Return ExistsPair( pTProductId , pTTopicId , Nothing)
    End Function
	''' <summary>
	''' Create a pair
	''' </summary>
	''' <returns>1 for true, 0 otherwise</returns>
	Public Shared Function InsertPair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer, ByVal txOrNull As IDbTransaction) As Integer
		' With no data source given, the pair is written to CDataSrc.Default.
		Return InsertPair( pTProductId , pTTopicId, txOrNull, CDataSrc.Default)
	End Function
	''' <summary>
	''' Remove a pair
	''' </summary>
	''' <returns>The number of deleted rows</returns>
	Public Shared Function DeletePair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer, ByVal txOrNull As IDbTransaction) As Integer
		Return DeletePair( pTProductId , pTTopicId, txOrNull, CDataSrc.Default)
	End Function
	''' <summary>
	''' Shows the existance of a pair
	''' </summary>
	Public Shared Function ExistsPair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer, ByVal txOrNull As IDbTransaction) As Boolean
		Return ExistsPair( pTProductId , pTTopicId, txOrNull, CDataSrc.Default)
	End Function
	''' <summary>
	''' Create a pair
	''' </summary>
	''' <remarks>Returns either 1 (true) or 0 (false)</remarks>
	Public Shared Function InsertPair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer, ByVal txOrNull As IDbTransaction, dataSrc As CDataSrc) As Integer
		' The new row is bound to the data source passed in, not to the default one.
		Dim pair As CProductTopic = New  CProductTopic(dataSrc)
		pair.PTProductId = pTProductId
		pair.PTTopicId = pTTopicId
		' Any exception from Save is swallowed and reported as 0, whether the pair already exists
		' or the database call failed. Callers only learn success or failure, never the cause.
		Try
			pair.Save(txOrNull)
			Return 1
		Catch
		End Try
		Return 0
	End Function
	''' <summary>
	''' Remove a pair
	''' </summary>
	''' <returns>The number of deleted rows</returns>
    Public Shared Function DeletePair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer, ByVal txOrNull As IDbTransaction, dataSrc As CDataSrc) As Integer
		Dim criteria As CCriteriaList = New CCriteriaList()
		criteria.Add("PTProductId" , pTProductId )
		criteria.Add("PTTopicId" , pTTopicId )
		' Both key columns are in the criteria, so at most the one matching pair is expected here.
		' The count returned is the number of rows selected, and it is returned only after
		' DeleteAll finishes without throwing.
		Dim list As CProductTopicList = New  CProductTopic(dataSrc).SelectWhere(criteria, txOrNull)
		' The same transaction is used for the select and the delete, so both see the same
		' uncommitted state.
		list.DeleteAll(txOrNull)
		return list.Count
	End Function
	''' <summary>
	''' Shows the existance of a pair
	''' </summary>
	Public Shared Function ExistsPair(ByVal pTProductId As Integer, ByVal pTTopicId As Integer, ByVal txOrNull As IDbTransaction, dataSrc As CDataSrc) As Boolean
        ' This is true when the key lookup returns at least one row. Passing the transaction lets
        ' a pair inserted earlier in that uncommitted transaction be seen.
        Return New CProductTopic(dataSrc).SelectById(pTProductId ,pTTopicId ,txOrNull).Count > 0
	End Function
#End Region
#Region "Cache"
    ''' <summary>
    ''' Access a static read-only ArrayList of objects in the table
    ''' </summary>
    ''' <remarks>Always returns the same set of items, does not select from the database every time</remarks>
    Public Shared Property Cache() As CProductTopicList
        Get
            Dim list As CProductTopicList = CType(CCache.Get(CACHE_KEY),CProductTopicList)
            If IsNothing(list) Then
                ' This will LOCK all loads of this cache,
                ' but any other call can still occur in a thread-safe manner
                SyncLock CACHE_KEY
                    ' Just in case another thread already init'd this cache,
                    ' we don't want to init it again (if 10 threads were queued for
                    ' this lock, only 1 needs to load it, so no need to load it 10 times!
                    list = CType(CCache.Get(CACHE_KEY),CProductTopicList)
                    If IsNothing(list) Then
                        list = LoadCache()
                        ' Assigning through the property goes through SetCache, so a freshly
                        ' loaded table is sorted before it is stored.
                        CProductTopic.Cache = list
                    End If
                End SyncLock
            End If
            Return list
        End Get
            Set(Value As CProductTopicList)
                SetCache(Value)
            End Set
    End Property
    ''' <summary>
    ''' Remove this object from the cache
    ''' </summary>
    Protected overrides Sub CacheDelete()
        ' If no cache is loaded there is nothing to keep in step; the next read loads the table
        ' fresh.
        If CacheIsNull Then
			Exit Sub
        End If
        SyncLock CACHE_KEY
            ' Monitor locks are re-entrant, so reading Cache here is safe even though its getter
            ' can take this same lock on this thread if the cache was cleared after the
            ' CacheIsNull check. The edit goes into a new list built from the cached one, and that
            ' list is then stored back as a whole.
            Dim list As CProductTopicList = New  CProductTopicList(Cache)
            Dim nSize As Integer = list.Count
            list.Remove(me)
            If nSize = list.Count Then
                ' if we didn't find it try to find a dirty object
                list.Remove(CacheGetById(list))
            End If
            SetCache(list)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Add this object to the cache
    ''' </summary>
    Protected Overrides Sub CacheInsert()
        If CacheIsNull Then
			Exit Sub
        End If
        SyncLock CACHE_KEY
            ' Insert appends without checking for a duplicate key pair. SetCache then re-sorts the
            ' new list by product id.
            Dim list As CProductTopicList = New  CProductTopicList(Cache)
            list.Add(me)
            SetCache(list)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Update
    ''' </summary>
    Protected Overrides Sub CacheUpdate()
        If CacheIsNull Then
			Exit Sub
        End If

        SyncLock CACHE_KEY
            Dim list As CProductTopicList = New  CProductTopicList(Cache)
            ' If this instance is already in the list, nothing is swapped and the list is stored
            ' back as it was. Otherwise any entry with the same key pair is replaced by this
            ' instance.
            If list.Contains(me) = False Then
                list.Remove(CacheGetById(list))
                list.Add(me)
            End If
            SetCache(list)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Clear the cache list
    ''' </summary>
    Protected Overrides Sub CacheClear()
        CProductTopic.Cache = Nothing
    End Sub
    ''' <summary>
    ''' True when the cache list is null
    ''' </summary>
    Public Shared ReadOnly Property CacheIsNull() As Boolean
        Get
            ' This reads the cache store directly and never triggers a load, unlike the Cache
            ' property.
            return IsNothing(CCache.Get(CACHE_KEY))
        End Get
    End Property
#End Region
#Region "Auto Generated XML"
    Protected Overrides Sub ToXml_Autogenerated(ByVal w As System.Xml.XmlWriter)
		Me.Store(w, "PTProductId", Me.PTProductId)
		Me.Store(w, "PTTopicId", Me.PTTopicId)
	End Sub
#End Region
	#Region "Original State Stuff"
    Protected Overrides Function OriginalState(ByVal txOrNull As IDbTransaction) As SchemaAudit.CBaseDynamicAuditedM2M
		' A fresh instance is read for the current key pair inside txOrNull, so it reflects the
		' stored row and not this object's in-memory values.
		OriginalState = New  CProductTopic(DataSrc , PTProductId, PTTopicId, txOrNull)
	End Function
#End Region
End Class
