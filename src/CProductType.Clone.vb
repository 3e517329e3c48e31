' Copies a product type's name and flag into a new instance bound to another data source, saves
' that copy and returns it. No extra XML is written beyond the base serialisation.
Imports System.Data
Imports System.Data.SqlClient

Imports Framework
Imports Framework.CAdoData
Imports SchemaAudit
Imports System.Xml

Partial Public Class CProductType
  Inherits CBaseDynamicAudited
  Implements IComparable(Of CProductType)

#Region "Custom serialisation"

  Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CProductType
    ' TypeId is not copied, so the new instance keeps the field's default id.
    Dim copy As New CProductType(Me, target)
    copy.Save(txOrNull)
    Return copy
  End Function

  Protected Overrides Sub ToXml_Custom(w As XmlWriter)
  End Sub

  'copy constructor
  Public Sub New(ByVal original As CProductType, ByVal target As CDataSrc)
    Me.m_dataSrc = target
    m_typeName	= original.TypeName
    m_typeIsSet	= original.TypeIsSet
  End Sub


#End Region

End Class
