Imports System.IO
Imports System.Threading
Imports Framework
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a fresh SQLite file made from Schema.sql and empty caches; the library's own
''' CDataSrc.Default (from App.config) points at that file.
''' </summary>
Public MustInherit Class DbTest
    ''' <summary>
    ''' Under Mono the first use of HttpRuntime hands ConfigurationManager over to the web
    ''' configuration, which outside a web host reads machine.config only, losing the appSettings
    ''' and mailSettings of App.config. The client configuration is put back.
    ''' </summary>
    Shared Sub New()
        Dim field As Reflection.FieldInfo = GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim client As Object = field.GetValue(Nothing)
        Dim cache As Web.Caching.Cache = Web.HttpRuntime.Cache
        field.SetValue(Nothing, client)
    End Sub

    Protected Sub New()
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        File.Delete("tests.db")
        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        Try
            Exec(conn, File.ReadAllText("Schema.sql"))
        Finally
            conn.Close()
        End Try
        For Each entry As Collections.DictionaryEntry In Web.HttpRuntime.Cache
            Web.HttpRuntime.Cache.Remove(CStr(entry.Key))
        Next
    End Sub

    Protected Shared Function Exec(ByVal conn As IDbConnection, ByVal sql As String) As Object
        Using cmd As IDbCommand = conn.CreateCommand()
            cmd.CommandText = sql
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>One value read straight from the test database.</summary>
    Protected Shared Function Scalar(ByVal sql As String) As Object
        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        Try
            Return Exec(conn, sql)
        Finally
            conn.Close()
        End Try
    End Function
End Class
