' Stand-in for the outside library SchemaAudit (not to be had): entities whose saves and deletes are
' recorded with their state before and after, as XML, in the table tblAudit; and an error log in
' tblAudit_Error. Both tables are created when absent.

Imports Framework

<Assembly: CLSCompliant(True)>

Namespace SchemaAudit

    <Serializable()>
    Public MustInherit Class CBaseDynamicAudited
        Inherits CBaseDynamic

        Protected Sub New()
            MyBase.New()
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc)
            MyBase.New(dataSrc)
        End Sub
        Protected Sub New(ByVal key As Object)
            MyBase.New(key)
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal key As Object)
            MyBase.New(dataSrc, key)
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal key As Object, ByVal txOrNull As IDbTransaction)
            MyBase.New(dataSrc, key, txOrNull)
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
            MyBase.New(dataSrc, dr)
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
            MyBase.New(dataSrc, dr)
        End Sub

        ''' <summary>This entity as it is stored now, read inside txOrNull.</summary>
        Protected MustOverride Function OriginalState(ByVal txOrNull As IDbTransaction) As CBaseDynamicAudited

        Public Overrides Sub Save(ByVal txOrNull As IDbTransaction)
            Dim before As String = If(m_insertPending, Nothing, OriginalState(txOrNull).ToXml())
            Dim action As String = If(m_insertPending, "Insert", "Update")
            MyBase.Save(txOrNull)
            CAudit.Record(Me, PrimaryKeyValue, action, before, ToXml(), txOrNull)
        End Sub

        Public Overrides Sub Delete(ByVal txOrNull As IDbTransaction)
            Dim before As String = OriginalState(txOrNull).ToXml()
            MyBase.Delete(txOrNull)
            CAudit.Record(Me, PrimaryKeyValue, "Delete", before, Nothing, txOrNull)
        End Sub
    End Class

    ''' <summary>An audited row of a many-to-many table, keyed by two columns.</summary>
    <Serializable()>
    Public MustInherit Class CBaseDynamicAuditedM2M
        Inherits CBaseDynamic

        Protected Sub New()
            MyBase.New()
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc)
            MyBase.New(dataSrc)
        End Sub
        Protected Sub New(ByVal key1 As Object, ByVal key2 As Object)
            MyBase.New(Nothing, New Object() {key1, key2})
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal key1 As Object, ByVal key2 As Object)
            MyBase.New(dataSrc, New Object() {key1, key2})
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal key1 As Object, ByVal key2 As Object, ByVal txOrNull As IDbTransaction)
            MyBase.New(dataSrc, New Object() {key1, key2, txOrNull})
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
            MyBase.New(dataSrc, dr)
        End Sub
        Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
            MyBase.New(dataSrc, dr)
        End Sub

        ''' <summary>Both keys are written on insert.</summary>
        Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected MustOverride Function OriginalState(ByVal txOrNull As IDbTransaction) As CBaseDynamicAuditedM2M

        Public Overrides Sub Save(ByVal txOrNull As IDbTransaction)
            Dim before As String = If(m_insertPending, Nothing, OriginalState(txOrNull).ToXml())
            Dim action As String = If(m_insertPending, "Insert", "Update")
            MyBase.Save(txOrNull)
            CAudit.Record(Me, PrimaryKeyValue & "," & SecondaryKeyValue, action, before, ToXml(), txOrNull)
        End Sub

        Public Overrides Sub Delete(ByVal txOrNull As IDbTransaction)
            Dim before As String = OriginalState(txOrNull).ToXml()
            MyBase.Delete(txOrNull)
            CAudit.Record(Me, PrimaryKeyValue & "," & SecondaryKeyValue, "Delete", before, Nothing, txOrNull)
        End Sub
    End Class

    Friend Class CAudit
        ''' <summary>Adds one row to table, creating the table from its columns when absent.</summary>
        Friend Shared Sub Insert(ByVal dataSrc As CDataSrc, ByVal table As String, ByVal values As CNameValueList, ByVal tx As IDbTransaction)
            Dim columns As New List(Of String)
            For Each nv As KeyValuePair(Of String, Object) In values
                columns.Add(nv.Key)
            Next
            dataSrc.ExecuteNonQuery("CREATE TABLE IF NOT EXISTS " & table & " (" & table & "Id INTEGER PRIMARY KEY AUTOINCREMENT, " & String.Join(", ", columns) & ")", tx, Nothing)
            dataSrc.ExecuteNonQuery("INSERT INTO " & table, tx,
                Function(cmd)
                    Dim params As New List(Of String)
                    For Each nv As KeyValuePair(Of String, Object) In values
                        params.Add(CDataSrc.AddParameter(cmd, nv.Value))
                    Next
                    Return " (" & String.Join(",", columns) & ") VALUES (" & String.Join(",", params) & ")"
                End Function)
        End Sub

        Friend Shared Sub Record(ByVal obj As CBase, ByVal key As Object, ByVal action As String, ByVal before As String, ByVal after As String, ByVal tx As IDbTransaction)
            Dim values As New CNameValueList("AuditTable", obj.TableName)
            values.Add("AuditKey", Convert.ToString(key))
            values.Add("AuditAction", action)
            values.Add("AuditBefore", before)
            values.Add("AuditAfter", after)
            values.Add("AuditCreated", DateTime.Now)
            Insert(obj.DataSrc, "tblAudit", values, tx)
        End Sub
    End Class

    Public Class CAudit_Error
        ''' <summary>Records the failure with the e-mail and name of whoever it happened to.</summary>
        Public Shared Sub Log(ByVal ex As Exception, ByVal email As String, ByVal name As String)
            Dim values As New CNameValueList("ErrorMessage", ex.Message)
            values.Add("ErrorDetails", ex.ToString())
            values.Add("ErrorEmail", email)
            values.Add("ErrorName", name)
            values.Add("ErrorCreated", DateTime.Now)
            CAudit.Insert(CDataSrc.Default, "tblAudit_Error", values, Nothing)
        End Sub
    End Class

End Namespace
