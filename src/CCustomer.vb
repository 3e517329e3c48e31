Imports SchemaAudit
Imports Framework

<Serializable()> _
<CLSCompliant(True)> _
Public Class CCustomer
    Inherits CBaseDynamicAudited

#Region "Constants"

    Public Const TABLE_NAME As String = "tblSyravia_Customers"
    Public Const VIEW_NAME As String = ""
    ''' <summary>
    ''' Returned by the OrderByColumns override.
    ''' </summary>
    Public Const ORDER_BY_COLS As String = "CustomerName"
    ''' <summary>
    ''' This one constant names the key column in ReadColumns, ColumnNameValues, ToXml_Autogenerated
    ''' and the PrimaryKeyName override, so renaming it changes all four.
    ''' </summary>
    Public Const PRIMARY_KEY_NAME As String = "CustomerId"

#End Region

#Region "Member Variables"
    ''' <summary>
    ''' There is no public setter. Only ReadColumns and the PrimaryKeyValue setter write this field,
    ''' and InitValues_Auto starts it at Int32.MinValue.
    ''' </summary>
    Protected m_customerId As Int32
    Protected m_customerEmail As String
    Protected m_customerName As String
    Protected m_customerSendMeNewsletter As Boolean

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal customerId As Int32)
        MyBase.New(customerId)
    End Sub

    ''' <summary>
    ''' OriginalState uses this constructor to load the stored row by id under the caller's
    ''' transaction.
    ''' </summary>
    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal customerId As Int32, ByVal txOrNull As IDbTransaction)
        MyBase.New(dataSrc, customerId, txOrNull)
    End Sub

    ''' <summary>
    ''' MakeFrom(IDataReader) calls this constructor, binding the new object to this object's
    ''' DataSrc.
    ''' </summary>
    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As IDataReader)
        MyBase.New(dataSrc, dr)
    End Sub

    ''' <summary>
    ''' MakeFrom(DataRow) calls this constructor in the same way.
    ''' </summary>
    Protected Sub New(ByVal dataSrc As CDataSrc, ByVal dr As DataRow)
        MyBase.New(dataSrc, dr)
    End Sub

    ''' <summary>
    ''' Binds the copy to target; CustomerId is left uncopied.
    ''' </summary>
    Public Sub New(ByVal original As CCustomer, ByVal target As CDataSrc)
        ' This constructor has no explicit MyBase.New call, so VB runs the base's parameterless
        ' constructor first, and target is assigned after it.
        m_dataSrc = target
        Me.CustomerEmail = original.CustomerEmail
        Me.CustomerName = original.CustomerName
        Me.CustomerSendMeNewsletter = original.CustomerSendMeNewsletter
    End Sub

    Protected Overrides Sub InitValues_Auto()
        m_customerId = Int32.MinValue
        m_customerEmail = String.Empty
        m_customerName = String.Empty
        m_customerSendMeNewsletter = False
    End Sub

    Protected Overrides Sub InitValues_Custom()
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property CustomerId() As Int32
        Get
            Return m_customerId
        End Get
    End Property

    Public Property CustomerEmail() As String
        Get
            Return m_customerEmail
        End Get
        Set(ByVal value As String)
            m_customerEmail = value
        End Set
    End Property

    Public Property CustomerName() As String
        Get
            Return m_customerName
        End Get
        Set(ByVal value As String)
            m_customerName = value
        End Set
    End Property

    Public Property CustomerSendMeNewsletter() As Boolean
        Get
            Return m_customerSendMeNewsletter
        End Get
        Set(ByVal value As Boolean)
            m_customerSendMeNewsletter = value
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

    ''' <summary>
    ''' The getter returns the key boxed as Object.
    ''' </summary>
    Protected Overrides Property PrimaryKeyValue() As Object
        Get
            Return Me.m_customerId
        End Get
        Set(ByVal Value As Object)
            ' CType converts loosely, so a Long 42 or the string "42" becomes 42. A non-numeric
            ' value throws InvalidCastException, and a Long above Int32.MaxValue throws
            ' OverflowException.
            m_customerId = CType(Value, Int32)
        End Set
    End Property

#End Region

#Region "Relationships"

    Protected Overrides Function DefaultDataSrc() As CDataSrc
        Return CDataSrc.Default
    End Function

    ''' <summary>
    ''' This field is not serialized, so a deserialized customer starts with no orders and loads
    ''' them on the first read of Orders.
    ''' </summary>
    <System.NonSerialized()> _
    Private m_orders As COrderList

    Public Property Orders() As COrderList
        Get
            ' The outer check skips the lock once the orders are loaded. The inner check stops a
            ' thread that waited on the lock from running the query a second time.
            If IsNothing(m_orders) Then
                SyncLock Me ' lock and check
                    If IsNothing(m_orders) Then
                        ' A new COrder on this customer's DataSrc runs the query for the current
                        ' CustomerId. The result is then cached, so later changes to the id or to
                        ' stored orders are not seen.
                        m_orders = (New COrder(DataSrc)).SelectByCustomerId(CustomerId)
                        m_orders.Customer = Me
                    End If
                End SyncLock
            End If
            Return m_orders
        End Get
        Set(ByVal _value As COrderList)
            m_orders = _value
            ' Setting Nothing clears the cache, so the next get queries again.
            If Not IsNothing(_value) Then m_orders.Customer = Me
        End Set
    End Property

#End Region

#Region "Methods"

    Protected Overrides Function MakeFrom(ByVal row As DataRow) As CBase
        Return New CCustomer(DataSrc, row)
    End Function

    Protected Overrides Function MakeFrom(ByVal dr As IDataReader) As CBase
        Return New CCustomer(DataSrc, dr)
    End Function

    ''' <summary>
    ''' The CCustomerList built here is what lets SelectWhere cast the base result without failing.
    ''' </summary>
    Protected Overrides Function MakeList() As System.Collections.IList
        Return New CCustomerList()
    End Function

    Protected Overrides Function MakeList(ByVal capacity As Integer) As System.Collections.IList
        Return New CCustomerList(capacity)
    End Function

    ''' <summary>
    ''' The column names read here must match those written in ColumnNameValues and
    ''' ToXml_Autogenerated.
    ''' </summary>
    Protected Overrides Sub ReadColumns(ByVal dr As IDataReader)
        m_customerId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
        m_customerEmail = CAdoData.GetStr(dr, "CustomerEmail")
        m_customerName = CAdoData.GetStr(dr, "CustomerName")
        m_customerSendMeNewsletter = CAdoData.GetBool(dr, "CustomerSendMeNewsletter")
    End Sub

    Protected Overrides Sub ReadColumns(ByVal dr As DataRow)
        m_customerId = CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
        m_customerEmail = CAdoData.GetStr(dr, "CustomerEmail")
        m_customerName = CAdoData.GetStr(dr, "CustomerName")
        m_customerSendMeNewsletter = CAdoData.GetBool(dr, "CustomerSendMeNewsletter")
    End Sub

    ''' <summary>
    ''' The key column is listed too, run through NullVal like the other values.
    ''' </summary>
    Protected Overrides Function ColumnNameValues() As CNameValueList
        Dim list As CNameValueList = New CNameValueList()
        list.Add(PRIMARY_KEY_NAME, CBaseCommon.NullVal(m_customerId))
        list.Add("CustomerEmail", CBaseCommon.NullVal(m_customerEmail))
        list.Add("CustomerName", CBaseCommon.NullVal(m_customerName))
        list.Add("CustomerSendMeNewsletter", CBaseCommon.NullVal(m_customerSendMeNewsletter))
        Return list
    End Function

    ''' <summary>
    ''' Overloads adds a version with a typed result. The cast fails if MakeList returns anything
    ''' other than a CCustomerList.
    ''' </summary>
    Protected Overloads Function SelectWhere(ByVal where As CCriteriaList) As CCustomerList
        Return CType(MyBase.SelectWhere(where), CCustomerList)
    End Function

    ''' <summary>
    ''' The e-mail is matched as given (COrder.Create lowercases it first); Nothing when no
    ''' customer has it.
    ''' </summary>
    Public Function SelectByEmail(ByVal email As String) As CCustomer
        ' If several customers share the e-mail, the first row in the returned list wins.
        Dim list As CCustomerList = SelectWhere(New CCriteriaList("CustomerEmail", email))
        If list.Count = 0 Then Return Nothing
        Return list(0)
    End Function

    ''' <summary>
    ''' The copy takes no CustomerId from this customer, so it is saved without this customer's key.
    ''' </summary>
    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CCustomer
        ' The copy is saved before it is returned, so the caller receives the stored object.
        Dim obj As CCustomer = New CCustomer(Me, target)
        obj.Save(txOrNull)
        Return obj
    End Function

#End Region

    Protected Overrides Sub ToXml_Custom(ByVal w As System.Xml.XmlWriter)
    End Sub

    Protected Overrides Sub ToXml_Autogenerated(ByVal w As System.Xml.XmlWriter)
        ' The id is written even when it is still the Int32.MinValue default.
        Me.Store(w, PRIMARY_KEY_NAME, Me.CustomerId)
        Me.Store(w, "CustomerEmail", Me.CustomerEmail)
        Me.Store(w, "CustomerName", Me.CustomerName)
        Me.Store(w, "CustomerSendMeNewsletter", Me.CustomerSendMeNewsletter)
    End Sub

    ''' <summary>
    ''' Re-reads this customer's stored row by CustomerId, inside txOrNull when one is given.
    ''' </summary>
    Protected Overrides Function OriginalState(ByVal txOrNull As System.Data.IDbTransaction) As SchemaAudit.CBaseDynamicAudited
        ' A separate instance is loaded, so this object's in-memory values are left as they are
        ' while the stored state is read.
        Return New CCustomer(Me.DataSrc, CustomerId, txOrNull)
    End Function

End Class
