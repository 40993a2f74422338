' The rules and branches that the jobs rest on
Public Class RuleTests

    Private Shared Function Names(ByVal records As ArrayList) As IEnumerable(Of String)
        ' Strips the wrapper that AddRecord puts around a name, so the stored XML for Ann reads
        ' back as just Ann.
        Return records.Cast(Of InstanceData).Select(Function(record) record.XML.Replace("<i><Name>", "").Replace("</Name></i>", ""))
    End Function

    <Fact>
    Public Sub ListingsClampTheApprovalAsked()
        Dim portal As Integer = NewPortal()
        Dim approved As Integer = AddRecord(portal, 1, "Yes")
        Dim unapproved As Integer = AddRecord(portal, 1, "No", approved:=False)
        ' All gives both records in the order added, while Approved drops the one added with
        ' approved False.
        Assert.Equal(Of Object)({approved, unapproved}, Column(Provider.GetXModsByFormId(portal, 1, eApproveNeeds.All), "XModId"))
        Assert.Equal(Of Object)({approved}, Column(Provider.GetXModsByFormId(portal, 1, eApproveNeeds.Approved), "XModId"))
        ' Unapproved works the same way on the portal-wide listing.
        Assert.Equal(Of Object)({unapproved}, Column(Provider.GetXMods(portal, eApproveNeeds.Unapproved), "XModId"))
        ' A value past the enum's members is clamped rather than rejected, and here it lists just
        ' the approved record.
        Assert.Equal(Of Object)({approved}, Column(Provider.GetXMods(portal, eApproveNeeds.Approved + 5), "XModId"))
    End Sub

    <Fact>
    Public Sub RecordsKeepTheirDatesAndAdder()
        Dim portal As Integer = NewPortal()
        ' The display date of 1700 reads back as 1800, so an earlier display date is raised to
        ' 1/1/1800.
        Dim id As Integer = Provider.AddXMod(portal, 1, "<i />", 3, #1/1/1700#, #1/1/2100#)
        Assert.Equal(Of Object)({#1/1/1800#}, Column(Provider.GetXMod(id), "DisplayDate"))
        ' Updating without AddUserId keeps the adder 3, while passing AddUserId 5 below replaces
        ' it.
        Provider.UpdateXMod(id, portal, 1, "<i />", 4, #1/1/2000#, #1/1/2100#)
        Assert.Equal(Of Object)({3}, Column(Provider.GetXMod(id), "AddUser"))
        Provider.UpdateXMod(id, portal, 1, "<i />", 4, #1/1/2000#, #1/1/2100#, AddUserId:=5)
        Assert.Equal(Of Object)({5}, Column(Provider.GetXMod(id), "AddUser"))
    End Sub

    <Fact>
    Public Sub GetInstanceDataByPageBuildsItsClauses()
        Dim form As Integer = NewForm(NewPortal())
        Dim oneil As Integer = AddRecord(0, form, "O'Neil")
        Dim ann As Integer = AddRecord(0, form, "Ann")
        Dim bob As Integer = AddRecord(0, form, "Bob")
        Dim total As Integer
        ' The apostrophe in O'Neil must not break the filter clause, and the record is still found
        ' by its exact name.
        Assert.Equal(Of Object)({oneil}, Column(Provider.GetInstanceDataByPage(1, 10, total, form, FilterFields:=Strings("Name"), FilterValues:=Strings("O'Neil")), "XModId"))
        ' A filter and a search both apply: Ann passes the filter but not the search for Bob, so
        ' nothing is left.
        Assert.Empty(Column(Provider.GetInstanceDataByPage(1, 10, total, form, FilterFields:=Strings("Name"), FilterValues:=Strings("Ann"),
            SearchFields:=Strings("Name"), SearchValues:=Strings("Bob")), "XModId"))
        ' Two search pairs on the same field match either value, and sorting by Name gives Ann
        ' before Bob.
        Assert.Equal(Of Object)({ann, bob}, Column(Provider.GetInstanceDataByPage(1, 10, total, form, SearchFields:=Strings("Name", "Name"), SearchValues:=Strings("Ann", "Bob"), SortFieldName:="Name"), "XModId"))
        ' A 1500-character search value is too long and raises SearchParameterOverflow instead of
        ' running the query.
        Assert.Throws(Of SearchParameterOverflow)(Function() Provider.GetInstanceDataByPage(1, 10, total, form, SearchFields:=Strings("Name"), SearchValues:=Strings(New String("x"c, 1500))))
    End Sub

    <Fact>
    Public Sub GetInstanceDataByPageGivesItsPageAndCapsTheTotal()
        Dim form As Integer = NewForm(NewPortal())
        AddRecord(0, form, "Ann")
        AddRecord(0, form, "Bob")
        Dim cid As Integer = AddRecord(0, form, "Cid")
        Dim total As Integer
        ' Sorted by Name, page 1 of size 2 holds Ann and Bob, so page 2 holds only Cid, while
        ' total still counts all 3.
        Assert.Equal(Of Object)({cid}, Column(Provider.GetInstanceDataByPage(2, 2, total, form, SortFieldName:="Name"), "XModId"))
        Assert.Equal(3, total)
        ' The reader is closed at once since only total is checked, and MaxRecords 2 caps the
        ' total at 2 though 3 records match.
        Provider.GetInstanceDataByPage(1, 10, total, form, MaxRecords:=2).Close()
        Assert.Equal(2, total)
    End Sub

    <Fact>
    Public Sub GetInstanceDataByPage2CountsAllMatchesAndFiltersOnTheWholeValue()
        Dim form As Integer = NewForm(NewPortal())
        Dim ann As Integer = AddRecord(0, form, "Ann")
        Dim anna As Integer = AddRecord(0, form, "Anna")
        Dim total As Integer
        ' A page of one gives Ann, yet total counts both matches.
        Assert.Equal(Of Object)({ann}, Column(Provider.GetInstanceDataByPage2(1, 1, total, form, SortFieldName:="Name"), "XModId"))
        Assert.Equal(2, total)
        ' FilterOnValue True matches only the whole value Ann, while without it Anna, which starts
        ' with Ann, matches as well.
        Assert.Equal(Of Object)({ann}, Column(Provider.GetInstanceDataByPage2(1, 10, total, form, FilterFields:=Strings("Name"), FilterValues:=Strings("Ann"), FilterOnValue:=True), "XModId"))
        Assert.Equal(Of Object)({ann, anna}, Column(Provider.GetInstanceDataByPage2(1, 10, total, form, FilterFields:=Strings("Name"), FilterValues:=Strings("Ann")), "XModId"))
    End Sub

    <Fact>
    Public Sub GetInstanceDataByPage3FiltersByItsFlagsAndCarriesTheRecord()
        Dim form As Integer = NewForm(NewPortal())
        Dim ann As Integer = AddRecord(0, form, "Ann")
        AddRecord(0, form, "Anna")
        AddRecord(0, form, "Bob")
        Dim total As Integer
        ' The first character of a Page3 filter value is a flag: 1Ann matches Ann only, while 0Ann
        ' also matches Anna, which gives the total of 2 below although the one-row page shows Ann.
        Assert.Equal({"Ann"}, Names(Provider.GetInstanceDataByPage3(1, 10, total, form, FilterFields:=Strings("Name"), FilterValues:=Strings("1Ann"))))
        Assert.Equal({"Ann"}, Names(Provider.GetInstanceDataByPage3(1, 1, total, form, FilterFields:=Strings("Name"), FilterValues:=Strings("0Ann"), SortFieldName:="Name")))
        Assert.Equal(2, total)
        Dim record As InstanceData = Provider.GetInstanceDataByPage3(1, 1, total, form)(0)
        Assert.Equal({ann, 1}, {record.XModId, record.AddUser})
        Assert.Equal("<i><Name>Ann</Name></i>", record.XML)
        ' Date.MaxValue from AddRecord comes back as midnight of 12/31/9999, so its time of day is
        ' not kept.
        Assert.Equal({Date.Today.AddDays(-1), #12/31/9999#}, {record.DisplayDate, record.ExpiryDate})
        ' DateAdded is set when the record is added, within the hour before the check.
        Assert.True(record.Approved AndAlso record.DateAdded > Date.Now.AddHours(-1))
    End Sub

    <Fact>
    Public Sub DisplayAndExpiryDatesHideRecordsUnlessIgnored()
        Dim form As Integer = NewForm(NewPortal())
        Provider.AddXMod(0, form, "<i><Name>Coming</Name></i>", 1, Date.Today.AddDays(1), Date.MaxValue)
        Provider.AddXMod(0, form, "<i><Name>Gone</Name></i>", 1, #1/1/2000#, Date.Today.AddDays(-1))
        Dim total As Integer
        ' Coming is not displayed until tomorrow and Gone expired yesterday, so by default neither
        ' is listed.
        Assert.Empty(Provider.GetInstanceDataByPage3(1, 10, total, form))
        ' Each flag lifts only its own date check: ignoring the display date shows Coming but
        ' still hides Gone, and ignoring the expiry date does the reverse.
        Assert.Equal({"Coming"}, Names(Provider.GetInstanceDataByPage3(1, 10, total, form, IgnoreDisplayDate:=True)))
        Assert.Equal({"Gone"}, Names(Provider.GetInstanceDataByPage3(1, 10, total, form, IgnoreExpiryDate:=True)))
    End Sub

    <Fact>
    Public Sub CommentsWaitForApprovalAndSortNewestFirst()
        Dim portal As Integer = NewPortal()
        Provider.InsertComment(1, 1, portal, "First", 4, "ann", "127.0.0.1")
        Provider.InsertComment(1, 1, portal, "Second", 4, "ann", "127.0.0.1")
        Assert.Empty(Column(Provider.GetComments(1, 1, portal, ApprovedOnly:=True), "Comment"))
        ' New comments start unapproved, and SortOrder True lists them newest first, while the
        ' default lists them oldest first.
        Assert.Equal(Of Object)({"Second", "First"}, Column(Provider.GetComments(1, 1, portal, SortOrder:=True), "Comment"))
        Assert.Equal(Of Object)({"First", "Second"}, Column(Provider.GetComments(1, 1, portal), "Comment"))
    End Sub

    <Fact>
    Public Sub RatingsAreOneASignedInUserAndAnyNumberAnonymous()
        Dim portal As Integer = NewPortal()
        Provider.InsertRating(1, 1, portal, 5, 4)
        Provider.InsertRating(1, 1, portal, 1, 4)
        Provider.InsertRating(1, 1, portal, 2, -1)
        Provider.InsertRating(1, 1, portal, 3, -1)
        ' User 4's second rating of 1 is not kept, while user -1 can rate any number of times, so
        ' the ratings are 5, 2 and 3.
        Assert.Equal(Of Object)({5, 2, 3}, Column(Provider.GetRatings(1, 1, portal), "Rating"))
    End Sub

    <Fact>
    Public Sub DatabaseErrorsComeBackAsSqlExceptions()
        ' Database errors reach the caller as SqlException, with the server's message naming the
        ' missing table.
        Dim problem As SqlException = Assert.Throws(Of SqlException)(Function() Provider.ExecuteQuery("SELECT * FROM dbo.NoSuchTable"))
        Assert.Contains("NoSuchTable", problem.Message)
    End Sub

    <Fact>
    Public Sub CustomDataRowCommandsReturnWhatTheyGive()
        Dim portal As Integer = NewPortal()
        Dim returnValue As New SqlParameter("@RETURN_VALUE", SqlDbType.Int) With {.Direction = ParameterDirection.ReturnValue}
        Dim params As New ArrayList({New SqlParameter("@PortalId", portal), New SqlParameter("@ListName", "Custom"), New SqlParameter("@ListDescription", ""), returnValue})
        ' For a stored procedure the call returns the procedure's return value, which also lands
        ' in the ReturnValue parameter.
        Dim id As Object = Provider.InsertCustomDataRow("dbo.KB_XMod_Lists_Add", CommandType.StoredProcedure, params)
        Assert.Equal(id, returnValue.Value)
        Assert.Equal(Of Object)({"Custom"}, Column(Provider.GetList(id), "ListName"))
        Dim status As New SqlParameter("@RETURN_VALUE", SqlDbType.Decimal) With {.Direction = ParameterDirection.ReturnValue}
        Dim listId As New SqlParameter("@ListId", id)
        Dim renamed As Object = Provider.UpdateCustomDataRow("dbo.KB_XMod_Lists_Update", CommandType.StoredProcedure,
            New ArrayList({listId, New SqlParameter("@PortalId", portal), New SqlParameter("@ListName", "Renamed"), New SqlParameter("@ListDescription", ""), status}))
        ' Both the call's result and the Decimal return parameter come back as 1, and the input
        ' @ListId keeps its value.
        Assert.Equal(Of Object)({1, 1, id}, {renamed, status.Value, listId.Value})
        ' For text commands the result is the number of rows affected, one list deleted here and
        ' one updated below, and Nothing is accepted as the parameter list.
        Assert.Equal(1, Provider.DeleteCustomDataRow("DELETE FROM dbo.KB_XMod_Lists WHERE PortalId = " & portal, CommandType.Text, Nothing))
        Provider.AddList(portal, "Other", "")
        Assert.Equal(1, Provider.UpdateCustomDataRow("UPDATE dbo.KB_XMod_Lists SET ListDescription = 'x' WHERE PortalId = @PortalId", CommandType.Text,
            New ArrayList({New SqlParameter("@PortalId", portal)})))
    End Sub

End Class
