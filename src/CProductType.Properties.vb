' Declares the table, sort and key names the data layer uses for product types, the three backing
' fields with their properties, and ordering by TypeId. TypeId has no setter, so it can change
' only through the protected m_typeId field.
Imports Framework
Imports SchemaAudit

<Serializable()> _
<CLSCompliant(True)> _
Partial Public Class CProductType
	Inherits CBaseDynamicAudited
	Implements IComparable(Of CProductType)

#Region "Fields and properties"
    Public Const TABLE_NAME As String = "tblSyravia_ProductTypes"
    Public Const VIEW_NAME As String = ""
    Public Const ORDER_BY_COLS as String = "TypeId"
    Public Const SORTING_COLUMN As String = ""
    Public Const PRIMARY_KEY_NAME As String = "TypeId"
    ''' <summary>
    ''' Shared by every instance, and built from the class's full type name.
    ''' </summary>
    Friend Shared CACHE_KEY As String = GetType(CProductType).ToString()

  Protected m_typeId As Byte
  ReadOnly Property TypeId As Byte
    Get
      TypeId = m_typeId
    End Get
  End Property

  Protected m_typeName As String
  Public Property TypeName As String
		Get
			Return m_typeName
		End Get
		Set(value As String)
			m_typeName = value
		End Set
  End Property

  Protected m_typeIsSet As Boolean
  Public Property TypeIsSet As Boolean
		Get
			Return m_typeIsSet
		End Get
		Set(value As Boolean)
			m_typeIsSet = value
		End Set
  End Property

#End Region

#Region "Sorting"
	Overloads Function CompareTo(other As CProductType) As Integer Implements IComparable(Of CProductType).CompareTo
		' Sorts ascending by id. A null other throws, because its TypeId is read.
		Return Me.TypeId.CompareTo( other.TypeId )
	End Function
#End Region

End Class
