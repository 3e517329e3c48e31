Imports Framework
Imports Xunit

''' <summary>Products, product types, topics and links, files.</summary>
Public Class CatalogueTests
    Inherits DbTest

    ''' <summary>
    ''' Saves a file row tied to p's ProductId, so p must already be saved; the returned file
    ''' carries the FileId its save assigned.
    ''' </summary>
    Private Shared Function NewFile(ByVal p As CProduct, ByVal name As String, ByVal size As Long) As CFile
        Dim f As New CFile()
        f.FileProductId = p.ProductId
        f.FileName = name
        f.FileSize = size
        f.Save()
        Return f
    End Function

    Private Shared Function NewTopic(ByVal name As String) As CTopic
        Dim t As New CTopic()
        t.TopicName = name
        t.Save()
        Return t
    End Function

    Private Shared Function Names(ByVal list As IEnumerable(Of CProduct)) As String()
        Return list.Select(Function(p) p.ProductName).ToArray()
    End Function

    ''' <summary>
    ''' Converts the single value of a COUNT or SUM query into an Integer for comparison.
    ''' </summary>
    Private Shared Function Count(ByVal sql As String) As Integer
        Return Convert.ToInt32(Scalar(sql))
    End Function

    ' Products
    <Fact>
    Public Sub ProductsAreSavedEditedAndLookedUpThroughTheCache()
        ' Five products are made: the set, its two children (one of them inactive later), a video
        ' and a sermon; the set, the manual and the sermon share the 30.00 button, while the track
        ' has none but is free.
        Dim gold As CButton = NewButton("Buy", "CODE30", 30D)
        Dim conf As CProduct = NewProduct("Easter 2020", EProductType.ConferenceSet, Nothing, gold)
        conf.ProductImage = "set.jpg" : conf.ProductThumb = "set_t.jpg" : conf.ProductTiny = "set_s.jpg"
        conf.Save()
        Dim track As CProduct = NewProduct("Opening Session", EProductType.AudioTrack, conf)
        track.ProductLanguageId = 2 : track.ProductIsFree = True : track.ProductImage = "t.jpg"
        track.Save()
        Dim manual As CProduct = NewProduct("Workbook", EProductType.Manual, conf, gold)
        manual.ProductIsActive = False
        manual.Save()
        NewProduct("Healing", EProductType.Video)
        NewProduct(New String("x"c, 60), EProductType.Sermon, Nothing, gold)

        ' Clearing Cache makes the next read rebuild it, so the assertions below see what was
        ' saved rather than the objects held in memory.
        CProduct.Cache = Nothing
        Dim cache As CProductList = CProduct.Cache
        Assert.Equal(5, cache.Count)
        Assert.Equal({"Easter 2020"}, Names(cache.ConferenceSets))
        Assert.Equal({"Opening Session"}, Names(cache.AudioTracks))
        Assert.Equal({"Workbook"}, Names(cache.Manuals))
        Assert.Equal({"Healing"}, Names(cache.Videos))
        Assert.Single(cache.Sermons)
        Assert.Equal({"Opening Session"}, Names(cache.GetByLanguageId(2)))
        Assert.Equal({"Opening Session"}, Names(cache.Free))
        ' Only the Workbook is inactive, so four of the five products count as active.
        Assert.Equal(4, cache.Active.Count)
        ' The button is shared by the set, the Workbook and the sermon, but not by the track or
        ' the video.
        Assert.Equal(3, cache.GetByPaypalButtonId(gold.ButtonId).Count)
        ' Children are sorted by name here, so the check does not depend on their sort order.
        Assert.Equal({"Opening Session", "Workbook"}, Names(cache.GetById(conf.ProductId).Children.OrderBy(Function(p) p.ProductName)))
        ' BelongsTo leads from a child back to its set.
        Assert.Equal("Easter 2020", cache.GetById(track.ProductId).BelongsTo.ProductName)

        ' Display strings: the short form truncates the name, the long form keeps it
        Assert.Equal("Easter 2020 ($30.00)", conf.ProductNameAndPrice)
        ' The track has no button and ProductIsFree is set, so FREE stands in place of a price.
        Assert.Equal("Opening Session (FREE)", track.ProductNameAndPriceLong)
        Assert.Equal("Opening Session (Chinese Simplified)", track.ProductNameAndLanguage)
        Dim sermon As CProduct = cache.Sermons(0)
        ' The 60-character sermon name is cut to its first 47 characters plus "...", 50 in all,
        ' before the price is added.
        Assert.Equal(New String("x"c, 47) & "... ($30.00)", sermon.ProductNameAndPrice)
        Assert.Equal(New String("x"c, 60) & " ($30.00)", sermon.ProductNameAndPriceLong)
        ' Each product gives one line, and every line, the last one included, ends with
        ' Environment.NewLine; this list is built straight from an object array, not taken from
        ' the cache.
        Assert.Equal("Easter 2020 ($30.00)" & Environment.NewLine & "Opening Session (FREE)" & Environment.NewLine,
                     New CProductList(New Object() {conf, track}).NamesAndPrices)

        ' Images fall back to the parent's own image
        Assert.Equal("t.jpg", track.ProductImageOrParent)
        ' The track has no thumbnail of its own, so the set's set_t.jpg is used.
        Assert.Equal("set_t.jpg", track.ProductThumbOrParent)
        ' The Workbook likewise takes the set's tiny image.
        Assert.Equal("set_s.jpg", manual.ProductTinyOrParent)
        ' The video has neither an image nor a parent, which gives an empty string rather than
        ' Nothing.
        Assert.Equal("", cache.Videos(0).ProductImageOrParent)
    End Sub

    <Fact>
    Public Sub SearchFiltersByTypeLanguageFlagsAndTextOrAnIdTypedAsText()
        ' Search takes a type id, a language id, text, a free flag and an active flag; as the
        ' calls below show, zero, blank text and Nothing each mean no filter.
        Dim conf As CProduct = NewProduct("Easter 2020", EProductType.ConferenceSet)
        Dim track As CProduct = NewProduct("Opening Session", EProductType.AudioTrack, conf)
        track.ProductLanguageId = 3 : track.ProductIsFree = True
        track.Save()
        Dim manual As CProduct = NewProduct("Workbook", EProductType.Manual)
        manual.ProductIsActive = False : manual.ProductDescription = "Exercises for groups"
        manual.Save()

        Dim cache As CProductList = CProduct.Cache
        ' With no filter at all, even when the text is a single space, Search returns the very
        ' same list instance and not a copy.
        Assert.Same(cache, cache.Search(0, 0, " ", Nothing, Nothing))
        Assert.Equal({"Opening Session"}, Names(cache.Search(CByte(EProductType.AudioTrack), 0, "", Nothing, Nothing)))
        ' Language 3 combined with free=True leaves only the track.
        Assert.Equal({"Opening Session"}, Names(cache.Search(0, 3, "", True, Nothing)))
        ' Active=False keeps just the inactive Workbook.
        Assert.Equal({"Workbook"}, Names(cache.Search(0, 0, "", Nothing, False)))
        ' Text matches name, description, or a child's name, ignoring case
        Assert.Equal({"Easter 2020", "Opening Session"}, Names(cache.Search(0, 0, "SESSION", Nothing, Nothing).OrderBy(Function(p) p.ProductName)))
        ' Text also matches the description, here "groups" in the Workbook's.
        Assert.Equal({"Workbook"}, Names(cache.Search(0, 0, "groups", Nothing, Nothing)))
        ' Filters combine: the text matches the track and, through its child, the set, but neither
        ' of them is a video.
        Assert.Empty(cache.Search(CByte(EProductType.Video), 0, "session", Nothing, Nothing))
        ' An id typed as text finds that product whatever the filters; digits that are no id are text
        Assert.Equal({"Workbook"}, Names(cache.Search(CByte(EProductType.Video), 0, " " & manual.ProductId & " ", Nothing, True)))
        ' No product here has id 2020, so these digits are matched as text against names; in the
        ' id search above, the spaces around the id are trimmed before it is read as an id.
        Assert.Equal({"Easter 2020"}, Names(cache.Search(0, 0, "2020", Nothing, Nothing)))
    End Sub

    <Fact>
    Public Sub ProductWithOrdersHasSalesFiguresAndItsDeleteIsRefusedMarkingItInactive()
        ' The product's button costs 30.00, so each order for it is worth 30 in the sales figures
        ' below.
        Dim prod As CProduct = NewProduct("Easter 2020", EProductType.ConferenceSet, Nothing, NewButton("Buy", "CODE30", 30D))
        Dim cust As CCustomer = NewCustomer("ann@shop.test", "Ann")
        ' The flag given to NewOrder decides which order SalesPaid counts; the paid order is the
        ' one that gets the two payments below.
        Dim paid As COrder = NewOrder(cust, prod, True)
        NewOrder(cust, prod, False)
        ' One payment of 30.4 is marked OK and one is marked not OK, both against the paid order.
        For Each ok As Boolean In {True, False}
            Dim pay As New CPayment()
            pay.PaymentOrderId = paid.OrderId
            pay.PaymentAmountSgd = 30.4D
            pay.PaymentIsOk = ok
            pay.Save()
        Next

        Assert.Equal(2, prod.OrdersCount())
        ' Two orders of 30 each make 60 whether paid or not, while SalesPaid counts only the paid
        ' one.
        Assert.Equal(60D, prod.SalesValue())
        Assert.Equal(30D, prod.SalesPaid())
        ' PaymentsCount counts both payments, while PaymentsSumOk adds only the OK one, and its
        ' 30.4 comes back as 30.
        Assert.Equal(2, prod.PaymentsCount())
        Assert.Equal(30D, prod.PaymentsSumOk())
        Assert.Equal(2, prod.OrdersCountCached)
        NewOrder(cust, prod, True)
        Assert.Equal(2, prod.OrdersCountCached) ' kept for three minutes
        ' SalesValueCached was never read before this point, so its first read already sees the
        ' third order: 3 × 30 = 90, and the two paid orders give 60 for SalesPaidCached.
        Assert.Equal(90D, prod.SalesValueCached)
        Assert.Equal(60D, prod.SalesPaidCached)
        ' The third order has no payments, so the payment figures are unchanged.
        Assert.Equal(2, prod.PaymentsCountCached)
        Assert.Equal(30D, prod.PaymentsSumOkCached)

        ' Delete throws because the product has orders, and the message says the product was
        ' marked inactive instead.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() prod.Delete())
        Assert.Contains("marked inactive", ex.Message)
        ' The refused delete still sets ProductIsActive to 0 in the table, and the cache shows the
        ' same.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblSyravia_Products WHERE ProductIsActive = 0"))
        Assert.False(CProduct.Cache.GetById(prod.ProductId).ProductIsActive)
    End Sub

    <Fact>
    Public Sub ProductDeleteTakesChildrenFilesAndTopicLinksOrRollsBackWhenAChildHasOrders()
        ' The set's delete has to reach its child track, the files of both and their topic links,
        ' while the video, its file and its link stay.
        Dim conf As CProduct = NewProduct("Easter 2020", EProductType.ConferenceSet)
        Dim track As CProduct = NewProduct("Opening Session", EProductType.AudioTrack, conf)
        Dim other As CProduct = NewProduct("Healing", EProductType.Video)
        NewFile(conf, "cover.jpg", 10)
        NewFile(track, "talk.mp3", 20)
        NewFile(other, "film.mp4", 30)
        Dim topic As CTopic = NewTopic("Prayer")
        For Each p As CProduct In {conf, track, other}
            CProductTopic.InsertPair(p.ProductId, topic.TopicId)
        Next

        conf.Delete()
        Assert.Equal({"Healing"}, Names(CProduct.Cache))
        ' Only Healing's product row, file and topic link survive, so the counts over whole tables
        ' equal the counts filtered by its id.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblSyravia_Products"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblMcm_Files WHERE FileProductId = " & other.ProductId))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblMcm_Files"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblMcm_ProductTopics WHERE PTProductId = " & other.ProductId))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblMcm_ProductTopics"))
        ' The topic's product list already reflects the removed links.
        Assert.Equal({"Healing"}, Names(topic.Products))

        ' A child with orders stops the delete: the transaction rolls back, and the caches show the rows again
        Dim easter As CProduct = NewProduct("Easter 2021", EProductType.ConferenceSet)
        ' The ordered talk has sort order 1, and the later check lists Talk B ahead of it.
        Dim ordered As CProduct = NewProduct("Talk A", EProductType.AudioTrack, easter, sortOrder:=1)
        NewFile(NewProduct("Talk B", EProductType.AudioTrack, easter), "b.mp3", 5)
        ' The order is on a child, not on the set itself, and that is enough to stop the set's
        ' delete.
        NewOrder(NewCustomer("ann@shop.test", "Ann"), ordered)
        Assert.ThrowsAny(Of Exception)(Sub() easter.Delete())
        ' Both children are still listed after the failed delete, with Talk B first.
        Assert.Equal({"Talk B", "Talk A"}, Names(easter.Children))
        ' A refused delete of a product that has orders of its own leaves it marked inactive, but
        ' after this rolled-back delete every child, Talk A included, is still active.
        Assert.True(easter.Children.All(Function(p) p.ProductIsActive))
        ' The set's Files gathers its children's files, so Talk B's b.mp3 is still found.
        Assert.Equal("b.mp3", easter.Files.Single().FileName)
        ' Children(0) is Talk B, which has no orders, so its delete goes through.
        easter.Children(0).Delete()
        Assert.Equal({"Talk A"}, Names(easter.Children))
    End Sub

    <Fact>
    Public Sub MoveUpMoveDownAndSortAlphabeticallyRenumberAndSave()
        ' Three children are made with sort orders 0, 10 and 20 and creation dates a day apart.
        Dim conf As CProduct = NewProduct("Easter 2020", EProductType.ConferenceSet)
        For i As Integer = 0 To 2
            Dim p As CProduct = NewProduct("Talk " & i, EProductType.AudioTrack, conf)
            p.ProductBelongsToSortOrder = i * 10
            p.ProductCreated = New Date(2020, 4, 1).AddDays(i)
            p.Save()
        Next
        Assert.Equal({"Talk 0", "Talk 1", "Talk 2"}, Names(conf.Children))

        ' MoveUp on the third child swaps it with the second and renumbers the whole list 0, 1, 2,
        ' closing the gaps of 10.
        conf.Children.MoveUp(conf.Children(2))
        Assert.Equal({"Talk 0", "Talk 2", "Talk 1"}, Names(conf.Children))
        Assert.Equal({0, 1, 2}, conf.Children.Select(Function(p) p.ProductBelongsToSortOrder).ToArray())
        ' Moving the first item up and the last item down both leave the order unchanged.
        conf.Children.MoveUp(conf.Children(0))
        conf.Children.MoveDown(conf.Children(2))
        Assert.Equal({"Talk 0", "Talk 2", "Talk 1"}, Names(conf.Children))
        ' Moving Talk 0 down swaps it with Talk 2.
        conf.Children.MoveDown(conf.Children(0))
        Assert.Equal({"Talk 2", "Talk 0", "Talk 1"}, Names(conf.Children))
        ' Talk 0 now sits second, and the table holds its new sort order of 1, so a move is saved
        ' and not only made in memory.
        Assert.Equal(1, Count("SELECT ProductBelongsToSortOrder FROM tblSyravia_Products WHERE ProductName = 'Talk 0'"))

        ' Sorting by name gives Talk 0, 1, 2 renumbered 0, 1 and 2, and the table-wide sum of 3
        ' below matches 0 + 1 + 2.
        conf.Children.SortAlphabetically()
        Assert.Equal({"Talk 0", "Talk 1", "Talk 2"}, Names(conf.Children))
        Assert.Equal(3, Count("SELECT SUM(ProductBelongsToSortOrder) FROM tblSyravia_Products"))
    End Sub

    ' Product types
    <Fact>
    Public Sub ProductTypesAreListedWithNamesAndCounts()
        ' Two audio tracks, one of them inactive, and one manual are made; no other type has
        ' products.
        NewProduct("Talk 1", EProductType.AudioTrack)
        Dim inactive As CProduct = NewProduct("Talk 2", EProductType.AudioTrack)
        inactive.ProductIsActive = False
        inactive.Save()
        NewProduct("Workbook", EProductType.Manual)

        Dim types As CProductTypeList = CProductType.Cache
        ' The five built-in types come in this order.
        Assert.Equal({"Conference Set", "Audio Track", "Manual", "Video", "Sermon"}, types.Select(Function(t) t.TypeName).ToArray())
        Dim audio As CProductType = types.GetById(CByte(EProductType.AudioTrack))
        Assert.Equal("Audio Tracks", audio.Plural)
        ' PluralAndActive counts only active products (1 of the 2 tracks), while TypeNameAndCount
        ' and ProductCount count both.
        Assert.Equal("Audio Tracks (1)", audio.PluralAndActive)
        Assert.Equal("Audio Track (2)", audio.TypeNameAndCount)
        Assert.Equal(2, audio.ProductCount)
        Assert.True(types.GetById(CByte(EProductType.ConferenceSet)).TypeIsSet)
        ' HavingProducts drops the types that have no products, and Names gives the plural forms
        ' of the rest.
        Assert.Equal({"Audio Tracks", "Manuals"}, types.HavingProducts().Names.ToArray())
        ' Type search trims the text and ignores case, so " MAN " finds only Manual.
        Assert.Equal({"Manual"}, types.Search(" MAN ").Select(Function(t) t.TypeName).ToArray())
        ' Empty text returns the same list instance.
        Assert.Same(types, types.Search(""))
    End Sub

    <Fact>
    Public Sub ProductTypeDeleteRemovesItsProductsFirstAndIsRefusedWhenOneHasOrders()
        ' A type added at run time comes after the five built-in ones, so it gets id 6.
        Dim podcast As New CProductType()
        podcast.TypeName = "Podcast"
        podcast.Save()
        Assert.Equal(6, CInt(podcast.TypeId))
        Dim ep As New CProduct()
        ep.ProductName = "Episode 1"
        ep.ProductTypeId = podcast.TypeId
        ep.Save()
        NewFile(ep, "ep1.mp3", 10)
        NewProduct("Workbook", EProductType.Manual)
        ' The count covers only Episode 1, since the Workbook is a manual.
        Assert.Equal("Podcast (1)", CProductType.Cache.GetById(podcast.TypeId).TypeNameAndCount)

        ' Deleting the type removes its product and that product's file as well as the type row,
        ' which leaves the five built-in types.
        podcast.Delete()
        Assert.Null(CProductType.Cache.GetById(podcast.TypeId))
        Assert.Equal({"Workbook"}, Names(CProduct.Cache))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM tblMcm_Files"))
        Assert.Equal(5, Count("SELECT COUNT(*) FROM tblSyravia_ProductTypes"))

        ' A product with orders stops the delete, and the transaction rolls everything back
        Dim cust As CCustomer = NewCustomer("ann@shop.test", "")
        ' Cache(0) is the Workbook, the only product left, and it now gets an order.
        NewOrder(cust, CProduct.Cache(0), False)
        ' Two more manuals are added with sort order -1, so the type has three products when its
        ' delete is tried.
        NewProduct("Guide", EProductType.Manual, sortOrder:=-1)
        NewProduct("Index", EProductType.Manual, sortOrder:=-1)
        Dim manual As CProductType = CProductType.Cache.GetById(CByte(EProductType.Manual))
        ' The type's delete fails on the Workbook's order.
        Assert.ThrowsAny(Of Exception)(Sub() manual.Delete())
        ' Afterwards the type row, all three manuals as active products and the cached count of 3
        ' are back as they were before the delete.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM tblSyravia_ProductTypes WHERE TypeId = 3"))
        Assert.Equal(3, Count("SELECT COUNT(*) FROM tblSyravia_Products WHERE ProductIsActive = 1"))
        Assert.Equal("Manual (3)", CProductType.Cache.GetById(CByte(EProductType.Manual)).TypeNameAndCount)
    End Sub

    ' Topics
    <Fact>
    Public Sub TopicsAreLinkedToProductsAndCounted()
        ' The Workbook is inactive, which matters for the active counts and filters below.
        Dim p1 As CProduct = NewProduct("Easter 2020", EProductType.ConferenceSet)
        Dim p2 As CProduct = NewProduct("Workbook", EProductType.Manual)
        p2.ProductIsActive = False
        p2.Save()
        Dim p3 As CProduct = NewProduct("Healing", EProductType.Video)
        Dim prayer As CTopic = NewTopic("Prayer"), bible As CTopic = NewTopic("Bible Study")
        Dim worship As CTopic = NewTopic("Worship"), empty As CTopic = NewTopic("Empty")

        ' InsertPair returns the number of rows added: 1 for a new pair and 0 for a pair already
        ' linked.
        Assert.Equal(1, CProductTopic.InsertPair(p1.ProductId, prayer.TopicId))
        Assert.Equal(1, CProductTopic.InsertPair(p2.ProductId, prayer.TopicId))
        Assert.Equal(1, CProductTopic.InsertPair(p1.ProductId, bible.TopicId))
        Assert.Equal(0, CProductTopic.InsertPair(p1.ProductId, prayer.TopicId)) ' already there
        Assert.True(CProductTopic.ExistsPair(p1.ProductId, prayer.TopicId))
        Assert.False(CProductTopic.ExistsPair(p3.ProductId, prayer.TopicId))

        ' Pairs inserted and deleted inside the transaction are seen by ExistsPair when the same
        ' transaction is passed to it.
        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        Try
            Dim tx As IDbTransaction = conn.BeginTransaction()
            Assert.Equal(1, CProductTopic.InsertPair(p3.ProductId, worship.TopicId, tx))
            Assert.Equal(1, CProductTopic.InsertPair(p3.ProductId, bible.TopicId, tx))
            Assert.True(CProductTopic.ExistsPair(p3.ProductId, worship.TopicId, tx))
            Assert.Equal(1, CProductTopic.DeletePair(p3.ProductId, bible.TopicId, tx))
            Assert.False(CProductTopic.ExistsPair(p3.ProductId, bible.TopicId, tx))
            tx.Commit()
        Finally
            conn.Close()
        End Try
        ' After the commit the Worship link persists and the Bible Study link stays deleted, so
        ' DeletePair finds nothing and returns 0.
        Assert.True(CProductTopic.ExistsPair(p3.ProductId, worship.TopicId))
        Assert.Equal(0, CProductTopic.DeletePair(p3.ProductId, bible.TopicId))

        Assert.Equal(2, CProductTopic.Cache.GetByProductId(p1.ProductId).Count)
        ' Prayer is linked to the set and to the inactive Workbook, and links are counted whether
        ' or not the product is active.
        Assert.Equal(2, CProductTopic.Cache.GetByTopicId(prayer.TopicId).Count)
        ' A product's topics come sorted by name.
        Assert.Equal({"Bible Study", "Prayer"}, p1.Topics.Select(Function(t) t.TopicName).ToArray())
        Assert.Equal({"Easter 2020", "Workbook"}, Names(prayer.Products.OrderBy(Function(p) p.ProductName)))
        Assert.Equal("Prayer (2)", prayer.NameAndCount)
        ' NameAndCountActive leaves out the inactive Workbook.
        Assert.Equal("Prayer (1)", prayer.NameAndCountActive)
        Assert.Equal("Prayer (2 products)", prayer.NameAndCountLong)
        ' Empty has no links and is dropped, while Worship counts through its committed link to
        ' Healing.
        Assert.Equal({"Bible Study", "Prayer", "Worship"}, CTopic.Cache.HavingProducts().Names.ToArray())
        ' Remaining: what matches the search and is not linked yet
        Assert.Equal({"Empty", "Worship"}, p1.RemainingTopics("").Select(Function(t) t.TopicName).ToArray())
        ' RemainingTopics leaves out the set's two topics, Bible Study and Prayer, and its text
        ' filter ignores case.
        Assert.Equal({"Worship"}, p1.RemainingTopics("WOR").Select(Function(t) t.TopicName).ToArray())
        ' Prayer already has the set and the Workbook, so only Healing remains; the arguments are
        ' the same filters that Search takes.
        Assert.Equal({"Healing"}, Names(prayer.RemainingProducts(0, 0, "", Nothing, Nothing)))
        ' Only the inactive Workbook passes active=False, and it is already linked, so nothing
        ' remains.
        Assert.Empty(prayer.RemainingProducts(0, 0, "", Nothing, False))

        ' Deleting a topic removes its links
        prayer.Delete()
        Assert.Null(CTopic.Cache.GetById(prayer.TopicId))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM tblMcm_ProductTopics WHERE PTTopicId = " & prayer.TopicId))
        Assert.Equal({"Bible Study"}, p1.Topics.Select(Function(t) t.TopicName).ToArray())
        ' Two links are left: the set with Bible Study, and Healing with Worship.
        Assert.Equal(2, Count("SELECT COUNT(*) FROM tblMcm_ProductTopics"))
    End Sub

    <Fact>
    Public Sub RelatedProductsComeHighestScoreFirstAndAtMostTheLimit()
        ' Main is linked to topics A, B and C; Three shares all three with it, Two shares two, and
        ' One and Other share one each.
        Dim topics As CTopic() = {NewTopic("A"), NewTopic("B"), NewTopic("C")}
        Dim main As CProduct = NewProduct("Main", EProductType.ConferenceSet)
        Dim links As New Dictionary(Of String, Integer()) From {
            {"Main", {0, 1, 2}}, {"One", {0}}, {"Two", {0, 1}}, {"Three", {0, 1, 2}}, {"Other", {2}}}
        For Each pair As KeyValuePair(Of String, Integer()) In links
            Dim p As CProduct = If(pair.Key = "Main", main, NewProduct(pair.Key, EProductType.AudioTrack))
            For Each i As Integer In pair.Value
                CProductTopic.InsertPair(p.ProductId, topics(i).TopicId)
            Next
        Next
        ' Lonely has no topics at all.
        Dim lonely As CProduct = NewProduct("Lonely", EProductType.Video)

        ' With a limit of 2, only the two products sharing the most topics with Main come back,
        ' Three before Two.
        Dim top2 As CProductList = main.RelatedProductsFor(main.ProductId, 2)
        Assert.Equal({"Three", "Two"}, Names(top2))
        ' ProductTypeId_ gives the type as the enum value.
        Assert.Equal(EProductType.AudioTrack, top2(0).ProductTypeId_)
        Assert.True(top2(0).ProductIsActive)
        ' Without a limit, RelatedProducts keeps all four products that share at least one topic,
        ' and it does not list Main itself.
        Assert.Equal(4, main.RelatedProducts.Count)
        Assert.Equal({"Three", "Two"}, Names(main.RelatedProducts.Take(2)))
        Assert.Empty(lonely.RelatedProducts)
    End Sub

    ' Files
    <Fact>
    Public Sub FilesOfProductsAndSetsWithNamesSizesAndSearch()
        ' The set holds a track with two files and a manual with one long-named file of size zero.
        Dim conf As CProduct = NewProduct("Easter 2020", EProductType.ConferenceSet)
        Dim track As CProduct = NewProduct("Opening Session", EProductType.AudioTrack, conf)
        Dim manual As CProduct = NewProduct("Workbook", EProductType.Manual, conf)
        Dim talk As CFile = NewFile(track, "talk.mp3", 1572864)
        Dim notes As CFile = NewFile(track, "notes.pdf", 2048)
        Dim longName As String = "a-very-long-file-name-for-the-workbook.PDF"
        NewFile(manual, longName, 0)

        ' A product's files come sorted by name.
        Assert.Equal({"notes.pdf", "talk.mp3"}, track.Files.Select(Function(f) f.FileName).ToArray())
        Assert.Equal(3, conf.Files.Count) ' a set gathers its children's files
        ' 2048 bytes show as 2 KB and 1572864 bytes (1.5 × 1024 × 1024) as 1.5 MB, and each line
        ' ends with a newline.
        Assert.Equal("notes.pdf (2 KB)" & Environment.NewLine & "talk.mp3 (1.5 MB)" & Environment.NewLine, track.Files.NamesAndSizes)
        ' The 42-character name keeps its first 18 and last 14 characters around "...", 35
        ' characters in all.
        Dim shortName As String = "a-very-long-file-n...e-workbook.PDF"
        Assert.Equal(shortName, manual.Files(0).FileNameShort)
        ' A size of zero adds no size part in either the short or the long list.
        Assert.Equal(shortName & Environment.NewLine, manual.Files.NamesAndSizesShort)
        Assert.Equal(longName & Environment.NewLine, manual.Files.NamesAndSizes)
        ' Contents gives a file count for a product with several files, the short file name for a
        ' product with a single file, and counts of children by type for a set.
        Assert.Equal("2 files", track.Contents)
        Assert.Equal(shortName, manual.Contents)
        Assert.Equal("1 track, 1 manual", conf.Contents)

        ' HasMp3 on the set sees the track's mp3 through the files it gathers from its children.
        Assert.True(conf.Files.HasMp3)
        Assert.True(manual.Files.HasPdf)
        Assert.False(conf.Files.HasHtm)
        ' FirstPdf and FirstMp3 return the file itself, and FirstJpg gives Nothing when there is
        ' no such file.
        Assert.Equal(notes.FileId, track.Files.FirstPdf.FileId)
        Assert.Equal(talk.FileId, conf.Files.FirstMp3.FileId)
        Assert.Null(conf.Files.FirstJpg)

        Dim all As CFileList = CFile.Cache
        ' File search ignores case.
        Assert.Equal({"talk.mp3"}, all.Search("TALK").Select(Function(f) f.FileName).ToArray())
        ' Text also matches the owning product's name, so both of the track's files are found.
        Assert.Equal(2, all.Search("opening").Count) ' by product name
        ' Text that is a file id, once trimmed, finds that file.
        Assert.Equal({"notes.pdf"}, all.Search(" " & notes.FileId & " ").Select(Function(f) f.FileName).ToArray())
        ' Nothing as the text returns the same list instance.
        Assert.Same(all, all.Search(Nothing))
    End Sub
End Class
