' Holds one button record with a name, a PayPal code, a price and a creation time, and relies on
' the audited base class for loading and saving. Its products come from the product cache by this
' button's id, or straight from the data source within a transaction. The whole table can be
' loaded, sorted and stored in the shared cache, and a copy can be built for another data source
' and saved at once.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Xml
Imports System.Collections.Generic
Imports SchemaAudit
Imports Framework

<Serializable()> _
<CLSCompliant(True)> _
Partial Public Class CButton
    Inherits CBaseDynamicAudited
    Implements IComparable(Of CButton)

#Region "Member Variables"
    Protected m_buttonId As Int32
    Protected m_buttonName As String
    Protected m_buttonPaypalCode As String
    Protected m_buttonPrice As Decimal
    Protected m_buttonCreated As DateTime

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal dataSrc As CDataSrc)
        MyBase.New(dataSrc)
    End Sub

    Protected Friend Sub New(ByVal buttonId As Int32)
        MyBase.New(buttonId)
    End Sub

    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal buttonId As Int32)
        MyBase.New(dataSrc, buttonId)
    End Sub

    Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal buttonId As Int32, ByVal txOrNull As IDbTransaction)
        MyBase.New(dataSrc, buttonId, txOrNull)
    End Sub

    Protected Overrides Sub InitValues_Custom()
        ' Runs when values are initialized, so each new button starts stamped with the local
        ' current time.
        m_buttonCreated = DateTime.Now
    End Sub

#End Region

#Region "Relationships"

    Protected Overrides Function DefaultDataSrc() As CDataSrc
        Return CDataSrc.Default
    End Function

    Public ReadOnly Property Products() As CProductList
        Get
            ' Served from the product cache and can lag the database; Products_ reads current rows
            ' within a transaction.
            Return CProduct.Cache.GetByPaypalButtonId(Me.ButtonId)
        End Get
    End Property

    Protected Function Products_(ByVal tx As IDbTransaction) As CProductList
        Return New CProduct(DataSrc).SelectByPaypalButtonId(Me.ButtonId, tx)
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property NameAndPrice() As String
        Get
            ' The "C" format uses the current culture's currency, so name Gold with price 9.5
            ' gives "Gold ($9.50)" under en-US.
            Return Me.ButtonName & " (" & Me.ButtonPrice.ToString("C") & ")"
        End Get
    End Property

#End Region

#Region "Methods"

#Region "Special Queries"

#Region "Caching"

#Region "Public Interface"

    Private Shared Function LoadCache() As CButtonList
        Return New CButton().SelectAll()
    End Function

    Private Shared Sub SetCache(ByVal value As CButtonList)
        ' A null list is stored unsorted; any other list is sorted in place by CompareTo before it
        ' replaces the cached entry.
        If Not IsNothing(value) Then
            value.Sort()
        End If

        CCache.Set(CACHE_KEY, value)
    End Sub

    Private Function CacheGetById(ByVal list As CButtonList) As CButton
        Return list.GetById(Me.ButtonId)
    End Function

    Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CButton
        ' The copy takes the target data source and every field except ButtonId, and is saved at
        ' once with txOrNull as given.
        Dim obj As CButton = New CButton(Me, target)
        obj.Save(txOrNull)
        Return obj

    End Function

#End Region

#End Region

#End Region

#End Region

    Protected Overrides Sub ToXml_Custom(ByVal w As XmlWriter)
    End Sub

    Public Sub New(ByVal original As CButton, ByVal target As CDataSrc)
        m_dataSrc = target
        Me.ButtonName = original.ButtonName
        Me.ButtonPaypalCode = original.ButtonPaypalCode
        Me.ButtonPrice = original.ButtonPrice
        Me.ButtonCreated = original.ButtonCreated
    End Sub

End Class
