' Stand-in for the outside library Framework (not to be had): the base of every entity class,
' written from its callers in src/. A row is read into fields through ReadColumns and written from
' ColumnNameValues; every query reads ViewName when it is set, else TableName.

Imports System.Xml

Namespace Framework

    <Serializable()>
    Public MustInherit Class CBase
        Inherits CBaseCommon

#Region "State"
        <NonSerialized()> Protected m_dataSrc As CDataSrc
        Protected m_insertPending As Boolean = True

        Public ReadOnly Property DataSrc() As CDataSrc
            Get
                Return m_dataSrc
            End Get
        End Property
#End Region

#Region "Constructors"
        Protected Sub New()
            Me.New(CType(Nothing, CDataSrc))
        End Sub

        Protected Sub New(ByVal dataSrc As CDataSrc)
            m_dataSrc = If(dataSrc, DefaultDataSrc())
            InitValues_Auto()
            InitValues_Custom()
        End Sub

        ''' <summary>Loads the row with these keys; a trailing transaction (or Nothing) is used to read.
        ''' A stored row gets no InitValues_Custom, which is for new objects (e.g. COrder's empty child lists).</summary>
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal keys() As Object)
            m_dataSrc = If(dataSrc, DefaultDataSrc())
            InitValues_Auto()
            Dim rows As DataRowCollection = SelectRows(Nothing, KeyCriteria(keys), Nothing, Nothing, KeyTransaction(keys)).Tables(0).Rows
            If rows.Count = 0 Then Throw New Exception(TableName & ": no row with " & PrimaryKeyName & " " & Convert.ToString(keys(0)))
            ReadColumns(rows(0))
            m_insertPending = False
        End Sub

        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
            m_dataSrc = If(dataSrc, DefaultDataSrc())
            ReadColumns(dr)
            m_insertPending = False
        End Sub

        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
            m_dataSrc = If(dataSrc, DefaultDataSrc())
            ReadColumns(dr)
            m_insertPending = False
        End Sub

#End Region

#Region "Schema (overridden by each entity)"
        Public MustOverride ReadOnly Property TableName() As String
        Protected MustOverride ReadOnly Property OrderByColumns() As String
        Protected MustOverride ReadOnly Property PrimaryKeyName() As String
        Protected MustOverride Property PrimaryKeyValue() As Object
        Protected MustOverride ReadOnly Property InsertPrimaryKey() As Boolean
        Protected MustOverride Sub InitValues_Auto()
        Protected MustOverride Sub InitValues_Custom()
        Protected MustOverride Sub ReadColumns(ByVal dr As IDataReader)
        Protected MustOverride Sub ReadColumns(ByVal dr As DataRow)
        Protected MustOverride Function ColumnNameValues() As CNameValueList
        Protected MustOverride Function MakeFrom(ByVal row As DataRow) As CBase
        Protected MustOverride Function MakeFrom(ByVal dr As IDataReader) As CBase
        Protected MustOverride Function MakeList() As System.Collections.IList
        Protected MustOverride Function MakeList(ByVal capacity As Integer) As System.Collections.IList

        Protected Overridable Function DefaultDataSrc() As CDataSrc
            Return CDataSrc.Default
        End Function

        Protected Overridable ReadOnly Property ViewName() As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>The second key column of a many-to-many table; Nothing for one key.</summary>
        Protected Overridable ReadOnly Property SecondaryKeyName() As String
            Get
                Return Nothing
            End Get
        End Property

        Protected Overridable Property SecondaryKeyValue() As Object
            Get
                Return Nothing
            End Get
            Set(ByVal value As Object)
            End Set
        End Property

        Protected Overridable Sub CacheInsert()
        End Sub
        Protected Overridable Sub CacheUpdate()
        End Sub
        Protected Overridable Sub CacheDelete()
        End Sub
        Protected Friend Overridable Sub CacheClear()
        End Sub

        Private ReadOnly Property SelectFrom() As String
            Get
                Return If(String.IsNullOrEmpty(ViewName), TableName, ViewName)
            End Get
        End Property

        Private Function KeyCriteria() As CCriteriaList
            Return KeyCriteria(New Object() {PrimaryKeyValue, SecondaryKeyValue})
        End Function

        ''' <summary>The key columns matched to the values, in key order.</summary>
        Private Function KeyCriteria(ByVal keys() As Object) As CCriteriaList
            Dim where As New CCriteriaList(PrimaryKeyName, keys(0))
            If SecondaryKeyName IsNot Nothing Then where.Add(SecondaryKeyName, keys(1))
            Return where
        End Function

        ''' <summary>An element past the key values is the transaction (or Nothing).</summary>
        Private Function KeyTransaction(ByVal keys() As Object) As IDbTransaction
            Dim count As Integer = If(SecondaryKeyName Is Nothing, 1, 2)
            Return If(keys.Length > count, CType(keys(count), IDbTransaction), Nothing)
        End Function
#End Region

#Region "Save and Delete"
        Public Sub Save()
            Save(Nothing)
        End Sub

        ''' <summary>Inserts a new row or updates the stored one by key, then patches the cache.</summary>
        Public Overridable Sub Save(ByVal txOrNull As IDbTransaction)
            Dim values As CNameValueList = ColumnNameValues()
            If m_insertPending Then
                If Not InsertPrimaryKey Then values.RemoveAll(Function(nv) nv.Key = PrimaryKeyName)
                Dim id As Object = m_dataSrc.ExecuteScalar("INSERT INTO " & TableName, txOrNull,
                    Function(cmd)
                        Dim names As New List(Of String), params As New List(Of String)
                        For Each nv As KeyValuePair(Of String, Object) In values
                            names.Add(nv.Key)
                            params.Add(CDataSrc.AddParameter(cmd, nv.Value))
                        Next
                        Return " (" & String.Join(",", names) & ") VALUES (" & String.Join(",", params) & "); SELECT last_insert_rowid()"
                    End Function)
                If Not InsertPrimaryKey Then PrimaryKeyValue = Convert.ToInt32(id)
                m_insertPending = False
                Cached(AddressOf CacheInsert, txOrNull)
            Else
                m_dataSrc.Update(values, New CWhere(TableName, Nothing, KeyCriteria()), txOrNull)
                Cached(AddressOf CacheUpdate, txOrNull)
            End If
        End Sub

        Public Sub Delete()
            Delete(Nothing)
        End Sub

        Public Overridable Sub Delete(ByVal txOrNull As IDbTransaction)
            m_dataSrc.ExecuteNonQuery("DELETE FROM " & TableName, txOrNull, Function(cmd) CDataSrc.WhereSql(KeyCriteria(), cmd))
            Cached(AddressOf CacheDelete, txOrNull)
        End Sub

        ''' <summary>The caches hold the default source's rows, so only its objects patch them.
        ''' A Bulk transaction notes the object, so that its rollback drops the class's cache.</summary>
        Private Sub Cached(ByVal hook As Action, ByVal txOrNull As IDbTransaction)
            If m_dataSrc IsNot DefaultDataSrc() Then Exit Sub
            hook()
            CDataSrc.Touched(txOrNull, Me)
        End Sub

        ''' <summary>Deletes obj, and whatever its Delete(tx) takes with it, in one transaction.</summary>
        Protected Shared Sub BulkDelete(ByVal obj As CBase)
            obj.DataSrc.BulkDelete(New CBase() {obj})
        End Sub
#End Region

#Region "Queries"
        ''' <summary>The query every Select overload comes down to.</summary>
        Protected Function SelectWhere(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As System.Collections.IList
            Return MakeList(SelectRows(pi, criteria, tableOrJoin, orderBy, tx))
        End Function

        Private Function SelectRows(ByVal pi As CPagingInfo, ByVal criteria As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As DataSet
            If String.IsNullOrEmpty(tableOrJoin) Then tableOrJoin = If(pi Is Nothing OrElse String.IsNullOrEmpty(pi.TableName), SelectFrom, pi.TableName)
            If pi IsNot Nothing AndAlso Not String.IsNullOrEmpty(pi.SortByColumn) Then orderBy = pi.SortByColumn & If(pi.Descending, " DESC", "")
            If orderBy Is Nothing Then orderBy = OrderByColumns
            Return m_dataSrc.ExecuteDataSet("SELECT * FROM " & tableOrJoin, tx,
                Function(cmd) CDataSrc.WhereSql(criteria, cmd) _
                    & If(String.IsNullOrEmpty(orderBy), "", " ORDER BY " & orderBy) _
                    & If(pi Is Nothing, "", " LIMIT " & pi.PageSize & " OFFSET " & pi.PageSize * pi.PageIndex))
        End Function

        Private Shared Function Criteria(ByVal where As CCriteria) As CCriteriaList
            Dim list As New CCriteriaList()
            list.Add(where)
            Return list
        End Function

        Protected Function SelectAll() As System.Collections.IList
            Return SelectWhere(Nothing, Nothing, Nothing, Nothing, Nothing)
        End Function
        Protected Function SelectAll(ByVal orderBy As String) As System.Collections.IList
            Return SelectWhere(Nothing, Nothing, Nothing, orderBy, Nothing)
        End Function
        Protected Function SelectAll(ByVal pi As CPagingInfo) As System.Collections.IList
            Return SelectWhere(pi, Nothing, Nothing, Nothing, Nothing)
        End Function
        Protected Function SelectAll(ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(Nothing, Nothing, Nothing, Nothing, tx)
        End Function
        Protected Function SelectAll(ByVal orderBy As String, ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(Nothing, Nothing, Nothing, orderBy, tx)
        End Function

        Protected Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As System.Collections.IList
            Return SelectWhere(New CCriteriaList(colName, sign, colValue))
        End Function
        Protected Function SelectWhere(ByVal where As CCriteria) As System.Collections.IList
            Return SelectWhere(Criteria(where))
        End Function
        Protected Function SelectWhere(ByVal where As CCriteriaList) As System.Collections.IList
            Return SelectWhere(Nothing, where, Nothing, Nothing, Nothing)
        End Function
        Protected Function SelectWhere(ByVal where As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String) As System.Collections.IList
            Return SelectWhere(Nothing, where, tableOrJoin, orderBy, Nothing)
        End Function
        Protected Function SelectWhere(ByVal unsafeWhereClause As String) As System.Collections.IList
            Return MakeList(m_dataSrc.ExecuteDataSet("SELECT * FROM " & SelectFrom & " WHERE " & unsafeWhereClause, Nothing, Nothing))
        End Function

        Protected Function SelectWhere(ByVal pi As CPagingInfo, ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object) As System.Collections.IList
            Return SelectWhere(pi, New CCriteriaList(colName, sign, colValue))
        End Function
        Protected Function SelectWhere(ByVal pi As CPagingInfo, ByVal where As CCriteria) As System.Collections.IList
            Return SelectWhere(pi, Criteria(where))
        End Function
        Protected Function SelectWhere(ByVal pi As CPagingInfo, ByVal where As CCriteriaList) As System.Collections.IList
            Return SelectWhere(pi, where, Nothing, Nothing, Nothing)
        End Function
        Protected Function SelectWhere(ByVal pi As CPagingInfo, ByVal where As CCriteriaList, ByVal tableOrJoin As String) As System.Collections.IList
            Return SelectWhere(pi, where, tableOrJoin, Nothing, Nothing)
        End Function

        Protected Function SelectWhere(ByVal colName As String, ByVal colValue As Object, ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(New CCriteriaList(colName, colValue), tx)
        End Function
        Protected Function SelectWhere(ByVal colName As String, ByVal sign As ESign, ByVal colValue As Object, ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(New CCriteriaList(colName, sign, colValue), tx)
        End Function
        Protected Function SelectWhere(ByVal where As CCriteria, ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(Criteria(where), tx)
        End Function
        Protected Function SelectWhere(ByVal where As CCriteriaList, ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(Nothing, where, Nothing, Nothing, tx)
        End Function
        Protected Function SelectWhere(ByVal where As CCriteriaList, ByVal tableOrJoin As String, ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(Nothing, where, tableOrJoin, Nothing, tx)
        End Function
        Protected Function SelectWhere(ByVal where As CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(Nothing, where, tableOrJoin, orderBy, tx)
        End Function

        ''' <summary>The key values in key order; a trailing element past the keys is the transaction.</summary>
        Protected Function SelectById(ByVal ParamArray keys() As Object) As System.Collections.IList
            Return SelectWhere(KeyCriteria(keys), KeyTransaction(keys))
        End Function

        Protected Function SelectByIds(ByVal ids As System.Collections.IEnumerable) As System.Collections.IList
            Return SelectWhere(New CCriteriaList(PrimaryKeyName, ESign.In, ids))
        End Function
        Protected Function SelectByIds(ByVal pi As CPagingInfo, ByVal ids As System.Collections.IEnumerable) As System.Collections.IList
            Return SelectWhere(pi, New CCriteriaList(PrimaryKeyName, ESign.In, ids))
        End Function
        Protected Function SelectByIds(ByVal ids As System.Collections.IEnumerable, ByVal tx As IDbTransaction) As System.Collections.IList
            Return SelectWhere(New CCriteriaList(PrimaryKeyName, ESign.In, ids), tx)
        End Function

        Public Function SelectCount(ByVal where As CCriteriaList) As Integer
            Return SelectCount(where, Nothing)
        End Function
        Public Function SelectCount(ByVal where As CCriteriaList, ByVal tableOrJoin As String) As Integer
            Return Convert.ToInt32(SelectScalar("COUNT(*)", tableOrJoin, where))
        End Function

        ''' <summary>The sum of a column over the matching rows; 0 when none match.</summary>
        Public Function SelectSum(ByVal columnName As String, ByVal tableOrJoin As String, ByVal where As CCriteriaList) As Decimal
            Dim sum As Object = SelectScalar("SUM(" & columnName & ")", tableOrJoin, where)
            Return If(sum Is DBNull.Value, 0D, Convert.ToDecimal(sum))
        End Function

        Private Function SelectScalar(ByVal expression As String, ByVal tableOrJoin As String, ByVal where As CCriteriaList) As Object
            Return m_dataSrc.ExecuteScalar("SELECT " & expression & " FROM " & If(String.IsNullOrEmpty(tableOrJoin), SelectFrom, tableOrJoin), Nothing,
                Function(cmd) CDataSrc.WhereSql(where, cmd))
        End Function

        Protected Function SelectWhere_Dataset(ByVal where As CCriteriaList, Optional ByVal tableOrJoin As String = Nothing) As DataSet
            Return m_dataSrc.SelectWhere_Dataset("*", If(String.IsNullOrEmpty(tableOrJoin), SelectFrom, tableOrJoin), OrderByColumns, where)
        End Function
#End Region

#Region "MakeList"
        Protected Function MakeList(ByVal ds As DataSet) As System.Collections.IList
            Return MakeList(ds.Tables(0))
        End Function
        Protected Function MakeList(ByVal dt As DataTable) As System.Collections.IList
            Return MakeList(dt.Rows)
        End Function
        Protected Function MakeList(ByVal rows As DataRowCollection) As System.Collections.IList
            Dim list As System.Collections.IList = MakeList(rows.Count)
            For Each row As DataRow In rows
                list.Add(MakeFrom(row))
            Next
            Return list
        End Function
        Protected Function MakeList(ByVal dr As IDataReader) As System.Collections.IList
            Dim list As System.Collections.IList = MakeList()
            While dr.Read()
                list.Add(MakeFrom(dr))
            End While
            Return list
        End Function
        ''' <summary>A DataSet, DataTable, rows or a reader.</summary>
        Protected Function MakeList(ByVal drOrDs As Object) As System.Collections.IList
            If TypeOf drOrDs Is DataSet Then Return MakeList(CType(drOrDs, DataSet))
            If TypeOf drOrDs Is DataTable Then Return MakeList(CType(drOrDs, DataTable))
            If TypeOf drOrDs Is DataRowCollection Then Return MakeList(CType(drOrDs, DataRowCollection))
            Return MakeList(CType(drOrDs, IDataReader))
        End Function
        ''' <summary>A DataSet serialised in binary and gzipped.</summary>
        Protected Function MakeList(ByVal gzip As Byte()) As System.Collections.IList
            Using ms As New IO.MemoryStream(CBinary.Unzip(gzip))
                Return MakeList(New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(ms))
            End Using
        End Function

        ' SQLite has no stored procedures, and src/ names none.
        Private Shared Function NoStoredProcs() As System.Collections.IList
            Throw New NotSupportedException("Stored procedures are not supported on SQLite")
        End Function
        Protected Function MakeList(ByVal storedProcName As String, ByVal txOrNull As IDbTransaction) As System.Collections.IList
            Return NoStoredProcs()
        End Function
        Protected Function MakeList(ByVal storedProcName As String, ByVal params() As Object, ByVal txOrNull As IDbTransaction) As System.Collections.IList
            Return NoStoredProcs()
        End Function
        Protected Function MakeList(ByVal storedProcName As String, ByVal params As CNameValueList, ByVal txOrNull As IDbTransaction) As System.Collections.IList
            Return NoStoredProcs()
        End Function
        Protected Function MakeList(ByVal storedProcName As String, ByVal params As List(Of Object), ByVal txOrNull As IDbTransaction) As System.Collections.IList
            Return NoStoredProcs()
        End Function
        Protected Function MakeList(ByVal storedProcName As String, ByVal param1 As Integer, ByVal txOrNull As IDbTransaction) As System.Collections.IList
            Return NoStoredProcs()
        End Function
        Protected Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As IDbTransaction) As System.Collections.IList
            Return NoStoredProcs()
        End Function
#End Region

    End Class

    ''' <summary>An entity whose SQL is built at run time, and that writes itself as XML.</summary>
    <Serializable()>
    Public MustInherit Class CBaseDynamic
        Inherits CBase

        Protected Sub New()
            MyBase.New()
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc)
            MyBase.New(dataSrc)
        End Sub
        Protected Sub New(ByVal key As Object)
            MyBase.New(Nothing, New Object() {key})
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal key As Object)
            MyBase.New(dataSrc, New Object() {key})
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal key As Object, ByVal txOrNull As IDbTransaction)
            MyBase.New(dataSrc, New Object() {key, txOrNull})
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal keys() As Object)
            MyBase.New(dataSrc, keys)
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
            MyBase.New(dataSrc, dr)
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
            MyBase.New(dataSrc, dr)
        End Sub

        Protected MustOverride Sub ToXml_Autogenerated(ByVal w As XmlWriter)
        Protected MustOverride Sub ToXml_Custom(ByVal w As XmlWriter)

        ''' <summary>The columns (ToXml_Autogenerated) and extras (ToXml_Custom) as one XML element.</summary>
        Public Function ToXml() As String
            Dim sb As New Text.StringBuilder()
            Using w As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings() With {.OmitXmlDeclaration = True})
                w.WriteStartElement(Me.GetType().Name)
                ToXml_Autogenerated(w)
                ToXml_Custom(w)
                w.WriteEndElement()
            End Using
            Return sb.ToString()
        End Function

        Protected Sub Store(ByVal w As XmlWriter, ByVal name As String, ByVal value As Object)
            Dim s As String
            If TypeOf value Is Date Then
                s = XmlConvert.ToString(CDate(value), XmlDateTimeSerializationMode.RoundtripKind)
            Else
                s = ToText(value)
            End If
            w.WriteElementString(name, s)
        End Sub

        ''' <summary>A value as invariant text, bytes as Base64 (for XML and CSV).</summary>
        Friend Shared Function ToText(ByVal value As Object) As String
            If TypeOf value Is Byte() Then Return Convert.ToBase64String(CType(value, Byte()))
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>Turns the classes' "unset" markers into database NULLs.</summary>
    Public Class CBaseCommon
        Inherits CAdoData
        Public Shared Function NullVal(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            Select Case True
                Case TypeOf value Is Integer : If CInt(value) = Integer.MinValue Then Return DBNull.Value
                Case TypeOf value Is Long : If CLng(value) = Long.MinValue Then Return DBNull.Value
                Case TypeOf value Is Decimal : If CDec(value) = Decimal.MinValue Then Return DBNull.Value
                Case TypeOf value Is Double : If CDbl(value) = Double.MinValue Then Return DBNull.Value
                Case TypeOf value Is Date : If CDate(value) = Date.MinValue Then Return DBNull.Value
                Case TypeOf value Is Guid : If CType(value, Guid) = Guid.Empty Then Return DBNull.Value
            End Select
            Return value
        End Function
    End Class

End Namespace
