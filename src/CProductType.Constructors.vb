' Offers construction with or without an explicit data source, and optionally by type id and
' transaction. Each form hands straight to the base class. DefaultDataSrc returns
' CDataSrc.Default() as this class's default source.
Imports System.Data
Imports System.Data.SqlClient

Imports Framework
Imports Framework.CAdoData
Imports SchemaAudit

Partial Public Class CProductType
	Inherits CBaseDynamicAudited
  Implements IComparable(Of CProductType)

#Region "Constructors"
	Public Sub New()
		MyBase.New
  End Sub

  Public Sub New(ByVal dataSrc As CDataSrc)
    MyBase.New(dataSrc)
  End Sub

  Protected Friend Sub New(ByVal typeId As Byte)
    MyBase.New(typeId)
  End Sub

  Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal typeId As Byte)
    MyBase.New(dataSrc, typeId)
  End Sub

  Protected Friend Sub New(ByVal dataSrc As CDataSrc, ByVal typeId As Byte, ByVal txOrNull As IDbTransaction)
    MyBase.New(dataSrc, typeId, txOrNull)
  End Sub

  ''' <summary>
  ''' No field needs a starting value beyond its language default.
  ''' </summary>
  Protected Overrides Sub InitValues_Custom()
  End Sub

  Protected Overrides Function DefaultDataSrc() As CDataSrc
    Return CDataSrc.Default()
  End Function

#End Region

End Class
