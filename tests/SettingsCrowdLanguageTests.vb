Imports Framework
Imports Xunit

''' <summary>Settings, crowd-sourcing with submission types, languages.</summary>
Public Class SettingsCrowdLanguageTests
    Inherits DbTest

    ''' <summary>
    ''' Returns an unsaved setting; callers call Save when the test needs a stored row.
    ''' </summary>
    Private Shared Function NewSetting(ByVal id As Integer, ByVal name As String, ByVal type As ESettingType) As CSetting
        Dim s As New CSetting()
        s.SettingId = id
        s.SettingName = name
        s.TypeId = type
        Return s
    End Function

    Private Shared Function Names(ByVal list As IEnumerable(Of CSetting)) As String()
        Return list.Select(Function(s) s.SettingName).ToArray()
    End Function

    ' ---- Settings ----

    <Fact>
    Public Sub SettingsKeepTypedValuesAndShowAValueLabel()
        ' A price above 0 gives the product a button, but it has no files, which shows in the "(no
        ' files!)" label.
        Dim track As CProduct = NewProduct("Track One", EProductType.AudioTrack, price:=5D, language:=ELanguage.English)
        Dim text As CSetting = NewSetting(1, "Welcome", ESettingType.Text)
        ' 73 characters: a raw tag followed by 70 x.
        text.SettingString = "<b>" & New String("x"c, 70)
        Dim flag As CSetting = NewSetting(2, "Open", ESettingType.Boolean)
        flag.SettingBoolean = True
        Dim number As CSetting = NewSetting(3, "Limit", ESettingType.Integer)
        number.SettingInteger = 42
        Dim product As CSetting = NewSetting(4, "Featured", ESettingType.ProductId)
        product.SettingInteger = track.ProductId
        For Each s As CSetting In New CSetting() {text, flag, number, product}
            s.Save()
        Next

        ' Clearing the cache forces the next access to reload every setting from the database.
        CSetting.Cache = Nothing
        ' The label keeps the first 57 raw characters ("<b>" plus 54 x), adds "...", and shows the
        ' tag HTML-encoded.
        Assert.Equal("&lt;b&gt;" & New String("x"c, 54) & "...", CSetting.Cache.GetById(1).Value)
        Assert.True(CSetting.Cache.GetById(2).SettingBoolean)
        Assert.Equal("Yes", CSetting.Cache.GetById(2).Value)
        Assert.Equal(42, CSetting.Cache.GetById(3).SettingInteger)
        Assert.Equal("42", CSetting.Cache.GetById(3).Value)
        Assert.Equal("Track One (no files!)", CSetting.Cache.GetById(4).Value)
        Assert.Equal(ESettingType.ProductId, CSetting.Cache.GetById(4).TypeId)
        Assert.Equal(New String() {"Open"}, Names(CSetting.Cache.GetByTypeId(ESettingType.Boolean)))
        ' Search ignores case and matches the text value, not only the name.
        Assert.Equal(New String() {"Welcome"}, Names(CSetting.Cache.Search("XXX")))
        ' The Boolean is stored in the SettingInteger column as 1.
        Assert.Equal(1, Scalar("SELECT SettingInteger FROM tblMcm_Settings WHERE SettingId=2"))
    End Sub

    <Fact>
    Public Sub ValueLabelsForUnsetValuesAndUnknownTypes()
        Assert.Equal("No text!", NewSetting(1, "a", ESettingType.Text).Value)
        Assert.Equal("No html!", NewSetting(1, "a", ESettingType.Html).Value)
        Assert.Equal("No Image!", NewSetting(1, "a", ESettingType.Image).Value)
        Assert.Equal("No number entered!", NewSetting(1, "a", ESettingType.Integer).Value)
        Assert.Equal("No product selected!", NewSetting(1, "a", ESettingType.ProductId).Value)
        Dim image As CSetting = NewSetting(1, "a", ESettingType.Image)
        image.SettingString = "logo.png"
        Assert.Equal("logo.png", image.Value)

        Dim flag As CSetting = NewSetting(1, "a", ESettingType.Boolean)
        ' An unset Boolean reads as Nothing, False through SettingBoolean, and an empty label.
        Assert.Null(flag.SettingBooleanNullable)
        Assert.False(flag.SettingBoolean)
        Assert.Equal("", flag.Value)
        flag.SettingBoolean = False
        Assert.Equal("No", flag.Value)
        ' The Boolean is read from the integer column, and 5 reads as False, not True.
        flag.SettingInteger = 5
        Assert.False(flag.SettingBooleanNullable)
        flag.SettingBooleanNullable = Nothing
        ' Clearing the Boolean clears the shared integer column to Int32.MinValue.
        Assert.Equal(Int32.MinValue, flag.SettingInteger)

        Dim odd As CSetting = NewSetting(1, "a", ESettingType.Text)
        ' An unknown type id makes the Value label throw instead of falling back to a default.
        odd.SettingTypeId = 9
        Assert.Throws(Of Exception)(Function() odd.Value)
    End Sub

    <Fact>
    Public Sub SettingsMoveUpDownAndSortAlphabetically()
        For Each name As String In New String() {"Charlie", "Alpha", "Bravo"}
            ' Asc turns each first letter into a distinct id, and the settings are saved out of
            ' alphabetical order.
            NewSetting(Asc(name), name, ESettingType.Text).Save()
        Next
        Assert.Equal(New String() {"Alpha", "Bravo", "Charlie"}, Names(CSetting.Cache))

        CSetting.Cache.MoveDown(CSetting.Cache(0))
        Assert.Equal(New String() {"Bravo", "Alpha", "Charlie"}, Names(CSetting.Cache))
        CSetting.Cache.MoveUp(CSetting.Cache(2))
        Assert.Equal(New String() {"Bravo", "Charlie", "Alpha"}, Names(CSetting.Cache))
        ' MoveUp on the first entry and MoveDown on the last change nothing.
        CSetting.Cache.MoveUp(CSetting.Cache(0))
        CSetting.Cache.MoveDown(CSetting.Cache(2))
        Assert.Equal(New String() {"Bravo", "Charlie", "Alpha"}, Names(CSetting.Cache))
        ' Alpha sits at position 2 of the list and has SettingSortOrder 2 in the table.
        Assert.Equal(2L, Scalar("SELECT SettingSortOrder FROM tblMcm_Settings WHERE SettingName='Alpha'"))

        CSetting.Cache.SortAlphabetically()
        Assert.Equal(New String() {"Alpha", "Bravo", "Charlie"}, Names(CSetting.Cache))
        ' Sorting alphabetically leaves every stored sort order at 0.
        Assert.Equal(0L, Scalar("SELECT MAX(SettingSortOrder) FROM tblMcm_Settings"))
    End Sub

    <Fact>
    Public Sub ChangingSettingIdOfASavedSettingMovesItsRow()
        ' The id is changed before the first save, so the row is inserted as 6.
        Dim s As CSetting = NewSetting(5, "Limit", ESettingType.Integer)
        s.SettingId = 6
        s.SettingInteger = 10
        s.Save()
        Assert.Equal(6L, Scalar("SELECT SettingId FROM tblMcm_Settings"))
        Assert.NotNull(CSetting.Cache.GetById(6))

        ' On a saved setting, assigning a new id moves the row and the cache at once, without
        ' calling Save.
        s.SettingId = 7
        Assert.Equal(7L, Scalar("SELECT SettingId FROM tblMcm_Settings"))
        Assert.Null(CSetting.Cache.GetById(6))
        Assert.Equal(10, CSetting.Cache.GetById(7).SettingInteger)
        s.SettingInteger = 11
        s.Save()
        ' The later Save updates the moved row instead of inserting a second one.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tblMcm_Settings"))
        Assert.Equal(11L, Scalar("SELECT SettingInteger FROM tblMcm_Settings WHERE SettingId=7"))
    End Sub

    ' ---- Crowd-sourcing ----

    Private Shared Function Submit(ByVal type As ESubmissionType, ByVal product As CProduct, ByVal language As ELanguage, ByVal name As String, Optional ByVal fileName As String = "") As CCrowdSourcing
        ' Enum values are narrowed to bytes for the id fields, and the e-mail is built from the
        ' lower-cased name. File fields are set only when a file name is given.
        Dim c As New CCrowdSourcing()
        c.CrowdSubmissionTypeId = CByte(type)
        c.Product = product
        c.CrowdLanguageId = CByte(language)
        c.CrowdName = name
        c.CrowdEmail = name.ToLower() & "@crowd.test"
        c.CrowdText = "From " & name
        If fileName <> "" Then
            c.CrowdFileName = fileName
            c.CrowdFileMime = "text/plain"
            c.CrowdFileSize = 1234L
        End If
        c.Save()
        Return c
    End Function

    <Fact>
    Public Sub SubmissionsAreRecordedAcceptedAndListed()
        Dim talk As CProduct = NewProduct("Talk", EProductType.AudioTrack, price:=5D, language:=ELanguage.English)
        Dim book As CProduct = NewProduct("Book", EProductType.Manual, price:=8D, language:=ELanguage.Chinese_Simplified)
        Dim ann As CCrowdSourcing = Submit(ESubmissionType.Transcription, talk, ELanguage.English, "Ann", "talk.txt")
        Dim bob As CCrowdSourcing = Submit(ESubmissionType.Corrections, talk, ELanguage.Chinese_Simplified, "Bob")
        Dim cat As CCrowdSourcing = Submit(ESubmissionType.Transcription, book, ELanguage.Chinese_Simplified, "Cat", "book.txt")
        ' A website feedback submission has no product.
        Dim dan As CCrowdSourcing = Submit(ESubmissionType.Feedback_Website, Nothing, ELanguage.English, "Dan")
        ' Saving again updates the existing submission as accepted.
        cat.CrowdIsAccepted = True
        cat.Save()

        CCrowdSourcing.Cache = Nothing
        Dim all As CCrowdSourcingList = CCrowdSourcing.Cache
        ' The reloaded cache lists submissions newest first.
        Assert.Equal(New Integer() {dan.CrowdId, cat.CrowdId, bob.CrowdId, ann.CrowdId}, all.Select(Function(c) c.CrowdId).ToArray())
        Dim annRead As CCrowdSourcing = all.GetById(ann.CrowdId)
        Assert.Equal("talk.txt|text/plain|1234", annRead.CrowdFileName & "|" & annRead.CrowdFileMime & "|" & annRead.CrowdFileSize)
        ' Creation times are compared within a second, not for exact equality.
        Assert.True(Math.Abs((annRead.CrowdCreated - ann.CrowdCreated).TotalSeconds) < 1)
        Assert.Equal("Talk", annRead.Product.ProductName)
        Assert.Equal("English", annRead.Language.LanguageName)
        Assert.Equal("Transcription", annRead.SubmissionType.SubmissionTypeName)
        Assert.Null(all.GetById(dan.CrowdId).Product)
        ' Without a product, CrowdProductId reads as Int32.MinValue and Product as Nothing.
        Assert.Equal(Int32.MinValue, all.GetById(dan.CrowdId).CrowdProductId)

        Assert.Equal(2, all.GetBySubmissionTypeId(CByte(ESubmissionType.Transcription)).Count)
        Assert.Equal(2, all.Transcripts.Count)
        Assert.Equal(2, all.GetByProductId(talk.ProductId).Count)
        Assert.Equal(2, talk.CrowdSourcings.Count)
        ' Bob's correction and Cat's transcription are both Chinese Simplified.
        Assert.Equal(2, all.GetByLanguageId(CByte(ELanguage.Chinese_Simplified)).Count)
        Assert.Equal(3, all.GetByIsAccepted(False).Count)
        Assert.Equal(cat.CrowdId, all.Approved.Single().CrowdId)
        ' Search matches the e-mail built by Submit, and the next line matches the uploaded file
        ' name.
        Assert.Equal(bob.CrowdId, all.Search("BOB@").Single().CrowdId)
        Assert.Equal(cat.CrowdId, all.Search("book.txt").Single().CrowdId)
    End Sub

    <Fact>
    Public Sub SubmissionTypesAreLookedUpAndCounted()
        Dim talk As CProduct = NewProduct("Talk", EProductType.AudioTrack, price:=5D, language:=ELanguage.English)
        Submit(ESubmissionType.Missing_Notes, talk, ELanguage.English, "Ann", "notes.pdf")
        Submit(ESubmissionType.Missing_Notes, talk, ELanguage.English, "Bob", "notes2.pdf")

        ' A fresh database already holds nine submission types, five of them allowing uploads.
        Assert.Equal(9, CSubmissionType.Cache.Count)
        Assert.Equal(5, CSubmissionType.Cache.GetByAllowUpload(True).Count)
        ' The search term is trimmed and case is ignored; the two matches come in cache order.
        Assert.Equal(New String() {"Missing Notes", "Missing MP3"}, CSubmissionType.Cache.Search(" missing ").Select(Function(t) t.SubmissionTypeName).ToArray())
        Dim notes As CSubmissionType = CSubmissionType.Cache.GetById(CByte(ESubmissionType.Missing_Notes))
        Assert.Equal(2, notes.CrowdSourcings.Count)
        Assert.Equal(2, notes.SubmissionCount)
        Assert.Equal(0, CSubmissionType.Cache.GetById(CByte(ESubmissionType.Testimony)).SubmissionCount)
    End Sub

    ' ---- Languages ----

    <Fact>
    Public Sub LanguagesListTheirProductsWithCounts()
        NewProduct("Talk", EProductType.AudioTrack, price:=5D, language:=ELanguage.English)
        NewProduct("Talk ZH", EProductType.AudioTrack, price:=5D, language:=ELanguage.Chinese_Simplified)
        NewProduct("Book ZH", EProductType.Manual, price:=8D, language:=ELanguage.Chinese_Simplified)
        ' This inactive product counts in Products but not in the active counts.
        NewProduct("Old ZH", EProductType.Manual, price:=8D, language:=ELanguage.Chinese_Simplified, active:=False)
        Dim french As New CLanguage()
        french.LanguageName = "French"
        french.LanguageNative = "Français"
        french.Save()
        ' The new language gets id 4, after the three that exist already.
        Assert.Equal(CByte(4), french.LanguageId)

        Dim zh As CLanguage = CLanguage.Cache.GetById(CByte(ELanguage.Chinese_Simplified))
        Assert.Equal(3, zh.Products.Count)
        ' ProductsCount is the count as a string, inactive products included.
        Assert.Equal("3", zh.ProductsCount)
        Assert.Equal("Chinese Simplified (2)", zh.NameAndCountActive)
        ' Narrowed to manuals, only "Book ZH" is active.
        Assert.Equal("Chinese Simplified (1)", zh.NameAndCountActive(CByte(EProductType.Manual)))
        Assert.Equal("French (0)", french.NameAndCountActive)
        Assert.Equal(New Byte() {1, 2, 3, 4}, CLanguage.Cache.Select(Function(l) l.LanguageId).ToArray())
        ' Only languages 1 and 2 have products, which makes English 1 and Chinese Simplified 2.
        Assert.Equal(New Byte() {1, 2}, CLanguage.Cache.HavingProducts().Select(Function(l) l.LanguageId).ToArray())
        Assert.Equal(2, CLanguage.Cache.Search("CHINESE").Count)
        ' Search also matches the native name.
        Assert.Equal("French", CLanguage.Cache.Search("çais").Single().LanguageName)
    End Sub

    <Fact>
    Public Sub DeletingALanguageMovesItsProductsToLanguageOne()
        Dim talk As CProduct = NewProduct("Talk ZH", EProductType.AudioTrack, price:=5D, language:=ELanguage.Chinese_Simplified)
        Dim book As CProduct = NewProduct("Book TW", EProductType.Manual, price:=8D, language:=ELanguage.Chinese_Traditional)
        Assert.Equal(1, CLanguage.Cache.GetById(CByte(ELanguage.Chinese_Simplified)).Products.Count)

        CLanguage.Cache.GetById(CByte(ELanguage.Chinese_Simplified)).Delete()
        ' Deleting a language moves its products to language 1.
        Assert.Equal(1L, Scalar("SELECT ProductLanguageId FROM tblSyravia_Products WHERE ProductId=" & talk.ProductId))
        Assert.Null(CLanguage.Cache.GetById(CByte(ELanguage.Chinese_Simplified)))
        Assert.Equal("Talk ZH", CLanguage.Cache.GetById(1).Products.Single().ProductName)

        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        Try
            ' This Delete overload runs inside the caller's transaction, so the change stands only
            ' once it is committed.
            Dim tx As IDbTransaction = conn.BeginTransaction()
            CLanguage.Cache.GetById(CByte(ELanguage.Chinese_Traditional)).Delete(tx)
            tx.Commit()
        Finally
            conn.Close()
        End Try
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM tblSyravia_Products WHERE ProductLanguageId<>1"))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tblSyravia_Languages"))
        Assert.Equal(2, CLanguage.Cache.GetById(1).Products.Count)
        ' Reloading the product cache keeps the count at 2, so the move is in the table and not
        ' only in cached objects.
        CProduct.Cache = Nothing
        Assert.Equal(2, CLanguage.Cache.GetById(1).Products.Count)

        Dim english As CLanguage = CLanguage.Cache.GetById(1)
        ' Language 1 refuses deletion with this message, and its row stays.
        Dim refused As Exception = Assert.Throws(Of Exception)(Sub() english.Delete())
        Assert.Equal("Cannot delete this language", refused.Message)
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM tblSyravia_Languages"))
    End Sub
End Class
