' Adds helpers that reach this type's products, display strings built from those products, a
' delete override and cache loading. Products reads from the CProduct cache, while Products_
' queries the data source inside a given transaction. PluralAndActive, TypeNameAndCount and
' ProductCount all go through the cached Products.
Imports Framework
Imports SchemaAudit

Partial Public Class CProductType
	Inherits CBaseDynamicAudited
  Implements IComparable(Of CProductType)

#Region "Embedded Types Helpers"
  Public ReadOnly Property Products() As CProductList
    Get
			Return CProduct.Cache.GetByTypeId(TypeId)
    End Get
  End Property

  Protected Function Products_(ByVal tx As IDbTransaction) As CProductList
    Return New CProduct(Me.DataSrc()).SelectByTypeId(TypeId, tx)
  End Function
#End Region

#Region "CustomEmbellishers"
  Private m_plural As String
  Public ReadOnly Property Plural() As String
    Get
      If IsNothing(m_plural) Then
        ' Built once and then kept: for example, TypeName "Widget" gives "Widgets", and a later
        ' change to TypeName leaves it unchanged.
        m_plural = TypeName & "s"
      End If
      Return m_plural
    End Get
  End Property

  Public ReadOnly Property PluralAndActive() As String
    Get
      Return CUtilities.NameAndCount(Plural, Products.Active)
    End Get
  End Property

  Public ReadOnly Property TypeNameAndCount() As String
    Get
      Return CUtilities.NameAndCount(TypeName, Products)
    End Get
  End Property

  Public ReadOnly Property ProductCount() As Integer
    Get
      Return Products.Count
    End Get
  End Property


	Overrides Sub Delete(ByVal txOrNull As IDbTransaction)
		If txOrNull Is Nothing Then
      'bulk delete (non-atomic)
      BulkDelete(Me)
    Else
			'recursive delete
			Products_(txOrNull).DeleteAll(txOrNull)

			MyBase.Delete(txOrNull)
    End If
  End Sub
#End Region


#Region "Caching"

  '''''' Cache implementation for product types
  Private Shared Function LoadCache() As CProductTypeList
    Return New CProductType().SelectAll()
  End Function

  Private Shared Sub SetCache(ByVal value As CProductTypeList)
    ' A null list is still stored, just without sorting.
    If Not IsNothing(value) Then 
			value.Sort()
    End If
    CCache.Set(CACHE_KEY, value)
  End Sub

  Private Function CacheGetById(list As CProductTypeList) As CProductType
    Return list.GetById(Me.TypeId)
  End Function

#End Region

End Class
