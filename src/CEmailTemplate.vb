' Holds one row of the email-template table and renders its body by replacing each tag named in
' TemplateTags with values from an order, its customer and a product. Templates are fetched by
' enum id from a process-wide list in Framework.CCache; the list is loaded on first read under a
' lock, sorted, and rebuilt and stored again on insert, update and delete. Container tags render
' other templates recursively with the same order, message and product override, and item tags
' loop over a product's files or child products. When a MailMessage is supplied, images are
' attached with fresh Content-IDs and referenced as cid: URLs; without a message, or when
' attaching fails, website URLs are used instead.
Imports Framework
Imports System.Xml

<Serializable()>
<CLSCompliant(True)>
Public Class CEmailTemplate
Inherits SchemaAudit.CBaseDynamicAudited
Implements IComparable(Of CEmailTemplate)

#Region " Table Definition "

	''' <summary>
	''' Primary key. It is Int32.MinValue until read or assigned (see InitValues_Auto), and it is
	''' the value used for cache lookups, CompareTo and the key update in the TemplateId setter.
	''' </summary>
	Protected m_templateId As Int32
	Protected m_templateProductTypeId As Int32
	Protected m_templateName As String
	Protected m_templateHasSubject As Boolean
	Protected m_templateSubject As String
	Protected m_templateIsHtml As Boolean
	''' <summary>
	''' Raw template text that Initialise loads into a CTemplate; ProcessSubject works on
	''' TemplateSubject instead.
	''' </summary>
	Protected m_templateBody As String
	''' <summary>
	''' Parsed by CUtilities.StringToListStr into the tag names the Process overloads act on; a tag
	''' is replaced only when it appears in this list, and tags are handled in list order.
	''' </summary>
	Protected m_templateTags As String

    ''' <summary>
    ''' Also used in the WHERE clause that the TemplateId setter builds when it changes an existing
    ''' row's key.
    ''' </summary>
    Public Const TABLE_NAME As String = "tblSyravia_EmailTemplates"
    Public Const VIEW_NAME As String = ""
	''' <summary>
	''' Returned by OrderByColumns, so it is the default ordering for the SelectWhere overload that
	''' takes no orderBy.
	''' </summary>
	Public Const ORDER_BY_COLS As String = "TemplateID"
	Public Const SORTING_COLUMN As String = ""
	Public Const PRIMARY_KEY_NAME As String = "TemplateId"

#End Region

#Region " Constructors "

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal dataSrc As Framework.CDataSrc)
		MyBase.New(dataSrc)
	End Sub

	Protected Friend Sub New(ByVal templateId As Int32)
		MyBase.New(templateId)
	End Sub

	Protected Friend Sub New(ByVal dataSrc As Framework.CDataSrc, ByVal templateId As Int32)
		MyBase.New(dataSrc, templateId)
	End Sub

	''' <summary>
	''' Takes a transaction so the row can be re-read inside the caller's transaction; OriginalState
	''' uses this overload.
	''' </summary>
	Protected Friend Sub New(ByVal dataSrc As Framework.CDataSrc, ByVal templateId As Int32, ByVal txOrNull As System.Data.IDbTransaction)
		MyBase.New(dataSrc, templateId, txOrNull)
	End Sub

#End Region

#Region " InitValues "

    ''' <summary>
    ''' No custom defaults beyond the column defaults set in InitValues_Auto.
    ''' </summary>
    Protected Overrides Sub InitValues_Custom()
    End Sub

#End Region

#Region " DefaultDataSrc "

	Protected Overrides Function DefaultDataSrc() As Framework.CDataSrc
		Return Framework.CDataSrc.Default
	End Function

#End Region

#Region " Application Cache "

	''' <summary>
	''' Type's full name; the same string object is both the cache key and the object every SyncLock
	''' in this class locks on, so all cache changes are serialised against each other.
	''' </summary>
	Friend Shared CACHE_KEY As String = GetType(CEmailTemplate).ToString

	''' <summary>
	''' Reads every row through a throwaway instance on the default data source; only the Cache
	''' getter calls this, and only when nothing is cached.
	''' </summary>
	Private Shared Function LoadCache() As CEmailTemplateList
		Return New CEmailTemplate().SelectAll()
	End Function

	''' <summary>
	''' Sorting here means every list stored through the Cache setter is in CompareTo order
	''' (ascending TemplateId). Nothing skips the sort and goes straight to CCache.Set, which is how
	''' CacheClear empties the cache.
	''' </summary>
	Private Shared Sub SetCache(ByVal value As CEmailTemplateList)
		If Not IsNothing(value) Then
			value.Sort()
		End If
		Framework.CCache.Set(CACHE_KEY, value)
	End Sub

	''' <summary>
	''' Finds the entry in the given list that has this instance's TemplateId. The cache methods use
	''' it when this object is a different instance from the one held in the list.
	''' </summary>
	Private Function CacheGetById(ByVal list As CEmailTemplateList) As CEmailTemplate
        Return list.GetById(TemplateId)
    End Function

#End Region

#Region " Clone "

	''' <summary>
	''' The copy keeps every column, including TemplateId, and is saved on the target data source in
	''' the given transaction before being returned.
	''' </summary>
	Public Function Clone(ByVal target As Framework.CDataSrc, ByVal txOrNull As System.Data.IDbTransaction) As CEmailTemplate
        Dim ret As CEmailTemplate = New CEmailTemplate(Me, target)
        ret.Save(txOrNull)
        Return ret
	End Function

#End Region

#Region " ToXml "

	''' <summary>
	''' No extra XML beyond the columns written by ToXml_Autogenerated.
	''' </summary>
	Protected Overrides Sub ToXml_Custom(ByVal w As XmlWriter)
    End Sub
#End Region

#Region " Static Get "

    ''' <summary>
    ''' The enum value is looked up as a TemplateId in the cached list, so the first call loads
    ''' every template from the database.
    ''' </summary>
    Public Shared Function [Get](ByVal id As EEmailTemplate) As CEmailTemplate
        Return CEmailTemplate.Cache.GetById(id)
    End Function


    ''' <summary>
    ''' Convenience entry point: fetches the template by id and renders it with a fresh CTemplate
    ''' from that template's body.
    ''' </summary>
    Public Shared Function Process(ByVal id As EEmailTemplate, ByVal o As COrder, msg As Net.Mail.MailMessage, Optional tempProduct As CProduct = Nothing) As String
        Return [Get](id).Process(o, msg, tempProduct)
    End Function

    ''' <summary>
    ''' A new CTemplate is built from TemplateBody on every call, so repeated or nested renders
    ''' never share replacement state.
    ''' </summary>
    Public Function Process(o As COrder, msg As Net.Mail.MailMessage, Optional tempProduct As CProduct = Nothing) As String
        Dim t As CTemplate = Initialise()
        Return Process(t, o, msg, tempProduct)
    End Function

    ''' <summary>
    ''' Checks run in order audio, manual, conference set, and the first true flag wins; a product
    ''' that is both audio and manual gets Product_Info_Audio. A product with none of the three
    ''' flags throws.
    ''' </summary>
    Public Shared Function TemplateForProductInfo(p As CProduct) As EEmailTemplate
        If p.IsAudio Then
            Return EEmailTemplate.Product_Info_Audio
        ElseIf p.IsManual Then
            Return EEmailTemplate.Product_Info_Manual
        ElseIf p.IsConferenceSet Then
            Return EEmailTemplate.Product_Info_ConferenceSet
        Else
            Throw New Exception("New Product Type?")
        End If
    End Function

#End Region

#Region " Custom Process "

    ''' <summary>
    ''' Uses the order's own product and customer.
    ''' </summary>
    Public Function ProcessSubject(o As COrder) As String
        Return ProcessSubject(o.Product, o.Customer)
    End Function

    ''' <summary>
    ''' Unlike Process, this ignores TemplateTags and only ever replaces ProductName and
    ''' ProductNameAndPrice. A Nothing or empty subject returns String.Empty without building a
    ''' template.
    ''' </summary>
    Public Function ProcessSubject(p As CProduct, c As CCustomer) As String
        If String.IsNullOrEmpty(TemplateSubject) Then
            Return String.Empty
        Else
            Dim t As CTemplate = New CTemplate
            t.Initialise(TemplateSubject)
            t.Replace("ProductName", p.ProductName)
            t.Replace("ProductNameAndPrice", p.ProductNameAndPrice)
            Return t.Template
        End If
    End Function

    ''' <summary>
    ''' Main rendering step. Tags are applied one at a time to t, and the container tags call the
    ''' shared Process with another template id, so one call can render a tree of nested templates
    ''' that all share o, msg and tempProduct.
    ''' </summary>
    Public Function Process(t As CTemplate, o As COrder, msg As Net.Mail.MailMessage, tempProduct As CProduct) As String
        Dim p As CProduct = o.Product
        Dim c As CCustomer = o.Customer

        ' The override only changes which product the product tags describe; customer, order,
        ' payment and donate values still come from o, and ProductInfo still uses o.Product.
        If Not IsNothing(tempProduct) Then
            p = tempProduct
        End If

        ' Created lazily and kept for the rest of this call, so if the tag list repeats an icon
        ' tag the file is opened once and the same Content-ID is reused.
        Dim audioIcon As System.Net.Mail.Attachment = Nothing
        Dim manualIcon As System.Net.Mail.Attachment = Nothing

        ' Each listed tag is handled once per pass; unknown tags match no Case and are left
        ' untouched.
        For Each key As String In CUtilities.StringToListStr(TemplateTags)
            Select Case key
                Case "LogoUrl"
                    ' Without a message (the existing comment mentions website posts) or when the
                    ' logo file is missing on disk, the public logo URL is used.
                    If IsNothing(msg) OrElse Not IO.File.Exists(CConfig.WebsitePath_Logo) Then
                        t.Replace("LogoUrl", CConfig.WebsiteUrl_Logo)   ' for website email cast posts
                    Else
                        ' Any failure while attaching is logged against the order's customer and
                        ' the public URL is used, so the email still renders.
                        Try
                            Dim x As New System.Net.Mail.Attachment(CConfig.WebsitePath_Logo) With {.ContentId = Guid.NewGuid.ToString}
                            msg.Attachments.Add(x)
                            ' The cid: reference points at the attachment with the matching
                            ' Content-ID, set when the attachment is made (Mono does not
                            ' generate one when ContentId is read).
                            t.Replace("LogoUrl", "cid:" & x.ContentId)
                        Catch ex As Exception
                            SchemaAudit.CAudit_Error.Log(ex, o.CustomerEmail, o.CustomerName)
                            t.Replace("LogoUrl", CConfig.WebsiteUrl_Logo)
                        End Try
                    End If
                Case "AudioImage"
                    ' There is no File.Exists check here, unlike the logo case; a missing icon
                    ' file raises from the Attachment constructor and drops into the Catch, which
                    ' falls back to the icon URL.
                    If Not IsNothing(msg) Then
                        Try
                            If IsNothing(audioIcon) Then
                                audioIcon = New System.Net.Mail.Attachment(CConfig.WebsitePath_AudioIcon) With {.ContentId = Guid.NewGuid.ToString}
                            End If
                            msg.Attachments.Add(audioIcon)
                            t.Replace("AudioImage", "cid:" & audioIcon.ContentId)
                        Catch ex As Exception
                            SchemaAudit.CAudit_Error.Log(ex, o.CustomerEmail, o.CustomerName)
                            t.Replace("AudioImage", CConfig.WebsiteUrl_AudioIcon)
                        End Try

                    Else
                        t.Replace("AudioImage", CConfig.WebsiteUrl_AudioIcon)
                    End If
                ' Same attach-or-URL pattern as AudioImage, with its own cached attachment.
                Case "ManualImage"
                    If Not IsNothing(msg) Then
                        Try
                            If IsNothing(manualIcon) Then
                                manualIcon = New System.Net.Mail.Attachment(CConfig.WebsitePath_ManualIcon) With {.ContentId = Guid.NewGuid.ToString}
                            End If
                            msg.Attachments.Add(manualIcon)
                            t.Replace("ManualImage", "cid:" & manualIcon.ContentId)
                        Catch ex As Exception
                            SchemaAudit.CAudit_Error.Log(ex, o.CustomerEmail, o.CustomerName)
                            t.Replace("ManualImage", CConfig.WebsiteUrl_ManualIcon)
                        End Try
                    Else
                        t.Replace("ManualImage", CConfig.WebsiteUrl_ManualIcon)
                    End If
                Case "CustomerName" : t.Replace(key, c.CustomerName)
                Case "CustomerEmail" : t.Replace(key, c.CustomerEmail)
                ' Renders the product-type template chosen by TemplateForProductInfo for
                ' o.Product, passing no override, so this tag always describes the ordered product
                ' even inside a child-product item.
                Case "ProductInfo" : t.Replace(key, ProductInfo(o, msg))
                Case "ProductName" : t.Replace(key, p.ProductName)
                ' UrlEncode turns spaces into "+" and escapes reserved characters, for use inside
                ' query strings.
                Case "ProductNameEncoded" : t.Replace(key, Web.HttpUtility.UrlEncode(p.ProductName))
                Case "ProductDescription" : t.Replace(key, p.ProductDescription)
                ' Example: a price of 1234.5 formats with "n2" as "SGD1,234.50" under a culture
                ' with comma grouping; separators follow the current culture.
                Case "ProductPrice" : t.Replace(key, "SGD" & p.ProductPrice.ToString("n2"))
                Case "ProductNameAndPrice" : t.Replace(key, p.ProductNameAndPrice)
                Case "ProductUrl" : t.Replace(key, CConfig.WebsiteUrl_Product(p, False))
                Case "ProductUrlEncoded" : t.Replace(key, Web.HttpUtility.UrlEncode(CConfig.WebsiteUrl_Product(p, False)))
                Case "PaymentUrl" : t.Replace(key, CConfig.BuyNow(o))
                Case "DonateUrl" : t.Replace(key, CConfig.Donate(o))

                ' Renders the Files_Container template with the same order, message and override;
                ' if that template lists FilesItems, the per-file list is produced inside it.
                Case "FilesContainer" : t.Replace(key, Process(EEmailTemplate.Files_Container, o, msg, tempProduct))
                ' One Files_Item rendering per file of the current product, concatenated.
                Case "FilesItems" : t.Replace(key, LoopFiles(p.Files, p, c))
                ' Renders the AudioAndManuals_Container template; its AudioAndManualsItems tag, if
                ' listed, expands the current product's children.
                Case "AudioAndManualsContainer" : t.Replace(key, Process(EEmailTemplate.AudioAndManuals_Container, o, msg, tempProduct))
                ' Uses the current product's children, so with an override it lists the override's
                ' children.
                Case "AudioAndManualsItems" : t.Replace(key, LoopAudioAndManuals(p.Children, o, msg))

                ' Attaches the product thumbnail only when a message exists and the file is on
                ' disk; otherwise, or on failure, the thumbnail URL is used.
                Case "ProductThumbAttachment" : If Not IsNothing(msg) AndAlso IO.File.Exists(CConfig.WebsitePath_ProductThumb(p)) Then
                        Try
                            Dim x As New System.Net.Mail.Attachment(CConfig.WebsitePath_ProductThumb(p)) With {.ContentId = Guid.NewGuid.ToString}
                            msg.Attachments.Add(x)
                            t.Replace(key, "cid:" & x.ContentId)
                        Catch ex As Exception
                            SchemaAudit.CAudit_Error.Log(ex, o.CustomerEmail, o.CustomerName)
                            t.Replace(key, CConfig.WebsiteUrl_ProductThumb(p))
                        End Try
                    Else
                        t.Replace(key, CConfig.WebsiteUrl_ProductThumb(p))
                    End If
                Case "ProductImageUrl" : t.Replace(key, CConfig.WebsiteUrl_ProductImage(p))
                Case "ProductThumbUrl" : t.Replace(key, CConfig.WebsiteUrl_ProductThumb(p))
                Case "ProductTinyUrl" : t.Replace(key, CConfig.WebsiteUrl_ProductTiny(p))
                ' A product without an image renders these tags as empty strings rather than
                ' rendering the Product_Image, Product_Thumb or Product_Tiny templates, whose own
                ' URL tags would otherwise point at an image that does not exist.
                Case "ProductImage" : If Not p.HasImage Then
                        t.Replace(key, String.Empty)
                    Else
                        t.Replace(key, Process(EEmailTemplate.Product_Image, o, msg, tempProduct))
                    End If
                Case "ProductThumb" : If Not p.HasImage Then
                        t.Replace(key, String.Empty)
                    Else
                        t.Replace(key, Process(EEmailTemplate.Product_Thumb, o, msg, tempProduct))
                    End If
                Case "ProductTiny" : If Not p.HasImage Then
                        t.Replace(key, String.Empty)
                    Else
                        t.Replace(key, Process(EEmailTemplate.Product_Tiny, o, msg, tempProduct))
                    End If
            End Select
        Next key

        ' Returns the text after all listed tags have been replaced.
        Return t.Template()
    End Function

    ''' <summary>
    ''' The body comes from the cached Files_Item template, while the tag list applied by the
    ''' overload below is this instance's TemplateTags.
    ''' </summary>
    Public Function Process(ByVal f As CFile) As String
        Return Process([Get](EEmailTemplate.Files_Item).Initialise(), f)
    End Function

    ''' <summary>
    ''' Reset runs first because LoopFiles passes one CTemplate for every file; each file has to
    ''' start from the template text rather than the previous file's result.
    ''' </summary>
    Public Function Process(ByVal t As Framework.CTemplate, ByVal f As CFile) As String
        t.Reset()
        For Each key As String In CUtilities.StringToListStr(TemplateTags)
            Select Case key
                Case "FileNameFull" : t.Replace(key, IO.Path.GetFileName(f.FileName))
                Case "FileName" : t.Replace(key, f.FileNameShort)
                ' Raw size is formatted by Framework.CUtilities.FileSize.
                Case "FileSize" : t.Replace(key, Framework.CUtilities.FileSize(f.FileSize))
                Case "FileNameAndSize" : t.Replace(key, f.FileNameAndSizeShort)
                ' Link is built by CConfig.DropboxUrl from the full stored file name, not the
                ' short display name.
                Case "DownloadUrl" : t.Replace(key, CConfig.DropboxUrl(f.FileName))
            End Select
        Next
        Return t.Template
    End Function

    ''' <summary>
    ''' Builds the Files_Item CTemplate once and reuses it for every file; outputs are joined with
    ''' no separator, and an empty file list yields an empty string.
    ''' </summary>
    Private Shared Function LoopFiles(files As CFileList, p As CProduct, c As CCustomer) As String
        Dim t As CEmailTemplate = CEmailTemplate.Get(EEmailTemplate.Files_Item)
        Dim template As CTemplate = t.Initialise()
        Dim sb As New Text.StringBuilder

        For Each f As CFile In files
            sb.Append(t.Process(template, f))
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' All audio tracks are rendered first, then all manuals, regardless of their order in the
    ''' list. Each child is passed as the product override, so its item template describes the child
    ''' while customer and order tags still come from o.
    ''' </summary>
    Private Shared Function LoopAudioAndManuals(products As CProductList, o As COrder, msg As Net.Mail.MailMessage) As String
        Dim sb As New System.Text.StringBuilder
        Dim t As CEmailTemplate = Nothing

        t = CEmailTemplate.Get(EEmailTemplate.Item_Audio)
        For Each p As CProduct In products.AudioTracks
            sb.Append(t.Process(o, msg, p))
        Next

        t = CEmailTemplate.Get(EEmailTemplate.Item_Manual)
        For Each p As CProduct In products.Manuals
            sb.Append(t.Process(o, msg, p))
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Shared so Process can call it from its Select Case; the template is picked from the ordered
    ''' product's type flags.
    ''' </summary>
    Private Shared Function ProductInfo(o As COrder, msg As Net.Mail.MailMessage) As String
        Return Process(TemplateForProductInfo(o.Product), o, msg, Nothing)
    End Function

    ''' <summary>
    ''' Every render starts from its own CTemplate loaded with TemplateBody; callers that reuse the
    ''' result must Reset it between uses, as the file overload does.
    ''' </summary>
    Public Function Initialise() As CTemplate
        Dim t As CTemplate = New CTemplate()
        t.Initialise(TemplateBody)
        Return t
    End Function
#End Region

#Region " Clone Constructor (for Template) "

	''' <summary>
	''' No base constructor is called explicitly, so VB runs the parameterless base constructor
	''' first; the data source is then replaced with the target and all eight columns are copied,
	''' including the key.
	''' </summary>
	Public Sub New(ByVal original As CEmailTemplate, ByVal target As Framework.CDataSrc)
		m_dataSrc = target

		m_templateId = original.TemplateId
		m_templateProductTypeId = original.TemplateProductTypeId
		m_templateName = original.TemplateName
		m_templateHasSubject = original.TemplateHasSubject
		m_templateSubject = original.TemplateSubject
		m_templateIsHtml = original.TemplateIsHtml
		m_templateBody = original.TemplateBody
		m_templateTags = original.TemplateTags

	End Sub

#End Region

#Region " Generated Reading code "

	''' <summary>
	''' Row-reading constructors used by MakeFrom when the base class turns query results into
	''' objects.
	''' </summary>
	Protected Sub New(ByVal dataSrc As Framework.CDataSrc, ByVal dr As System.Data.IDataReader)
		MyBase.New(dataSrc, dr)
	End Sub

	Protected Sub New(ByVal dataSrc As Framework.CDataSrc, ByVal dr As System.Data.DataRow)
		MyBase.New(dataSrc, dr)
	End Sub

	''' <summary>
	''' Defaults for an unloaded object: Int32.MinValue for ints, empty strings and False. Keep this
	''' list in step with the field list.
	''' </summary>
	Protected Overrides Sub InitValues_Auto()

		m_templateId = Int32.MinValue
		m_templateProductTypeId = Int32.MinValue
		m_templateName = String.Empty
		m_templateHasSubject = false
		m_templateSubject = String.Empty
		m_templateIsHtml = false
		m_templateBody = String.Empty
		m_templateTags = String.Empty

	End Sub

#End Region

#Region " Column Properties "

	''' <summary>
	''' The setter acts on the database as well as the field, unlike the other column properties.
	''' </summary>
	Public Property TemplateId() As Int32
		Get
			Return m_templateId
		End Get
		Set(ByVal value As Int32)
			' Only a row that already exists and whose key actually changes is touched. Example:
			' changing 5 to 7 runs an update that sets TemplateId = 7 where TemplateId = 5, using
			' the old id because the field is assigned after the update.
			If Not m_insertPending AndAlso m_templateId <> value Then
				DataSrc.Update(
					New Framework.CNameValueList(PRIMARY_KEY_NAME, value),
					New Framework.CWhere(TABLE_NAME, New Framework.CCriteria(PRIMARY_KEY_NAME, m_templateId), Nothing))
				CacheClear()	' primary key is in the cache list, so clear entire cache
			End If
			m_templateId = value
		End Set
	End Property

	''' <summary>
	''' This and the remaining column setters only change the field; none of them issues a database
	''' statement or touches the cache.
	''' </summary>
	Public Property TemplateProductTypeId() As Int32
		Get
			Return m_templateProductTypeId
		End Get
		Set(ByVal value As Int32)
			m_templateProductTypeId = value
		End Set
	End Property

	Public Property TemplateName() As String
		Get
			Return m_templateName
		End Get
		Set(ByVal value As String)
			m_templateName = value
		End Set
	End Property

	Public Property TemplateHasSubject() As Boolean
		Get
			Return m_templateHasSubject
		End Get
		Set(ByVal value As Boolean)
			m_templateHasSubject = value
		End Set
	End Property

	Public Property TemplateSubject() As String
		Get
			Return m_templateSubject
		End Get
		Set(ByVal value As String)
			m_templateSubject = value
		End Set
	End Property

	Public Property TemplateIsHtml() As Boolean
		Get
			Return m_templateIsHtml
		End Get
		Set(ByVal value As Boolean)
			m_templateIsHtml = value
		End Set
	End Property

	Public Property TemplateBody() As String
		Get
			Return m_templateBody
		End Get
		Set(ByVal value As String)
			m_templateBody = value
		End Set
	End Property

	Public Property TemplateTags() As String
		Get
			Return m_templateTags
		End Get
		Set(ByVal value As String)
			m_templateTags = value
		End Set
	End Property

#End Region

#Region " Public method implementing IComparable "

	''' <summary>
	''' Orders by TemplateId ascending; other must not be Nothing, since its TemplateId is read
	''' directly.
	''' </summary>
	Public Overloads Function CompareTo(ByVal other As CEmailTemplate) As Integer Implements System.IComparable(Of CEmailTemplate).CompareTo
		Return TemplateId.CompareTo(other.TemplateId)
	End Function
#End Region

#Region " TableName, OrderBy "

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

	''' <summary>
	''' The key value held in m_templateId is supplied rather than left to the database;
	''' ColumnNameValues includes it alongside the other columns.
	''' </summary>
	Protected Overrides ReadOnly Property InsertPrimaryKey() As Boolean
		Get
			Return True
		End Get
	End Property

	Protected Overrides ReadOnly Property PrimaryKeyName() As String
		Get
			Return PRIMARY_KEY_NAME
		End Get
	End Property

	''' <summary>
	''' The setter uses CInt, so a value that cannot convert to an integer raises
	''' InvalidCastException.
	''' </summary>
	Protected Overrides Property PrimaryKeyValue() As Object
		Get
			Return m_templateId
		End Get
		Set(ByVal value As Object)
			m_templateId = CInt(value)
		End Set
	End Property
#End Region

#Region " MakeListFrom... "

	''' <summary>
	''' Both MakeFrom overloads bind new objects to this instance's data source, so selected rows
	''' share it.
	''' </summary>
	Protected Overrides Function MakeFrom(ByVal row As System.Data.DataRow) As Framework.CBase
		Return New CEmailTemplate(Me.DataSrc, row)
	End Function

	Protected Overrides Function MakeFrom(ByVal dr As System.Data.IDataReader) As Framework.CBase
		Return New CEmailTemplate(Me.DataSrc, dr)
	End Function

	''' <summary>
	''' Typed lists are required here: every Shadows select below casts the base result to
	''' CEmailTemplateList.
	''' </summary>
	Protected Overrides Function MakeList() As System.Collections.IList
		Return New CEmailTemplateList
	End Function

	Protected Overrides Function MakeList(ByVal capacity As Integer) As System.Collections.IList
		Return New CEmailTemplateList(capacity)
	End Function
#End Region

#Region " ReadColumns "

	''' <summary>
	''' The IDataReader and DataRow overloads read the same eight columns by name; a column change
	''' must be made in both, in ColumnNameValues and in ToXml_Autogenerated.
	''' </summary>
	Protected Overrides Sub ReadColumns(ByVal dr As System.Data.IDataReader)

		m_templateId = Framework.CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
		m_templateProductTypeId = Framework.CAdoData.GetInt(dr, "TemplateProductTypeId")
		m_templateName = Framework.CAdoData.GetStr(dr, "TemplateName")
		m_templateHasSubject = Framework.CAdoData.GetBool(dr, "TemplateHasSubject")
		m_templateSubject = Framework.CAdoData.GetStr(dr, "TemplateSubject")
		m_templateIsHtml = Framework.CAdoData.GetBool(dr, "TemplateIsHtml")
		m_templateBody = Framework.CAdoData.GetStr(dr, "TemplateBody")
		m_templateTags = Framework.CAdoData.GetStr(dr, "TemplateTags")

	End Sub

	Protected Overrides Sub ReadColumns(ByVal dr As System.Data.DataRow)

		m_templateId = Framework.CAdoData.GetInt(dr, PRIMARY_KEY_NAME)
		m_templateProductTypeId = Framework.CAdoData.GetInt(dr, "TemplateProductTypeId")
		m_templateName = Framework.CAdoData.GetStr(dr, "TemplateName")
		m_templateHasSubject = Framework.CAdoData.GetBool(dr, "TemplateHasSubject")
		m_templateSubject = Framework.CAdoData.GetStr(dr, "TemplateSubject")
		m_templateIsHtml = Framework.CAdoData.GetBool(dr, "TemplateIsHtml")
		m_templateBody = Framework.CAdoData.GetStr(dr, "TemplateBody")
		m_templateTags = Framework.CAdoData.GetStr(dr, "TemplateTags")

	End Sub

#End Region

#Region " ColumnNameValues "

	''' <summary>
	''' Each field passes through CBaseCommon.NullVal before being written, and the key is included
	''' with the other columns.
	''' </summary>
	Protected Overrides Function ColumnNameValues() As Framework.CNameValueList
		Dim values As New Framework.CNameValueList

		values.Add(PRIMARY_KEY_NAME, Framework.CBaseCommon.NullVal(m_templateId))
		values.Add("TemplateProductTypeId", Framework.CBaseCommon.NullVal(m_templateProductTypeId))
		values.Add("TemplateName", Framework.CBaseCommon.NullVal(m_templateName))
		values.Add("TemplateHasSubject", Framework.CBaseCommon.NullVal(m_templateHasSubject))
		values.Add("TemplateSubject", Framework.CBaseCommon.NullVal(m_templateSubject))
		values.Add("TemplateIsHtml", Framework.CBaseCommon.NullVal(m_templateIsHtml))
		values.Add("TemplateBody", Framework.CBaseCommon.NullVal(m_templateBody))
		values.Add("TemplateTags", Framework.CBaseCommon.NullVal(m_templateTags))

		Return values
	End Function

#End Region

#Region " Template SelectAll overrides "

	''' <summary>
	''' The Shadows selects only narrow the base results to CEmailTemplateList; the filtering and
	''' paging come from the base class.
	''' </summary>
	Public Shadows Function SelectAll() As CEmailTemplateList
		Return CType(MyBase.SelectAll(), CEmailTemplateList)
	End Function

	Public Shadows Function SelectAll(ByVal orderBy As String) As CEmailTemplateList
		Return CType(MyBase.SelectAll(orderBy), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal colName As String, ByVal sign As Framework.ESign, ByVal colValue As Object) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(colName, sign, colValue), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal where As Framework.CCriteria) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(where), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal where As Framework.CCriteriaList) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(where), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal where As Framework.CCriteriaList, ByVal tableNameOrJoinExpression As String) As CEmailTemplateList
		' Without an explicit order this overload sorts by ORDER_BY_COLS.
		Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, Me.OrderByColumns), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal where As Framework.CCriteriaList, ByVal tableNameOrJoinExpression As String, ByVal orderBy As String) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(where, tableNameOrJoinExpression, orderBy), CEmailTemplateList)
	End Function

	<Obsolete("Arbitrary where-clause is not necessary portable or safe from sql injection attacks. Consider using the parameterised query interfaces")>
	Protected Shadows Function SelectWhere(ByVal unsafeWhereClause As String) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(unsafeWhereClause), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectById(ByVal templateId As Int32) As CEmailTemplateList
		Return CType(MyBase.SelectById(templateId), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectByIds(ByVal ids As System.Collections.Generic.List(Of Int32)) As CEmailTemplateList
		Return CType(MyBase.SelectByIds(ids), CEmailTemplateList)
	End Function

	Public Shadows Function SelectAll(ByVal pi As Framework.CPagingInfo) As CEmailTemplateList
		Return CType(MyBase.SelectAll(pi), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal pi As Framework.CPagingInfo, ByVal colName As String, ByVal sign As Framework.ESign, ByVal colValue As Object) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(pi, colName, sign, colValue), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal pi As Framework.CPagingInfo, ByVal criteria As Framework.CCriteria) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(pi, criteria), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal pi As Framework.CPagingInfo, ByVal criteria As Framework.CCriteriaList) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(pi, criteria), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectWhere(ByVal pi As Framework.CPagingInfo, ByVal criteria As Framework.CCriteriaList, ByVal tableViewOrJoinExpr As String) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(pi, criteria, tableViewOrJoinExpr), CEmailTemplateList)
	End Function

	Protected Shadows Function SelectByIds(ByVal pi As Framework.CPagingInfo, ByVal ids As System.Collections.Generic.List(Of Int32)) As CEmailTemplateList
		Return CType(MyBase.SelectByIds(pi, ids), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectAll(ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectAll(tx), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal columnValue As Object, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(columnName, columnValue, tx), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectWhere(ByVal columnName As String, ByVal sign As Framework.ESign, ByVal columnValue As Object, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(columnName, sign, columnValue, tx), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As Framework.CCriteria, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(criteria, tx), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As Framework.CCriteriaList, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(criteria, tx), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As Framework.CCriteriaList, ByVal tableOrJoin As String, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(criteria, tableOrJoin, tx), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectWhere(ByVal criteria As Framework.CCriteriaList, ByVal tableOrJoin As String, ByVal orderBy As String, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectWhere(criteria, tableOrJoin, orderBy, tx), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectById(ByVal templateId As Int32, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectById(templateId, tx), CEmailTemplateList)
	End Function

	Friend Shadows Function SelectByIds(ByVal ids As System.Collections.Generic.List(Of Int32), ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.SelectByIds(ids, tx), CEmailTemplateList)
	End Function
#End Region

#Region " MakeList "

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal txOrNull As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.MakeList(storedProcName, txOrNull), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params() As Object, ByVal txOrNull As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As Framework.CNameValueList, ByVal txOrNull As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal params As System.Collections.Generic.List(Of Object), ByVal txOrNull As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.MakeList(storedProcName, params, txOrNull), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As Int32, ByVal txOrNull As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal storedProcName As String, ByVal param1 As String, ByVal txOrNull As System.Data.IDbTransaction) As CEmailTemplateList
		Return CType(MyBase.MakeList(storedProcName, param1, txOrNull), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal ds As System.Data.DataSet) As CEmailTemplateList
		Return CType(MyBase.MakeList(ds), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal dt As System.Data.DataTable) As CEmailTemplateList
		Return CType(MyBase.MakeList(dt), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal rows As System.Data.DataRowCollection) As CEmailTemplateList
		Return CType(MyBase.MakeList(rows), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal dr As System.Data.IDataReader) As CEmailTemplateList
		Return CType(MyBase.MakeList(dr), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal drOrDs As Object) As CEmailTemplateList
		Return CType(MyBase.MakeList(drOrDs), CEmailTemplateList)
	End Function

	Protected Overloads Function MakeList(ByVal gzip As Byte()) As CEmailTemplateList
		Return CType(MyBase.MakeList(gzip), CEmailTemplateList)
	End Function

#End Region

#Region " SelectBy... Methods "

	''' <summary>
	''' Each SelectBy and SelectCountBy helper builds a single-column equality criterion, with
	''' optional paging or transaction.
	''' </summary>
	Protected Function SelectByProductTypeId(ByVal templateProductTypeId As Int32) As CEmailTemplateList
		Return SelectWhere(New Framework.CCriteriaList("TemplateProductTypeId", templateProductTypeId))
	End Function

	Protected Function SelectByHasSubject(ByVal templateHasSubject As Boolean) As CEmailTemplateList
		Return SelectWhere(New Framework.CCriteriaList("TemplateHasSubject", templateHasSubject))
	End Function

	Protected Function SelectByIsHtml(ByVal templateIsHtml As Boolean) As CEmailTemplateList
		Return SelectWhere(New Framework.CCriteriaList("TemplateIsHtml", templateIsHtml))
	End Function

	Protected Function SelectByProductTypeId(ByVal pi As Framework.CPagingInfo, ByVal templateProductTypeId As Int32) As CEmailTemplateList
		Return SelectWhere(pi, New Framework.CCriteriaList("TemplateProductTypeId", templateProductTypeId))
	End Function

	Protected Function SelectByHasSubject(ByVal pi As Framework.CPagingInfo, ByVal templateHasSubject As Boolean) As CEmailTemplateList
		Return SelectWhere(pi, New Framework.CCriteriaList("TemplateHasSubject", templateHasSubject))
	End Function

	Protected Function SelectByIsHtml(ByVal pi As Framework.CPagingInfo, ByVal templateIsHtml As Boolean) As CEmailTemplateList
		Return SelectWhere(pi, New Framework.CCriteriaList("TemplateIsHtml", templateIsHtml))
	End Function

	Protected Function SelectCountByProductTypeId(ByVal templateProductTypeId As Int32) As Int32
		Return SelectCount(New Framework.CCriteriaList("TemplateProductTypeId", templateProductTypeId))
	End Function

	Protected Function SelectCountByHasSubject(ByVal templateHasSubject As Boolean) As Int32
		Return SelectCount(New Framework.CCriteriaList("TemplateHasSubject", templateHasSubject))
	End Function

	Protected Function SelectCountByIsHtml(ByVal templateIsHtml As Boolean) As Int32
		Return SelectCount(New Framework.CCriteriaList("TemplateIsHtml", templateIsHtml))
	End Function

	Friend Function SelectByProductTypeId(ByVal templateProductTypeId As Int32, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return SelectWhere(New Framework.CCriteriaList("TemplateProductTypeId", templateProductTypeId), tx)
	End Function

	Friend Function SelectByHasSubject(ByVal templateHasSubject As Boolean, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return SelectWhere(New Framework.CCriteriaList("TemplateHasSubject", templateHasSubject), tx)
	End Function

	Friend Function SelectByIsHtml(ByVal templateIsHtml As Boolean, ByVal tx As System.Data.IDbTransaction) As CEmailTemplateList
		Return SelectWhere(New Framework.CCriteriaList("TemplateIsHtml", templateIsHtml), tx)
	End Function
#End Region

#Region " Cache methods "

	''' <summary>
	''' Double-checked load: the first read is unlocked, and on a miss the cache is read again
	''' inside the lock so that only one thread calls LoadCache when several miss at once. The
	''' result is stored through the setter, which sorts it.
	''' </summary>
	Public Shared Property Cache() As CEmailTemplateList
		Get
			Dim value As CEmailTemplateList = CType(Framework.CCache.Get(CACHE_KEY), CEmailTemplateList)
			If IsNothing(value) Then
				SyncLock CACHE_KEY
					value = CType(Framework.CCache.Get(CACHE_KEY), CEmailTemplateList)
					If IsNothing(value) Then
						value = LoadCache()
						CEmailTemplate.Cache = value
					End If
				End SyncLock
			End If
			Return value
		End Get
		Set(ByVal value As CEmailTemplateList)
			SetCache(value)
		End Set
	End Property

	''' <summary>
	''' A new list is built from the cached one, changed and stored back with SetCache, so the
	''' stored list is replaced rather than edited in place.
	''' </summary>
	Protected Overrides Sub CacheDelete()
		If CacheIsNull Then Exit Sub	' cannot delete from a null cache

		SyncLock CACHE_KEY
			Dim list As CEmailTemplateList = New CEmailTemplateList(Cache)
			Dim count As Integer = list.Count
			' Remove relies on the list's own matching of this object; when that finds nothing,
			' the entry with the same id is removed instead.
			list.Remove(Me)
			If count = list.Count Then ' item wasn't in list
				list.Remove(CacheGetById(list))
			End If
			SetCache(list)
		End SyncLock
	End Sub

	''' <summary>
	''' Appends this object to a new list built from the cached one; SetCache then re-sorts it, so
	''' the new entry lands in id order.
	''' </summary>
	Protected Overrides Sub CacheInsert()
		If CacheIsNull Then Exit Sub	' don't insert without first loading the entire list

		SyncLock CACHE_KEY
			Dim list As CEmailTemplateList = New CEmailTemplateList(Cache)
			list.Add(Me)
			SetCache(list)
		End SyncLock
	End Sub

	''' <summary>
	''' When this object itself is not in the list, the entry with the same id is swapped out for
	''' it; the list is stored and re-sorted either way.
	''' </summary>
	Protected Overrides Sub CacheUpdate()
		If CacheIsNull Then Exit Sub	' don't update without first loading the entire list

		SyncLock CACHE_KEY
			Dim list As CEmailTemplateList = New CEmailTemplateList(Cache)
			If Not list.Contains(Me) Then
				list.Remove(CacheGetById(list))
				list.Add(Me)
			End If
			SetCache(list)
		End SyncLock
	End Sub

	''' <summary>
	''' Storing Nothing empties the cache, so the next read of Cache reloads every row from the
	''' database.
	''' </summary>
	Protected Overrides Sub CacheClear()
		Cache = Nothing
	End Sub

	''' <summary>
	''' Checks the cache without loading it, unlike the Cache getter; the Cache* methods use this so
	''' they never trigger a full load.
	''' </summary>
	Public Shared ReadOnly Property CacheIsNull() As Boolean
		Get
			Return IsNothing(Framework.CCache.Get(CACHE_KEY))
		End Get
	End Property
#End Region

#Region " ToXml_Autogenerated "

	''' <summary>
	''' Writes the same eight columns in field order, using the property values.
	''' </summary>
	Protected Overrides Sub ToXml_Autogenerated(ByVal w As XmlWriter)
		Store(w, PRIMARY_KEY_NAME, TemplateId)
		Store(w, "TemplateProductTypeId", TemplateProductTypeId)
		Store(w, "TemplateName", TemplateName)
		Store(w, "TemplateHasSubject", TemplateHasSubject)
		Store(w, "TemplateSubject", TemplateSubject)
		Store(w, "TemplateIsHtml", TemplateIsHtml)
		Store(w, "TemplateBody", TemplateBody)
		Store(w, "TemplateTags", TemplateTags)
	End Sub
#End Region

#Region " OriginalState "

    ''' <summary>
    ''' Re-reads the stored row by the current TemplateId inside the given transaction, giving the
    ''' audited base class the database version of this object.
    ''' </summary>
    Protected Overrides Function OriginalState(ByVal txOrNull As System.Data.IDbTransaction) As SchemaAudit.CBaseDynamicAudited
		Return New CEmailTemplate(Me.DataSrc, Me.TemplateId, txOrNull)
	End Function

#End Region

End Class
