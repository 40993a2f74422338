''' <summary>
''' Declares the module's data-access contract: every member except Instance is MustOverride, so all
''' reading and writing happens in a concrete subclass. The shared field builds that subclass once
''' through Reflection.CreateObject for the "data" provider type, and Instance hands the same object
''' to every caller, who never names the concrete class. Results come in three shapes: an
''' IDataReader stays open until the caller closes it, while a DataSet or ArrayList is already
''' loaded. The host program goes Instance, AddForm for a form id, AddXMod with that id, then
''' GetInstanceDataByPage3 to read the records back.
''' </summary>
Public MustInherit Class DataProvider

    ' The provider that the host creates from web.config's default data provider
    Private Shared objProvider As DataProvider = CType(DotNetNuke.Framework.Reflection.CreateObject("data", "ObneVio.XMod", "ObneVioXMod"), DataProvider)

    ''' <summary>
    ''' Returns the object made by the shared field initializer, the same one on every call. The
    ''' initializer runs once, before the first use of DataProvider; if it throws, this call and
    ''' every later access to the class fail with a TypeInitializationException.
    ''' </summary>
    Public Shared Function Instance() As DataProvider
        Return objProvider
    End Function

    ''' <summary>
    ''' The settings a concrete provider exposes; the host program prints ConnectionString and
    ''' DatabaseOwner, with the concrete type's name, to show which provider and database it
    ''' reached.
    ''' </summary>
    Public MustOverride ReadOnly Property ConnectionString() As String
    Public MustOverride ReadOnly Property ProviderPath() As String
    ''' <summary>
    ''' ObjectQualifier and DatabaseOwner are the parts that Helpers.DBQualify puts in front of an
    ''' object name, owner first, with nothing between them: DBQualify("dbo.", "dnn_", "Forms")
    ''' gives "dbo.dnn_Forms", so any dot must already be part of the owner string.
    ''' </summary>
    Public MustOverride ReadOnly Property ObjectQualifier() As String
    Public MustOverride ReadOnly Property DatabaseOwner() As String
    ''' <summary>
    ''' Takes a whole query as one string with no parameter list, so every value has to be written
    ''' into the text; the caller owns the returned reader and must close it.
    ''' </summary>
    Public MustOverride Function ExecuteQuery(ByVal Query As String) As IDataReader
    ''' <summary>
    ''' PortalId and FormId are optional with -1, so a caller can pass only XModId; both defaults
    ''' are sent to the implementation either way.
    ''' </summary>
    Public MustOverride Function GetXMod(ByVal XModId As Integer, Optional ByVal PortalId As Integer = -1, Optional ByVal FormId As Integer = -1) As IDataReader
    ''' <summary>
    ''' Approved is an Integer rather than a Boolean so that it can carry all three eApproveNeeds
    ''' values; the default All asks for records whatever their Approved bit.
    ''' </summary>
    Public MustOverride Function GetXMods(ByVal PortalId As Integer, Optional ByVal Approved As Integer = eApproveNeeds.All) As IDataReader
    Public MustOverride Function GetXModsByFormId(ByVal PortalId As Integer, ByVal FormId As Integer, Optional ByVal Approved As Integer = eApproveNeeds.All) As IDataReader
    Public MustOverride Function GetXModLists(ByVal XModId As Integer, Optional ByVal PortalId As Integer = -1) As IDataReader
    ''' <summary>
    ''' Here Approved is a Boolean with the default True, unlike the Integer filters of the listing
    ''' members; the host program passes Date.Today and Date.MaxValue for DisplayDate and ExpiryDate
    ''' and ignores the returned Integer.
    ''' </summary>
    Public MustOverride Function AddXMod(ByVal PortalId As Integer, ByVal FormId As Integer, ByVal InstanceData As String, ByVal AddUserId As Integer, ByVal DisplayDate As Date, ByVal ExpiryDate As Date, Optional ByVal Approved As Boolean = True) As Integer
    ''' <summary>
    ''' AddUserId comes after the optional Approved, so a caller who wants to set only AddUserId
    ''' should use a named argument rather than count positions.
    ''' </summary>
    Public MustOverride Sub UpdateXMod(ByVal XModId As Integer, ByVal PortalId As Integer, ByVal FormId As Integer, ByVal InstanceData As String, ByVal UpdateUserId As Integer, ByVal DisplayDate As Date, ByVal ExpiryDate As Date, Optional ByVal Approved As Boolean = True, Optional ByVal AddUserId As Integer = -1)
    Public MustOverride Sub DeleteXMod(ByVal XModId As Integer)
    Public MustOverride Sub DeleteXModByFormId(ByVal FormId As Integer)
    ''' <summary>
    ''' TotalRecords is ByRef: the caller passes a variable and reads it after the call, as the host
    ''' program does to print how many records the form holds. DisplayDate defaults to #12/31/9999#,
    ''' the last day a Date can hold.
    ''' </summary>
    Public MustOverride Function GetInstanceDataByPage(ByVal CurrentPage As Integer, ByVal PageSize As Integer, ByRef TotalRecords As Integer, ByVal FormId As Integer, Optional ByVal DisplayDate As Date = #12/31/9999#, Optional ByVal ListId As Integer = -1, Optional ByVal Approved As Integer = eApproveNeeds.All, Optional ByVal FilterFields As ArrayList = Nothing, Optional ByVal FilterValues As ArrayList = Nothing, Optional ByVal SearchFields As ArrayList = Nothing, Optional ByVal SearchValues As ArrayList = Nothing, Optional ByVal SortFieldName As String = "", Optional ByVal FieldSortAscending As Boolean = True, Optional ByVal MaxRecords As Integer = -1, Optional ByVal AddUserId As Integer = -1) As IDataReader
    ''' <summary>
    ''' GetInstanceDataByPage2 and GetInstanceDataByPage3 insert SortOnFieldValue right after
    ''' FieldSortAscending, so from there on the positions differ from GetInstanceDataByPage: a
    ''' positional MaxRecords written for GetInstanceDataByPage would land on SortOnFieldValue here.
    ''' Named arguments avoid this, as the host program does with SortFieldName.
    ''' </summary>
    Public MustOverride Function GetInstanceDataByPage2(ByVal CurrentPage As Integer, ByVal PageSize As Integer, ByRef TotalRecords As Integer, ByVal FormId As Integer, Optional ByVal DisplayDate As Date = #12/31/9999#, Optional ByVal ListId As Integer = -1, Optional ByVal Approved As Integer = eApproveNeeds.All, Optional ByVal FilterFields As ArrayList = Nothing, Optional ByVal FilterValues As ArrayList = Nothing, Optional ByVal SearchFields As ArrayList = Nothing, Optional ByVal SearchValues As ArrayList = Nothing, Optional ByVal SortFieldName As String = "", Optional ByVal FieldSortAscending As Boolean = True, Optional ByVal SortOnFieldValue As Boolean = False, Optional ByVal MaxRecords As Integer = -1, Optional ByVal AddUserId As Integer = -1, Optional ByVal IgnoreDisplayDate As Boolean = False, Optional ByVal IgnoreExpiryDate As Boolean = False, Optional ByVal FilterOnValue As Boolean = False) As IDataReader
    ''' <summary>
    ''' Same parameters as GetInstanceDataByPage2, but the page comes back as an ArrayList; the host
    ''' program reads each item as InstanceData, with no reader left to close.
    ''' </summary>
    Public MustOverride Function GetInstanceDataByPage3(ByVal CurrentPage As Integer, ByVal PageSize As Integer, ByRef TotalRecords As Integer, ByVal FormId As Integer, Optional ByVal DisplayDate As Date = #12/31/9999#, Optional ByVal ListId As Integer = -1, Optional ByVal Approved As Integer = eApproveNeeds.All, Optional ByVal FilterFields As ArrayList = Nothing, Optional ByVal FilterValues As ArrayList = Nothing, Optional ByVal SearchFields As ArrayList = Nothing, Optional ByVal SearchValues As ArrayList = Nothing, Optional ByVal SortFieldName As String = "", Optional ByVal FieldSortAscending As Boolean = True, Optional ByVal SortOnFieldValue As Boolean = False, Optional ByVal MaxRecords As Integer = -1, Optional ByVal AddUserId As Integer = -1, Optional ByVal IgnoreDisplayDate As Boolean = False, Optional ByVal IgnoreExpiryDate As Boolean = False, Optional ByVal FilterOnValue As Boolean = False) As ArrayList
    ''' <summary>
    ''' Selects by a start and end date rather than by page, so it has no TotalRecords output.
    ''' </summary>
    Public MustOverride Function GetInstanceDataByDate(ByVal FormId As Integer, ByVal StartDate As Date, ByVal EndDate As Date, Optional ByVal ListId As Integer = -1, Optional ByVal Approved As Integer = eApproveNeeds.All) As IDataReader
    Public MustOverride Sub ApproveXMod(ByVal XModId As Integer, Optional ByVal Approve As Boolean = True)
    ''' <summary>
    ''' The import pair takes DateAdded and DateModified from the caller, which UpdateXMod and
    ''' AddXMod do not, and ImportAddXMod takes an UpdateUserId as well as the AddUserId.
    ''' </summary>
    Public MustOverride Sub ImportUpdateXMod(ByVal XModId As Integer, ByVal PortalId As Integer, ByVal FormId As Integer, ByVal InstanceData As String, ByVal UpdateUserId As Integer, ByVal DisplayDate As Date, ByVal ExpiryDate As Date, ByVal DateAdded As Date, ByVal DateModified As Date, Optional ByVal Approved As Boolean = True, Optional ByVal AddUserId As Integer = -1)
    Public MustOverride Function ImportAddXMod(ByVal PortalId As Integer, ByVal FormId As Integer, ByVal InstanceData As String, ByVal AddUserId As Integer, ByVal UpdateUserId As Integer, ByVal DisplayDate As Date, ByVal ExpiryDate As Date, ByVal DateAdded As Date, ByVal DateModified As Date, Optional ByVal Approved As Boolean = True) As Integer
    Public MustOverride Function GetTemplate(ByVal TemplateId As Integer) As IDataReader
    Public MustOverride Function GetTemplates(ByVal PortalId As Integer, Optional ByVal TemplateType As Integer = -1) As IDataReader
    Public MustOverride Function GetTemplatesByTemplateKey(ByVal PortalId As Integer, ByVal TemplateKey As String) As IDataReader
    ''' <summary>
    ''' TemplateKey and FormId are optional with the same defaults in AddTemplate and
    ''' UpdateTemplate, so an update that leaves them out still sends those defaults.
    ''' </summary>
    Public MustOverride Function AddTemplate(ByVal PortalId As Integer, ByVal TemplateName As String, ByVal TemplateType As Integer, ByVal Content As String, Optional ByVal TemplateKey As String = "", Optional ByVal FormId As Integer = -1) As Integer
    Public MustOverride Sub UpdateTemplate(ByVal TemplateId As Integer, ByVal PortalId As Integer, ByVal TemplateName As String, ByVal TemplateType As Integer, ByVal Content As String, Optional ByVal TemplateKey As String = "", Optional ByVal FormId As Integer = -1)
    Public MustOverride Sub DeleteTemplate(ByVal TemplateId As Integer)
    Public MustOverride Function GetList(ByVal ListId As Integer) As IDataReader
    Public MustOverride Function GetLists(ByVal PortalId As Integer) As IDataReader
    Public MustOverride Function GetXModsInList(ByVal ListId As Integer, Optional ByVal Approved As Integer = eApproveNeeds.All) As IDataReader
    Public MustOverride Function AddList(ByVal PortalId As Integer, ByVal ListName As String, ByVal ListDescription As String) As Integer
    ''' <summary>
    ''' AddListXModLookup and DeleteListXModLookup take the same (ListId, XModId) pair, apart from
    ''' the list itself that AddList, UpdateList and DeleteList handle.
    ''' </summary>
    Public MustOverride Sub AddListXModLookup(ByVal ListId As Integer, ByVal XModId As Integer)
    Public MustOverride Sub UpdateList(ByVal ListId As Integer, ByVal PortalId As Integer, ByVal ListName As String, ByVal ListDescription As String)
    Public MustOverride Sub DeleteList(ByVal ListId As Integer)
    Public MustOverride Sub DeleteListXModLookup(ByVal ListId As Integer, ByVal XModId As Integer)
    Public MustOverride Function GetForm(ByVal FormId As Integer, Optional ByVal PortalId As Integer = -1) As IDataReader
    Public MustOverride Function GetForms(ByVal PortalId As Integer) As IDataReader
    Public MustOverride Function GetFormsByFormKey(ByVal PortalId As Integer, ByVal FormKey As String) As IDataReader
    ''' <summary>
    ''' The host program uses the returned Integer as the form id for AddXMod and the page call.
    ''' ManagerId is Optional ByRef: an implementation can hand a value back, but only a caller that
    ''' passes a variable sees it, since an omitted argument or a literal goes through a temporary.
    ''' AddUserPermissions defaults to 19 here and in UpdateForm.
    ''' </summary>
    Public MustOverride Function AddForm(ByVal FormName As String, ByVal PortalId As Integer, ByVal Content As String, Optional ByVal ApprovalRequired As Boolean = False, Optional ByVal ApprovalRoles As String = "", Optional ByVal AutoApproveRoles As String = "", Optional ByVal AddUserPermissions As Integer = 19, Optional ByVal FormKey As String = "", Optional ByVal MaxRecordsPerUser As Integer = -1, Optional ByRef ManagerId As Integer = -1) As Integer
    ''' <summary>
    ''' Takes the same optional tail as AddForm, so every omitted argument is sent as its default,
    ''' including ManagerId as a ByRef temporary.
    ''' </summary>
    Public MustOverride Sub UpdateForm(ByVal FormId As Integer, ByVal FormName As String, ByVal PortalId As Integer, ByVal Content As String, Optional ByVal ApprovalRequired As Boolean = False, Optional ByVal ApprovalRoles As String = "", Optional ByVal AutoApproveRoles As String = "", Optional ByVal AddUserPermissions As Integer = 19, Optional ByVal FormKey As String = "", Optional ByVal MaxRecordsPerUser As Integer = -1, Optional ByRef ManagerId As Integer = -1)
    Public MustOverride Sub DeleteForm(ByVal FormId As Integer)
    Public MustOverride Function GetUserRecordCount(ByVal UserId As Integer, ByVal FormId As Integer, ByVal PortalId As Integer) As Integer
    ''' <summary>
    ''' Comments and ratings come back as DataSet objects, already loaded in memory, so unlike the
    ''' IDataReader members nothing stays open for the caller to close.
    ''' </summary>
    Public MustOverride Function GetComments(ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer, Optional ByVal SortOrder As Boolean = False, Optional ByVal ApprovedOnly As Boolean = False) As DataSet
    Public MustOverride Sub InsertComment(ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer, ByVal Comment As String, ByVal UserID As Integer, ByVal Username As String, ByVal UserIP As String)
    Public MustOverride Function GetCommentsByUser(ByVal UserID As Integer, ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer) As DataSet
    Public MustOverride Sub DeleteComment(ByVal CommentID As Integer)
    Public MustOverride Sub ApproveComment(ByVal CommentID As Integer)
    Public MustOverride Sub UnapproveComment(ByVal CommentID As Integer)
    Public MustOverride Function GetRatings(ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer) As DataSet
    Public MustOverride Function GetRatingByUser(ByVal UserID As Integer, ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer) As DataSet
    Public MustOverride Sub InsertRating(ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer, ByVal Rating As Integer, ByVal UserID As Integer)
    Public MustOverride Function GetSystemPlugin(ByVal SystemPluginId As Integer) As IDataReader
    Public MustOverride Function GetSystemPlugins(ByVal PortalId As Integer) As IDataReader
    Public MustOverride Function AddSystemPlugin(ByVal Title As String, ByVal AssemblyName As String, ByVal ClassName As String, ByVal PortalId As Integer) As Integer
    Public MustOverride Sub UpdateSystemPlugin(ByVal SystemPluginId As Integer, ByVal Title As String, ByVal AssemblyName As String, ByVal ClassName As String, ByVal PortalId As Integer)
    Public MustOverride Sub DeleteSystemPlugin(ByVal SystemPluginId As Integer)
    ''' <summary>
    ''' The custom-row members run the given CmdText as the given CommandType with the values in
    ''' Params; Insert, Update and Delete take Params ByRef, so an implementation may replace the
    ''' caller's list, and each returns a plain Object.
    ''' </summary>
    Public MustOverride Function GetCustomDataRow(ByVal CmdText As String, ByVal CmdType As CommandType, ByVal Params As ArrayList) As IDataReader
    Public MustOverride Function InsertCustomDataRow(ByVal CmdText As String, ByVal CmdType As CommandType, ByRef Params As ArrayList) As Object
    Public MustOverride Function UpdateCustomDataRow(ByVal CmdText As String, ByVal CmdType As CommandType, ByRef Params As ArrayList) As Object
    Public MustOverride Function DeleteCustomDataRow(ByVal CmdText As String, ByVal CmdType As CommandType, ByRef Params As ArrayList) As Object
    ''' <summary>
    ''' Managers are read as DataSet objects; InstallManager takes a whole XModManager and returns
    ''' an Integer, and UninstallManager takes a managerId.
    ''' </summary>
    Public MustOverride Function GetManagers(ByVal portalId As Integer) As System.Data.DataSet
    Public MustOverride Function GetManager(ByVal portalId As Integer, ByVal managerId As Integer) As System.Data.DataSet
    Public MustOverride Function InstallManager(ByVal manager As XModManager) As Integer
    Public MustOverride Sub UninstallManager(ByVal managerId As Integer)

End Class
