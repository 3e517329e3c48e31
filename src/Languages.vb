#Region "Imports statements"

Imports SchemaAudit
Imports Framework
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports System.Web

#End Region

'		Represents a single record of the table tblSyravia_Languages.
<Serializable(), CLSCompliant(True)> _
Public Class CLanguage
	Inherits CBaseDynamicAudited	' the base class as specified in the schema
	Implements IComparable(Of CLanguage)

	#Region "Declarations"

	' Declarations matching the column names and types of table tblSyravia_Languages
	Protected m_languageId As Byte
	Protected m_languageName As String
	Protected m_languageNative As String

	Public Const TABLE_NAME As String = "tblSyravia_Languages"
	Public Const VIEW_NAME As String = ""
	Public Const ORDER_BY_COLS As String = "LanguageId"
	Public Const SORTING_COLUMN As String = ""
	Public Const PRIMARY_KEY_NAME As String = "LanguageId"
	''' <summary>
	''' The full type name serves both as the cache key and as the lock object for every cache
	''' change in this class.
	''' </summary>
	Friend Shared CACHE_KEY As String = GetType(CLanguage).ToString()

	#End Region

	#Region "Constructors"

		#Region "Constructors >> Default Constructor"

	'		 Default constructors
	'		<summary>
	'		 will be initialized with its default values
	'		<para>For debug builds, invariant values are checked and AssertionFailedExceptions are raised if violations are found.</para>
	'		</summary>
	Public Sub New()
	End Sub

		#End Region

		#Region "Constructors >> Data Constructors"

	Public Sub New(ByVal dataSrc As CDataSrc)
		MyBase.New(dataSrc)
	End Sub

		#End Region

		#Region "Constructors >> All Other Constructors"

	Protected Friend Sub New(ByVal languageId As Byte)
		MyBase.New(languageId)
	End Sub

	Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal languageId As Byte)
		MyBase.New(dataSrc, languageId)
	End Sub

	Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal languageId As Byte, ByVal txOrNull As IDbTransaction)
		MyBase.New(dataSrc, languageId, txOrNull)
	End Sub

		#End Region

	'		The default implementation in this class handles all primitive types and strings natively and directly.
	'		Override this method and return a value != null only to handle custom types for source properties.
	Protected Overrides Sub InitValues_Custom()
	End Sub

	Protected Overrides Function DefaultDataSrc() As CDataSrc
		Return CDataSrc.Default
	End Function

	#End Region

	#Region "Object Methods"

	#Region "Foreign Properties >> Products"

	Public ReadOnly Property Products() As CProductList
		Get

			' This is read from CProduct.Cache, not the database, so uncommitted changes made in a
			' transaction are not visible here.
			Return CProduct.Cache.GetByLanguageId(LanguageId)

		End Get
	End Property

	''' <summary>
	''' This reads straight from the database, inside tx when one is given. Delete uses it for that
	''' reason.
	''' </summary>
	Protected Function Products_(ByVal tx As IDbTransaction) As CProductList

		Dim si As New CProduct(DataSrc)
		Return si.SelectByLanguageId(LanguageId, tx)

	End Function

	#End Region

	Public ReadOnly Property NameAndCountActive() As String
		Get
			' Only active products are counted, and they come from the cached product list.
			Return CUtilities.NameAndCount(LanguageName, Products.Active())
		End Get
	End Property

	Public ReadOnly Property NameAndCountActive(ByVal typeId As Byte) As String
		Get
			Return CUtilities.NameAndCount(LanguageName, Products.Active.GetByTypeId(typeId))
		End Get
	End Property

	Public ReadOnly Property ProductsCount() As String
		Get
			' The count comes from the cached products and is returned as text.
			Return CStr(Products.Count())
		End Get
	End Property

	#Region "Delete one record"

	'		<summary>
	'		Overrides to delete the current from the database.
	'		You can override this method in CustomT to provide custom rules for delete. You would call delete from CustomT to really 
	'		delete it.
	'		</summary>
	Public Overrides Sub Delete(ByVal txOrNull As IDbTransaction)
		' English is the fallback language that other languages' products are moved to, so it
		' can never be deleted. Every path through DeleteAll(txOrNull) reaches this check, because
		' that overload calls Delete item by item.
		If LanguageId = ELanguage.English Then
			Throw New Exception("Cannot delete this language")
		Else
			' The product reassignment below runs only when a transaction is supplied. With
			' Nothing, the delete is handed to BulkDelete instead.
			If txOrNull Is Nothing Then 
				BulkDelete(Me)
			Else
				' This reads the products from the database within the same transaction, not from
				' CProduct.Cache. The loop therefore sees the rows as this transaction sees them.
				Dim languageProducts As CProductList = Products_(txOrNull)
				For Each product As CProduct In languageProducts
					' Products must be moved to English and saved before the language row is
					' deleted. In the other order they would still hold the LanguageId of a
					' removed row.
					product.ProductLanguageId = ELanguage.English
					product.Save(txOrNull)
				Next

				MyBase.Delete(txOrNull)
			End If 
		End If
	End Sub

	#End Region	

	#Region "Custom Cache"

	Private Shared Function LoadCache() As CLanguageList
		' The cache always holds every row of the table.
		Return New CLanguage().SelectAll()
	End Function

	Private Shared Sub SetCache(ByVal value As CLanguageList)
		If Not IsNothing(value) Then
			' The list is sorted with CompareTo, which orders by LanguageId ascending. Storing
			' Nothing clears the cache, and the next read of Cache reloads it.
			value.Sort()
		End If
		CCache.Set(CACHE_KEY, value)
	End Sub

	Private Function CacheGetById(ByVal list As CLanguageList) As CLanguage
		Return list.GetById(LanguageId)
	End Function

	#End Region

	#Region "Clone"	

	''' <summary>
	''' Create a copy or clone of this object in the specified target CDataSrc.
	''' </summary>
	''' <param name="target">The target CDataSrc</param>
	''' <returns>The clone, saved in target</returns>
	''' <remarks></remarks>
	Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CLanguage
		' The clone is saved immediately, inside txOrNull when one is given.
		Dim l_clone As New CLanguage(Me, target)
		l_clone.Save(txOrNull)
		Return l_clone
	End Function

		#Region "Clone >> ToXml"

	Protected Overrides Sub ToXml_Custom(ByVal w As XmlWriter)
	End Sub

		#End Region

	#End Region

	#End Region

	#Region "Constructors (copy and data)"

		#Region "Constructors >> Private Constructor"

	''' <summary>
	''' Creates a new  instance based on values of a pre-existing instance.
	''' </summary>
	''' <param name="original">The original instance from which the new instance is created.</param>
	''' <param name="target">The target  which will be assigned as _dataSrc
	''' property of new instance.</param>
	''' <remarks>The new instance is not copied to the database.</remarks>
	Public Sub New(ByVal original As CLanguage, ByVal target As CDataSrc)
		' The id is not copied. With InsertPrimaryKey False, the key is left out of the insert
		' when the clone is saved.
		m_dataSrc = target

		m_languageName = original.LanguageName
		m_languageNative = original.LanguageNative
	End Sub

		#End Region

		#Region "Constructors >> IDataReader Constructor"

	''' <summary>
	''' Returns a new  instance filled with the DataReader values
	''' </summary>
	Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
		MyBase.New(dataSrc, dr)
	End Sub

		#End Region

		#Region "Constructors >> DataRow Constructor"

	''' <summary>
	''' Returns a new  instance filled with the DataRow values
	''' </summary>
	Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
		MyBase.New(dataSrc, dr)
	End Sub

		#End Region

	#End Region

	#Region "Business Methods"

	''' <summary>
	''' Overload handling all primitive types and strings.
	''' Override this method and return a value != null only to handle custom types for source
	''' properties.
	''' </summary>
	Protected Overrides Sub InitValues_Auto()
		' Nothing for a Byte is 0, so a new, unsaved language has LanguageId 0.
		m_languageId = Nothing
		m_languageName = string.Empty
		m_languageNative = string.Empty
	End Sub

	#End Region

	#Region "Properties"

	''' <table>
	''' <tr>
	''' <th>Columns</th>
	''' <th>Caption</th>
	''' <th>Description</th>
	''' <th>Compull</th>
	''' <th>Range</th>
	''' <th>ForeignTbl</th>
	''' </tr>
	''' <tr>
	''' <td>LanguageId	'</td>
	''' <td>Language ID</td>
	''' <td></td>
	''' <td></td>
	''' <td></td>
	''' <td></td>
	''' </tr>
	''' <tr>
	''' <td>LanguageName	'</td>
	''' <td>Name</td>
	''' <td></td>
	''' <td></td>
	''' <td></td>
	''' <td></td>
	''' </tr>
	''' <tr>
	''' <td>LanguageNative	'</td>
	''' <td>Native</td>
	''' <td></td>
	''' <td></td>
	''' <td></td>
	''' <td></td>
	''' </tr>
	''' </table>
	Public ReadOnly Property LanguageId() As Byte
		Get
			Return m_languageId
		End Get
	End Property

	Public Property LanguageName() As String
		Get
			Return m_languageName
		End Get
		Set(ByVal value As String)
			m_languageName = value
		End Set
	End Property

	Public Property LanguageNative() As String
		Get
			Return m_languageNative
		End Get
		Set(ByVal value As String)
			m_languageNative = value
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

	Public Function CompareTo(ByVal other As CLanguage) As Integer Implements IComparable(Of CLanguage).CompareTo
		' This orders by LanguageId only. A Nothing argument throws NullReferenceException.
		Return LanguageId.CompareTo(other.LanguageId)
	End Function

	#End Region

	#Region "Framework Support"

	'		Override 'InsertPrimaryKey' in this class to return 'True' to force the primary key into the insert
	'		statement for derived classes.
	Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean 
		Get
			Return False 
		End Get
	End Property

	Protected Overrides ReadOnly Property PrimaryKeyName() As String
		Get
			Return "LanguageId"
		End Get
	End Property

	Protected Overrides Property PrimaryKeyValue() As Object
		Get
			return m_languageId 
		End Get
		Set (ByVal value As Object)
			' The value must fit in a Byte, from 0 to 255. A larger number makes CType throw
			' OverflowException.
			m_languageId = CType(value, Byte)
		End Set
	End Property

	Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
		Return New CLanguage(DataSrc, row)
	End Function

	Protected Overrides Function MakeFrom(ByVal dr As IDataReader) As CBase
		Return New CLanguage(DataSrc, dr)
	End Function

	Protected Overrides Function MakeList() As IList
		Return New CLanguageList
	End Function

	Protected Overrides Function MakeList(ByVal capacity As Integer) As IList
		Return New CLanguageList(capacity)
	End Function

	Protected Overrides Sub ReadColumns(ByVal dr As IDataReader)
		m_languageId = CAdoData.GetByte(dr, "LanguageId")
		m_languageName = CAdoData.GetStr(dr, "LanguageName")
		m_languageNative = CAdoData.GetStr(dr, "LanguageNative")
	End Sub

	Protected Overrides Sub ReadColumns(ByVal dr As DataRow)
		m_languageId = CAdoData.GetByte(dr, "LanguageId")
		m_languageName = CAdoData.GetStr(dr, "LanguageName")
		m_languageNative = CAdoData.GetStr(dr, "LanguageNative")
	End Sub

	Protected Overrides Function ColumnNameValues() As CNameValueList
		Dim nvc As New CNameValueList
		nvc.Add("LanguageId", CBaseCommon.NullVal(m_languageId))
		nvc.Add("LanguageName", CBaseCommon.NullVal(m_languageName))
		nvc.Add("LanguageNative", CBaseCommon.NullVal(m_languageNative))
		return nvc
	End Function

		#Region "Select methods"

	Public Shadows Function SelectAll() As CLanguageList 
		Return CType(MyBase.SelectAll(), CLanguageList)
	End Function

	Public Shadows Function SelectAll(ByVal orderBy As String) As CLanguageList
		Return CType(MyBase.SelectAll(orderBy), CLanguageList)
	End Function

	'		 Builds a list from an SQL SELECT based on the specified column value
	'		matching the specified criteria. The result will include only the
	'		columns of this table (no joins). 
	Protected Shadows Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CLanguageList
		Return CType(MyBase.SelectWhere(colName, sign, colValue), CLanguageList)
	End Function

	'		 Builds a list from an SQL SELECT based on the specified column value
	'		matching the specified criteria. The result will include only the
	'		columns of this table (no joins). 
	Protected Shadows Function SelectWhere(ByVal where As CCriteria) As CLanguageList
		Return CType(MyBase.SelectWhere(where), CLanguageList)
	End Function

	'		 Builds a list from an SQL SELECT based on the list of specified column 
	'		matching the specified criteria. The result will include only the
	'		columns of this table (no joins). 
	Protected Shadows Function SelectWhere(ByVal where As CCriteriaList) As CLanguageList
		Return CType(MyBase.SelectWhere(where), CLanguageList)
	End Function

	'		 Builds a list from an SQL SELECT based on the specified column value
	'		matching the specified criteria.
	Protected Shadows Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String) As CLanguageList
		return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns), CLanguageList)
	End Function

	'		 Builds a list from an SQL SELECT based on the specified column value
	'		matching the specified criteria.
	Protected Shadows Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As CLanguageList
		Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy), CLanguageList)
	End Function

	'		Builds the object list based on an arbitrary where clause.
	<Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")> _ 
	Protected Shadows Function SelectWhere(ByVal unsafeWhereClause As String) As CLanguageList
		Return CType(MyBase.SelectWhere(unsafeWhereClause), CLanguageList)
	End Function

	Protected Shadows Function SelectById(ByVal languageId As Byte) As CLanguageList
		Return CType(MyBase.SelectById(languageId), CLanguageList)
	End Function

	Protected Shadows Function SelectByIds(ByVal ids As List(Of Byte)) As CLanguageList
		Return CType(MyBase.SelectByIds(ids), CLanguageList)
	End Function

		#End Region

		#Region "Select paged collection"

	Public Shadows Function SelectAll(ByVal pi As CPagingInfo) As CLanguageList
		Return CType(MyBase.SelectAll(pi), CLanguageList)
	End Function

	Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CLanguageList
		Return CType(MyBase.SelectWhere(pi, colName, sign, colValue), CLanguageList)
	End Function

	Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteria) As CLanguageList
		Return CType(MyBase.SelectWhere(pi, criteria), CLanguageList)
	End Function

	Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList) As CLanguageList
		Return CType(MyBase.SelectWhere(pi, criteria), CLanguageList)
	End Function

	Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, ByVal tableViewOrJoinExpr As String) As CLanguageList
		Return CType(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CLanguageList)
	End Function

	Protected Shadows Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As List(Of Byte)) As CLanguageList
		Return CType(MyBase.SelectByIds(pi, ids), CLanguageList)
	End Function

		#End Region

		#Region "Select within a transaction"

	'		Gets a list of this object type from the indicated data store.
	Friend Shadows Function SelectAll(ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectAll(tx), CLanguageList)
	End Function

	'		Gets a list of this object from the indicated data store based on a single
	'		criteria using an 'equals' comparison.
	Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectWhere(columnName, columnValue, tx), CLanguageList)
	End Function

	Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectWhere(columnName, sign, columnValue, tx), CLanguageList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As CCriteria, ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectWhere(criteria, tx), CLanguageList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectWhere(criteria, tx), CLanguageList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectWhere(criteria, tableOrJoin, tx), CLanguageList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CLanguageList)
	End Function

	'		Returns a new  instance filled with the DB values.
	Friend Shadows Function SelectById(ByVal languageId As Byte, ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectById(languageId, tx), CLanguageList)
	End Function

	Friend Shadows Function SelectByIds(ByVal ids As List(Of Byte), ByVal tx As IDbTransaction) As CLanguageList
		Return CType(MyBase.SelectByIds(ids, tx), CLanguageList)
	End Function

		#End Region

		#Region "MakeList"

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As IDbTransaction) As CLanguageList
		Return CType(MyBase.MakeList(storedProcName, txOrNull), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, ByVal txOrNull As IDbTransaction) As CLanguageList
		Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, ByVal txOrNull As IDbTransaction) As CLanguageList
		Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), ByVal txOrNull As IDbTransaction) As CLanguageList
		Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Integer, ByVal txOrNull As IDbTransaction) As CLanguageList
		Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As IDbTransaction) As CLanguageList
		Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal ds As DataSet) As CLanguageList
		Return CType(MyBase.MakeList(ds), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal dt As DataTable) As CLanguageList
		Return CType(MyBase.MakeList(dt), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal rows As DataRowCollection) As CLanguageList
		Return CType(MyBase.MakeList(rows), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal dr As IDataReader) As CLanguageList
		Return CType(MyBase.MakeList(dr), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal drOrDs As Object) As CLanguageList
		Return CType(MyBase.MakeList(drOrDs), CLanguageList)
	End Function

	Protected Overloads Function MakeList(ByVal gzip() As Byte) As CLanguageList
		Return CType(MyBase.MakeList(gzip), CLanguageList)
	End Function

		#End Region

		#Region "Custom cache"

	''' <summary>
	''' Direct access to the cache. 
	'''
	''' </summary>
	''' If you write custom code to update the list, use this property with
	''' CCache.LockObj to ensure it is updated atomically since it is shared between
	''' all threads.
	Public Overloads Shared Property Cache() As CLanguageList

		Get
			' The returned object must be stored in a local variable before being
			' accessed. Otherwise it may be set to nothing by another thread
			' during access.
			Dim safeCacheRef As CLanguageList = _
				CType( CCache.Get(CACHE_KEY), CLanguageList )

			If IsNothing(safeCacheRef) Then
	            
				' CCache is read a second time inside the lock, so when several threads miss at
				' once, only the first loads from the database.
				SyncLock CACHE_KEY
					safeCacheRef = CType( CCache.Get( CACHE_KEY ), CLanguageList )
					If IsNothing(safeCacheRef) Then
						safeCacheRef = LoadCache() 'populate the cache and return the list
						' This assignment goes through the setter, so the loaded list is sorted
						' before it is cached.
						Cache() = safeCacheRef
					End If
				End SyncLock

			End If

			Return safeCacheRef
		End Get

		Set(ByVal value As CLanguageList)
			SetCache(value)
		End Set

	End Property

			#Region "Cache methods"

	Protected Overrides Sub CacheDelete()
		' this will happen if you try to delete an object out of sequence first
		If Not CacheIsNull() Then
			SyncLock CACHE_KEY
				Dim countBefore As Integer
				' The cached list is never changed in place. A copy is edited and then stored, so
				' a reader that already holds the old reference never sees it change during use.
				Dim list As New CLanguageList(Cache)
				countBefore = list.Count

				' will call the CLanguage.Equals and remove if we are the same
				list.Remove(Me)

				' If the count did not change, Remove(Me) found no equal item, meaning the cached
				' entry is a different instance. In that case it is removed by LanguageId instead.
				If countBefore = list.Count Then
					list.Remove(Me.CacheGetById(list))
				End If

				SetCache(list) 'put updated value in the cache
			End SyncLock
		End If
	End Sub

	Protected Overrides Sub CacheInsert()
		If Not CacheIsNull() Then
			SyncLock CACHE_KEY
				Dim list As New CLanguageList(Cache)
				list.Add(Me)
				SetCache(list) 'put updated value in the cache
			End SyncLock
		End If
	End Sub

	Protected Overrides Sub CacheUpdate()
		If Not CacheIsNull() Then
			SyncLock CACHE_KEY
				Dim list As New CLanguageList(Cache)
				' If this exact instance is not cached, the cached object with the same LanguageId
				' is replaced by this one. If it is cached, only the re-sort in SetCache happens.
				If Not list.Contains(Me) Then
					list.Remove(Me.CacheGetById(list))
					list.Add(Me)
				End If
				SetCache(list) 'put updated value in the cache            
			End SyncLock
		End If
	End Sub

	Protected Overrides Sub CacheClear()
		' The setter treats Nothing as a clear, so the next read of Cache reloads all rows.
		Cache() = Nothing
	End Sub

	Public Overloads Shared ReadOnly Property CacheIsNull() As Boolean
		Get
			return IsNothing(CCache.Get(CACHE_KEY))
		End Get
	End Property

			#End Region

		#End Region

		#Region "Xml Rendering"

	''' <summary> 	
	''' Returns the properties available automatically for the object and it's ID.
	''' </summary>
	Protected Overrides Sub ToXml_Autogenerated(ByVal w as XmlWriter)

		Store(w, "LanguageId", LanguageId)
		Store(w, "LanguageName", LanguageName)
		Store(w, "LanguageNative", LanguageNative)
	End Sub

		#End Region

	#End Region

	Protected Overrides Function OriginalState(ByVal txOrNull As IDbTransaction) As CBaseDynamicAudited
		' This reloads the stored row by LanguageId, inside txOrNull when one is given, and
		' returns it to the audited base class.
		Return New CLanguage(DataSrc, LanguageId, txOrNull)
	End Function

End Class	'	end of class CLanguage

'		A list of objects.
<Serializable(), CLSCompliant(True)> _
Public Class CLanguageList
	Inherits List(Of CLanguage)

	#Region "Search methods"

	''' <summary>
	''' Returns those objects having products.
	''' </summary>
	Public Function HavingProducts() As CLanguageList

		Dim l_return As New CLanguageList(Me.Count)

		For Each language As CLanguage In Me
			' Each check reads CProduct.Cache, so a product that is not in that cache is not
			' counted.
			If language.Products.Count > 0 Then
				l_return.Add(language)
			End If
		Next

		Return l_return
	End Function

	''' <summary>
	''' Does a 'contains' search on the languageName and languageNative fields, compared in lower case.
	''' </summary>
	''' <param name="nameOrId">The name or id to search for.</param>
	''' <returns>The resulting list.</returns>
	Public Function Search(ByVal nameOrId As String) As CLanguageList

		If IsNothing(nameOrId) Then
			nameOrId = string.Empty
		End If
		' Whitespace around the input is ignored, and the comparison is done in lower case. For
		' example, " ENG " matches a LanguageName of "English".
		nameOrId = nameOrId.Trim().ToLower()


		' An empty, whitespace-only or Nothing argument returns this same list, not a copy.
		If String.IsNullOrEmpty(nameOrId) Then
			Return Me
		Else
			Dim l_return As New CLanguageList
			For Each obj As CLanguage In Me
				If Match(nameOrId, obj) Then
					l_return.Add(obj)
				End If
			Next
			Return l_return
		End If
	End Function

	Private Function Match(ByVal name As String, ByVal obj As CLanguage) As Boolean

		If Not String.IsNullOrEmpty(name) Then
			' LanguageName is tried first, then LanguageNative. Either one matching is enough.
			If Not IsNothing(obj.LanguageName) AndAlso obj.LanguageName.ToLower().Contains(name) Then
				Return True
			ElseIf Not IsNothing(obj.LanguageNative) AndAlso obj.LanguageNative.ToLower().Contains(name) Then
				Return True
			Else
				Return False
			End If
		Else
			Return True
		End If

	End Function

	#End Region

	#Region "Clone"

	''' <summary>
	''' Clones the current list to the target CDataSrc.
	''' </summary>
	''' <param name="target">The target CDataSrc</param>
	''' <returns>The list clone</returns>
	''' <remarks>The submitted list is such that it may be immediately persisted to the target CDataSrc</remarks>
	Public Function Clone(ByVal target As CDataSrc) As CLanguageList

		' A remote data source gets no local connection or transaction. Each record is saved with
		' txOrNull Nothing.
		If TypeOf target Is CDataSrcRemote Then
			Return Clone(target, Nothing)
		End If

		Dim l_connection As IDbConnection = target.Local.Connection()
		' One transaction covers the whole list. If any single clone fails, everything is rolled
		' back, the exception is rethrown, and the connection is closed either way.
		Dim l_transaction As IDbTransaction = l_connection.BeginTransaction()

		Try
			Dim l_return As CLanguageList = Clone(target, l_transaction)
			l_transaction.Commit()
			Return l_return
		Catch
			l_transaction.Rollback()
			Throw
		Finally
			l_connection.Close()
		End Try
	End Function

	''' <summary>
	''' Clones the current list to the target CDataSrc within a transaction.
	''' </summary>
	''' <param name="target">The target CDataSrc</param>
	''' <param name="txOrNull">An IDbTransaction object. If null, no transaction is used
	''' to commit an individual record.</param>
	''' <returns>The list clone</returns>
	''' <remarks>The submitted list is such that it may be immediately persisted to the target CDataSrc</remarks>
	Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CLanguageList

		Dim l_return As New CLanguageList(Me.Count)

		For Each obj As CLanguage In Me
			l_return.Add(obj.Clone(target, txOrNull))
		Next

		Return l_return
	End Function

	#End Region

	#Region "Export"

		#Region "Export >> ExportToCsv"

	''' <summary>
	''' Exports this list to the client browser as fileName (Languages.csv).
	''' </summary>
	Public Sub ExportToCsv(ByVal response As HttpResponse)
		ExportToCsv(response, "Languages.csv")
	End Sub

	''' <summary>
	''' Exports this list to the client browser as fileName.
	''' </summary>
	Public Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
		' This runs before anything is written to OutputStream.
		CDataSrc.ExportToCsv(response, fileName)

		Dim l_sw As New StreamWriter(response.OutputStream)
		ExportToCsv(l_sw)
		' StreamWriter buffers its output. Without this Flush, the rows still in the buffer would
		' not reach OutputStream before the response ends.
		l_sw.Flush()
		' HttpResponse.End raises ThreadAbortException in ASP.NET, so code placed after this call
		' in a caller does not run.
		response.End()
	End Sub

	''' <summary>
	''' Exports this list to the physical filePath.
	''' </summary>
	Public Sub ExportToCsv(ByVal filePath As String)
		' This creates the file, or overwrites it if it already exists.
		Using l_sw As New StreamWriter(filePath)
			ExportToCsv(l_sw)
		End Using
	End Sub

	Protected Sub ExportToCsv(ByVal sw As StreamWriter)
		' The header names and the value array below must stay in the same order. Each row is
		' written in column position order.
		Dim l_columns() As String = {"LanguageId", "LanguageName", "LanguageNative"}
		CDataSrc.ExportToCsv(l_columns, sw)

		Dim l_values() As Object
		For Each obj As CLanguage In Me
			l_values = New Object() {obj.LanguageId, obj.LanguageName, obj.LanguageNative}
			CDataSrc.ExportToCsv(l_values , sw)
		Next

	End Sub

		#End Region

	#End Region

	#Region "Power Array Subset"

	''' <summary>
	''' Initializes an empty list.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' Initializes an empty list.
	''' </summary>
	Public Sub New(ByVal capacity As Integer)
		MyBase.New(capacity)
	End Sub

	''' <summary>
	''' Initializes a new list that is a copy of the submitted list.
	''' </summary>
	Public Sub New(ByVal list As CLanguageList)
		MyBase.New(list)
		' The index dictionary is copied from the source list, so Add and Remove on either list
		' leave the other's index alone.
		If Not IsNothing(list.m_index) Then m_index = New Dictionary(Of Byte, CLanguage)(list.m_index)
	End Sub

	''' <summary>
	''' Initializes the list with the values from the submitted list.
	''' </summary>
	Public Sub New(ByVal list As IList)
		MyBase.New(list.Count)
		' Items are added through MyBase.Add, so no index is touched. The first GetById builds it.
		' An item that is not a CLanguage throws InvalidCastException.
		For Each item as CLanguage In list
			MyBase.Add(item)
		Next
	End Sub

	#End Region

	#Region "Structure-based functions"

		#Region "Structure-based >> Top"

	''' <summary>
	''' Returns the number of elements specified in count starting with the
	''' first element of the list.
	''' </summary>
	''' <param name="count"></param>
	''' <returns></returns>
	Public Function Top(ByVal count As Integer) As CLanguageList
		' When count is at least the list size, this returns the list itself, not a copy.
		' Otherwise it returns page 0 with a page size of count.
		If count >= Me.Count Then
			Return Me
		Else
			Return New CLanguageList(CUtilities.Page(Me, count, 0))
		End If
	End Function

		#End Region

		#Region "Structure-based >> Bottom"

	''' <summary>
	''' Returns the number of elements specified in count counting back from the 
	''' last element in the list.
	''' </summary>
	''' <param name="count"></param>
	''' <returns></returns>
	Public Function Bottom(ByVal count As Integer) As CLanguageList
		' The count is clamped to the list size. For example, with 5 items, Bottom(2) is
		' GetRange(3, 2), the last two. A negative count is not clamped, and GetRange throws.
		If count > Me.Count Then count = Me.Count
		Return New CLanguageList(Me.GetRange(Me.Count - count, count))
	End Function

		#End Region

		#Region "Structure-based >> Page"

	''' <summary>
	''' Returns a new list consisting of the objects in the current list
	''' paged to the nominal page size, starting with the nominal page index.
	''' </summary>
	''' <param name="pageSize">The nominal page size of the new list.</param>
	''' <param name="pageIndex">The current page index, beginning with 0.</param>
	''' <returns>A new list consisting of paged objects.</returns>
	''' <remarks></remarks>
	Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CLanguageList
		' pageIndex starts at 0. The last page may be shorter than pageSize.
		Return New CLanguageList(CUtilities.Page(Me, pageSize, pageIndex))
	End Function

		#End Region

	#End Region

	#Region "Commonality support"

		#Region "Commonality >> HasSameValue"

	''' <summary>
	''' Returns True if all of the objects in the list have the same value for the named property
	''' </summary>
	''' <param name="propertyName">The namespace qualified property name to check</param>
	''' <returns>True if all are common</returns>
	''' <remarks>
	''' This method allows for a smaller amount of code
	''' and a more decoupled call and implementation allowing property names to change and better 
	''' change support.
	''' </remarks>
	Public Function HaveSameValue(ByVal propertyName As String) As Boolean
		Return CReflection.HaveSameValue(Me, propertyName)
	End Function

		#End Region

		#Region "Commonality >> SetSameValue"

	''' <summary>
	''' Called to set the named property of all the objects in the list to the specified value.
	''' </summary>
	''' <param name="propertyName">The namespace qualified property name to set.</param>
	''' <param name="value">The value to set for all objects named property.</param>
	''' <remarks>
	''' This method allows for a smaller amount of code and a more decoupled call and 
	''' implementation allowing property names to change and better change support.
	''' It is supported by CReflection.SetSameValue
	''' </remarks>
	Public Sub SetSameValue(ByVal propertyName As String,  ByVal value As Object)
		 CReflection.SetSameValue(Me, propertyName,  value)
	End Sub

		#End Region

	#End Region

	#Region "Sort support"	

	Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CLanguageList

		' A new list is always returned. This list keeps its own order, even when it is empty.
		Dim l_list As New CLanguageList(Me)
		If Me.Count = 0 Then Return l_list

		' The comparer is given this list so that GenericSortBy can tell what type it holds.
		l_list.Sort(New CLanguageList_SortBy(propertyName, descending, Me))
		Return l_list
	End Function

	''' <summary>
	''' Single class to handle the sorting and comparison. This method uses the fact that the
	''' list holds a reference and implements IComparable(Of T) to know what type the list holds.
	''' You could do all of this manually with strongly typed code.
	''' </summary>
	''' <remarks></remarks>
	Private Class CLanguageList_SortBy
		Inherits CReflection.GenericSortBy
		Implements IComparer(Of CLanguage)

		Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
			MyBase.New(propertyName, descending, list)
		End Sub

		Public Shadows Function Compare(ByVal x As CLanguage, ByVal y As CLanguage) As Integer _
			Implements IComparer(Of CLanguage).Compare
			Return MyBase.Compare(x, y)
		End Function

	End Class

	#End Region   

	#Region "Save and delete methods"

	''' <summary>
	''' Saves all the objects in the list.
	''' </summary>        
	Public Sub SaveAll()
		If Me.Count = 0 Then Return
		' The data source of the first item is used for all of them. Each empty-list overload
		' returns without doing anything.
		SaveAll( me(0).DataSrc )
	End Sub

	''' <summary>
	''' Deletes all the objects in the list.
	''' </summary>
	Public Sub DeleteAll()
		If Me.Count = 0 Then Return
		DeleteAll(Me(0).DataSrc)
	End Sub

	''' <summary>
	''' Saves all the objects into the objects DataSrc and without a transaction.
	''' </summary>
	Public Sub SaveAll(ByVal dataSrc As CDataSrc)
		dataSrc.BulkSave(Me)
	End Sub

	Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
		' This goes through BulkDelete, whereas DeleteAll(txOrNull) calls Delete on each item.
		dataSrc.BulkDelete(Me)
	End Sub

	''' <summary>
	''' Saves all the objects in the list.
	''' </summary>
	''' <param name="txOrNull">A IDbTransaction to use for the operation, or Nothing if no 
	'''   transaction is to be used.</param>
	Public Sub SaveAll(ByVal txOrNull As IDbTransaction)

		For Each item As CLanguage In Me
			item.Save(txOrNull)
		Next

	End Sub

	''' <summary>
	''' Permanently removes all the objects in the list from the database
	''' </summary>
	''' <param name="txOrNull">A connection to use for the operation, or Nothing if no 
	'''   transaction is to be used.</param>
	Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)

		For Each item As CLanguage In Me
			' Each call applies the rules in CLanguage.Delete: language 1 throws, and products are
			' reassigned when a transaction is given.
			item.Delete(txOrNull)
		Next

	End Sub

	''' <summary>
	''' Saves the current list into it's associated DataSrc within an IDbTransaction.
	''' </summary>
	''' <param name="txIsolationLevel">The transaction's IsolationLevel</param>
	Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
		If Me.Count = 0 Then Return
		SaveAll(me(0).DataSrc, txIsolationLevel)
	End Sub

	''' <summary>
	''' Deletes the current list from it's associated DataSrc within an IDbTransaction.
	''' </summary>
	''' <param name="txIsolationLevel">The transaction's IsolationLevel</param>
	Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
		If Me.Count = 0 Then Return
		DeleteAll(Me(0).DataSrc, txIsolationLevel)
	End Sub

	''' <summary>
	''' Saves the current list it's associated DataSrc within an IDbTransaction.
	''' </summary>
	''' <param name="dataSrc">The CDataSrc where the list should be saved to</param>
	Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
		dataSrc.BulkSave(Me, txIsolationLevel)
	End Sub

	''' <summary>
	''' Deletes the current list from it's associated DataSrc within an IDbTransaction.
	''' </summary>
	''' <param name="dataSrc">The CDataSrc where the list should be deleted from</param>
	Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
		dataSrc.BulkDelete(Me, txIsolationLevel)		 
	End Sub

	#End Region

	#Region "Search for IDs"

	''' <summary>
	''' Returns the ids of the current list.
	''' </summary>
	Public ReadOnly Property Ids() As List(Of Byte)
		Get
			' The ids are built on first read, and again after Add or Remove.
			If m_ids Is Nothing Then
				Dim l_ids As New List(Of Byte)(Me.Count)
				For Each obj As CLanguage In Me
					l_ids.Add(obj.LanguageId)
				Next
				Me.m_ids = l_ids
			End If

			Return m_ids
		End Get
	End Property
	Private m_ids As List(Of Byte)

	''' <summary>
	''' Returns those objects matching the supplied ids.
	''' </summary>
	Public Function GetByIds(ByVal ids As List(Of Byte)) As CLanguageList

		' The result follows the order of ids. Ids not found are skipped, and repeated ids give
		' repeated items. A Nothing ids argument throws.
		Dim l_return As New CLanguageList(ids.Count)

		For Each id As Byte In ids
			If Not Me.GetById(id) Is Nothing Then
				l_return.Add(Me.GetById(id))
			End If
		Next

		Return l_return
	End Function

	#End Region

	#Region "Add and remove with index"

	''' <summary>
	''' Overrides the base method to update the index.
	''' </summary>
	''' <param name="item">The item to add</param>
	Public Shadows Sub Add(ByVal item As CLanguage)
		If Not IsNothing(m_index) Then
			' On a duplicate LanguageId the first item stays in the index. The item is still
			' appended to the list.
			If Not m_index.ContainsKey(item.LanguageId) Then
				m_index(item.LanguageId) = item
			End If
		End If
		MyBase.Add(item)
		ResetIndexes()
	End Sub

	''' <summary>
	''' Overrides the base method to update the index.
	''' </summary>
	''' <param name="item">The item to remove</param>
	Public Shadows Sub Remove(ByVal item As CLanguage)
		If Not IsNothing(m_index) Then
			If m_index.ContainsKey(item.LanguageId) Then
				m_index.Remove(item.LanguageId)
			End If
		End If
		MyBase.Remove(item)
		ResetIndexes()
	End Sub

	''' <summary>
	''' Add and Remove drop the id list, so it is built
	''' afresh from the current items on its next read.
	''' </summary>
	Private Sub ResetIndexes()
		m_ids = Nothing
	End Sub

	''' <summary>
	''' Overrides the base method to update the index.
	''' </summary>
	''' <param name="itemsToAdd">The items to add</param>
	Public Shadows Sub Add(ByVal itemsToAdd As IList(Of CLanguage))
		For Each item As CLanguage In itemsToAdd
			Add(item)
		Next
	End Sub

	''' <summary>
	''' Overrides the base method to update the index.
	''' </summary>
	''' <param name="itemsToRemove">The items to remove</param>
	Public Shadows Sub Remove(ByVal itemsToRemove As IList(Of CLanguage))
		For Each item As CLanguage In itemsToRemove
			Remove(item)
		Next
	End Sub

	#End Region

	#Region "Get By methods"

		#Region "Get By methods >> GetById"

	''' <summary>
	''' Locates the object identified by the specified keys, or Nothing if not 
	''' present.
	''' </summary>
	''' <returns>The object identified by the specified keys, 
	''' or Nothing if this object is not part of this list.</returns>
	Public Function GetById(ByVal languageId As Byte) As CLanguage
		Dim l_obj As CLanguage = Nothing
		Me.Index().TryGetValue(languageId, l_obj)
		return l_obj
	End Function

		#End Region

		#Region "Indexing methods"

	''' <summary>
	''' Reused while its count equals the list count, otherwise rebuilt from every item.
	''' </summary>
	Private ReadOnly Property Index() As Dictionary(Of Byte, CLanguage)
		Get
			If Not IsNothing(m_index) Then
				' The index is trusted only while its count equals the list's count. Items added
				' through List(Of CLanguage) methods that these Shadows members hide, such as
				' Insert or AddRange, are noticed only through that count. If LanguageIds repeat,
				' the index stays smaller than the list, so it is rebuilt on every lookup. For
				' example, with three items where two have id 2, the index holds 2 entries, and 2
				' <> 3 forces a rebuild.
				If m_index.Count = Me.Count Then
					Return m_index
				End If
			End If

			' if we made it here, then do a full update
			' Filled before it is stored, so a reader on another thread never sees a part-built index.
			Dim result As New Dictionary(Of Byte, CLanguage)(Me.Count)
			For Each obj As CLanguage In Me
				' When ids repeat, the last item with that id wins here, whereas Add keeps the
				' first one.
				result(obj.LanguageId) = obj
			Next

			m_index = result
			Return m_index
		End Get
	End Property
	''' <summary>
	''' Not serialized; rebuilt on first lookup after deserialization.
	''' </summary>
	<NonSerialized()> Private m_index As Dictionary(Of Byte, CLanguage)

		#End Region

	#End Region

End Class
