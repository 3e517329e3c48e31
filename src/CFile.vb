' Maps rows of the tblMcm_Files table to objects holding a file id, owning product id, file name
' and size, and turns them back into column values and XML. The many Select and MakeList overloads
' pass through to the base class and only cast its result to CFileList. A process-wide list of all
' files, sorted through SetCache, is stored under CACHE_KEY and loaded on the first read of Cache.
' Insert, update and delete hooks build a changed copy of that list and store the copy, so a list
' already handed out is not changed in place. The display properties strip directories, shorten
' long names and append a formatted size.
Imports System.Xml
Imports Framework
Imports SchemaAudit

<Serializable(), CLSCompliant(True)>
Public Class CFile
	Inherits CBaseDynamicAudited
	Implements IComparable(Of CFile)

	Public Const TABLE_NAME As String = "tblMcm_Files"
	Public Const VIEW_NAME As String = ""
	Public Const ORDER_BY_COLS As String = "FileName"
	Public Const SORTING_COLUMN As String = ""
	Public Const PRIMARY_KEY_NAME As String = "FileId" 
	''' <summary>
	''' Used both as the cache key and as the lock object for every cache load and change, so all
	''' threads in the process serialize on the same string instance.
	''' </summary>
	Friend Shared CACHE_KEY As String = GetType(CFile).ToString

	' Lifecycle 
	Public Sub New()
	End Sub
	Public Sub New(ByVal dataSrc As CDataSrc)
		MyBase.New(dataSrc)
	End Sub
	Protected Friend Sub New(ByVal fileId As Int32)
		MyBase.New(fileId)
	End Sub
	Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal fileId As Int32)
		MyBase.New(dataSrc, fileId)
	End Sub
	Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal fileId As Int32, ByVal txOrNull As IDbTransaction)
		MyBase.New(dataSrc, fileId, txOrNull)
	End Sub
	Protected Overrides Sub InitValues_Custom()
	End Sub
	''' <summary>
	''' Hands the base class the framework's default data source.
	''' </summary>
	Protected Overrides Function DefaultDataSrc() As CDataSrc
		Return Framework.CDataSrc.Default
	End Function

	' Object references

	Public ReadOnly Property Product() As CProduct
		Get
			' Looked up in the product cache by FileProductId on each read, so no query runs here
			' once that cache is loaded.
			Return CProduct.Cache.GetById(FileProductId)
		End Get
	End Property

	Public ReadOnly Property FileNameAndSize() As String
		Get
			' Only a size of exactly 0 drops the suffix; the unset marker Int64.MinValue from
			' InitValues_Auto still gets a formatted size.
			If FileSize = 0 Then Return IO.Path.GetFileName(FileName)
			Return IO.Path.GetFileName(FileName) & " (" & CUtilities.FileSize(FileSize) & ")"
		End Get
	End Property
	Public ReadOnly Property FileNameShort() As String
		Get
			Dim retVal As String = IO.Path.GetFileName(Me.FileName)
			' Names under 35 characters come back whole; longer ones become the first 18
			' characters, "...", and the last 14, which is 35 characters. A 40-character name
			' loses its middle 8 characters; a name of exactly 35 is cut to 35 with its middle 3
			' characters replaced by "...".
			If retVal.Length < 35 Then Return retVal
			Return retVal.Substring(0, 18) & "..." & retVal.Substring(retVal.Length - 14, 14)
		End Get
	End Property
	Public ReadOnly Property FileNameAndSizeShort() As String
		Get
			' Same zero-size rule as FileNameAndSize, but built on the shortened name.
			If FileSize = 0 Then Return FileNameShort
			Return FileNameShort & " (" & CUtilities.FileSize(FileSize) & ")"
		End Get
	End Property

	' Cache Interface (To-be-customized) ----------------------------------------------------------

	Private Shared Function LoadCache() As CFileList
		' Reads every row through a throwaway instance; only the Cache getter calls this, inside
		' its lock.
		Return (New CFile).SelectAll()
	End Function

	Private Shared Sub SetCache(ByVal value As CFileList)
		' Re-sorted on every store, so inserts, renames and reloads all leave the shared list
		' ordered. Nothing is stored unsorted, which is how CacheClear empties the cache.
		If Not IsNothing(value) Then value.Sort()
		CCache.Set(CACHE_KEY, value)
	End Sub

	''' <summary>
	''' Finds the cached entry with this record's id, for when the cached object is a different
	''' instance from Me.
	''' </summary>
	Private Function CacheGetById(ByVal list As CFileList) As CFile
		Return list.GetById(Me.FileId)
	End Function

	Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CFile
		' Only product id, name and size are copied into the new object; FileId is not copied.
		Dim retVal As CFile = New CFile(Me, target)
		retVal.Save(txOrNull)
		Return retVal
	End Function

	Protected Overrides Sub ToXml_Custom(ByVal w As XmlWriter)
	End Sub

	''' <summary>
	''' Copy constructor used by Clone; binds the copy to the target data source instead of the
	''' original's.
	''' </summary>
	Public Sub New(ByVal original As CFile, ByVal target As CDataSrc)
		m_dataSrc = target
		m_fileProductId = original.FileProductId
		m_fileName = original.FileName
		m_fileSize = original.FileSize
	End Sub

	''' <summary>
	''' Reader and row constructors are what MakeFrom calls for each result row; the base class
	''' fills the fields through ReadColumns.
	''' </summary>
	Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
		MyBase.New(dataSrc, dr)
	End Sub
	Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
		MyBase.New(dataSrc, dr)
	End Sub

	Protected Overrides Sub InitValues_Auto()
		' MinValue and the empty string mark fields that have not been loaded or set.
		m_fileId = Int32.MinValue
		m_fileProductId = Int32.MinValue
		m_fileName = String.Empty
		m_fileSize = Int64.MinValue
	End Sub

	Public ReadOnly Property FileId() As Int32
		Get
			Return m_fileId
		End Get
	End Property
	Protected m_fileId As Int32

	Public Property FileProductId() As Int32
		Get
			Return m_fileProductId
		End Get
		Set(ByVal val As Int32)
			m_fileProductId = val
		End Set
	End Property
	Protected m_fileProductId As Int32

	Public Property FileName() As String
		Get
			Return m_fileName
		End Get
		Set(ByVal val As String)
			m_fileName = val
		End Set
	End Property
	Protected m_fileName As String

	Public Property FileSize() As Int64
		Get
			Return m_fileSize
		End Get
		Set(ByVal val As Int64)
			m_fileSize = val
		End Set
	End Property
	Protected m_fileSize As Int64

	' Encapsulated Column References (For Easy Access and Trouble-Free Refactoring)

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
	''' Orders by FileName with String.CompareTo, which compares culture-sensitively; SetCache's
	''' sort uses this order.
	''' </summary>
	Public Function CompareTo(ByVal other As CFile) As Int32 Implements IComparable(Of CFile).CompareTo
		Return FileName.CompareTo(other.FileName)
	End Function
	''' <summary>
	''' Tells the base class to leave FileId out of insert statements.
	''' </summary>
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
			Return m_fileId
		End Get
		Set(ByVal val As Object)
			' CInt converts whatever numeric type the key comes back as; a value outside Int32
			' range throws an OverflowException.
			m_fileId = CInt(val)
		End Set
	End Property

	Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
		' Builds each list item from a DataRow; the IDataReader overload below does the same with
		' a reader.
		Return New CFile(DataSrc, row)
	End Function

	Protected Overrides Function MakeFrom(ByVal dr As IDataReader) As CBase
		Return New CFile(Me.DataSrc, dr)
	End Function

	Protected Overrides Function MakeList() As IList
	  ' Supplies a typed list to the base class, which the DirectCast calls in the wrappers below
	  ' rely on.
	  Return New CFileList
	End Function

	Protected Overrides Function MakeList(ByVal capacity As Int32) As IList
	  Return New CFileList(capacity)
	End Function


  Protected Overrides Sub ReadColumns(ByVal dr As IDataReader)
  	' ORDER_BY_COLS doubles as the FileName column name here and in ColumnNameValues and
  	' ToXml_Autogenerated, so changing the sort constant also changes which column is read and
  	' written.
  	m_fileId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
  	m_fileProductId = CAdoData.GetInt(dr, "FileProductId")
  	m_fileName = CAdoData.GetStr(dr, ORDER_BY_COLS)
  	m_fileSize = CAdoData.GetLong(dr, "FileSize")
  End Sub

  Protected Overrides Sub ReadColumns(ByVal dr As DataRow)
  	m_fileId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
  	m_fileProductId = CAdoData.GetInt(dr, "FileProductId")
  	m_fileName = CAdoData.GetStr(dr, ORDER_BY_COLS)
  	m_fileSize = CAdoData.GetLong(dr, "FileSize")
  End Sub

  Protected Overrides Function ColumnNameValues() As CNameValueList
  	Dim retVal As New CNameValueList
  	' Each field passes through NullVal before it becomes a column value for the base class to
  	' write.
  	retVal.Add( PRIMARY_KEY_NAME, NullVal(m_fileId) )
  	retVal.Add( "FileProductId", NullVal(m_fileProductId) )
  	retVal.Add( ORDER_BY_COLS, NullVal(m_fileName) )
  	retVal.Add( "FileSize", NullVal(m_fileSize) )
  	Return retVal
  End Function

	' Generic Methods (Encapsulating Complex Types) ----------------------------------------------------------------

	Public Shadows Function SelectAll() As CFileList 
		' Each wrapper below passes its arguments to the base method unchanged and only casts the
		' returned list to CFileList.
		Return DirectCast(MyBase.SelectAll(), CFileList)
	End Function
	Public Shadows Function SelectAll(orderBy As String) As CFileList
		Return DirectCast(MyBase.SelectAll(orderBy), CFileList)
	End Function
	Protected Shadows Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CFileList
		Return DirectCast(MyBase.SelectWhere(colName, sign, colValue), CFileList)
	End Function
	Protected Shadows Function SelectWhere(ByVal where As CCriteria) As CFileList
		Return DirectCast(MyBase.SelectWhere(where), CFileList)
	End Function

		Protected Shadows Function SelectWhere(where As CCriteriaList) As CFileList
			Return DirectCast(MyBase.SelectWhere(where), CFileList)
		End Function
		Protected Shadows Function SelectWhere(where As CCriteriaList, tableNameOrJoinExpression As String) As CFileList
			' Falls back to this type's default ordering by file name when no order is given.
			Return DirectCast(MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns), CFileList)
		End Function
		Protected Shadows Function SelectWhere(where As CCriteriaList, tableNameOrJoinExpression As String, orderBy As String) As CFileList
			Return DirectCast(MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy), CFileList)
		End Function
	<Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")>
	Protected Shadows Function SelectWhere(ByVal unsafeWhereClause As String) As CFileList
		Return DirectCast(MyBase.SelectWhere(unsafeWhereClause), CFileList)
	End Function

	' Select By [Primary-Key]
	Protected Shadows Function SelectById(ByVal fileId As Int32) As CFileList
		' The single id is wrapped in an object array for the base SelectById.
		Return DirectCast(MyBase.SelectById( New Object() {fileId}), CFileList)
	End Function

	Protected Shadows Function SelectByIds(ByVal ids As List(Of Int32)) As CFileList
		Return DirectCast(MyBase.SelectByIds(ids), CFileList)
	End Function

	' Generic Methods (Ease-Of-Use without the need for Casting) ----------------------------------------------------------------

	Public Shadows Function SelectAll(ByVal pi As CPagingInfo) As CFileList
		Return DirectCast(MyBase.SelectAll(pi), CFileList)
	End Function
	Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CFileList
		Return DirectCast(MyBase.SelectWhere(pi, colName, sign, colValue), CFileList)
	End Function
	Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteria) As CFileList
		Return DirectCast(MyBase.SelectWhere(pi, criteria), CFileList)
	End Function

		Protected Shadows Function SelectWhere(pi As CPagingInfo, criteria As CCriteriaList) As CFileList
			Return DirectCast(MyBase.SelectWhere(pi, criteria), CFileList)
		End Function
		Protected Shadows Function SelectWhere(pi As CPagingInfo, criteria As CCriteriaList, tableViewOrJoinExpr As String) As CFileList
			Return DirectCast(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CFileList)
		End Function
	' Select By [Primary-Key] (PAGED)
	Protected Shadows Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As List(Of Int32)) As CFileList
		Return DirectCast(MyBase.SelectByIds(pi, ids), CFileList)
	End Function

	' Generic Transaction Methods (Ease-Of-Use without the need for Casting) ----------------------------------------------------------------

	Friend Shadows Function SelectAll(ByVal tx As IDbTransaction) As CFileList
		Return DirectCast(MyBase.SelectAll(tx), CFileList)
	End Function

	Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CFileList
		Return DirectCast(MyBase.SelectWhere(columnName, columnValue, tx), CFileList)
	End Function

	Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CFileList
		Return DirectCast(MyBase.SelectWhere(columnName, sign, columnValue, tx), CFileList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As CCriteria, ByVal tx As IDbTransaction) As CFileList
		Return DirectCast(MyBase.SelectWhere(criteria, tx), CFileList)
	End Function

		Friend Shadows Function SelectWhere(criteria As CCriteriaList, tx As IDbTransaction) As CFileList
			Return DirectCast(MyBase.SelectWhere(criteria, tx), CFileList)
		End Function
		Friend Shadows Function SelectWhere(criteria As CCriteriaList, tableOrJoin As String, tx As IDbTransaction) As CFileList
			Return DirectCast(MyBase.SelectWhere(criteria, tableOrJoin, tx), CFileList)
		End Function
		Friend Shadows Function SelectWhere(criteria As CCriteriaList, tableOrJoin As String, orderBy As String, tx As IDbTransaction) As CFileList
			Return DirectCast(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CFileList)
		End Function
	Friend Shadows Function SelectById(ByVal fileId As Int32, ByVal tx As IDbTransaction) As CFileList
		' Here the transaction is passed in the same object array as the id.
		Return DirectCast(MyBase.SelectById( New Object() {fileId, tx}), CFileList)
	End Function

	Friend Shadows Function SelectByIds(ByVal ids As List(Of Int32), ByVal tx As IDbTransaction) As CFileList
		Return DirectCast(MyBase.SelectByIds(ids, tx), CFileList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As IDbTransaction) As CFileList
		' Stored-procedure, DataSet, reader and compressed-byte overloads all build the list
		' through the base MakeList and cast it.
		Return DirectCast(MyBase.MakeList(storedProcName, txOrNull), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, ByVal txOrNull As IDbTransaction) As CFileList
		Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, ByVal txOrNull As IDbTransaction) As CFileList
		Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), ByVal txOrNull As IDbTransaction) As CFileList
		Return DirectCast(MyBase.MakeList(storedProcName, params, txOrNull), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Int32, ByVal txOrNull As IDbTransaction) As CFileList
		Return DirectCast(MyBase.MakeList(storedProcName, param1, txOrNull), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As IDbTransaction) As CFileList
		Return DirectCast(MyBase.MakeList(storedProcName, param1, txOrNull), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal ds As DataSet) As CFileList
		Return DirectCast(MyBase.MakeList(ds), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal dt As DataTable) As CFileList
		Return DirectCast(MyBase.MakeList(dt), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal rows As DataRowCollection) As CFileList
		Return DirectCast(MyBase.MakeList(rows), CFileList)
	End Function
	Protected Overloads Function MakeList(ByVal dr As IDataReader) As CFileList
		Return DirectCast(MyBase.MakeList(dr), CFileList)
	End Function

	Protected Overloads Function MakeList(ByVal drOrDs As Object) As CFileList
		Return DirectCast(MyBase.MakeList(drOrDs), CFileList)
	End Function

	Protected Overloads Function MakeList(ByVal gzip() As Byte) As CFileList
		Return DirectCast(MyBase.MakeList(gzip), CFileList)
	End Function

	' Select By [ProductId]
	Protected Function SelectByProductId(ByVal fileProductId As Int32) As CFileList
		' Filters on the FileProductId column; the paged, count and transactional versions below
		' use the same criteria.
		Return SelectWhere( New CCriteriaList( "FileProductId", fileProductId) )
	End Function

	Protected Function SelectByProductId(ByVal pi As CPagingInfo, ByVal fileProductId As Int32) As CFileList
		Return SelectWhere(pi, New CCriteriaList( "FileProductId", fileProductId ) )
	End Function
	Protected Function SelectCountByProductId(ByVal fileProductId As Int32) As Int32
		Return Me.SelectCount( New CCriteriaList( "FileProductId", fileProductId ) )
	End Function

	Friend Function SelectByProductId(ByVal fileProductId As Int32, ByVal tx As IDbTransaction) As CFileList
		Return SelectWhere( New CCriteriaList( "FileProductId", fileProductId ), tx)
	End Function

	' Cache Interface

	Public Shared Property Cache() As CFileList
		Get
			' Fast path reads without locking; most calls end here once the cache is loaded.
			Dim value As CFileList = DirectCast(CCache.Get(CACHE_KEY), CFileList)
			If Not IsNothing(value) Then Return value
			SyncLock CACHE_KEY
				' Re-reads inside the lock so that when several threads miss together, only the
				' first one loads from the database.
				value = DirectCast(CCache.Get(CACHE_KEY), CFileList)
				If IsNothing(value) Then
					value = LoadCache()
					' Stores through the setter so the freshly loaded list is sorted before anyone
					' sees it.
					CFile.Cache = value		' Set
				End If
			End SyncLock
			Return value
		End Get
		Set(ByVal value As CFileList)
			SetCache(value)
		End Set
	End Property

	Protected Overrides Sub CacheDelete()
		' When the cache has not been loaded there is nothing to remove; the next read of Cache
		' loads fresh data.
		If CacheIsNull Then Return
		SyncLock CACHE_KEY
			' Works on a copy and swaps it in with SetCache, so readers already holding the old
			' list are not affected.
			Dim value As New CFileList(CFile.Cache)
			Dim originalCount As Int32 = value.Count
			value.Remove(Me)
			' An unchanged count means Me was not in the list as an object, for example when it
			' was loaded separately; the entry is then removed by id. With 10 items, Remove(Me)
			' leaving 10 triggers the id-based removal.
			If originalCount = value.Count Then
				value.Remove( CacheGetById(value) )
			End If
			SetCache(value)
		End SyncLock
	End Sub

	Protected Overrides Sub CacheInsert()
		If CacheIsNull Then Return
		SyncLock CACHE_KEY
			Dim value As New CFileList(CFile.Cache)
			' Adding then calling SetCache puts the new file at its place in file-name order.
			value.Add(Me)
			SetCache(value)
		End SyncLock
	End Sub

	Protected Overrides Sub CacheUpdate()
		If CacheIsNull Then Return
		SyncLock CACHE_KEY
			Dim value As New CFileList(CFile.Cache)
			' When this instance is already cached its fields were changed in place, so only the
			' re-sort in SetCache is needed. Otherwise the stale entry with the same id is
			' replaced by this instance.
			If Not value.Contains(Me) Then
				value.Remove( CacheGetById(value) )
				value.Add(Me)
			End If
			SetCache(value)
		End SyncLock
	End Sub

	Protected Overrides Sub CacheClear()
		' Stores Nothing, so CacheIsNull turns true and the next read of Cache reloads from the
		' database.
		CFile.Cache = Nothing
	End Sub

	Public Shared ReadOnly Property CacheIsNull() As Boolean
		Get
			' Checks the store directly, so testing for a loaded cache does not itself trigger a
			' load.
			Return IsNothing( CCache.Get(CACHE_KEY) )
		End Get
	End Property

	Protected Overrides Sub ToXml_Autogenerated(ByVal w As XmlWriter)
		' Writes the four fields as XML elements named after their columns, in table order.
		Me.Store(w, PRIMARY_KEY_NAME, FileId)
		Me.Store(w, "FileProductId", FileProductId)
		Me.Store(w, ORDER_BY_COLS, FileName)
		Me.Store(w, "FileSize", FileSize)
	End Sub

		Protected Overrides Function OriginalState(txOrNull As IDbTransaction) As CBaseDynamicAudited
			' Loads the stored version of this record by id, inside the caller's transaction when
			' one is given, for the base class to compare against the current values.
			Return New CFile(Me.DataSrc, Me.FileId, txOrNull)
		End Function

End Class
