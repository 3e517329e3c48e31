Imports System
Imports System.Collections
Imports System.Security
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.Serialization
Imports Framework
Imports SchemaAudit

''' <summary>
''' One crowd submission row in tblMcm_CrowdSourcing, with auditing from CBaseDynamicAudited.
''' The whole table can be held in a shared cache that is kept sorted newest CrowdId first.
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Public Class CCrowdSourcing
	Inherits CBaseDynamicAudited
	Implements System.IComparable(Of CCrowdSourcing)

#Region "    Data Members"

	'Columns
	Protected m_crowdId As Integer
	''' <summary>
	''' Byte, so submission type ids are limited to 0 to 255. 0 is the unset default.
	''' </summary>
	Protected m_crowdSubmissionTypeId As Byte
	''' <summary>
	''' Integer.MinValue means no product, both by default and when Product is set to Nothing.
	''' </summary>
	Protected m_crowdProductId As Integer
	''' <summary>
	''' Byte, so language ids are limited to 0 to 255. 0 is the unset default.
	''' </summary>
	Protected m_crowdLanguageId As Byte
	Protected m_crowdLanguageOther As String
	Protected m_crowdName As String
	Protected m_crowdEmail As String
	Protected m_crowdText As String
	Protected m_crowdFileName As String
	Protected m_crowdFileMime As String
	''' <summary>
	''' Long.MinValue when no size is set, so that 0 can stand for a real empty file.
	''' </summary>
	Protected m_crowdFileSize As Long
	Protected m_crowdIsAccepted As Boolean
	Protected m_crowdCreated As DateTime

#End Region

#Region "    Constants"

	Public Const TABLE_NAME As String = "tblMcm_CrowdSourcing"
	Public Const VIEW_NAME As String = ""
	''' <summary>
	''' Must agree with CompareTo, which also orders by CrowdId descending.
	''' </summary>
	Public Const ORDER_BY_COLS As String = "CrowdId DESC"
	Public Const SORTING_COLUMN As String = ""
	Public Const PRIMARY_KEY_NAME As String = "CrowdId"
	''' <summary>
	''' The full type name, so each entity type gets its own entry in CCache. The same string
	''' object is also the lock for cache edits.
	''' </summary>
	Friend Shared CACHE_KEY As String = GetType(CCrowdSourcing).ToString()

#End Region

#Region "    Constructors"

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal dataSrc As CDataSrc)
		MyBase.New(dataSrc)
	End Sub

	Protected Friend Sub New(ByVal crowdId As Integer)
		MyBase.New(crowdId)
	End Sub

	Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal crowdId As Integer)
		MyBase.New(dataSrc, crowdId)
	End Sub

	Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal crowdId As Integer, ByVal txOrNull As System.Data.IDbTransaction)
		MyBase.New(dataSrc, crowdId, txOrNull)
	End Sub

#End Region

#Region "    Property Defaults"

	Protected Overrides Sub InitValues_Custom()
		' New records get the local clock time, not UTC. Records read from the database or
		' copied overwrite this value.
		m_crowdCreated = DateTime.Now
	End Sub

#End Region

#Region "    CRUD Quick Interface Defaults"

	''' <summary>
	''' Used when no data source is passed in.
	''' </summary>
	Protected Overrides Function DefaultDataSrc() As CDataSrc
		Return CDataSrc.Default
	End Function

#End Region

#Region "    Parent Foreign Keys"

	''' <summary>
	''' Setting Product writes only CrowdProductId. The product object itself is not kept.
	''' </summary>
	Public Property Product As CProduct
		Get
			' Resolved through the shared CProduct cache on every read, so a changed
			' CrowdProductId takes effect on the next access.
			Return CProduct.Cache.GetById(CrowdProductId)
		End Get
		Set(ByVal value As CProduct)
			If IsNothing(value) Then
				' Clearing the product stores Integer.MinValue, the same marker
				' InitValues_Auto uses for an unset product id.
				CrowdProductId = Integer.MinValue
			Else
				CrowdProductId = value.ProductId
			End If
		End Set
	End Property
	Public ReadOnly Property Language As CLanguage
		Get
			' Read-only. To change the language, set CrowdLanguageId, and this lookup follows
			' it through the CLanguage cache.
			Return CLanguage.Cache.GetById(CrowdLanguageId)
		End Get
	End Property
	Public ReadOnly Property SubmissionType As CSubmissionType
		Get
			' Read-only. To change the type, set CrowdSubmissionTypeId, and this lookup
			' follows it through the CSubmissionType cache.
			Return CSubmissionType.Cache.GetById(CrowdSubmissionTypeId)
		End Get
	End Property

#End Region

#Region "    Caching"

	''' <summary>
	''' The new instance only serves as the entry point for SelectAll. The whole table is loaded
	''' into memory.
	''' </summary>
	Private Shared Function LoadCache() As CCrowdSourcingList
		Return (New CCrowdSourcing).SelectAll()
	End Function

	Private Shared Sub SetCache(ByVal value As CCrowdSourcingList)
		' Keeps the cached list in CompareTo order, newest CrowdId first. Nothing is stored
		' without sorting, which empties the cache entry so the next read reloads.
		If Not IsNothing(value) Then value.Sort()
		CCache.Set(CACHE_KEY, value)
	End Sub

	''' <summary>
	''' Finds the cached entry by this object's CrowdId, which may be a different instance from
	''' Me.
	''' </summary>
	Private Function CacheGetById(ByVal list As CCrowdSourcingList) As CCrowdSourcing
		Return list.GetById(CrowdId)
	End Function

#End Region

#Region "    Clonable"

	''' <summary>
	''' Saves the copy into target under txOrNull and returns it. The original object is not
	''' changed.
	''' </summary>
	Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As System.Data.IDbTransaction) As CCrowdSourcing
		Dim tmp As New CCrowdSourcing(Me, target)
		tmp.Save(txOrNull)
		Return tmp
	End Function


#End Region

#Region "    XmlSerializable"

	Protected Overrides Sub ToXml_Custom(ByVal w As XmlWriter)

	End Sub

#End Region

#Region "    Public Interface"

	''' <summary>
	''' Copies every column except CrowdId. The copy therefore carries no key of its own, and
	''' target becomes its data source. CrowdCreated is copied too, so the copy keeps the
	''' original's creation time rather than the current time.
	''' </summary>
	Public Sub New(ByVal original As CCrowdSourcing, ByVal target As CDataSrc)
		MyBase.new()
		m_dataSrc = target
		m_crowdSubmissionTypeId = original.CrowdSubmissionTypeId
		m_crowdProductId = original.CrowdProductId
		m_crowdLanguageId = original.CrowdLanguageId
		m_crowdLanguageOther = original.CrowdLanguageOther
		m_crowdName = original.CrowdName
		m_crowdEmail = original.CrowdEmail
		m_crowdText = original.CrowdText
		m_crowdFileName = original.CrowdFileName
		m_crowdFileMime = original.CrowdFileMime
		m_crowdFileSize = original.CrowdFileSize
		m_crowdIsAccepted = original.CrowdIsAccepted
		m_crowdCreated = original.CrowdCreated
	End Sub

#End Region

#Region "    Helper Methods"

	Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
		MyBase.New(dataSrc, dr)
	End Sub

	Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
		MyBase.New(dataSrc, dr)
	End Sub

	Protected Overrides Sub InitValues_Auto()
		' Integer.MinValue, Long.MinValue and DateTime.MinValue act as the "no value" markers
		' for the numeric and date columns. Strings default to empty and the Byte ids to 0.
		m_crowdId = Integer.MinValue
		m_crowdSubmissionTypeId = CByte(0)
		m_crowdProductId = Integer.MinValue
		m_crowdLanguageId = CByte(0)
		m_crowdLanguageOther = String.Empty
		m_crowdName = String.Empty
		m_crowdEmail = String.Empty
		m_crowdText = String.Empty
		m_crowdFileName = String.Empty
		m_crowdFileMime = String.Empty
		m_crowdFileSize = Long.MinValue
		m_crowdIsAccepted = False
		m_crowdCreated = DateTime.MinValue
	End Sub

#End Region

#Region "    Property/SPProc Maps"

	''' <summary>
	''' Read-only here. The key is set only by reading a row or through PrimaryKeyValue.
	''' </summary>
	Public ReadOnly Property CrowdId As Integer
		Get
			Return m_crowdId
		End Get
	End Property
	Public Property CrowdSubmissionTypeId As Byte
		Get
			Return m_crowdSubmissionTypeId
		End Get
		Set(ByVal Value As Byte)
			m_crowdSubmissionTypeId = Value
		End Set
	End Property
	Public Property CrowdProductId As Integer
		Get
			Return m_crowdProductId
		End Get
		Set(ByVal Value As Integer)
			m_crowdProductId = Value
		End Set
	End Property
	Public Property CrowdLanguageId As Byte
		Get
			Return m_crowdLanguageId
		End Get
		Set(ByVal Value As Byte)
			m_crowdLanguageId = Value
		End Set
	End Property
	Public Property CrowdLanguageOther As String
		Get
			Return m_crowdLanguageOther
		End Get
		Set(ByVal Value As String)
			m_crowdLanguageOther = Value
		End Set
	End Property
	Public Property CrowdName As String
		Get
			Return m_crowdName
		End Get
		Set(ByVal Value As String)
			m_crowdName = Value
		End Set
	End Property
	Public Property CrowdEmail As String
		Get
			Return m_crowdEmail
		End Get
		Set(ByVal Value As String)
			m_crowdEmail = Value
		End Set
	End Property
	Public Property CrowdText As String
		Get
			Return m_crowdText
		End Get
		Set(ByVal Value As String)
			m_crowdText = Value
		End Set
	End Property
	Public Property CrowdFileName As String
		Get
			Return m_crowdFileName
		End Get
		Set(ByVal Value As String)
			m_crowdFileName = Value
		End Set
	End Property
	Public Property CrowdFileMime As String
		Get
			Return m_crowdFileMime
		End Get
		Set(ByVal Value As String)
			m_crowdFileMime = Value
		End Set
	End Property
	Public Property CrowdFileSize As Long
		Get
			Return m_crowdFileSize
		End Get
		Set(ByVal Value As Long)
			m_crowdFileSize = Value
		End Set
	End Property
	Public Property CrowdIsAccepted As Boolean
		Get
			Return m_crowdIsAccepted
		End Get
		Set(ByVal Value As Boolean)
			m_crowdIsAccepted = Value
		End Set
	End Property
	Public Property CrowdCreated As DateTime
		Get
			Return m_crowdCreated
		End Get
		Set(ByVal Value As DateTime)
			m_crowdCreated = Value
		End Set
	End Property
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

#End Region

#Region "    IComparable"

	''' <summary>
	''' Sorts by CrowdId in descending order, so the newest-numbered record comes first. This
	''' matches ORDER_BY_COLS ("CrowdId DESC"), so database-ordered lists and the sorted cache
	''' agree. Example: for ids 5 and 9, 5.CompareTo(9) is negative, and times -1 it is
	''' positive, so 9 sorts ahead of 5. other must not be Nothing, because its CrowdId is read
	''' directly.
	''' </summary>
	Public Function CompareTo(ByVal other As CCrowdSourcing) As Integer Implements System.IComparable(Of CCrowdSourcing).CompareTo
		Return Me.CrowdId.CompareTo(other.CrowdId) * -1
	End Function

#End Region

#Region "    Autogenerated"


	''' <summary>
	''' True if primary key should be inserted to sql table
	''' </summary>
	''' <returns>False</returns>
	''' <remarks>Generated</remarks>
	Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean
		Get
			' CrowdId is left out of inserts, so its value comes from the database rather than
			' from this object.
			Return False
		End Get
	End Property

	''' <summary>
	''' Return primary key name ('CrowdId')
	''' </summary>
	''' <value>Primary Key</value>
	''' <remarks>Generated.</remarks>
	Protected Overrides ReadOnly Property PrimaryKeyName() As String
		Get
			Return PRIMARY_KEY_NAME
		End Get
	End Property

	''' <summary>
	''' Return and set primary key
	''' </summary>
	''' <value>Object</value>
	''' <returns>CrowdId</returns>
	''' <remarks>Generated.</remarks>
	Protected Overrides Property PrimaryKeyValue() As Object
		Get
			Return m_crowdId
		End Get
		Set(ByVal value As Object)
			' CInt accepts whatever numeric type the key arrives as, such as Decimal. It
			' throws if the value is outside the Integer range or cannot be converted.
			m_crowdId = CInt(value)
		End Set
	End Property

	''' <summary>
	''' Load from datarow
	''' </summary>
	''' <param name="row">Contains data sources for object</param>
	''' <returns>CBase</returns>
	''' <remarks>Generated.</remarks>
	Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
		' Rows built here share this object's DataSrc.
		Return New CCrowdSourcing(Me.DataSrc, row)
	End Function

	''' <summary>
	''' Load from datareader
	''' </summary>
	''' <param name="dr">Contains data sources for object</param>
	''' <returns>CBase</returns>
	''' <remarks>Generated.</remarks>
	Protected Overrides Function MakeFrom(ByVal dr As IDataReader) As CBase
		' Rows built here share this object's DataSrc.
		Return New CCrowdSourcing(Me.DataSrc, dr)
	End Function

	''' <summary>
	''' Must override class create CBaseList
	''' </summary>
	''' <returns>CBaseList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overrides Function MakeList() As System.Collections.IList
		Return New CCrowdSourcingList()
	End Function

	''' <summary>
	''' Must override class create CBaseList
	''' </summary>
	''' <returns>CBaseList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overrides Function MakeList(ByVal capacity As Integer) As System.Collections.IList
		Return New CCrowdSourcingList(capacity)
	End Function

	''' <summary>
	''' Loads the properties from the data reader record
	''' </summary>
	''' <param name="dr">The data reader to read values from</param>
	''' <remarks>Generated.</remarks>
	Protected Overrides Sub ReadColumns(ByVal dr As System.Data.IDataReader)
		' The column names here must stay in step with the DataRow overload, ColumnNameValues,
		' ToXml_Autogenerated and the copy constructor. Adding a column means touching all
		' five.
		m_crowdId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
		m_crowdSubmissionTypeId = CAdoData.GetByte(dr, "CrowdSubmissionTypeId")
		m_crowdProductId = CAdoData.GetInt(dr, "CrowdProductId")
		m_crowdLanguageId = CAdoData.GetByte(dr, "CrowdLanguageId")
		m_crowdLanguageOther = CAdoData.GetStr(dr, "CrowdLanguageOther")
		m_crowdName = CAdoData.GetStr(dr, "CrowdName")
		m_crowdEmail = CAdoData.GetStr(dr, "CrowdEmail")
		m_crowdText = CAdoData.GetStr(dr, "CrowdText")
		m_crowdFileName = CAdoData.GetStr(dr, "CrowdFileName")
		m_crowdFileMime = CAdoData.GetStr(dr, "CrowdFileMime")
		m_crowdFileSize = CAdoData.GetLong(dr, "CrowdFileSize")
		m_crowdIsAccepted = CAdoData.GetBool(dr, "CrowdIsAccepted")
		m_crowdCreated = CAdoData.GetDate(dr, "CrowdCreated")
	End Sub

	''' <summary>
	''' Loads the properties from the data row record
	''' </summary>
	''' <param name="dr">The data reader to read values from</param>
	''' <remarks>Generated.</remarks>
	Protected Overrides Sub ReadColumns(ByVal dr As System.Data.DataRow)
		' Same column list as the IDataReader overload. Keep the two identical.
		m_crowdId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
		m_crowdSubmissionTypeId = CAdoData.GetByte(dr, "CrowdSubmissionTypeId")
		m_crowdProductId = CAdoData.GetInt(dr, "CrowdProductId")
		m_crowdLanguageId = CAdoData.GetByte(dr, "CrowdLanguageId")
		m_crowdLanguageOther = CAdoData.GetStr(dr, "CrowdLanguageOther")
		m_crowdName = CAdoData.GetStr(dr, "CrowdName")
		m_crowdEmail = CAdoData.GetStr(dr, "CrowdEmail")
		m_crowdText = CAdoData.GetStr(dr, "CrowdText")
		m_crowdFileName = CAdoData.GetStr(dr, "CrowdFileName")
		m_crowdFileMime = CAdoData.GetStr(dr, "CrowdFileMime")
		m_crowdFileSize = CAdoData.GetLong(dr, "CrowdFileSize")
		m_crowdIsAccepted = CAdoData.GetBool(dr, "CrowdIsAccepted")
		m_crowdCreated = CAdoData.GetDate(dr, "CrowdCreated")
	End Sub

	''' <summary>
	''' Return the column names and their values as a list of namevalue
	''' </summary>
	''' <returns>CNameValueList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overrides Function ColumnNameValues() As CNameValueList
		' One entry per column, including the primary key. The names must match the ones used
		' in ReadColumns.
		Dim returnValue As New Framework.CNameValueList()
		returnValue.Add(PRIMARY_KEY_NAME, CBaseCommon.NullVal(m_crowdId))
		returnValue.Add("CrowdSubmissionTypeId", CBaseCommon.NullVal(m_crowdSubmissionTypeId))
		returnValue.Add("CrowdProductId", CBaseCommon.NullVal(m_crowdProductId))
		returnValue.Add("CrowdLanguageId", CBaseCommon.NullVal(m_crowdLanguageId))
		returnValue.Add("CrowdLanguageOther", CBaseCommon.NullVal(m_crowdLanguageOther))
		returnValue.Add("CrowdName", CBaseCommon.NullVal(m_crowdName))
		returnValue.Add("CrowdEmail", CBaseCommon.NullVal(m_crowdEmail))
		returnValue.Add("CrowdText", CBaseCommon.NullVal(m_crowdText))
		returnValue.Add("CrowdFileName", CBaseCommon.NullVal(m_crowdFileName))
		returnValue.Add("CrowdFileMime", CBaseCommon.NullVal(m_crowdFileMime))
		returnValue.Add("CrowdFileSize", CBaseCommon.NullVal(m_crowdFileSize))
		returnValue.Add("CrowdIsAccepted", CBaseCommon.NullVal(m_crowdIsAccepted))
		returnValue.Add("CrowdCreated", CBaseCommon.NullVal(m_crowdCreated))
		Return returnValue
	End Function

	''' <summary>
	''' Return a list of all records of CrowdSourcing
	''' </summary>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Public Overloads Function SelectAll() As CCrowdSourcingList
		Return DirectCast(MyBase.SelectAll(), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of all records of CrowdSourcing
	''' </summary>
	''' <returns>CCrowdSourcingList</returns>
	''' <param name="orderBy">Order by column name</param>
	''' <remarks>Generated.</remarks>
	Public Overloads Function SelectAll(ByVal orderBy As String) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectAll(orderBy), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing
	''' </summary>
	''' <param name="colName">Column name</param>
	''' <param name="sign">Comparison operator</param>
	''' <param name="colValue">Column value</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(colName, sign, colValue), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing
	''' </summary>
	''' <param name="where">A list of where criteria</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal where As CCriteria) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(where), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing
	''' </summary>
	''' <param name="where">A list of where criteria</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal where As CCriteriaList) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(where), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing using tableName or join expression
	''' </summary>
	''' <param name="where">A list of where criteria</param>
	''' <param name="tableNameOrJoinExpression">Table name such as 'Foo' or join expression
	''' '[Foo] INNER JOIN [Sup] ON [Foo].[SupId] = [Sup].[SupId]'</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String) As CCrowdSourcingList
		' Without an explicit orderBy, results come in ORDER_BY_COLS order, CrowdId
		' descending.
		Return DirectCast(MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing using tableName or join expression
	''' </summary>
	''' <param name="where">A list of where criteria</param>
	''' <param name="tableNameOrJoinExpression">Table name such as 'Foo' or join expressiom
	''' '[Foo] INNER JOIN [Sup] ON [Foo].[SupId] = [Sup].[SupId]'</param>
	''' <param name="orderBy">Column or columns to sort by</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing
	''' </summary>
	''' <param name="unsafeWhereClause">Arbitrary where criteria</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	<Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")> _
	Protected Overloads Function SelectWhere(ByVal unsafeWhereClause As String) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(unsafeWhereClause), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of specific record of CrowdSourcing
	''' </summary>
	''' <param name="crowdId"></param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectById(ByVal crowdId As Integer) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectById(New Object() {crowdId}), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of 0 or more CrowdSourcing's
	''' </summary>
	''' <param name="ids">Ids to return</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectByIds(ByVal ids As List(Of Integer)) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectByIds(ids), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of all records of CrowdSourcing
	''' </summary>
	''' <param name="pi">Paging information</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Public Overloads Function SelectAll(ByVal pi As CPagingInfo) As CCrowdSourcingList
		' Paged form of SelectAll. The page comes from pi, not from the cache.
		Return DirectCast(MyBase.SelectAll(pi), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing
	''' </summary>
	''' <param name="pi">Paging information</param>
	''' <param name="colName">Column name</param>
	''' <param name="sign">Comparison operator</param>
	''' <param name="colValue">Column value</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(pi, colName, sign, colValue), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing
	''' </summary>
	''' <param name="pi">Paging information</param>
	''' <param name="criteria">single criteria</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteria) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(pi, criteria), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing
	''' </summary>
	''' <param name="pi">Paging information</param>
	''' <param name="criteria">list of criteria</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(pi, criteria), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing using tableName or join expression
	''' </summary>
	''' <param name="pi">Paging information</param>
	''' <param name="criteria">A list of criteria</param>
	''' <param name="tableViewOrJoinExpr">Table name such as 'Foo' or join expression
	''' '[Foo] INNER JOIN [Sup] ON [Foo].[SupId] = [Sup].[SupId]'</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, ByVal tableViewOrJoinExpr As String) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of 0 or more CrowdSourcing's
	''' </summary>
	''' <param name="pi">Paging information</param>
	''' <param name="ids">Ids to return</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As List(Of Integer)) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectByIds(pi, ids), CCrowdSourcingList)
	End Function


	''' <summary>
	''' Return a list of all records of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectAll(ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectAll(tx), CCrowdSourcingList)
	End Function


	''' <summary>
	''' Generic select method returns list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="columnName">Column name</param>
	''' <param name="columnValue">Column value</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(columnName, columnValue, tx), CCrowdSourcingList)
	End Function


	''' <summary>
	''' Generic select method returns list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="columnName">Column name</param>
	''' <param name="sign">Comparison operator</param>
	''' <param name="columnValue">Column value</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectWhere(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(columnName, sign, columnValue, tx), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="criteria">Single criteria</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectWhere(ByVal criteria As CCriteria, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(criteria, tx), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="criteria">List of criteria</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(criteria, tx), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="criteria">List of criteria</param>
	''' <param name="tableOrJoin">Table (or view) name or join clause</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(criteria, tableOrJoin, tx), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Generic select method returns list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="criteria">List of criteria</param>
	''' <param name="tableOrJoin">Table (or view) name or join clause</param>
	''' <param name="orderBy">Order by column name</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of specific record of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="crowdId"></param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectById(ByVal crowdId As Integer, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectById(New Object() {crowdId, tx}), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of 0 or more CrowdSourcings using a transaction if tx is not nothing
	''' </summary>
	''' <param name="ids">Ids to return</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Friend Overloads Function SelectByIds(ByVal ids As List(Of Integer), ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.SelectByIds(ids, tx), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using stored procedure
	''' </summary>
	''' <param name="storedProcName">Stored procedure name</param>
	''' <param name="txOrNull">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(storedProcName, txOrNull), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using stored procedure
	''' </summary>
	''' <param name="storedProcName">Stored procedure name</param>
	''' <param name="params">Array of parameters</param>
	''' <param name="txOrNull">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, ByVal txOrNull As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using stored procedure
	''' </summary>
	''' <param name="storedProcName">Stored procedure name</param>
	''' <param name="params">Name-value list of parameters</param>
	''' <param name="txOrNull">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, ByVal txOrNull As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using stored procedure
	''' </summary>
	''' <param name="storedProcName">Stored procedure name</param>
	''' <param name="params">List of parameters</param>
	''' <param name="txOrNull">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), ByVal txOrNull As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using stored procedure
	''' </summary>
	''' <param name="storedProcName">Stored procedure name</param>
	''' <param name="param1">Integer parameter</param>
	''' <param name="txOrNull">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Integer, ByVal txOrNull As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(storedProcName, param1, txOrNull), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using stored procedure
	''' </summary>
	''' <param name="storedProcName">Stored procedure name</param>
	''' <param name="param1">String parameter</param>
	''' <param name="txOrNull">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As System.Data.IDbTransaction) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(storedProcName, param1, txOrNull), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return list of CrowdSourcing from dataset
	''' </summary>
	''' <param name="ds">Dataset with result set in table 0.</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal ds As DataSet) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(ds), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return list of CrowdSourcing from datatable
	''' </summary>
	''' <param name="dt">Datatable with result set.</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal dt As DataTable) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(dt), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return list of CrowdSourcing from datarows
	''' </summary>
	''' <param name="rows">Datarows with result set.</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal rows As DataRowCollection) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(rows), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return list of CrowdSourcing from data reader
	''' </summary>
	''' <param name="dr">Open data reader with result set.</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal dr As System.Data.IDataReader) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(dr), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return list of CrowdSourcing collection from data reader or data set
	''' </summary>
	''' <param name="drOrDs">Open data reader or dataset with result set in table 0.</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal drOrDs As Object) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(drOrDs), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Load from GZIP
	''' </summary>
	''' <param name="gzip">GZipped serialised XML data</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated.</remarks>
	Protected Overloads Function MakeList(ByVal gzip() As Byte) As CCrowdSourcingList
		Return DirectCast(MyBase.MakeList(gzip), CCrowdSourcingList)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="crowdSubmissionTypeId">Specific value to restrict search to</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Protected Function SelectBySubmissionTypeId(ByVal crowdSubmissionTypeId As Byte) As CCrowdSourcingList
		' Exact match on one column. The paged and transactional SelectByXXX overloads build
		' the same criteria.
		Return SelectWhere(New CCriteriaList("CrowdSubmissionTypeId", crowdSubmissionTypeId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="crowdProductId">Specific value to restrict search to</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Protected Function SelectByProductId(ByVal crowdProductId As Integer) As CCrowdSourcingList
		Return SelectWhere(New CCriteriaList("CrowdProductId", crowdProductId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="crowdLanguageId">Specific value to restrict search to</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Protected Function SelectByLanguageId(ByVal crowdLanguageId As Byte) As CCrowdSourcingList
		Return SelectWhere(New CCriteriaList("CrowdLanguageId", crowdLanguageId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="crowdIsAccepted">Specific value to restrict search to</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Protected Function SelectByIsAccepted(ByVal crowdIsAccepted As Boolean) As CCrowdSourcingList
		Return SelectWhere(New CCriteriaList("CrowdIsAccepted", crowdIsAccepted))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="pi">Paging options</param>
	''' <param name="crowdSubmissionTypeId">Specific value to restrict search to</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Protected Function SelectBySubmissionTypeId(ByVal pi As CPagingInfo, ByVal crowdSubmissionTypeId As Byte) As CCrowdSourcingList
		Return SelectWhere(pi, New CCriteriaList("CrowdSubmissionTypeId", crowdSubmissionTypeId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="pi">Paging options</param>
	''' <param name="crowdProductId">Specific value to restrict search to</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Protected Function SelectByProductId(ByVal pi As CPagingInfo, ByVal crowdProductId As Integer) As CCrowdSourcingList
		Return SelectWhere(pi, New CCriteriaList("CrowdProductId", crowdProductId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="pi">Paging options</param>
	''' <param name="crowdLanguageId">Specific value to restrict search to</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Protected Function SelectByLanguageId(ByVal pi As CPagingInfo, ByVal crowdLanguageId As Byte) As CCrowdSourcingList
		Return SelectWhere(pi, New CCriteriaList("CrowdLanguageId", crowdLanguageId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="pi">Paging options</param>
	''' <param name="crowdIsAccepted">Specific value to restrict search to</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Protected Function SelectByIsAccepted(ByVal pi As CPagingInfo, ByVal crowdIsAccepted As Boolean) As CCrowdSourcingList
		Return SelectWhere(pi, New CCriteriaList("CrowdIsAccepted", crowdIsAccepted))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="crowdSubmissionTypeId">Specific value to restrict search to</param>
	''' <returns>Number of rows</returns>
	''' <remarks>Generated by SelectCountByXXX().</remarks>
	Protected Function SelectCountBySubmissionTypeId(ByVal crowdSubmissionTypeId As Byte) As Integer
		' Counts rows with the same criteria as SelectBySubmissionTypeId, without loading
		' them.
		Return SelectCount(New CCriteriaList("CrowdSubmissionTypeId", crowdSubmissionTypeId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="crowdProductId">Specific value to restrict search to</param>
	''' <returns>Number of rows</returns>
	''' <remarks>Generated by SelectCountByXXX().</remarks>
	Protected Function SelectCountByProductId(ByVal crowdProductId As Integer) As Integer
		Return SelectCount(New CCriteriaList("CrowdProductId", crowdProductId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="crowdLanguageId">Specific value to restrict search to</param>
	''' <returns>Number of rows</returns>
	''' <remarks>Generated by SelectCountByXXX().</remarks>
	Protected Function SelectCountByLanguageId(ByVal crowdLanguageId As Byte) As Integer
		Return SelectCount(New CCriteriaList("CrowdLanguageId", crowdLanguageId))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing
	''' </summary>
	''' <param name="crowdIsAccepted">Specific value to restrict search to</param>
	''' <returns>Number of rows</returns>
	''' <remarks>Generated by SelectCountByXXX().</remarks>
	Protected Function SelectCountByIsAccepted(ByVal crowdIsAccepted As Boolean) As Integer
		Return SelectCount(New CCriteriaList("CrowdIsAccepted", crowdIsAccepted))
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="crowdSubmissionTypeId">Specific value to restrict search to</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Friend Function SelectBySubmissionTypeId(ByVal crowdSubmissionTypeId As Byte, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		' Runs inside tx when one is given, so rows written earlier in the same transaction
		' are included.
		Return SelectWhere(New CCriteriaList("CrowdSubmissionTypeId", crowdSubmissionTypeId), tx)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="crowdProductId">Specific value to restrict search to</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Friend Function SelectByProductId(ByVal crowdProductId As Integer, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return SelectWhere(New CCriteriaList("CrowdProductId", crowdProductId), tx)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="crowdLanguageId">Specific value to restrict search to</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Friend Function SelectByLanguageId(ByVal crowdLanguageId As Byte, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return SelectWhere(New CCriteriaList("CrowdLanguageId", crowdLanguageId), tx)
	End Function

	''' <summary>
	''' Return a list of CrowdSourcing using a transaction if tx is not nothing
	''' </summary>
	''' <param name="crowdIsAccepted">Specific value to restrict search to</param>
	''' <param name="tx">Transaction or Nothing</param>
	''' <returns>CCrowdSourcingList</returns>
	''' <remarks>Generated by SelectByXXX().</remarks>
	Friend Function SelectByIsAccepted(ByVal crowdIsAccepted As Boolean, ByVal tx As System.Data.IDbTransaction) As CCrowdSourcingList
		Return SelectWhere(New CCriteriaList("CrowdIsAccepted", crowdIsAccepted), tx)
	End Function

	''' <summary>
	''' Caching methods get or set the static cached list of everything
	''' </summary>
	''' <value>CCrowdSourcingList</value>
	''' <remarks>Cache property is used by generated code, e.g. SelectAll() or SelectById().
	''' etc, rather than call database directly.</remarks>
	Public Shared Property Cache As CCrowdSourcingList
		Get
			' Double-checked cache read. The first Get avoids taking the lock on every hit.
			' The second Get inside the lock stops two threads that both missed from each
			' loading the whole table.
			Dim returnValue As CCrowdSourcingList = DirectCast(CCache.Get(CACHE_KEY), CCrowdSourcingList)

			'screen for cache miss condition
			If IsNothing(returnValue) Then
				' All writers of this type's cache lock the same CACHE_KEY object, so their
				' copy-and-swap steps run one at a time within the process.
				SyncLock CACHE_KEY
					'if still missing
					returnValue = DirectCast(CCache.Get(CACHE_KEY), CCrowdSourcingList)
					If IsNothing(returnValue) Then
						'load the cache
						returnValue = LoadCache()
						' Goes through the setter and so through SetCache, which sorts the
						' freshly loaded list before storing it.
						CCrowdSourcing.Cache = returnValue
					End If
				End SyncLock
			End If
			Return returnValue
		End Get
		Set(ByVal value As CCrowdSourcingList)
			' Every assignment passes through SetCache, so a list assigned from outside is
			' sorted as well.
			SetCache(value)
		End Set
	End Property

	''' <summary>
	''' Remove this entry from cache
	''' </summary>
	''' <remarks>Generated.</remarks>
	Protected Overrides Sub CacheDelete()
		' With no cache present there is nothing to patch. Reading Cache here would load the
		' whole table only to change one entry. The next real read reloads from the database
		' anyway.
		If CacheIsNull Then
			Exit Sub
		End If
		SyncLock CACHE_KEY
			' Works on a copy and swaps it in with SetCache. Code already holding the old
			' cached list never sees it change underneath it.
			Dim list As New CCrowdSourcingList(Cache)
			Dim count As Integer = list.Count
			'remove ourself from list by value
			list.Remove(Me)
			' Remove(Me) leaves the count unchanged when the cached entry for this row is a
			' different instance. In that case the entry is found by CrowdId and removed
			' instead. Example: a list of 3 where Me is a separately loaded copy stays at 3
			' after Remove(Me), then drops to 2 after the id lookup.
			If count = list.Count Then
				list.Remove(CacheGetById(list))
			End If
			SetCache(list)
		End SyncLock
	End Sub

	''' <summary>
	''' Put this entry into cache
	''' </summary>
	''' <remarks>Generated.</remarks>
	Protected Overrides Sub CacheInsert()
		' Same rule as in CacheDelete: an absent cache is left absent rather than loaded just
		' to add one record.
		If CacheIsNull Then
			Exit Sub
		End If
		SyncLock CACHE_KEY
			Dim list As New CCrowdSourcingList(Cache)
			' Add appends at the end. SetCache then re-sorts, so a new record with the highest
			' CrowdId moves to the front.
			list.Add(Me)
			SetCache(list)
		End SyncLock
	End Sub

	''' <summary>
	''' Update this entry into cache
	''' </summary>
	''' <remarks>Generated.</remarks>
	Protected Overrides Sub CacheUpdate()
		' Same rule as in CacheDelete: an absent cache is left absent rather than loaded just
		' to update one record.
		If CacheIsNull Then
			Exit Sub
		End If
		SyncLock CACHE_KEY
			Dim list As New CCrowdSourcingList(Cache)
			'copy constructor gives us a (shallow) clone
			If Not list.Contains(Me) Then
				'remove stale copy and add update one
				list.Remove(CacheGetById(list))
				list.Add(Me)
			End If
			SetCache(list)
		End SyncLock
	End Sub

	''' <summary>
	''' Discard cache
	''' </summary>
	''' <remarks>Generated.</remarks>
	Protected Overrides Sub CacheClear()
		' Stores Nothing through SetCache, so CacheIsNull becomes True and the next Cache read
		' loads the table again.
		Cache = Nothing
	End Sub

	''' <summary>
	''' Return true if no cache is present
	''' </summary>
	''' <value>Boolean</value>
	''' <remarks>Generated.</remarks>
	Public Shared ReadOnly Property CacheIsNull() As Boolean
		Get
			' Checks presence without triggering a load, unlike the Cache getter.
			Return IsNothing(CCache.Get(CACHE_KEY))
		End Get
	End Property

	''' <summary>
	''' XmlSerializable. Write each field (violating encapsulation rules)
	''' </summary>
	''' <param name="w">XmlWriter for serialisation</param>
	''' <remarks>Depends on ToXml_Custom().</remarks>
	Protected Overrides Sub ToXml_Autogenerated(ByVal w As XmlWriter)
		' Field names match the database column names used in ReadColumns. Anything extra
		' belongs in ToXml_Custom.
		Store(w, PRIMARY_KEY_NAME, Me.CrowdId)
		Store(w, "CrowdSubmissionTypeId", Me.CrowdSubmissionTypeId)
		Store(w, "CrowdProductId", Me.CrowdProductId)
		Store(w, "CrowdLanguageId", Me.CrowdLanguageId)
		Store(w, "CrowdLanguageOther", Me.CrowdLanguageOther)
		Store(w, "CrowdName", Me.CrowdName)
		Store(w, "CrowdEmail", Me.CrowdEmail)
		Store(w, "CrowdText", Me.CrowdText)
		Store(w, "CrowdFileName", Me.CrowdFileName)
		Store(w, "CrowdFileMime", Me.CrowdFileMime)
		Store(w, "CrowdFileSize", Me.CrowdFileSize)
		Store(w, "CrowdIsAccepted", Me.CrowdIsAccepted)
		Store(w, "CrowdCreated", Me.CrowdCreated)
	End Sub

	''' <summary>
	''' Return object representing state of object from database
	''' </summary>
	''' <returns>CBaseDynamicAudited</returns>
	Protected Overrides Function OriginalState(ByVal txOrNull As System.Data.IDbTransaction) As CBaseDynamicAudited
		' Rereads the stored row for this CrowdId within txOrNull. Work already done in that
		' transaction is visible to the read, so the comparison is against the state inside
		' the transaction.
		Return New CCrowdSourcing(Me.DataSrc, Me.CrowdId, txOrNull)
	End Function
#End Region

End Class 'End Class CCrowdSourcing
