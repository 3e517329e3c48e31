' Holds a list of email templates with search, copying, paging, sorting, CSV export, bulk save and
' delete, and cached lookups by id and by three template fields. Lookups are built lazily from the
' current items on first read and kept until they are dropped. The list's own Add and Remove keep
' the id dictionary in step and clear the id list and the group lookups. Items changed through the
' base List methods are only picked up by the id dictionary, which rebuilds whenever its entry
' count differs from the list count.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic

Imports System.Runtime.CompilerServices

Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Linq.Enumerable

Imports Framework
Imports System.Web


''' <summary>
''' Serializable list whose cached lookups are marked NonSerialized, so a deserialized copy starts
''' with none and builds them on first use.
''' </summary>
<Global.System.CLSCompliant(TRUE)> _
<Serializable()> _
Public Class CEmailTemplateList
		Inherits List(Of CEmailTemplate)

#Region " Utilities "

		''' <summary>
		''' Cached TemplateId values in list order, built on first read of Ids and cleared by
		''' ResetIndexes.
		''' </summary>
		Private m_ids As List(Of Integer)

		''' <summary>
		''' Trims and lowercases the text, then keeps templates whose name, subject, body or tags
		''' contain it; for example "  Welcome " becomes "welcome" and matches a subject of "Welcome
		''' aboard". Empty or Nothing input returns this same list, not a copy.
		''' </summary>
		Public Function Search(ByVal nameOrId As String) As CEmailTemplateList
			If IsNothing(nameOrId) Then nameOrId = String.Empty
			nameOrId = nameOrId.Trim.ToLower

			If String.IsNullOrEmpty(nameOrId) Then Return Me

			Dim destination As New CEmailTemplateList
			For Each obj As CEmailTemplate In Me
				If Match(nameOrId, obj) Then
					destination.Add(obj)
				End If
			Next

			Return destination
		End Function

		''' <summary>
		''' Expects the search text already lowercased by Search; each field is lowercased here so
		''' the test ignores case, and a field that is Nothing is skipped rather than failing.
		''' </summary>
		Private Function Match(ByVal name As String, ByVal obj As CEmailTemplate) As Boolean
			If String.IsNullOrEmpty(name) Then Return True
			If Not IsNothing(obj.TemplateName) AndAlso obj.TemplateName.ToLower.Contains(name) Then Return True
			If Not IsNothing(obj.TemplateSubject) AndAlso obj.TemplateSubject.ToLower.Contains(name) Then Return True
			If Not IsNothing(obj.TemplateBody) AndAlso obj.TemplateBody.ToLower.Contains(name) Then Return True
			If Not IsNothing(obj.TemplateTags) AndAlso obj.TemplateTags.ToLower.Contains(name) Then Return True
			Return False
		End Function

		''' <summary>
		''' A remote source gets no transaction; otherwise every item is cloned inside one
		''' transaction on the local connection, which commits only if all succeed, rolls back and
		''' rethrows on any failure, and closes the connection in every case.
		''' </summary>
		Public Function Clone(ByVal target As CDataSrc) As CEmailTemplateList
			Dim result As CEmailTemplateList

			If TypeOf target Is CDataSrcRemote Then
				result = Clone(target, Nothing)
			Else
				Dim cn As IDbConnection = target.Local.Connection
				Dim tx As IDbTransaction = cn.BeginTransaction

				Try
					result = Clone(target, tx)
					tx.Commit()
				Catch
					tx.Rollback()
					Throw
				Finally
					cn.Close()
				End Try
			End If
			Return result
		End Function

		''' <summary>
		''' Each item clones itself to the target, so the result keeps this list's order and holds
		''' new objects.
		''' </summary>
		Public Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CEmailTemplateList
			Dim dest As New CEmailTemplateList(Me.Count)

			For Each item As CEmailTemplate In Me
				dest.Add(item.Clone(target, txOrNull))
			Next

			Return dest
		End Function

  Public Shadows Sub ExportToCsv(ByVal response As HttpResponse)
			ExportToCsv(response, "EmailTemplates.csv")
  End Sub

		''' <summary>
		''' The response and file name go to CDataSrc before the rows are written; the writer is
		''' flushed before the response is ended, or buffered rows would be lost.
		''' </summary>
		Public Shadows Sub ExportToCsv(ByVal response As HttpResponse, ByVal fileName As String)
			CDataSrc.ExportToCsv(response, fileName)
			Dim sw As New System.IO.StreamWriter(response.OutputStream)
			ExportToCsv(sw)
			sw.Flush()
			response.End()
		End Sub

		''' <summary>
		''' The Using block closes the file even if writing a row throws.
		''' </summary>
		Public Shadows Sub ExportToCsv(ByVal filePath As String)
			Using sw As New System.IO.StreamWriter(filePath)
				ExportToCsv(sw)
			End Using
		End Sub

		''' <summary>
		''' Writes one heading row, then one row per template. Each array is declared with an upper
		''' bound of 6, so it holds seven cells, indices 0 to 6, and each heading index must match
		''' the value index of the same column.
		''' </summary>
		Protected Shadows Sub ExportToCsv(ByVal sw As System.IO.StreamWriter)

			Dim heading As String() = New String(6) {}
			Dim values As Object()

			heading(0) = "TemplateId"
			heading(1) = "TemplateName"
			heading(2) = "TemplateHasSubject"
			heading(3) = "TemplateSubject"
			heading(4) = "TemplateIsHtml"
			heading(5) = "TemplateBody"
			heading(6) = "TemplateTags"

			Dim obj As CEmailTemplate

			CDataSrc.ExportToCsv(heading, sw)

			For Each obj In Me
				values = New Object(6) {}
				values(0) = obj.TemplateId
				values(1) = obj.TemplateName
				values(2) = obj.TemplateHasSubject
				values(3) = obj.TemplateSubject
				values(4) = obj.TemplateIsHtml
				values(5) = obj.TemplateBody
				values(6) = obj.TemplateTags

				CDataSrc.ExportToCsv(values, sw)
			Next

		End Sub

#End Region

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal capacity As Integer)
    MyBase.New(capacity)
  End Sub

  ''' <summary>
  ''' Copies the items and, if present, the source's id dictionary.
  ''' </summary>
  Public Sub New(ByVal list As CEmailTemplateList)
				MyBase.New(list)
    ' The copy gets its own copy of the source list's dictionary, so index changes made through
    ' either list stay out of the other.
    If Not IsNothing(list._index) Then _index = New Dictionary(Of Integer, CEmailTemplate)(list._index)
  End Sub

  ''' <summary>
  ''' Each element is cast to CEmailTemplate, so a list holding anything else throws a cast error
  ''' partway through.
  ''' </summary>
  Public Sub New(ByVal list As IList)
    MyBase.New(list.Count)

    For Each obj As CEmailTemplate In list
      MyBase.Add(obj)
    Next

  End Sub

  ''' <summary>
  ''' A count at or above the list size returns this same list; otherwise the first page of that
  ''' size is copied.
  ''' </summary>
  Public Function Top(ByVal count As Integer) As CEmailTemplateList
    If count >= Me.Count Then Return Me

    Return New CEmailTemplateList(CUtilities.Page(Me, count, 0))
  End Function

  ''' <summary>
  ''' Takes the last items; with 10 items and a count of 3, GetRange(7, 3) returns items 7 to 9, and
  ''' a count over 10 is clamped to 10.
  ''' </summary>
  Public Function Bottom(ByVal count As Integer) As CEmailTemplateList
    If count > Me.Count Then
      count = Me.Count
    End If
    Return New CEmailTemplateList(GetRange(Me.Count - count, count))
  End Function

  Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CEmailTemplateList
    Return New CEmailTemplateList(CUtilities.Page(Me, pageSize, pageIndex))
  End Function

  ''' <summary>
  ''' Compares the named property across all items by reflection.
  ''' </summary>
  Public Function HaveSameValue(ByVal propertyName As String) As Boolean
    Return CReflection.HaveSameValue(Me, propertyName)
  End Function

  Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
    CReflection.SetSameValue(Me, propertyName, value)
  End Sub

#Region " SortBy "

  ''' <summary>
  ''' Adapts the reflection-based property comparer to the typed IComparer that List.Sort needs.
  ''' </summary>
  Private Class CEmailTemplateList_SortBy
    Inherits CReflection.GenericSortBy
    Implements System.Collections.Generic.IComparer(Of CEmailTemplate)

    Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
      MyBase.New(propertyName, descending, list)
    End Sub

    Public Shadows Function Compare(ByVal x As CEmailTemplate, ByVal y As CEmailTemplate) As Integer Implements System.Collections.Generic.IComparer(Of CEmailTemplate).Compare
      Return MyBase.Compare(x, y)
    End Function
  End Class

  ''' <summary>
  ''' Sorts a copy, so this list's order is left unchanged.
  ''' </summary>
  Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CEmailTemplateList
    Dim dest As New CEmailTemplateList(Me)

    If Me.Count = 0 Then
      Return dest
    End If

    dest.Sort(New CEmailTemplateList_SortBy(propertyName, descending, Me))

    Return dest
  End Function

#End Region

#Region " Save / Delete "

  ''' <summary>
  ''' Uses the data source of the first item for all items; an empty list does nothing.
  ''' </summary>
  Public Sub SaveAll()
    If Count = 0 Then Return
    SaveAll(Item(0).DataSrc)
  End Sub

  Public Sub DeleteAll()
    If Count = 0 Then Return
    DeleteAll(Item(0).DataSrc)
  End Sub

  Public Sub SaveAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkSave(Me)
  End Sub

  Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkDelete(Me)
  End Sub

  ''' <summary>
  ''' Saves each item in turn with the given transaction, or none when it is Nothing.
  ''' </summary>
  Public Sub SaveAll(ByVal txOrNull As IDbTransaction)
    For Each obj As CEmailTemplate In Me
      obj.Save(txOrNull)
    Next
  End Sub

  Public Sub DeleteAll(ByVal txOrNull As IDbTransaction)
    For Each obj As CEmailTemplate In Me
      obj.Delete(txOrNull)
    Next
  End Sub

  ''' <summary>
  ''' Like SaveAll, but passes the isolation level so the bulk save runs under it.
  ''' </summary>
  Public Sub SaveAll(ByVal txIsolationLevel As IsolationLevel)
    If Count = 0 Then Return
    SaveAll(Item(0).DataSrc, txIsolationLevel)
  End Sub

  Public Sub DeleteAll(ByVal txIsolationLevel As IsolationLevel)
    If Count = 0 Then Return
    DeleteAll(Item(0).DataSrc, txIsolationLevel)
  End Sub

  Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
    dataSrc.BulkSave(Me, txIsolationLevel)
  End Sub

  Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As IsolationLevel)
    dataSrc.BulkDelete(Me, txIsolationLevel)
  End Sub
#End Region

  ''' <summary>
  ''' Reads return the same cached list until Add or Remove clears it.
  ''' </summary>
  Public ReadOnly Property Ids() As List(Of Integer)
    Get
      If m_ids Is Nothing Then
        Dim list As New List(Of Integer)(Count)
        For Each obj As CEmailTemplate In Me
          list.Add(obj.TemplateId)
        Next
        m_ids = list
      End If
      Return m_ids
    End Get
  End Property

  ''' <summary>
  ''' Result order follows the ids argument; ids with no match are skipped, and a repeated id adds
  ''' the same template again.
  ''' </summary>
  Public Function GetByIds(ByVal ids As List(Of Integer)) As CEmailTemplateList
    Dim result As New CEmailTemplateList(ids.Count)
    For Each id As Integer In ids
      If Not GetById(id) Is Nothing Then result.Add(GetById(id))
    Next
    Return result
  End Function

  '<gendoc>
  'Re-builds the index
  '</gendoc>
  Public Overloads Sub Add(ByVal item As CEmailTemplate)
    ' An id already in the dictionary keeps its first template, while the list still gains the new
    ' item.
    If Not IsNothing(_index) Then
      If Not _index.ContainsKey(item.TemplateId) Then
        _index(item.TemplateId) = item
      End If
    End If
    MyBase.Add(item)
    ResetIndexes()
  End Sub

  '<gendoc>
  'Re-builds the index
  '</gendoc>
  Public Overloads Sub Remove(ByVal item As CEmailTemplate)
    If Not IsNothing(_index) Then
      If _index.ContainsKey(item.TemplateId) Then
        _index.Remove(item.TemplateId)
      End If
    End If
    MyBase.Remove(item)
    ResetIndexes()
  End Sub

  ''' <summary>
  ''' Add and Remove drop the id list and the lookups built from the items, so each is built
  ''' afresh from the current items on its next read.
  ''' </summary>
  Private Sub ResetIndexes()
    m_ids = Nothing
    _indexByProductTypeId = Nothing
    _indexByHasSubject = Nothing
    _indexByIsHtml = Nothing
  End Sub

  '<gendoc>
  'Re-builds the index
  '</gendoc>
  Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CEmailTemplate))
    For Each item As CEmailTemplate In itemsToAdd
      Add(item)
    Next
  End Sub

  '<gendoc>
  'Re-builds the index
  '</gendoc>
  Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CEmailTemplate))
    For Each item As CEmailTemplate In itemsToRemove
      Remove(item)
    Next
  End Sub

#Region " Indexes "

  ''' <summary>
  ''' Returns Nothing when no template has the id.
  ''' </summary>
  Public Function GetById(ByVal templateId As Integer) As CEmailTemplate
    Dim item As CEmailTemplate = Nothing
    Index.TryGetValue(templateId, item)
    Return item
  End Function

  <NonSerialized()> Dim _index As Dictionary(Of Integer, CEmailTemplate)

  ''' <summary>
  ''' The cached dictionary is reused only while its entry count equals the list count. For example,
  ''' after three items are added through the base List, 5 entries against 8 items triggers a
  ''' rebuild. In a rebuild, the last template with a repeated id wins.
  ''' </summary>
  Private ReadOnly Property Index() As Dictionary(Of Integer, CEmailTemplate)
    Get

      If Not IsNothing(_index) Then
        If _index.Count = Me.Count Then
          Return _index
        End If
      End If

      ' Filled before it is stored, so a reader on another thread never sees a part-built index.
      Dim result As New Dictionary(Of Integer, CEmailTemplate)(Me.Count)

      For Each item As CEmailTemplate In Me
        result(item.TemplateId) = item
      Next

      _index = result
      Return _index
    End Get
  End Property

#Region " ProductTypeId Index "

  ''' <summary>
  ''' An unknown product type id stores a new empty list under that key, so later calls return the
  ''' same instance, and items added to the returned list show up in later lookups.
  ''' </summary>
  Public Function GetByProductTypeId(ByVal productTypeId As Integer) As CEmailTemplateList
    Dim result As CEmailTemplateList = Nothing
    If Not IndexByProductTypeId.TryGetValue(productTypeId, result) Then
      result = New CEmailTemplateList
      IndexByProductTypeId.Item(productTypeId) = result
    End If
    Return result
  End Function

  <NonSerialized()> Dim _indexByProductTypeId As Dictionary(Of Integer, CEmailTemplateList)

  Private ReadOnly Property IndexByProductTypeId() As Dictionary(Of Integer, CEmailTemplateList)
    Get

      ' Built from the current contents and then kept for later calls until Add or Remove.
      If IsNothing(_indexByProductTypeId) Then
        Dim relationship As New Dictionary(Of Integer, CEmailTemplateList)

        Dim result As CEmailTemplateList = Nothing

        ' Each group is filled with its own Add, giving every group its own id dictionary and
        ' lookups.
        For Each item As CEmailTemplate In Me
          If Not relationship.TryGetValue(item.TemplateProductTypeId, result) Then
            result = New CEmailTemplateList
            relationship.Item(item.TemplateProductTypeId) = result
          End If

          result.Add(item)
        Next

        _indexByProductTypeId = relationship
      End If

      Return _indexByProductTypeId
    End Get
  End Property

#End Region

#Region " HasSubject Index "

  ''' <summary>
  ''' There are at most two groups, true and false; a missing one is stored as an empty list on
  ''' first request.
  ''' </summary>
  Public Function GetByHasSubject(ByVal hasSubject As Boolean) As CEmailTemplateList
    Dim result As CEmailTemplateList = Nothing
    If Not IndexByHasSubject.TryGetValue(hasSubject, result) Then
      result = New CEmailTemplateList
      IndexByHasSubject.Item(hasSubject) = result
    End If
    Return result
  End Function

  <NonSerialized()> Dim _indexByHasSubject As Dictionary(Of Boolean, CEmailTemplateList)

  Private ReadOnly Property IndexByHasSubject() As Dictionary(Of Boolean, CEmailTemplateList)
    Get

      If IsNothing(_indexByHasSubject) Then
        Dim relationship As New Dictionary(Of Boolean, CEmailTemplateList)

        Dim result As CEmailTemplateList = Nothing

        For Each item As CEmailTemplate In Me
          If Not relationship.TryGetValue(item.TemplateHasSubject, result) Then
            result = New CEmailTemplateList
            relationship.Item(item.TemplateHasSubject) = result
          End If

          result.Add(item)
        Next

        _indexByHasSubject = relationship
      End If

      Return _indexByHasSubject
    End Get
  End Property

#End Region

#Region " IsHtml Index "

  ''' <summary>
  ''' Like GetByHasSubject but grouped on TemplateIsHtml; the returned list is the cached group
  ''' itself.
  ''' </summary>
  Public Function GetByIsHtml(ByVal isHtml As Boolean) As CEmailTemplateList
    Dim result As CEmailTemplateList = Nothing
    If Not IndexByIsHtml.TryGetValue(isHtml, result) Then
      result = New CEmailTemplateList
      IndexByIsHtml.Item(isHtml) = result
    End If
    Return result
  End Function

  <NonSerialized()> Dim _indexByIsHtml As Dictionary(Of Boolean, CEmailTemplateList)

  Private ReadOnly Property IndexByIsHtml() As Dictionary(Of Boolean, CEmailTemplateList)
    Get

      If IsNothing(_indexByIsHtml) Then
        Dim relationship As New Dictionary(Of Boolean, CEmailTemplateList)

        Dim result As CEmailTemplateList = Nothing

        For Each item As CEmailTemplate In Me
          If Not relationship.TryGetValue(item.TemplateIsHtml, result) Then
            result = New CEmailTemplateList
            relationship.Item(item.TemplateIsHtml) = result
          End If

          result.Add(item)
        Next

        _indexByIsHtml = relationship
      End If

      Return _indexByIsHtml
    End Get
  End Property

#End Region

#End Region

End Class
