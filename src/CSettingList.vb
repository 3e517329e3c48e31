' Holds a list of settings with search, copy, paging, sorting, CSV export and bulk save or delete
' through a data source. Id lookups go through a dictionary built lazily from the items, and
' type-id lookups go through another dictionary built the same way. The id list and the type-id
' lookup are dropped by the custom Add and Remove and rebuilt on their next read. The id
' dictionary is updated in place by Add and Remove, and it is rebuilt whenever its size no longer
' matches the list. Moving an item rewrites every sort order, saves all items and clears the
' shared setting cache.
Imports Framework
Imports SchemaAudit

<Serializable(), CLSCompliant(True)> _
Public Class CSettingList
	Inherits List(Of CSetting)

#Region " IList properties "
	Private m_ids As List(Of Integer)
#End Region

#Region " Search "
	''' <summary>
	''' The term is trimmed and lower-cased, so " Foo " matches a SettingString of "MyFOOBar". An
	''' empty or Nothing term returns this same list rather than a copy.
	''' </summary>
	Public Function Search(ByVal nameOrId As String) As CSettingList
		If IsNothing(nameOrId) Then nameOrId = String.Empty
		nameOrId = nameOrId.Trim.ToLower

		If Not String.IsNullOrEmpty(nameOrId) Then
		End If

		If String.IsNullOrEmpty(nameOrId) Then
			Return Me
		Else
			Dim newList As New CSettingList

			For Each o As CSetting In Me
				If Match(nameOrId, o) Then
					newList.Add(o)
				End If
			Next

			Return newList
		End If
	End Function
	''' <summary>
	''' Case-insensitive substring test on SettingString only. An item whose SettingString is
	''' Nothing never matches a non-empty term.
	''' </summary>
	Private Function Match(ByVal name As String, ByVal obj As CSetting) As Boolean
		If Not String.IsNullOrEmpty(name) Then
			If Not IsNothing(obj.SettingString) AndAlso obj.SettingString.ToLower.Contains(name) Then
				Return True
			End If

			Return False
		End If

		Return True
	End Function
#End Region

#Region " Clone "
	''' <summary>
	''' A remote target gets no transaction. Against a local target, every item is cloned inside one
	''' transaction, so a failure on any item rolls back all of them and rethrows. The connection is
	''' closed whether the clone succeeds or fails.
	''' </summary>
	Public Overloads Function Clone(ByVal target As CDataSrc) As CSettingList
		If TypeOf target Is CDataSrcRemote Then
			Return Me.Clone(target, Nothing)
		Else
			Dim cn As IDbConnection = target.Local.Connection
			Dim tx As IDbTransaction = cn.BeginTransaction
			Try
				Dim res As CSettingList = Me.Clone(target, tx)
				tx.Commit()
				Return res
			Catch
				tx.Rollback()
				Throw
			Finally
				cn.Close()
			End Try
		End If
	End Function
	Public Overloads Function Clone(ByVal target As CDataSrc, ByVal txOrNull As IDbTransaction) As CSettingList
		' The result is pre-sized and keeps the source order, one clone per item.
		Dim res As New CSettingList(Me.Count)
		For Each obj As CSetting In Me
			res.Add(obj.Clone(target, txOrNull))
		Next
		Return res
	End Function
#End Region

#Region " CsvExport "
	Public Sub ExportToCsv(ByVal response As System.Web.HttpResponse)
		Me.ExportToCsv(response, "Settings.csv")
	End Sub
	''' <summary>
	''' The response is set up before any row is written. The writer is then flushed before End, so
	''' the buffered CSV reaches the output.
	''' </summary>
	Public Sub ExportToCsv(ByVal response As System.Web.HttpResponse, ByVal fileName As String)
		CDataSrc.ExportToCsv(response, fileName)

		Dim sw As New IO.StreamWriter(response.OutputStream)
		Me.ExportToCsv(sw)
		sw.Flush()

		response.End()
	End Sub
	Public Sub ExportToCsv(ByVal filePath As String)
		' Using closes the file even if writing a row throws.
		Using sw As New System.IO.StreamWriter(filePath)
			Me.ExportToCsv(sw)
		End Using
	End Sub
	Protected Sub ExportToCsv(ByVal sw As System.IO.StreamWriter)
		Dim row As Object()
		' The header names must stay in the same order as the values in each row below.
		Dim fields() As String = {"SettingId", _
															"SettingInteger", _
															"SettingString" _
														 }
		CDataSrc.ExportToCsv(fields, sw)
		For Each obj As CSetting In Me
			row = New Object() {obj.SettingId, _
						 obj.SettingInteger, _
						 obj.SettingString _
						}
			CDataSrc.ExportToCsv(row, sw)
		Next
	End Sub
#End Region

#Region " Constructors "
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal capacity As Integer)
		MyBase.New(capacity)
	End Sub
	Public Sub New(ByVal list As CSettingList)
		' The copy gets its own copy of the source's id index dictionary.
		MyBase.New(list)
		If Not IsNothing(list._index) Then _index = New Dictionary(Of Integer, CSetting)(list._index)
	End Sub
	''' <summary>
	''' Items are added through the base class, so no lookup is touched. The new list starts with no
	''' index of its own.
	''' </summary>
	Public Sub New(ByVal list As System.Collections.IList)
		MyBase.New(list.Count)
		Dim obj As CSetting
		For Each obj In list
			MyBase.Add(obj)
		Next
	End Sub
	Public Function Top(ByVal count As Integer) As CSettingList
		' A count at or above the size returns this same list, not a copy.
		If count >= Me.Count Then
			Return Me
		Else
			Return New CSettingList(CUtilities.Page(Me, count, 0))
		End If
	End Function
	Public Function Bottom(ByVal count As Integer) As CSettingList
		' Clamped so the range stays inside the list: with 10 items, Bottom(3) takes items 7 to 9,
		' and Bottom(20) takes all 10.
		If count > Me.Count Then count = Me.Count
		Return New CSettingList(Me.GetRange(Me.Count - count, count))
	End Function
	Public Function Page(ByVal pageSize As Integer, ByVal pageIndex As Integer) As CSettingList
		Return New CSettingList(CUtilities.Page(Me, pageSize, pageIndex))
	End Function
#End Region

#Region " Reflection "
	Public Function HaveSameValue(ByVal propertyName As String) As Boolean
		Return CReflection.HaveSameValue(Me, propertyName)
	End Function
	Public Sub SetSameValue(ByVal propertyName As String, ByVal value As Object)
		CReflection.SetSameValue(Me, propertyName, value)
	End Sub
	Private Class CSettingList_SortBy
		Inherits CReflection.GenericSortBy
		Implements IComparer(Of CSetting)

		Public Sub New(ByVal propertyName As String, ByVal descending As Boolean, ByVal list As IList)
			MyBase.New(propertyName, descending, list)
		End Sub
		Public Shadows Function Compare(ByVal x As CSetting, ByVal y As CSetting) As Integer Implements System.Collections.Generic.IComparer(Of CSetting).Compare
			Return MyBase.Compare(x, y)
		End Function
	End Class
	''' <summary>
	''' The sort runs on a copy, so this list keeps its order. An empty list returns an empty copy.
	''' </summary>
	Public Function SortBy(ByVal propertyName As String, Optional ByVal descending As Boolean = False) As CSettingList
		Dim list As New CSettingList(Me)
		If Me.Count = 0 Then Return list
		list.Sort(New CSettingList_SortBy(propertyName, descending, Me))
		Return list
	End Function
#End Region

#Region " Database "
  ''' <summary>
  ''' The parameterless and isolation-level overloads take the data source of the first item. They
  ''' do nothing on an empty list.
  ''' </summary>
  Public Sub SaveAll()
    If Me.Count = 0 Then Exit Sub
    Me.SaveAll(Me.Item(0).DataSrc)
  End Sub
  Public Sub DeleteAll()
    If Me.Count = 0 Then Exit Sub
    Me.DeleteAll(Me.Item(0).DataSrc)
  End Sub
  Public Sub SaveAll(ByVal dataSrc As CDataSrc)
    dataSrc.BulkSave(Me)
  End Sub
    Public Sub DeleteAll(ByVal dataSrc As CDataSrc)
      dataSrc.BulkDelete(Me)
    End Sub
  ''' <summary>
  ''' Each item is saved on its own in the given transaction, or with none when it is Nothing.
  ''' </summary>
  Public Sub SaveAll(ByVal txOrNull As System.Data.IDbTransaction)
    For Each obj As CSetting In Me
      obj.Save(txOrNull)
    Next
  End Sub
    Public Sub DeleteAll(ByVal txOrNull As System.Data.IDbTransaction)
      For Each obj As CSetting In Me
        obj.Delete(txOrNull)
      Next
    End Sub
  Public Sub SaveAll(ByVal txIsolationLevel As System.Data.IsolationLevel)
    If Me.Count = 0 Then Exit Sub
    Me.SaveAll(Me.Item(0).DataSrc, txIsolationLevel)
  End Sub
    Public Sub DeleteAll(ByVal txIsolationLevel As System.Data.IsolationLevel)
      If Me.Count = 0 Then Exit Sub
      Me.DeleteAll(Me.Item(0).DataSrc, txIsolationLevel)
    End Sub
  Public Sub SaveAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As System.Data.IsolationLevel)
    dataSrc.BulkSave(Me, txIsolationLevel)
  End Sub
    Public Sub DeleteAll(ByVal dataSrc As CDataSrc, ByVal txIsolationLevel As System.Data.IsolationLevel)
      dataSrc.BulkDelete(Me, txIsolationLevel)
    End Sub
#End Region

#Region " Ids "
	''' <summary>
	''' Built on first read and kept until Add or Remove drops it.
	''' </summary>
	Public ReadOnly Property Ids() As List(Of Integer)
		Get
			If m_ids Is Nothing Then
				Dim res As New List(Of Integer)(Me.Count)
				For Each it As CSetting In Me
					res.Add(it.SettingId)
				Next
				m_ids = res
			End If
			Return m_ids
		End Get
	End Property
	''' <summary>
	''' The result follows the order of the given ids. Ids not in this list are skipped, and a
	''' repeated id adds its item again.
	''' </summary>
	Public Function GetByIds(ByVal ids As List(Of Integer)) As CSettingList
		Dim res As New CSettingList(ids.Count)
		For Each id As Integer In ids
			If Me.GetById(id) IsNot Nothing Then
				res.Add(Me.GetById(id))
			End If
		Next
		Return res
	End Function
#End Region

#Region " Custom Add/Remove (bulk) "
  Public Overloads Sub Add(ByVal item As CSetting)
    ' The index is only patched if it has been built. An id already present keeps its first item.
    If Not IsNothing(_index) Then
      If Not _index.ContainsKey(item.SettingId) Then
        _index(item.SettingId) = item
      End If
    End If
    MyBase.Add(item)
    ResetIndexes()
  End Sub
  Public Overloads Sub Remove(ByVal item As CSetting)
    If Not IsNothing(_index) Then
      If _index.ContainsKey(item.SettingId) Then
        _index.Remove(item.SettingId)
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
    _indexByTypeId = Nothing
  End Sub
  Public Overloads Sub Add(ByVal itemsToAdd As IList(Of CSetting))
    For Each obj As CSetting In itemsToAdd
      Me.Add(obj)
    Next
  End Sub
  Public Overloads Sub Remove(ByVal itemsToRemove As IList(Of CSetting))
    For Each obj As CSetting In itemsToRemove
      Me.Remove(obj)
    Next
  End Sub
#End Region

#Region " Move "
  Public Sub MoveUp(ByVal s As CSetting)
    Me.Move(s, -1)
  End Sub
  Public Sub MoveDown(ByVal s As CSetting)
    Me.Move(s, +1)
  End Sub
  Public Sub SortAlphabetically()
    For Each s As CSetting In Me
      s.SettingSortOrder = 0
    Next

    Me.SaveAll()

    CSetting.Cache = Nothing
  End Sub
  ''' <summary>
  ''' Positions outside 0 to Count-1 do nothing. With 3 items, MoveUp on the first gives -1 and
  ''' returns, while MoveDown on the second moves it to index 2.
  ''' </summary>
  Private Sub Move(ByVal s As CSetting, ByVal change As Integer)
    If IsNothing(s) Then Exit Sub

    Dim newIndex As Integer = Me.IndexOf(s) + change
    If newIndex < 0 Then Exit Sub
    If newIndex > Me.Count - 1 Then Exit Sub

    ' The reordering happens on a copy that holds the same items. ResetOrdinals therefore writes
    ' the new sort orders onto this list's items, and SaveAll stores them, while this list keeps
    ' its own order.
    Dim list As New CSettingList(Me.Count)
    list.AddRange(Me)

    With list
      .Remove(s)
      .Insert(newIndex, s)
      .ResetOrdinals()
    End With

    Me.SaveAll()

    ' Cleared so later reads of the cache pick up the saved orders.
    CSetting.Cache = Nothing
  End Sub
  ''' <summary>
  ''' Each item's sort order becomes its position, 0 to Count-1.
  ''' </summary>
  Private Sub ResetOrdinals()
    For i As Integer = 0 To Me.Count - 1
      Me.Item(i).SettingSortOrder = i
    Next
  End Sub
#End Region

#Region " Index "
	<NonSerialized()> _
	Private _index As System.Collections.Generic.Dictionary(Of Integer, CSetting)

	Public Function GetById(ByVal settingId As Integer) As CSetting
		Dim ret As CSetting = Nothing
		Me.Index.TryGetValue(settingId, ret)
		Return ret
	End Function
	Private ReadOnly Property Index() As System.Collections.Generic.Dictionary(Of Integer, CSetting)
		Get
			If Not IsNothing(_index) Then
				' When two items share an id, the dictionary keeps the last one and holds fewer
				' entries than the list. The count check then fails, so the index is rebuilt on
				' every read.
				If _index.Count = Me.Count Then
					Return _index
				End If
			End If
			' Filled before it is stored, so a reader on another thread never sees a part-built index.
			Dim result As New System.Collections.Generic.Dictionary(Of Integer, CSetting)(Me.Count)
			For Each obj As CSetting In Me
				result(obj.SettingId) = obj
			Next
			_index = result
			Return _index
		End Get
	End Property
#End Region

#Region " IndexByTypeId "
	<NonSerialized()> _
	Private _indexByTypeId As System.Collections.Generic.Dictionary(Of Byte, CSettingList)

	Public Function GetByTypeId(ByVal typeId As Byte) As CSettingList
		Dim ret As CSettingList = Nothing
		' A type id with no items gets an empty list, which is stored so later calls return that
		' same list until Add or Remove drops the lookup.
		If Not Me.IndexByTypeId.TryGetValue(typeId, ret) Then
			ret = New CSettingList
			Me.IndexByTypeId(typeId) = ret
		End If
		Return ret
	End Function
	''' <summary>
	''' Built on first use, and again after Add or Remove.
	''' </summary>
	Private ReadOnly Property IndexByTypeId() As System.Collections.Generic.Dictionary(Of Byte, CSettingList)
		Get
			If IsNothing(_indexByTypeId) Then
				Dim index As New System.Collections.Generic.Dictionary(Of Byte, CSettingList)
				Dim listOrNull As CSettingList = Nothing
				For Each obj As CSetting In Me
					' Items are grouped by type id in list order. Each group is a new list filled
					' through the custom Add.
					If Not index.TryGetValue(obj.SettingTypeId, listOrNull) Then
						listOrNull = New CSettingList
						index(obj.SettingTypeId) = listOrNull
					End If
					listOrNull.Add(obj)
				Next
				_indexByTypeId = index
			End If
			Return _indexByTypeId
		End Get
	End Property
#End Region

End Class
