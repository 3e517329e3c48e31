' Stand-in for the outside library Framework (not to be had): query criteria, written from their
' callers in src/. Each criterion turns itself into SQL with its values as command parameters.

Namespace Framework

    ''' <summary>The callers spell some operators several ways; the aliases share one value.</summary>
    Public Enum ESign
        EqualTo
        [Like]
        oLike = [Like]
        [In]
        In_ = [In]
        oIn = [In]
    End Enum

    Public Enum EBoolOperator
        [And]
        [Or]
        Or_ = [Or]
    End Enum

    <Serializable()>
    Public Class CCriteria
        Public ColumnName As String
        Public Sign As ESign
        Public ColumnValue As Object

        Protected Sub New()
        End Sub

        Public Sub New(ByVal columnName As String, ByVal columnValue As Object)
            Me.New(columnName, ESign.EqualTo, columnValue)
        End Sub

        Public Sub New(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object)
            Me.ColumnName = columnName
            Me.Sign = sign
            Me.ColumnValue = columnValue
        End Sub

        Friend Overridable Function ToSql(ByVal cmd As IDbCommand) As String
            Select Case Sign
                Case ESign.Like
                    Return ColumnName & " LIKE " & CDataSrc.AddParameter(cmd, ColumnValue)
                Case ESign.In
                    Dim names As New List(Of String)
                    For Each value As Object In CType(ColumnValue, System.Collections.IEnumerable)
                        names.Add(CDataSrc.AddParameter(cmd, value))
                    Next
                    If names.Count = 0 Then Return "1=0"
                    Return ColumnName & " IN (" & String.Join(",", names) & ")"
                Case Else
                    If ColumnValue Is Nothing OrElse ColumnValue Is DBNull.Value Then Return ColumnName & " IS NULL"
                    Return ColumnName & "=" & CDataSrc.AddParameter(cmd, ColumnValue)
            End Select
        End Function
    End Class

    ''' <summary>Criteria joined by one operator (And unless set otherwise).</summary>
    <Serializable()>
    Public Class CCriteriaList
        Inherits List(Of CCriteria)

        Public BoolOperator As EBoolOperator = EBoolOperator.And

        Public Sub New()
        End Sub

        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Public Sub New(ByVal columnName As String, ByVal columnValue As Object)
            Add(columnName, columnValue)
        End Sub

        Public Sub New(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object)
            Add(columnName, sign, columnValue)
        End Sub

        Public Overloads Sub Add(ByVal columnName As String, ByVal columnValue As Object)
            Add(New CCriteria(columnName, columnValue))
        End Sub

        Public Overloads Sub Add(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object)
            Add(New CCriteria(columnName, sign, columnValue))
        End Sub

        ''' <summary>The WHERE text (without the keyword), or "" when there are no criteria.</summary>
        Friend Function ToSql(ByVal cmd As IDbCommand) As String
            Dim parts As New List(Of String)
            For Each c As CCriteria In Me
                parts.Add("(" & c.ToSql(cmd) & ")")
            Next
            Return String.Join(If(BoolOperator = EBoolOperator.Or, " OR ", " AND "), parts)
        End Function
    End Class

    ''' <summary>A bracketed group of criteria inside a list, joined by its own operator.</summary>
    <Serializable()>
    Public Class CCriteriaGroup
        Inherits CCriteria

        Public ReadOnly Group As New CCriteriaList()

        Public Sub New(ByVal boolOperator As EBoolOperator)
            Group.BoolOperator = boolOperator
        End Sub

        Public Sub Add(ByVal columnName As String, ByVal columnValue As Object)
            Group.Add(columnName, columnValue)
        End Sub

        Public Sub Add(ByVal columnName As String, ByVal sign As ESign, ByVal columnValue As Object)
            Group.Add(columnName, sign, columnValue)
        End Sub

        Friend Overrides Function ToSql(ByVal cmd As IDbCommand) As String
            If Group.Count = 0 Then Return "1=1"
            Return Group.ToSql(cmd)
        End Function
    End Class

    ''' <summary>A table and the criteria that pick its rows, for CDataSrc.Update.</summary>
    Public Class CWhere
        Public ReadOnly TableName As String
        Public ReadOnly Criteria As New CCriteriaList()

        Public Sub New(ByVal tableName As String, ByVal criteria As CCriteria, ByVal moreCriteria As CCriteriaList)
            Me.TableName = tableName
            If criteria IsNot Nothing Then Me.Criteria.Add(criteria)
            If moreCriteria IsNot Nothing Then Me.Criteria.AddRange(moreCriteria)
        End Sub
    End Class

    ''' <summary>One page of a query: its size and index, and optionally the table and sort.</summary>
    Public Class CPagingInfo
        Public PageSize As Integer
        Public PageIndex As Integer
        Public TableName As String
        Public SortByColumn As String
        Public Descending As Boolean

        Public Sub New(ByVal pageSize As Integer, Optional ByVal pageIndex As Integer = 0)
            Me.PageSize = pageSize
            Me.PageIndex = pageIndex
        End Sub
    End Class

    ''' <summary>Column names with their values, in order.</summary>
    <Serializable()>
    Public Class CNameValueList
        Inherits List(Of KeyValuePair(Of String, Object))

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            Add(name, value)
        End Sub

        Public Overloads Sub Add(ByVal name As String, ByVal value As Object)
            Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub
    End Class

End Namespace
