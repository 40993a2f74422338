' One test a job, through DataProvider.Instance() as the host starts it
Public Class JobTests

    <Fact>
    Public Sub StartReadsTheProviderFromWebConfig()
        ' Provider is the Fixture's shared instance from DataProvider.Instance(), so this checks
        ' the type the host builds, not one the test makes.
        Assert.IsType(Of SqlDataProvider)(Provider)
        ' These expectations mirror the host's configured provider settings, so a change to that
        ' configuration means changing them together.
        Assert.Equal("Server=127.0.0.1,14330;Database=dbo;User ID=xmod;Password=xmod", Provider.ConnectionString)
        Assert.Equal("~\Providers\DataProviders\SqlDataProvider\", Provider.ProviderPath)
        Assert.Equal("dbo.", Provider.DatabaseOwner)
        Assert.Equal("", Provider.ObjectQualifier)
    End Sub

    <Fact>
    Public Sub ExecuteQueryRunsTheText()
        ' The record gets a portal of its own, and its id is an Integer, so concatenating it into
        ' the query text below gives a plain numeric literal.
        Dim id As Integer = AddRecord(NewPortal(), 1, "Query")
        ' Equal(Of Object) compares the array with Column's list item by item, so exactly one row
        ' with this XML must come back.
        Assert.Equal(Of Object)({"<i><Name>Query</Name></i>"}, Column(Provider.ExecuteQuery("SELECT InstanceData FROM dbo.KB_XMod_Modules WHERE XModId = " & id), "InstanceData"))
    End Sub

    <Fact>
    Public Sub RecordsAreAddedReadUpdatedApprovedAndDeleted()
        Dim portal As Integer = NewPortal()
        Dim id As Integer = AddRecord(portal, 5, "Old")
        ' UpdateXMod replaces the data, the update user and both dates, and the checks below read
        ' back the data, the update user and the expiry.
        Provider.UpdateXMod(id, portal, 5, "<i><Name>New</Name></i>", 2, #1/1/2000#, #1/1/2100#)
        ' Passing False unapproves, so Approved reads back False below.
        Provider.ApproveXMod(id, False)
        Using record As IDataReader = Provider.GetXMod(id, portal, 5)
            Assert.True(record.Read())
            Assert.Equal("<i><Name>New</Name></i>", CStr(record("InstanceData")))
            Assert.Equal(2, CInt(record("UpdateUser")))
            Assert.Equal(#1/1/2100#, CDate(record("ExpiryDate")))
            Assert.False(CBool(record("Approved")))
        End Using
        ' The same id under form 6 finds nothing, so GetXMod matches on the form as well as on the
        ' id.
        Assert.Empty(Column(Provider.GetXMod(id, portal, 6), "XModId"))
        Provider.DeleteXMod(id)
        Dim other As Integer = AddRecord(portal, 5, "Other")
        ' The first record is already gone, so deleting by form 5 must remove the second one for
        ' the portal's listing to be empty.
        Provider.DeleteXModByFormId(5)
        Assert.Empty(Column(Provider.GetXMods(portal), "XModId"))
        ' Each call hands its connection back, so calls in a row open no more of them
        Dim connected As Integer = Connections()
        ' These fifteen calls, all against an id that no longer exists, must each hand back their
        ' connection.
        For i As Integer = 1 To 5
            Provider.ApproveXMod(id)
            Provider.DeleteXMod(id)
            Provider.DeleteXModByFormId(5)
        Next
        ' Only a rise of four connections is tolerated across the fifteen calls, so leaving one
        ' open per call would push the count out of range.
        Assert.InRange(Connections(), 0, connected + 4)
    End Sub

    <Fact>
    Public Sub RecordListingsHoldWhatWasAdded()
        Dim portal As Integer = NewPortal()
        Dim first As Integer = AddRecord(portal, 1, "A")
        Dim second As Integer = AddRecord(portal, 2, "B")
        Dim list As Integer = Provider.AddList(portal, "Favourites", "")
        Provider.AddListXModLookup(list, second)
        ' The listing comes back in the order the records were added, and linking the second
        ' record to a list doesn't repeat it.
        Assert.Equal(Of Object)({first, second}, Column(Provider.GetXMods(portal), "XModId"))
        Assert.Equal(Of Object)({second}, Column(Provider.GetXModsByFormId(portal, 2), "XModId"))
        ' GetXModLists goes the other way, from a record to the lists that hold it.
        Assert.Equal(Of Object)({"Favourites"}, Column(Provider.GetXModLists(second, portal), "ListName"))
    End Sub

    <Fact>
    Public Sub ImportKeepsTheGivenUsersAndDates()
        Dim portal As Integer = NewPortal()
        ' The import call takes add user 7 and update user 8, plus explicit added and modified
        ' dates.
        Dim id As Integer = Provider.ImportAddXMod(portal, 1, "<i />", 7, 8, #1/1/2001#, #1/1/2101#, #2/3/2004 5:06:07 AM#, #3/4/2005#)
        Provider.ImportUpdateXMod(id, portal, 1, "<i />", 9, #1/1/2001#, #1/1/2101#, #2/3/2006#, #3/4/2007#)
        Using record As IDataReader = Provider.GetXMod(id)
            Assert.True(record.Read())
            ' The update changes UpdateUser to 9, while AddUser keeps the 7 given at import.
            Assert.Equal(Of Object)({7, 9}, {record("AddUser"), record("UpdateUser")})
            ' Both dates come from the later import update, DateAdded included, so the 2004 value
            ' given at add is replaced.
            Assert.Equal(Of Object)({#2/3/2006#, #3/4/2007#}, {record("DateAdded"), record("DateModified")})
        End Using
    End Sub

    <Fact>
    Public Sub GetInstanceDataByPageFiltersAndCounts()
        ' Records go under portal 0 but into a brand new form, and the paged listings are asked by
        ' form, so they see only this test's records.
        Dim form As Integer = NewForm(NewPortal())
        AddRecord(0, form, "Ann")
        Dim bob As Integer = AddRecord(0, form, "Bob")
        Dim total As Integer
        ' The filter pairs field Name with value Bob by position, and total, passed ByRef,
        ' receives the match count.
        Assert.Equal(Of Object)({bob}, Column(Provider.GetInstanceDataByPage(1, 10, total, form, FilterFields:=Strings("Name"), FilterValues:=Strings("Bob")), "XModId"))
        Assert.Equal(1, total)
    End Sub

    <Fact>
    Public Sub GetInstanceDataByPage2SearchesAndCounts()
        Dim form As Integer = NewForm(NewPortal())
        Dim ann As Integer = AddRecord(0, form, "Ann")
        AddRecord(0, form, "Bob")
        Dim total As Integer
        ' The search value nn is only part of Ann, so search matches within a value, and Bob, with
        ' no nn, isn't counted.
        Assert.Equal(Of Object)({ann}, Column(Provider.GetInstanceDataByPage2(1, 10, total, form, SearchFields:=Strings("Name"), SearchValues:=Strings("nn")), "XModId"))
        Assert.Equal(1, total)
    End Sub

    <Fact>
    Public Sub GetInstanceDataByPage3GivesInstanceData()
        Dim form As Integer = NewForm(NewPortal())
        Dim ann As Integer = AddRecord(0, form, "Ann")
        Dim bob As Integer = AddRecord(0, form, "Bob")
        Dim total As Integer
        ' GetInstanceDataByPage3 returns InstanceData objects rather than a reader, and sorting
        ' Name descending puts Bob ahead of Ann.
        Dim records As ArrayList = Provider.GetInstanceDataByPage3(1, 10, total, form, SortFieldName:="Name", FieldSortAscending:=False)
        Assert.Equal(Of Object)({bob, ann}, records.Cast(Of InstanceData).Select(Function(record) record.XModId))
        Assert.Equal(2, total)
    End Sub

    <Fact>
    Public Sub GetInstanceDataByDateGivesTheRecordsAddedThen()
        Dim form As Integer = NewForm(NewPortal())
        Dim id As Integer = AddRecord(0, form, "Today")
        ' The record was added today, inside the window from yesterday to tomorrow, while a window
        ' in 2000 finds nothing.
        Assert.Equal(Of Object)({id}, Column(Provider.GetInstanceDataByDate(form, Date.Today.AddDays(-1), Date.Today.AddDays(1)), "XModId"))
        Assert.Empty(Column(Provider.GetInstanceDataByDate(form, #1/1/2000#, #1/1/2001#), "XModId"))
    End Sub

    <Fact>
    Public Sub TemplatesAreAddedListedUpdatedAndDeleted()
        Dim portal As Integer = NewPortal()
        Dim id As Integer = Provider.AddTemplate(portal, "List", 1, "<ul />", "key")
        Provider.AddTemplate(portal, "Detail", 2, "<div />")
        ' A 5000-character body checks that long content is stored and returned whole.
        Dim content As String = New String("x"c, 5000)
        Provider.UpdateTemplate(id, portal, "List", 1, content, "key")
        Assert.Equal(Of Object)({content}, Column(Provider.GetTemplate(id), "Content"))
        ' Both templates come back ordered by name, Detail before List, though List was added
        ' first.
        Assert.Equal(Of Object)({"Detail", "List"}, Column(Provider.GetTemplates(portal), "TemplateName"))
        Assert.Equal(Of Object)({id}, Column(Provider.GetTemplatesByTemplateKey(portal, "key"), "TemplateId"))
        Provider.DeleteTemplate(id)
        Assert.Empty(Column(Provider.GetTemplate(id), "TemplateId"))
    End Sub

    <Fact>
    Public Sub ListsHoldRecords()
        Dim portal As Integer = NewPortal()
        Dim record As Integer = AddRecord(portal, 1, "Listed")
        Dim list As Integer = Provider.AddList(portal, "Old", "")
        Provider.UpdateList(list, portal, "New", "described")
        Provider.AddListXModLookup(list, record)
        Assert.Equal(Of Object)({"described"}, Column(Provider.GetList(list), "ListDescription"))
        Assert.Equal(Of Object)({"New"}, Column(Provider.GetLists(portal), "ListName"))
        Assert.Equal(Of Object)({record}, Column(Provider.GetXModsInList(list), "XModId"))
        Provider.DeleteListXModLookup(list, record)
        Assert.Empty(Column(Provider.GetXModsInList(list), "XModId"))
        ' Deleting the list leaves the portal with no lists, after its one lookup was removed
        ' above.
        Provider.DeleteList(list)
        Assert.Empty(Column(Provider.GetLists(portal), "ListId"))
    End Sub

    <Fact>
    Public Sub FormsAreAddedListedUpdatedCountedAndDeleted()
        Dim portal As Integer = NewPortal()
        Dim form As Integer = Provider.AddForm("Old", portal, "<form />", FormKey:="key")
        ' The positional True sits between the form XML and the named arguments, and the test
        ' checks only the name and ManagerId 3.
        Provider.UpdateForm(form, "New", portal, "<form />", True, FormKey:="key", ManagerId:=3)
        Assert.Equal(Of Object)({3}, Column(Provider.GetForm(form, portal), "ManagerId"))
        Assert.Equal(Of Object)({"New"}, Column(Provider.GetForms(portal), "FormName"))
        Assert.Equal(Of Object)({form}, Column(Provider.GetFormsByFormKey(portal, "key"), "FormId"))
        AddRecord(portal, form, "Mine")
        ' AddRecord always adds as user 1, so user 1 has one record in the new form.
        Assert.Equal(1, Provider.GetUserRecordCount(1, form, portal))
        Provider.DeleteForm(form)
        Assert.Empty(Column(Provider.GetForms(portal), "FormId"))
    End Sub

    <Fact>
    Public Sub CommentsAreAddedApprovedAndDeleted()
        Dim portal As Integer = NewPortal()
        Provider.InsertComment(1, 1, portal, "Nice", 4, "ann", "127.0.0.1")
        ' Single fails unless user 4 has exactly one comment on this item, and that gives the id
        ' to approve.
        Dim comment As Integer = Column(Provider.GetCommentsByUser(4, 1, 1, portal), "CommentID").Single()
        Provider.ApproveComment(comment)
        ' ApprovedOnly shows the comment only after ApproveComment, and UnapproveComment hides it
        ' again.
        Assert.Equal(Of Object)({"Nice"}, Column(Provider.GetComments(1, 1, portal, ApprovedOnly:=True), "Comment"))
        Provider.UnapproveComment(comment)
        Assert.Empty(Column(Provider.GetComments(1, 1, portal, ApprovedOnly:=True), "Comment"))
        Provider.DeleteComment(comment)
        ' Without ApprovedOnly the listing includes unapproved comments, so an empty result shows
        ' the row is deleted.
        Assert.Empty(Column(Provider.GetComments(1, 1, portal), "Comment"))
    End Sub

    <Fact>
    Public Sub RatingsAreAddedAndRead()
        Dim portal As Integer = NewPortal()
        Provider.InsertRating(1, 1, portal, 5, 4)
        Provider.InsertRating(1, 1, portal, 3, 6)
        ' Each rating here comes from a different user, so both are kept, in the order added.
        Assert.Equal(Of Object)({5, 3}, Column(Provider.GetRatings(1, 1, portal), "Rating"))
        Assert.Equal(Of Object)({3}, Column(Provider.GetRatingByUser(6, 1, 1, portal), "Rating"))
    End Sub

    <Fact>
    Public Sub SystemPluginsAreAddedListedUpdatedAndDeleted()
        ' System plugins take no portal, so rows from elsewhere may be present, and the checks
        ' below use Contains rather than exact lists.
        Dim id As Integer = Provider.AddSystemPlugin("Old", "Plugins", "Plugins.Old", 0)
        Provider.UpdateSystemPlugin(id, "New", "Plugins", "Plugins.New", 0)
        Assert.Equal(Of Object)({"Plugins.New"}, Column(Provider.GetSystemPlugin(id), "ClassName"))
        Assert.Contains(id, Column(Provider.GetSystemPlugins(0), "SystemPluginId"))
        Provider.DeleteSystemPlugin(id)
        Assert.DoesNotContain(id, Column(Provider.GetSystemPlugins(0), "SystemPluginId"))
    End Sub

    <Fact>
    Public Sub CustomDataRowsAreInsertedReadUpdatedAndDeleted()
        Dim portal As Integer = NewPortal()
        Dim text As CommandType = CommandType.Text
        ' Each call builds a fresh SqlParameter, since an ADO.NET parameter can belong to only one
        ' command's parameter collection at a time.
        Provider.InsertCustomDataRow("INSERT INTO dbo.KB_XMod_Lists (PortalId, ListName) VALUES (@PortalId, 'Old')", text, New ArrayList({New SqlParameter("@PortalId", portal)}))
        Provider.UpdateCustomDataRow("UPDATE dbo.KB_XMod_Lists SET ListName = 'New' WHERE PortalId = @PortalId", text, New ArrayList({New SqlParameter("@PortalId", portal)}))
        Assert.Equal(Of Object)({"New"}, Column(Provider.GetCustomDataRow("SELECT ListName FROM dbo.KB_XMod_Lists WHERE PortalId = @PortalId", text, New ArrayList({New SqlParameter("@PortalId", portal)})), "ListName"))
        Provider.DeleteCustomDataRow("DELETE FROM dbo.KB_XMod_Lists WHERE PortalId = @PortalId", text, New ArrayList({New SqlParameter("@PortalId", portal)}))
        Assert.Empty(Column(Provider.GetLists(portal), "ListId"))
    End Sub

    <Fact>
    Public Sub ManagersAreInstalledListedAndUninstalled()
        Dim manager As New XModManager With {.Name = "Cards", .Version = New Version(1, 2, 3), .Assembly = "Cards", .DisplayManager = "Cards.Display", .DataManager = "Cards.Data", .ControlManager = "Cards.Control"}
        Dim id As Integer = Provider.InstallManager(manager)
        Assert.Equal(Of Object)({"1.2.3"}, Column(Provider.GetManager(0, id), "Version"))
        ' Managers are listed as a whole, so Contains is used rather than an exact match.
        Assert.Contains(id, Column(Provider.GetManagers(0), "ManagerID"))
        Provider.UninstallManager(id)
        Assert.DoesNotContain(id, Column(Provider.GetManagers(0), "ManagerID"))
    End Sub

End Class
