' Stand-in for the outside library Framework (not to be had): the data source. The original worked
' on SQL Server, which is not to be had either; this one works on a SQLite file through
' Mono.Data.Sqlite. Every call opens its own connection, or runs on the transaction it is given.

Imports System.IO
Imports System.Web
Imports Mono.Data.Sqlite

Namespace Framework

    Public Class CDataSrc
        Public ReadOnly ConnectionString As String
        Private Shared _default As CDataSrc

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>The database named "Default" in the application's connectionStrings.</summary>
        Public Shared ReadOnly Property [Default]() As CDataSrc
            Get
                If _default Is Nothing Then
                    Dim cs As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings("Default")
                    If cs Is Nothing Then Throw New Exception("No connection string named 'Default' in the config file")
                    _default = New CDataSrc(cs.ConnectionString)
                End If
                Return _default
            End Get
        End Property

        ''' <summary>This source as a local one (a remote source would have none).</summary>
        Public ReadOnly Property Local() As CDataSrc
            Get
                Return Me
            End Get
        End Property

        ''' <summary>A new open connection; the caller closes it.</summary>
        Public ReadOnly Property Connection() As IDbConnection
            Get
                Dim conn As New SqliteConnection(ConnectionString)
                conn.Open()
                Return conn
            End Get
        End Property

#Region "Commands"

        ''' <summary>Adds value as the next parameter of cmd and returns its name.</summary>
        Friend Shared Function AddParameter(ByVal cmd As IDbCommand, ByVal value As Object) As String
            Dim p As IDbDataParameter = cmd.CreateParameter()
            p.ParameterName = "@p" & cmd.Parameters.Count
            p.Value = If(value, DBNull.Value)
            cmd.Parameters.Add(p)
            Return p.ParameterName
        End Function

        ''' <summary>Runs work on the transaction's connection, or on a connection of its own.</summary>
        Friend Function Execute(Of T)(ByVal sql As String, ByVal tx As IDbTransaction, ByVal build As Func(Of IDbCommand, String), ByVal work As Func(Of IDbCommand, T)) As T
            Dim conn As IDbConnection = If(tx Is Nothing, Connection, tx.Connection)
            Try
                Using cmd As IDbCommand = conn.CreateCommand()
                    cmd.Transaction = tx
                    cmd.CommandText = sql & If(build Is Nothing, "", build(cmd))
                    Return work(cmd)
                End Using
            Finally
                If tx Is Nothing Then conn.Close()
            End Try
        End Function

        Friend Function ExecuteNonQuery(ByVal sql As String, ByVal tx As IDbTransaction, ByVal build As Func(Of IDbCommand, String)) As Integer
            Return Execute(sql, tx, build, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Friend Function ExecuteScalar(ByVal sql As String, ByVal tx As IDbTransaction, ByVal build As Func(Of IDbCommand, String)) As Object
            Return Execute(sql, tx, build, Function(cmd) cmd.ExecuteScalar())
        End Function

        Friend Function ExecuteDataSet(ByVal sql As String, ByVal tx As IDbTransaction, ByVal build As Func(Of IDbCommand, String)) As DataSet
            Return Execute(sql, tx, build,
                Function(cmd)
                    Dim ds As New DataSet()
                    ' Mono's reader marks each column of a two-column key unique on its own.
                    ds.EnforceConstraints = False
                    Using dr As IDataReader = cmd.ExecuteReader()
                        ds.Load(dr, LoadOption.OverwriteChanges, "Table")
                    End Using
                    Return ds
                End Function)
        End Function

        Friend Shared Function WhereSql(ByVal criteria As CCriteriaList, ByVal cmd As IDbCommand) As String
            If criteria Is Nothing OrElse criteria.Count = 0 Then Return String.Empty
            Return " WHERE " & criteria.ToSql(cmd)
        End Function

        Public Function Update(ByVal values As CNameValueList, ByVal where As CWhere, Optional ByVal tx As IDbTransaction = Nothing) As Integer
            Return ExecuteNonQuery("UPDATE " & where.TableName & " SET ", tx,
                Function(cmd)
                    Dim sets As New List(Of String)
                    For Each nv As KeyValuePair(Of String, Object) In values
                        sets.Add(nv.Key & "=" & AddParameter(cmd, nv.Value))
                    Next
                    Return String.Join(", ", sets) & WhereSql(where.Criteria, cmd)
                End Function)
        End Function

        Public Function SelectAll_Dataset(ByVal selectColumns As String, ByVal tableName As String, ByVal orderBy As String) As DataSet
            Return SelectWhere_Dataset(selectColumns, tableName, orderBy, Nothing)
        End Function

        Public Function SelectWhere_Dataset(ByVal selectColumns As String, ByVal tableName As String, ByVal orderBy As String, ByVal criteria As CCriteriaList) As DataSet
            Return ExecuteDataSet("SELECT " & selectColumns & " FROM " & tableName, Nothing,
                Function(cmd) WhereSql(criteria, cmd) & If(String.IsNullOrEmpty(orderBy), "", " ORDER BY " & orderBy))
        End Function

#End Region

#Region "Bulk"

        ' The objects saved or deleted so far in each open Bulk transaction.
        Private Shared ReadOnly _touched As New Concurrent.ConcurrentDictionary(Of IDbTransaction, List(Of CBase))

        Friend Shared Sub Touched(ByVal tx As IDbTransaction, ByVal obj As CBase)
            Dim list As List(Of CBase) = Nothing
            If tx IsNot Nothing AndAlso _touched.TryGetValue(tx, list) Then list.Add(obj)
        End Sub

        ''' <summary>Runs action on every item inside one transaction; a failure rolls all back, and
        ''' drops the caches of the classes touched, whose hooks ran as the rows changed.</summary>
        Private Sub Bulk(ByVal list As System.Collections.IEnumerable, ByVal isolation As IsolationLevel, ByVal action As Action(Of CBase, IDbTransaction))
            Dim conn As IDbConnection = Connection
            Try
                Dim tx As IDbTransaction = conn.BeginTransaction(isolation)
                Dim touched As New List(Of CBase)
                _touched(tx) = touched
                Try
                    For Each item As CBase In list
                        action(item, tx)
                    Next
                    tx.Commit()
                Catch
                    tx.Rollback()
                    For Each obj As CBase In touched.GroupBy(Function(o) o.GetType()).Select(Function(g) g.First())
                        obj.CacheClear()
                    Next
                    Throw
                Finally
                    _touched.TryRemove(tx, touched)
                End Try
            Finally
                conn.Close()
            End Try
        End Sub

        Public Sub BulkSave(ByVal list As System.Collections.IEnumerable, Optional ByVal isolation As IsolationLevel = IsolationLevel.Serializable)
            Bulk(list, isolation, Sub(item, tx) item.Save(tx))
        End Sub

        Public Sub BulkDelete(ByVal list As System.Collections.IEnumerable, Optional ByVal isolation As IsolationLevel = IsolationLevel.Serializable)
            Bulk(list, isolation, Sub(item, tx) item.Delete(tx))
        End Sub

#End Region

#Region "CSV"

        ''' <summary>Makes the response a CSV download named fileName.</summary>
        Public Shared Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
            response.Clear()
            response.ContentType = "text/csv"
            response.AddHeader("Content-Disposition", "attachment; filename=" & fileName)
        End Sub

        ''' <summary>Writes one CSV line; values holding a comma, quote or line break are quoted.</summary>
        Public Shared Sub ExportToCsv(ByVal values As System.Collections.IEnumerable, ByVal writer As TextWriter)
            Dim cells As New List(Of String)
            For Each value As Object In values
                ' Unset markers are empty cells, as saves store them as NULL; bytes are Base64, as in ToXml.
                value = CBaseCommon.NullVal(value)
                Dim s As String = If(value Is DBNull.Value, "", CBaseDynamic.ToText(value))
                If s.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then s = """" & s.Replace("""", """""") & """"
                cells.Add(s)
            Next
            writer.WriteLine(String.Join(",", cells))
        End Sub

#End Region

    End Class

    ''' <summary>A data source reached through a remote service; the library only tests for it.</summary>
    Public Class CDataSrcRemote
        Inherits CDataSrc

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

End Namespace
