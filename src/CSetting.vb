' Maps rows of the tblMcm_Settings table to typed setting objects. Columns are read in
' ReadColumns, written back through ColumnNameValues and written as XML by ToXml_Autogenerated,
' while the base class drives selects, saves and audits. Each setting keeps its value in either
' SettingInteger or SettingString, chosen by its type id, and the Value property turns that slot
' into display text. A shared list of all settings lives in CCache under CACHE_KEY: the Cache
' getter loads it lazily, and CacheInsert, CacheUpdate and CacheDelete rebuild it, edit it and
' store it back sorted. Most Select and MakeList overloads only cast the base results to
' CSettingList.
Imports System.Data
Imports System.Web
Imports System.Xml.Serialization
Imports System.Xml
Imports Framework
Imports SchemaAudit
''' <summary>
''' CompareTo orders by sort order, then by name, and SetCache's Sort uses it, so the cached list
''' follows the same order as ORDER_BY_COLS.
''' </summary>
<Serializable(), CLSCompliant(True)>
Public Class CSetting
    Inherits SchemaAudit.CBaseDynamicAudited
    Implements IComparable(Of CSetting)

#Region "Members"

    Protected m_settingId As Integer
    ''' <summary>
    ''' Holds the ESettingType value as a byte; TypeId converts between the two views.
    ''' </summary>
    Protected m_settingTypeId As Byte
    Protected m_settingName As String
    ''' <summary>
    ''' Shared value slot: the number for Integer settings, the product id for ProductId settings,
    ''' and 1 or 0 for Boolean settings, with Int32.MinValue meaning no value.
    ''' </summary>
    Protected m_settingInteger As Integer
    ''' <summary>
    ''' Content slot for Text, Html and Image settings.
    ''' </summary>
    Protected m_settingString As String
    ''' <summary>
    ''' First key in both CompareTo and ORDER_BY_COLS.
    ''' </summary>
    Protected m_settingSortOrder As Integer

#End Region

#Region "Const"

    Public Const TABLE_NAME As String = "tblMcm_Settings"
    ' this is the name of the default view, you can change it to whatever you want
    Public Const VIEW_NAME As String = ""

    ''' <summary>
    ''' Same two keys that CompareTo uses, so rows ordered by the database match the in-memory sort.
    ''' </summary>
    Public Const ORDER_BY_COLS As String = "SettingSortOrder, SettingName"

    Public Const SORTING_COLUMN As String = "SettingSortOrder"

    Public Const PRIMARY_KEY_NAME As String = "SettingId"

    ''' <summary>
    ''' The type name serves as the CCache key and as the SyncLock object for every cache edit;
    ''' because it is Shared, all instances use one cache entry.
    ''' </summary>
    Friend Shared CACHE_KEY As String = GetType(CSetting).ToString()

#End Region

#Region "Construction and Destruction"

    ''' <summary>
    ''' LoadCache creates a throwaway instance with this constructor only so that it can call
    ''' SelectAll.
    ''' </summary>
    Public Sub New()
        ' do not put ANY code in here. no assignments, no nothing.
    End Sub

    Public Sub New(ByVal dataSrc As CDataSrc)
        MyBase.New(dataSrc)
    End Sub

    Protected Friend Sub New(ByVal settingId As Integer)
        MyBase.New(settingId)
    End Sub

    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal settingId As Integer)
        MyBase.New(dataSrc, settingId)
    End Sub

    ''' <summary>
    ''' OriginalState builds its instance through this overload, passing the current SettingId and
    ''' transaction.
    ''' </summary>
    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal settingId As Integer, ByVal txOrNull As IDbTransaction)
        MyBase.New(dataSrc, settingId, txOrNull)
    End Sub

    ''' <summary>
    ''' Replaces the Int32.MinValue sort order set by InitValues_Auto with 0, so a fresh setting's
    ''' sort order is 0 rather than the no-value marker.
    ''' </summary>
    Protected Overrides Sub InitValues_Custom()
        ' note: we do not initValues_auto() here because this gets called by parent New()
        ' so it has already been called
        m_settingSortOrder = 0
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Data source handed back when the base asks for a default, which is CDataSrc.Default.
    ''' </summary>
    Protected Overrides Function DefaultDataSrc() As CDataSrc
        Return CDataSrc.Default
    End Function

    ''' <summary>
    ''' Enum view of SettingTypeId; Value switches on it to decide which slot holds the data.
    ''' </summary>
    Public Property TypeId As ESettingType
        Get
            Return SettingTypeId
        End Get
        Set(value As ESettingType)
            SettingTypeId = value
        End Set
    End Property

    Public Property SettingBoolean() As Boolean
        Get
            ' An unset boolean reads as False here, while the setter always writes 1 or 0 through
            ' the nullable view.
            If SettingBooleanNullable Is Nothing Then Return False
            Return SettingBooleanNullable
        End Get
        Set(Value As Boolean)
            SettingBooleanNullable = Value
        End Set
    End Property

    Public Property SettingBooleanNullable() As Boolean?
        Get
            ' Int32.MinValue in SettingInteger is the no-value marker, shared with Integer
            ' settings; any stored number other than 1 reads as False, so 0 or 2 give False and 1
            ' gives True.
            If SettingInteger = Int32.MinValue Then Return Nothing

            Return SettingInteger = 1
        End Get
        Set(Value As Boolean?)
            If Value Is Nothing Then
                ' Storing the marker makes the getter return Nothing again, and Value then shows
                ' an empty string.
                SettingInteger = Int32.MinValue

            Else
                ' True becomes 1 and False becomes 0, the only two values the getter tells apart.
                SettingInteger = IIf(Value, 1, 0)

            End If

        End Set
    End Property

    ''' <summary>
    ''' Builds display text from whichever slot the setting's type uses, substitutes a message when
    ''' that slot is empty, and throws for a type id that has no case.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            Select Case TypeId
                Case ESettingType.Text
                    If String.IsNullOrEmpty(SettingString) Then
                        Return "No text!"
                    Else
                        ' The text is cut with CUtilities.Truncate at 60 and then HTML-encoded, so
                        ' any markup in it is shown literally instead of being rendered.
                        Return HttpUtility.HtmlEncode(CUtilities.Truncate(SettingString, 60))
                    End If
                Case ESettingType.Html
                    If String.IsNullOrEmpty(SettingString) Then
                        Return "No html!"
                    Else
                        ' Html settings are encoded too, so a listing shows the raw markup as
                        ' text.
                        Return HttpUtility.HtmlEncode(CUtilities.Truncate(SettingString, 60))
                    End If
                Case ESettingType.Image
                    If String.IsNullOrEmpty(SettingString) Then
                        Return "No Image!"
                    Else
                        ' Image strings are returned as stored, with no encoding or truncation.
                        Return SettingString
                    End If
                Case ESettingType.ProductId
                    ' The product id is kept in SettingInteger and resolved through the CProduct
                    ' cache; when the lookup returns Nothing, the message is shown instead.
                    Dim product = CProduct.Cache.GetById(SettingInteger)
                    If IsNothing(product) Then
                        Return "No product selected!"
                    Else
                        Return product.ProductNameAndContents
                    End If
                Case ESettingType.Integer
                    ' Int32.MinValue marks a missing number; any other value, including 0 and
                    ' negatives, is formatted with CTextbox.SetNumber.
                    If Int32.MinValue = SettingInteger Then
                        Return "No number entered!"
                    Else
                        Return CTextbox.SetNumber(SettingInteger)
                    End If
                Case ESettingType.Boolean
                    ' An unset boolean shows an empty string; a stored 1 shows Yes and any other
                    ' stored number shows No.
                    If SettingBooleanNullable Is Nothing Then
                        Return String.Empty
                    Else
                        Return IIf(SettingBoolean, "Yes", "No")
                    End If
                Case Else
                    ' The message carries the numeric id, so a stored byte of 9 with no matching
                    ' case gives "Unhandled ESettingType: 9".
                    Throw New Exception("Unhandled ESettingType: " & CInt(TypeId))
            End Select

        End Get
    End Property

#End Region

#Region "Cache Initilization"

    ''' <summary>
    ''' Reads every row through the instance SelectAll; the Cache getter stores the result on first
    ''' use.
    ''' </summary>
    Private Shared Function LoadCache() As CSettingList
        Return (New CSetting).SelectAll()
    End Function

    Private Shared Sub SetCache(value As CSettingList)
        ' Sorting before storing keeps the cached list in CompareTo order; CacheClear passes
        ' Nothing through here, which is stored without sorting.
        If Not IsNothing(value) Then value.Sort()
        CCache.Set(CACHE_KEY, value)
    End Sub

#End Region

#Region "Cache Load"

    ''' <summary>
    ''' Finds this setting's cached entry by SettingId rather than by equality, for when the cached
    ''' copy differs from Me in its other fields.
    ''' </summary>
    Private Function CacheGetById(ByVal list As CSettingList) As CSetting
        Return list.GetById(SettingId)

    End Function

#End Region

#Region "Cloning"

    ''' <summary>
    ''' The copy keeps the original SettingId, and Save runs against the target data source, inside
    ''' txOrNull when one is given.
    ''' </summary>
    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CSetting
        Dim newCSetting As New CSetting(Me, target)
        newCSetting.Save(txOrNull)
        Return newCSetting

    End Function

#End Region

#Region "Serialization"

    Protected Overrides Sub ToXml_Custom(ByVal w As XmlWriter)
        ' this method is called by ToXml() before anything is done
        ' this has no purpose being here in the parent class
        ' but it is useful in the child classes

        ' NOTE: if you use this for child properties, be sure to write them out using custom XML
        ' tags because multiple objects will be writing to the same fields and members may not 
        ' be uniquely named across the inheritance hierarchy


    End Sub

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Writes the fields directly, bypassing the SettingId setter, which could otherwise issue an
    ''' UPDATE against the data source and clear the cache.
    ''' </summary>
    Public Sub New(ByVal original As CSetting, ByVal target As CDataSrc)

        m_dataSrc = target
        m_settingId = original.SettingId
        m_settingTypeId = original.SettingTypeId
        m_settingName = original.SettingName
        m_settingInteger = original.SettingInteger
        m_settingString = original.SettingString
        m_settingSortOrder = original.SettingSortOrder

    End Sub

    ''' <summary>
    ''' MakeFrom calls these two constructors to build each list item from a reader or from a
    ''' DataRow.
    ''' </summary>
    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
        MyBase.New(dataSrc, dr)
    End Sub
    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
        MyBase.New(dataSrc, dr)
    End Sub

    ''' <summary>
    ''' Int32.MinValue is the no-value marker for the integer fields, and SettingBooleanNullable and
    ''' Value test for it.
    ''' </summary>
    Protected Overrides Sub InitValues_Auto()
        m_settingId = Int32.MinValue
        m_settingTypeId = 0
        m_settingName = String.Empty
        m_settingInteger = Int32.MinValue
        m_settingString = String.Empty
        m_settingSortOrder = Int32.MinValue

    End Sub

#End Region

#Region "Accessor methods"

    Public Property SettingId() As Integer
        Get
            Return m_settingId
        End Get
        Set(ByVal Value As Integer)
            ' For a saved object, changing the id rewrites the key column in place and then drops
            ' the whole cache; changing 5 to 7 updates the row where SettingId = 5 so that it
            ' holds 7. While an insert is pending, or when the value is unchanged, only the field
            ' changes.
            If Not (m_insertPending OrElse m_settingId = Value) Then
                DataSrc.Update(New CNameValueList(PRIMARY_KEY_NAME, Value), New CWhere(TABLE_NAME, New CCriteria(PRIMARY_KEY_NAME, m_settingId), Nothing))
                ' need to remove object from the cache because the cache uses primary key in its hashcode
                ' if the primary key changes then a new object should be created and cached
                CacheClear()
            End If
            m_settingId = Value

        End Set
    End Property

    Public Property SettingTypeId() As Byte
        Get
            Return m_settingTypeId
        End Get
        Set(ByVal Value As Byte)
            m_settingTypeId = Value
        End Set
    End Property

    Public Property SettingName() As String
        Get
            Return m_settingName
        End Get
        Set(ByVal Value As String)
            m_settingName = Value
        End Set
    End Property

    Public Property SettingInteger() As Integer
        Get
            Return m_settingInteger
        End Get
        Set(ByVal Value As Integer)
            m_settingInteger = Value
        End Set
    End Property

    Public Property SettingString() As String
        Get
            Return m_settingString
        End Get
        Set(ByVal Value As String)
            m_settingString = Value
        End Set
    End Property

    Public Property SettingSortOrder() As Integer
        Get
            Return m_settingSortOrder
        End Get
        Set(ByVal Value As Integer)
            m_settingSortOrder = Value
        End Set
    End Property

#End Region

#Region "Persistance methods"

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return TABLE_NAME
        End Get
    End Property

    ''' <summary>
    ''' Default order for the base selects, and passed explicitly by the SelectWhere overload that
    ''' takes no orderBy.
    ''' </summary>
    Protected Overrides ReadOnly Property OrderByColumns As String
        Get
            Return ORDER_BY_COLS
        End Get
    End Property

    ''' <summary>
    ''' Orders by SettingSortOrder, then by SettingName using String.CompareTo, so (1,"B") comes
    ''' before (2,"A") and (1,"A") before (1,"B"); other must not be Nothing, since its properties
    ''' are read directly.
    ''' </summary>
    Public Function CompareTo(ByVal other As CSetting) As Integer Implements System.IComparable(Of CSetting).CompareTo
        Dim result As Integer = SettingSortOrder.CompareTo(other.SettingSortOrder)
        If 0 = result Then result = SettingName.CompareTo(other.SettingName)

        Return result
    End Function

    ''' <summary>
    ''' Returning True marks the primary key as a value this class supplies, which matches
    ''' ColumnNameValues listing SettingId alongside the other columns.
    ''' </summary>
    Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property PrimaryKeyName() As String
        Get
            Return PRIMARY_KEY_NAME
        End Get
    End Property

    ''' <summary>
    ''' Unlike the SettingId property, this setter writes the field directly, so no UPDATE or cache
    ''' clear happens; the Object value is converted to Integer implicitly.
    ''' </summary>
    Protected Overrides Property PrimaryKeyValue() As Object
        Get
            Return m_settingId
        End Get
        Set(ByVal Value As Object)
            m_settingId = Value
        End Set
    End Property

    ''' <summary>
    ''' The new item shares this instance's data source.
    ''' </summary>
    Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
        Return New CSetting(Me.DataSrc, row)
    End Function

    Protected Overrides Function MakeFrom(ByVal dr As IDataReader) As CBase
        Return New CSetting(Me.DataSrc, dr)
    End Function

    ''' <summary>
    ''' The base builds its collections through these factories, which is why the Select and
    ''' MakeList wrappers can cast their results to CSettingList.
    ''' </summary>
    Protected Overrides Function MakeList() As System.Collections.IList
        Return New CSettingList()
    End Function

    Protected Overrides Function MakeList(ByVal capacity As Integer) As System.Collections.IList
        Return New CSettingList(capacity)
    End Function

    ''' <summary>
    ''' Both overloads read the same six columns, one from a live reader and one from a DataRow; the
    ''' names must match ColumnNameValues and ToXml_Autogenerated.
    ''' </summary>
    Protected Overrides Sub ReadColumns(ByVal dr As IDataReader)
        m_settingId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
        m_settingTypeId = CAdoData.GetByte(dr, "SettingTypeId")
        m_settingName = CAdoData.GetStr(dr, "SettingName")
        m_settingInteger = CAdoData.GetInt(dr, "SettingInteger")
        m_settingString = CAdoData.GetStr(dr, "SettingString")
        m_settingSortOrder = CAdoData.GetInt(dr, SORTING_COLUMN)

    End Sub
    Protected Overrides Sub ReadColumns(ByVal dr As DataRow)
        m_settingId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
        m_settingTypeId = CAdoData.GetByte(dr, "SettingTypeId")
        m_settingName = CAdoData.GetStr(dr, "SettingName")
        m_settingInteger = CAdoData.GetInt(dr, "SettingInteger")
        m_settingString = CAdoData.GetStr(dr, "SettingString")
        m_settingSortOrder = CAdoData.GetInt(dr, SORTING_COLUMN)

    End Sub

    ''' <summary>
    ''' Every column, including the key, passes through CBaseCommon.NullVal before it is sent to the
    ''' data source.
    ''' </summary>
    Protected Overrides Function ColumnNameValues() As CNameValueList
        Dim list As New CNameValueList
        list.Add(PRIMARY_KEY_NAME, CBaseCommon.NullVal(m_settingId))
        list.Add("SettingTypeId", CBaseCommon.NullVal(m_settingTypeId))
        list.Add("SettingName", CBaseCommon.NullVal(m_settingName))
        list.Add("SettingInteger", CBaseCommon.NullVal(m_settingInteger))
        list.Add("SettingString", CBaseCommon.NullVal(m_settingString))
        list.Add(SORTING_COLUMN, CBaseCommon.NullVal(m_settingSortOrder))

        Return list

    End Function

#End Region

#Region "Select Methods"

    ' this is a good method to expose for quickly selecting for debugging. 
    ' you'll notice that the other select methods are protected, i would suggest keep them protected
    ' and use stored procedures, base.MakeList(), or base.GetData() for a more performant use if necessary
    Public Shadows Function SelectAll() As CSettingList
        ' The CType cast depends on the base building its lists through MakeList, which returns
        ' CSettingList.
        Return CType(MyBase.SelectAll(), CSettingList)
    End Function

    Public Shadows Function SelectAll(ByVal orderBy As String) As CSettingList
        Return CType(MyBase.SelectAll(orderBy), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CSettingList
        Return CType(MyBase.SelectWhere(colName, sign, colValue), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal where As CCriteria) As CSettingList
        Return CType(MyBase.SelectWhere(where), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal where As CCriteriaList) As CSettingList
        Return CType(MyBase.SelectWhere(where), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String) As CSettingList
        ' This passes OrderByColumns explicitly, so results come back ordered by sort order and
        ' then by name.
        Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, OrderByColumns), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal where As CCriteriaList, ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As CSettingList
        Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy), CSettingList)
    End Function

    <Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")>
    Protected Shadows Function SelectWhere(ByVal unsafeWhereClause As String) As CSettingList
        Return CType(MyBase.SelectWhere(unsafeWhereClause), CSettingList)
    End Function

    Protected Shadows Function SelectById(ByVal settingId As Integer) As CSettingList
        ' The id is wrapped in an Object array to fit the base's key-values signature.
        Return CType(MyBase.SelectById(New Object() {settingId}), CSettingList)
    End Function

    Protected Overloads Function SelectByIds(ByVal ids As System.Collections.Generic.List(Of Integer)) As CSettingList
        Return CType(MyBase.SelectByIds(ids), CSettingList)

    End Function

#Region "Paging"

    Public Shadows Function SelectAll(ByVal pi As CPagingInfo) As CSettingList
        Return CType(MyBase.SelectAll(pi), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As CSettingList
        Return CType(MyBase.SelectWhere(pi, colName, sign, colValue), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteria) As CSettingList
        Return CType(MyBase.SelectWhere(pi, criteria), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList) As CSettingList
        Return CType(MyBase.SelectWhere(pi, criteria), CSettingList)
    End Function

    Protected Shadows Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, ByVal tableViewOrJoinExpr As String) As CSettingList
        Return CType(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CSettingList)
    End Function

    Protected Overloads Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As System.Collections.Generic.List(Of Integer)) As CSettingList
        Return CType(MyBase.SelectByIds(pi, ids), CSettingList)

    End Function

#End Region

#Region "Transaction Select Methods"

    Friend Shadows Function SelectAll(ByVal tx As IDbTransaction) As CSettingList
        Return CType(MyBase.SelectAll(tx), CSettingList)
    End Function

    Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CSettingList
        Return CType(MyBase.SelectWhere(columnName, columnValue, tx), CSettingList)
    End Function

    Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object, ByVal tx As IDbTransaction) As CSettingList
        Return CType(MyBase.SelectWhere(columnName, sign, columnValue, tx), CSettingList)
    End Function

    Friend Shadows Function SelectWhere(ByVal criteria As CCriteria, ByVal tx As IDbTransaction) As CSettingList
        Return CType(MyBase.SelectWhere(criteria, tx), CSettingList)
    End Function

    Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tx As IDbTransaction) As CSettingList
        Return CType(MyBase.SelectWhere(criteria, tx), CSettingList)
    End Function

    Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal tx As IDbTransaction) As CSettingList
        Return CType(MyBase.SelectWhere(criteria, tableOrJoin, tx), CSettingList)
    End Function

    Friend Shadows Function SelectWhere(ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As CSettingList
        Return CType(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CSettingList)
    End Function

    Friend Shadows Function SelectById(ByVal settingId As Integer, ByVal tx As IDbTransaction) As CSettingList
        ' The transaction goes into the same array as the id, so the base receives {settingId, tx}
        ' as its argument.
        Return CType(MyBase.SelectById(New Object() {settingId, tx}), CSettingList)
    End Function

    Friend Overloads Function SelectByIds(ByVal ids As System.Collections.Generic.List(Of Integer), ByVal tx As IDbTransaction) As CSettingList
        Return CType(MyBase.SelectByIds(ids, tx), CSettingList)

    End Function

#End Region

#Region "MakeList Methods"

    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As IDbTransaction) As CSettingList
        Return CType(MyBase.MakeList(storedProcName, txOrNull), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, ByVal txOrNull As IDbTransaction) As CSettingList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, ByVal txOrNull As IDbTransaction) As CSettingList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), ByVal txOrNull As IDbTransaction) As CSettingList
        Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Integer, ByVal txOrNull As IDbTransaction) As CSettingList
        Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As IDbTransaction) As CSettingList
        Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal ds As DataSet) As CSettingList
        Return CType(MyBase.MakeList(ds), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal dt As DataTable) As CSettingList
        Return CType(MyBase.MakeList(dt), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal rows As DataRowCollection) As CSettingList
        Return CType(MyBase.MakeList(rows), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal dr As IDataReader) As CSettingList
        Return CType(MyBase.MakeList(dr), CSettingList)
    End Function

    Protected Overloads Function MakeList(drOrDs As Object) As CSettingList
        Return CType(MyBase.MakeList(drOrDs), CSettingList)
    End Function

    Protected Overloads Function MakeList(ByVal gzip() As Byte) As CSettingList
        ' Rebuilds a list from a gzip byte array through the base.
        Return CType(MyBase.MakeList(gzip), CSettingList)
    End Function

#End Region

#Region "Index Select Methods"


    Protected Function SelectByTypeId(ByVal settingTypeId As Byte) As CSettingList
        ' Returns the settings of one type; for example, settingTypeId 3 yields only rows whose
        ' SettingTypeId column is 3, ordered by OrderByColumns.
        Return SelectWhere(New CCriteriaList("SettingTypeId", settingTypeId))

    End Function

    Protected Function SelectByTypeId(ByVal pi As CPagingInfo, ByVal settingTypeId As Byte) As CSettingList
        Return SelectWhere(pi, New CCriteriaList("SettingTypeId", settingTypeId))

    End Function

    Protected Function SelectCountByTypeId(ByVal settingTypeId As Byte) As Integer
        ' Counts the matching rows without building any objects.
        Return MyBase.SelectCount(New CCriteriaList("SettingTypeId", settingTypeId))

    End Function

    Friend Function SelectByTypeId(ByVal settingTypeId As Byte, ByVal tx As IDbTransaction) As CSettingList
        Return SelectWhere(New CCriteriaList("SettingTypeId", settingTypeId), tx)

    End Function
#End Region

#End Region

#Region "Cache methods"

    ' because we are a dynamic class, we override all cache methods so that we do not corrupt
    ' our cache because we have failed to cache all instance variables

    ''' <summary>
    ''' Typed list of every object in the cache.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property Cache() As CSettingList
        Get
            ' Double-checked loading: the first read takes no lock, and only on a miss does it
            ' lock and read again, so concurrent first readers run LoadCache once. The loaded list
            ' goes through the setter, and so through SetCache's sort, before it is returned.
            Dim result As CSettingList = CType(CCache.Get(CACHE_KEY), CSettingList)
            If IsNothing(result) Then
                SyncLock CACHE_KEY
                    result = CType(CCache.Get(CACHE_KEY), CSettingList)
                    If IsNothing(result) Then
                        result = LoadCache()
                        CSetting.Cache = result

                    End If

                End SyncLock

            End If
            Return result

        End Get
        Set(value As CSettingList)
            SetCache(value)
        End Set

    End Property

    Protected Overrides Sub CacheDelete()
        ' With no cached list there is nothing to keep in step; the next Cache read loads fresh
        ' data from the database.
        If CacheIsNull Then Exit Sub

        SyncLock CACHE_KEY
            Dim list As New CSettingList(Cache)
            Dim beforeCount As Integer = list.Count
            ' Removal first uses the list's equality test; if the count is unchanged, it falls
            ' back to the entry with the same SettingId, such as a cached copy whose name differs
            ' from Me.
            list.Remove(Me)

            ' if not removed, then try to remove by primary key hash
            If beforeCount = list.Count Then list.Remove(CacheGetById(list))

            ' SetCache sorts the edited list again before storing it.
            SetCache(list)

        End SyncLock

    End Sub

    Protected Overrides Sub CacheInsert()
        If CacheIsNull Then Exit Sub

        SyncLock CACHE_KEY
            Dim list As New CSettingList(Cache)
            ' Me is appended, and SetCache then sorts it into position by sort order and name.
            list.Add(Me)
            SetCache(list)

        End SyncLock

    End Sub

    Protected Overrides Sub CacheUpdate()
        If CacheIsNull Then Exit Sub

        SyncLock CACHE_KEY
            Dim list As New CSettingList(Cache)

            ' When the list already contains Me by its equality test, the list is only re-sorted
            ' and stored; otherwise the stale entry with Me's SettingId is swapped for Me.
            If Not list.Contains(Me) Then
                ' remove the object by primary key hash
                ' because the object with the same primary key will have a
                ' different has object (different values for other properties)
                ' so then it will no be removed by Contains(Me) above by hashCode
                list.Remove(CacheGetById(list))

                ' now add the changed object to the list
                list.Add(Me)

            End If

            SetCache(list)

        End SyncLock

    End Sub

    Protected Overrides Sub CacheClear()
        ' Assigning Nothing goes through SetCache, which skips sorting and stores Nothing under
        ' CACHE_KEY.
        Cache = Nothing
    End Sub

    Public Shared ReadOnly Property CacheIsNull() As Boolean
        Get
            ' Checks CCache directly instead of going through Cache, whose getter would call
            ' LoadCache; the Cache* overrides use it to skip work when nothing is cached.
            Return IsNothing(CCache.Get(CACHE_KEY))
        End Get

    End Property

#End Region

#Region "Xml"

    Protected Overrides Sub ToXml_Autogenerated(w As XmlWriter)
        Store(w, PRIMARY_KEY_NAME, SettingId)

        ' The byte type id is widened to Integer before it is stored.
        Store(w, "SettingTypeId", CInt(SettingTypeId))

        Store(w, "SettingName", SettingName)

        Store(w, "SettingInteger", SettingInteger)

        Store(w, "SettingString", SettingString)

        Store(w, SORTING_COLUMN, SettingSortOrder)

    End Sub

#End Region

#Region "Audit"

    Protected Overrides Function OriginalState(txOrNull As IDbTransaction) As CBaseDynamicAudited
        ' Builds a separate instance for the same SettingId, data source and transaction, which
        ' the audit base receives as the original state.
        Return New CSetting(DataSrc, SettingId, txOrNull)
    End Function

#End Region
End Class
