Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Common
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Search
Imports DotNetNuke.Services.Cache
Imports DotNetNuke.Entities

Imports DotNetNuke.Security
Imports DotNetNuke.Common.Utilities.XmlUtils
Imports DotNetNuke.Common.Lists
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Framework.Providers

Imports ObneVio.XMod.Common
Imports ObneVio.XMod.Common.Utilities
Imports ObneVio.XMod.Exceptions
Imports System.Text
Imports ObneVio.XMod.Common.Entities

''' <summary>
''' Implements the module's SQL Server data access by turning each overridden DataProvider call into
''' a stored procedure or command run through the ApplicationBlocks SqlHelper. The constructor reads
''' the default DotNetNuke data provider settings once, and procedure names are then built from the
''' owner prefix, the object qualifier and a fixed KB_XMod_ name. Sentinel inputs such as -1,
''' eApproveNeeds.All, empty strings or the 12/31/9999 date mostly become DBNull before they are
''' sent. Most reads return an unread reader or a loaded DataSet. GetInstanceDataByPage3 is the
''' exception: it reads its rows into InstanceData objects and reads a count output parameter
''' afterwards.
''' </summary>
Public Class SqlDataProvider
    Inherits DataProvider

    ''' <summary>
    ''' Names the DotNetNuke provider section that the _providerConfiguration initializer reads, so
    ''' it has to be a constant that is available before any instance field is set.
    ''' </summary>
    Private Const ProviderType As String = "data"

#Region "Private Members"

    ''' <summary>
    ''' Field initializers run before the constructor body, so this configuration is already loaded
    ''' when the constructor indexes its Providers collection by DefaultProvider.
    ''' </summary>
    Private _providerConfiguration As ProviderConfiguration = ProviderConfiguration.GetProviderConfiguration(ProviderType)
    Private _connectionString As String
    Private _providerPath As String
    ''' <summary>
    ''' Holds the qualifier with a trailing underscore whenever it is not empty, so it can be placed
    ''' directly in front of each procedure name without further checks.
    ''' </summary>
    Private _objectQualifier As String
    ''' <summary>
    ''' Holds the owner with a trailing period whenever it is not empty; an empty owner leaves
    ''' procedure names without a schema prefix.
    ''' </summary>
    Private _databaseOwner As String
    ''' <summary>
    ''' Falls back to the main connection string when the provider gives no upgradeConnectionString
    ''' value.
    ''' </summary>
    Private _upgradeConnectionString As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Reads every setting once, at construction; an instance keeps these values for its whole
    ''' lifetime, so a configuration change takes effect only in a newly created instance.
    ''' </summary>
    Public Sub New()

        ' Read the configuration specific information for this provider
        Dim objProvider As Provider = CType(_providerConfiguration.Providers(_providerConfiguration.DefaultProvider), Provider)

        ' Read the attributes for this provider
        _connectionString = Config.GetConnectionString()
        ' Copied exactly as configured, with no normalisation, and exposed only through the
        ' ProviderPath property.
        _providerPath = objProvider.Attributes("providerPath")

        _objectQualifier = objProvider.Attributes("objectQualifier")
        ' Example: an objectQualifier of dnn becomes dnn_, a value already ending in an underscore
        ' is kept as it is, and an empty value stays empty, so names never get a doubled or stray
        ' underscore.
        If _objectQualifier <> "" And _objectQualifier.EndsWith("_") = False Then
            _objectQualifier += "_"
        End If

        _databaseOwner = objProvider.Attributes("databaseOwner")
        ' Example: an owner of dbo becomes dbo., so with the qualifier dnn the call in GetXMod
        ' names dbo.dnn_KB_XMod_Modules_Get; with both settings empty the bare procedure name is
        ' used.
        If _databaseOwner <> "" And _databaseOwner.EndsWith(".") = False Then
            _databaseOwner += "."
        End If

        ' In Visual Basic a Nothing string compares equal to an empty string, so a missing
        ' attribute and an empty attribute both select the fallback to the main connection string.
        If Convert.ToString(objProvider.Attributes("upgradeConnectionString")) <> "" Then
            _upgradeConnectionString = objProvider.Attributes("upgradeConnectionString")
        Else
            _upgradeConnectionString = _connectionString
        End If

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Every call in this class opens its connections with this value, including the hand-built
    ''' SqlConnection in GetInstanceDataByPage3.
    ''' </summary>
    Public Overrides ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

    Public Overrides ReadOnly Property ProviderPath() As String
        Get
            Return _providerPath
        End Get
    End Property

    ''' <summary>
    ''' Already carries the trailing underscore added in the constructor, or is an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectQualifier() As String
        Get
            Return _objectQualifier
        End Get
    End Property

    ''' <summary>
    ''' Already carries the trailing period added in the constructor, or is an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property DatabaseOwner() As String
        Get
            Return _databaseOwner
        End Get
    End Property

#End Region

#Region "XMods"

    ''' <summary>
    ''' Runs the caller's SQL text verbatim as a text command on the main connection string. The
    ''' returned reader holds the connection that SqlHelper opened for it until the caller closes
    ''' the reader.
    ''' </summary>
    Public Overrides Function ExecuteQuery(ByVal Query As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.Text, Query)
    End Function


    ''' <summary>
    ''' XModId is always sent. PortalId and FormId are optional narrowing values: their -1 default
    ''' is sent as DBNull rather than as -1.
    ''' </summary>
    Public Overrides Function GetXMod(ByVal XModId As Integer, _
    Optional ByVal PortalId As Integer = -1, Optional ByVal FormId As Integer = -1) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_Get", _
            New SqlParameter("@XModId", XModId), _
            New SqlParameter("@PortalId", IIf(PortalId = -1, DBNull.Value, PortalId)), _
            New SqlParameter("@FormId", IIf(FormId = -1, DBNull.Value, FormId)))
    End Function

    ''' <summary>
    ''' Approved is clamped into the range from eApproveNeeds.All to eApproveNeeds.Approved, so any
    ''' out-of-range number behaves like the nearer end. All itself is sent as DBNull, which means
    ''' no approval value reaches the procedure.
    ''' </summary>
    Public Overrides Function GetXMods(ByVal PortalId As Integer, _
    Optional ByVal Approved As Integer = eApproveNeeds.All) As IDataReader

        If Approved > eApproveNeeds.Approved Then Approved = eApproveNeeds.Approved
        If Approved < eApproveNeeds.All Then Approved = eApproveNeeds.All

        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_List", _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@Approved", IIf(Approved = eApproveNeeds.All, DBNull.Value, Approved)))
    End Function

    Public Overrides Function GetXModsByFormId(ByVal PortalId As Integer, ByVal FormId As Integer, _
    Optional ByVal Approved As Integer = eApproveNeeds.All) As IDataReader

        If Approved > eApproveNeeds.Approved Then Approved = eApproveNeeds.Approved
        If Approved < eApproveNeeds.All Then Approved = eApproveNeeds.All

        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_List", _
            New SqlParameter("@PortalId", PortalId), New SqlParameter("@FormId", FormId), _
            New SqlParameter("@Approved", IIf(Approved = eApproveNeeds.All, DBNull.Value, Approved)))
    End Function

    ''' <summary>
    ''' Reads the list links for one record through KB_XMod_ModuleLists_List; a PortalId of -1 is
    ''' passed as DBNull.
    ''' </summary>
    Public Overrides Function GetXModLists(ByVal XModId As Integer, Optional ByVal PortalId As Integer = -1) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_ModuleLists_List", _
            New SqlParameter("@XModId", XModId), _
            New SqlParameter("@PortalId", IIf(PortalId = -1, DBNull.Value, PortalId)))
    End Function

    ''' <summary>
    ''' Returns the scalar produced by KB_XMod_Modules_Add, converted to Integer. The Approved
    ''' Boolean travels as 1 or 0.
    ''' </summary>
    Public Overrides Function AddXMod(ByVal PortalId As Integer, ByVal FormId As Integer, ByVal InstanceData As String, ByVal AddUserId As Integer, ByVal DisplayDate As Date, ByVal ExpiryDate As Date, Optional ByVal Approved As Boolean = True) As Integer
        ' Gives InstanceData an explicit NText type instead of the NVarChar type that the
        ' name-and-value constructor would infer from the string.
        Dim InstanceDataParam As New SqlParameter()
        With InstanceDataParam
            .ParameterName = "@InstanceData"
            .SqlDbType = SqlDbType.NText
            .Value = InstanceData
        End With

        ' Example: Date.MinValue, in year 1, is raised to 1/1/1800, which lies inside the SQL
        ' Server datetime range that starts in 1753.
        If DisplayDate < #1/1/1800# Then DisplayDate = #1/1/1800#
        ' The literal means midnight at the start of 12/31/9999. Date.MaxValue carries a later
        ' time on that same day, so it is pulled back to midnight, which keeps it within the
        ' datetime range.
        If ExpiryDate > #12/31/9999# Then ExpiryDate = #12/31/9999#

        Return CType(SqlHelper.ExecuteScalar(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_Add", _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@FormId", FormId), _
            InstanceDataParam, _
            New SqlParameter("@UserId", AddUserId), _
            New SqlParameter("@DisplayDate", DisplayDate), _
            New SqlParameter("@ExpiryDate", ExpiryDate), _
            New SqlParameter("@Approved", IIf(Approved = True, 1, 0))), _
            Integer)
    End Function

    Public Overrides Sub UpdateXMod(ByVal XModId As Integer, ByVal PortalId As Integer, ByVal FormId As Integer, ByVal InstanceData As String, ByVal UpdateUserId As Integer, ByVal DisplayDate As Date, ByVal ExpiryDate As Date, Optional ByVal Approved As Boolean = True, Optional ByVal AddUserId As Integer = -1)

        Dim InstanceDataParam As New SqlParameter()
        With InstanceDataParam
            .ParameterName = "@InstanceData"
            .SqlDbType = SqlDbType.NText
            .Value = InstanceData
        End With

        'Create a parameter that permits the value of NULL
        Dim AddUserIdParam As New SqlParameter("@AddUserId", SqlDbType.Int)
        ' An AddUserId of -1 means no add user is supplied, so DBNull is sent instead. The Int
        ' type set on the parameter keeps that null typed.
        If AddUserId <> -1 Then
            AddUserIdParam.Value = AddUserId
        Else
            AddUserIdParam.Value = DBNull.Value
        End If

        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_Update", _
            New SqlParameter("@XModId", XModId), _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@FormId", FormId), _
            InstanceDataParam, _
            AddUserIdParam, _
            New SqlParameter("@UserId", UpdateUserId), _
            New SqlParameter("@DisplayDate", DisplayDate), _
            New SqlParameter("@ExpiryDate", ExpiryDate), _
            New SqlParameter("@Approved", IIf(Approved = True, 1, 0)))
    End Sub

    Public Overrides Sub DeleteXMod(ByVal XModId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_DeleteModule", _
            New SqlParameter("@XModId", XModId))
    End Sub
    Public Overrides Sub DeleteXModByFormId(ByVal FormId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_DeleteByFormId", _
            New SqlParameter("@FormId", FormId))
    End Sub

    ''' <summary>
    ''' Queries the database based on the specified criteria and if ListId is provided, 
    ''' returns only a range of XMod records based on the specified page and number of records 
    ''' per page. If ListId is not provided, returns only a range of the data from the specified XModfor records
    ''' based on the specified page and number of records per page.
    ''' </summary>
    Public Overrides Function GetInstanceDataByPage(ByVal CurrentPage As Integer, ByVal PageSize As Integer, ByRef TotalRecords As Integer, ByVal FormId As Integer, Optional ByVal DisplayDate As Date = #12/31/9999#, Optional ByVal ListId As Integer = -1, Optional ByVal Approved As Integer = eApproveNeeds.All, Optional ByVal FilterFields As ArrayList = Nothing, Optional ByVal FilterValues As ArrayList = Nothing, Optional ByVal SearchFields As ArrayList = Nothing, Optional ByVal SearchValues As ArrayList = Nothing, Optional ByVal SortFieldName As String = "", Optional ByVal FieldSortAscending As Boolean = True, Optional ByVal MaxRecords As Integer = -1, Optional ByVal AddUserId As Integer = -1) As IDataReader

        ' Approved is clamped as in GetXMods. A MaxRecords of zero or less is normalised to -1,
        ' which is later sent as DBNull, meaning no cap.
        If Approved > eApproveNeeds.Approved Then Approved = eApproveNeeds.Approved
        If Approved < eApproveNeeds.All Then Approved = eApproveNeeds.All
        If MaxRecords <= 0 Then MaxRecords = -1
        ' Parameters in the Stored Procedure
        Dim arParams() As SqlParameter
        Dim paramFormId As SqlParameter
        Dim paramListId As SqlParameter
        Dim paramCurrentPage As SqlParameter
        Dim paramApproved As SqlParameter
        Dim paramDisplayDate As SqlParameter
        Dim paramSortAscending As SqlParameter
        Dim paramAddUser As SqlParameter
        Dim paramPageSize As SqlParameter
        Dim paramSearch As SqlParameter
        Dim paramSortFieldName As SqlParameter
        Dim paramMaxRecords As SqlParameter
        ' The SQL resulting dataReader
        Dim myDataReader As IDataReader

        ' Two clause strings are built separately. filterClause joins the FilterFields and
        ' FilterValues pairs with AND, and searchFilterClause joins the SearchFields and
        ' SearchValues pairs with OR. Both are then merged into the single @Search text.
        Dim searchFilterClause As String = ""
        Dim filterClause As String = ""

        ' One builder serves three stages: it is replaced for the search clauses so their length
        ' checks measure only search text, and it is then cleared for the merge.
        Dim sb As New System.Text.StringBuilder

        ' Build a Filter Clause for this form based on any filters set by the caller
        If (Not (FilterFields Is Nothing)) AndAlso (Not (FilterValues Is Nothing)) Then
            Dim fieldName As String
            Dim fieldValue As String
            Dim i As Integer
            ' The field list drives the loop. When FilterValues is shorter, each missing value
            ' becomes an empty string; values beyond the field count are ignored.
            For i = 0 To (FilterFields.Count - 1) Step 1
                fieldName = CStr(FilterFields.Item(i))
                If i <= (FilterValues.Count - 1) Then
                    fieldValue = CStr(FilterValues.Item(i))
                Else
                    fieldValue = ""
                End If
                ' Doubling single quotes keeps the name and the value inside the N'...' literal
                ' built below. Example: field City with value O'Hare gives
                ' patindex(N'%<City>O''Hare</City>%', xm.InstanceData) > 0.
                fieldName = Replace(fieldName, "'", "''")
                fieldValue = Replace(fieldValue, "'", "''")
                ' Clauses should be joined by "AND"
                ' The clause value is expected to be found within a node named for the field.
                If sb.Length > 0 Then sb.Append(" AND ")
                ' Because the opening and closing tags sit directly around the value, a clause
                ' matches only when the stored XML holds an element with that name whose whole
                ' text equals the value. An empty value therefore matches only an empty element
                ' written as an open and close tag pair.
                sb.Append("patindex(N'%<" & fieldName & ">" & fieldValue & "</" & fieldName & ">%', xm.InstanceData) > 0")
            Next
            filterClause = sb.ToString
        End If

        ' A fresh builder is needed here because the 1500-character check below measures
        ' sb.Length, which must count only the search clauses.
        sb = New System.Text.StringBuilder
        If (Not (SearchFields Is Nothing)) AndAlso (Not (SearchValues Is Nothing)) Then
            Dim fieldName As String
            Dim fieldValue As String
            Dim clause As String
            Dim i As Integer
            ' Pairing works as in the filter loop: a missing search value becomes an empty string
            ' and extra values are ignored.
            For i = 0 To (SearchFields.Count - 1) Step 1
                fieldName = CStr(SearchFields.Item(i))
                If i <= (SearchValues.Count - 1) Then
                    fieldValue = CStr(SearchValues.Item(i))
                Else
                    fieldValue = ""
                End If
                fieldName = Replace(fieldName, "'", "''")
                fieldValue = Replace(fieldValue, "'", "''")
                clause = "patindex(N'%<" & fieldName & ">" & fieldValue & "</" & fieldName & ">%', xm.InstanceData) > 0"
                ' Search clauses should be joined by "OR"
                ' The clause value is expected to be found within a node named for the field.
                If sb.Length > 0 Then clause = " OR " & clause
                ' The length is checked before each clause is appended, so the search text never
                ' exceeds 1500 characters. The first clause that would push it over throws
                ' SearchParameterOverflow, and no query runs. Example: with 1480 characters
                ' already built, a 30-character clause including its OR prefix throws.
                If sb.Length + clause.Length > 1500 Then
                    Dim searchException As New SearchParameterOverflow("Search clause exceeded maximum length")
                    Throw searchException
                Else
                    sb.Append(clause)
                End If
            Next
            searchFilterClause = sb.ToString
        End If

        ' Merge the Form and Search Filter Clauses
        If filterClause.Length > 0 And searchFilterClause.Length > 0 Then
            ' Setting Length to zero empties the builder for the merge; the search text is already
            ' held in searchFilterClause, so nothing is lost.
            sb.Length = 0
            ' Example: filters A and B with search terms C and D give (A AND B) AND (C OR D).
            ' Every filter must match, and at least one search term must match.
            sb.Append("(").Append(filterClause).Append(") AND (").Append(searchFilterClause).Append(")")
            filterClause = sb.ToString
        ElseIf filterClause.Length > 0 Then
            ' NO-OP - Form Filter Clause is all we have
        Else
            ' there must be a search filter clause
            filterClause = searchFilterClause
        End If

        ' The merged clause must fit within the @Search parameter as a whole
        If filterClause.Length > 1500 Then
            ' The merge adds parentheses and AND, so the combined text can go past 1500 characters
            ' even when each part passed its own check. The @Search parameter below holds at most
            ' 1500 characters.
            Dim searchException As New SearchParameterOverflow("Search clause exceeded maximum length")
            Throw searchException
        End If

        ' Sets up SQL parameters and executes the Stored Procedure, returning the DataReader
        paramFormId = New SqlParameter("@FormId", FormId)
        ' A ListId of -1 is sent as DBNull. The count query below rebuilds @ListId and @Approved
        ' as new parameters with these same values.
        paramListId = New SqlParameter("@ListId", IIf(ListId = -1, DBNull.Value, ListId))
        paramCurrentPage = New SqlParameter("@CurrentPage", CurrentPage)
        paramPageSize = New SqlParameter("@PageSize", PageSize)
        paramApproved = New SqlParameter("@Approved", IIf(Approved = eApproveNeeds.All, DBNull.Value, Approved))
        ' The default date 12/31/9999 means no display-date filter and is sent as DBNull; any
        ' other date is passed through unchanged.
        paramDisplayDate = New SqlParameter("@DisplayDate", IIf(DisplayDate = #12/31/9999#, DBNull.Value, DisplayDate))
        ' Sized to the 1500-character limit enforced above. When neither filters nor search terms
        ' were given, the merged clause is empty and DBNull is sent.
        paramSearch = New SqlParameter("@Search", SqlDbType.NVarChar, 1500)
        paramSearch.Value = IIf(filterClause = "", DBNull.Value, filterClause)
        ' An empty sort field name is sent as DBNull. Ascending order travels as the bit 1 and
        ' descending order as 0.
        paramSortFieldName = New SqlParameter("@SortFieldName", SqlDbType.NVarChar, 80)
        paramSortFieldName.Value = IIf(SortFieldName = "", DBNull.Value, SortFieldName)
        paramSortAscending = New SqlParameter("@SortAscending", SqlDbType.Bit)
        paramSortAscending.Value = IIf(FieldSortAscending, 1, 0)
        ' MaxRecords is -1 here whenever the caller passed zero or less, and -1 goes out as
        ' DBNull. An AddUserId of -1 likewise goes out as DBNull.
        paramMaxRecords = New SqlParameter("@MaxRecords", IIf(MaxRecords = -1, DBNull.Value, MaxRecords))
        paramAddUser = New SqlParameter("@AddUser", IIf(AddUserId = -1, DBNull.Value, AddUserId))

        ' A stored procedure call binds parameters by name, so their order in this array does not
        ' matter.
        arParams = New SqlParameter() {paramFormId, paramListId, paramCurrentPage, paramPageSize, paramApproved, paramDisplayDate, paramSearch, paramSortFieldName, paramSortAscending, paramMaxRecords, paramAddUser}
        ' The page reader is opened first and returned unread. The total then comes from a second
        ' SqlHelper call on its own connection. That call reuses the date, search and add-user
        ' parameter objects and rebuilds the form, list and approval ones, so both queries share
        ' the same criteria apart from paging, sorting and the cap.
        myDataReader = SqlHelper.ExecuteReader(ConnectionString, _
                CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_GetInstanceDataByPage", _
                arParams)

        ' Get the count of the recordset
        TotalRecords = CType(SqlHelper.ExecuteScalar(ConnectionString, _
                CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_GetCountOfInstanceDataRecords", _
                New SqlParameter("@FormId", FormId), _
                New SqlParameter("@ListId", IIf(ListId = -1, DBNull.Value, ListId)), _
                New SqlParameter("@Approved", IIf(Approved = eApproveNeeds.All, DBNull.Value, Approved)), _
                paramDisplayDate, _
                paramSearch, _
                paramAddUser), _
                Integer)

        ' The count procedure is not given MaxRecords, so the cap is applied here. Example: 250
        ' matching rows with MaxRecords 100 report TotalRecords as 100; with MaxRecords -1 the
        ' full 250 is reported.
        If MaxRecords > 0 AndAlso TotalRecords > MaxRecords Then
            TotalRecords = MaxRecords
        End If

        ' The caller owns this open reader and closes it to release the connection SqlHelper
        ' opened for it.
        Return myDataReader

    End Function

    ''' <summary>
    ''' Returns a range of the data from the specified XMod instance records
    ''' based on the specified filters and search criteria.
    ''' </summary>
    Public Overrides Function GetInstanceDataByPage2(ByVal CurrentPage As Integer, ByVal PageSize As Integer, _
            ByRef TotalRecords As Integer, ByVal FormId As Integer, Optional ByVal DisplayDate As Date = #12/31/9999#, _
            Optional ByVal ListId As Integer = -1, Optional ByVal Approved As Integer = eApproveNeeds.All, _
            Optional ByVal FilterFields As ArrayList = Nothing, Optional ByVal FilterValues As ArrayList = Nothing, _
            Optional ByVal SearchFields As ArrayList = Nothing, Optional ByVal SearchValues As ArrayList = Nothing, _
            Optional ByVal SortFieldName As String = "", Optional ByVal FieldSortAscending As Boolean = True, _
            Optional ByVal SortOnFieldValue As Boolean = False, Optional ByVal MaxRecords As Integer = -1, _
            Optional ByVal AddUserId As Integer = -1, _
            Optional ByVal IgnoreDisplayDate As Boolean = False, Optional ByVal IgnoreExpiryDate As Boolean = False, Optional ByVal FilterOnValue As Boolean = False) As IDataReader

        ' Applies the same normalisation as GetInstanceDataByPage: Approved is clamped into range
        ' and a MaxRecords of zero or less becomes -1.
        If Approved > eApproveNeeds.Approved Then Approved = eApproveNeeds.Approved
        If Approved < eApproveNeeds.All Then Approved = eApproveNeeds.All
        If MaxRecords <= 0 Then MaxRecords = -1

        ' Parameters in the Stored Procedure
        Dim arParams() As SqlParameter
        Dim paramAddUser As SqlParameter
        Dim paramApproved As SqlParameter
        Dim paramCurrentPage As SqlParameter
        Dim paramDisplayDate As SqlParameter
        Dim paramFilterField As SqlParameter
        Dim paramFilterMask As SqlParameter
        Dim paramFilterValue As SqlParameter
        Dim paramFormId As SqlParameter
        Dim paramIgnoreDisplayDate As SqlParameter
        Dim paramIgnoreExpiryDate As SqlParameter
        Dim paramListId As SqlParameter
        Dim paramMaxRecords As SqlParameter
        Dim paramPageSize As SqlParameter
        Dim paramRecordCount As SqlParameter
        Dim paramSortAscending As SqlParameter
        Dim paramSortFieldMask As SqlParameter
        Dim paramSortFieldName As SqlParameter
        Dim paramSearchXML As SqlParameter

        ' The SQL resulting dataReader
        Dim myDataReader As IDataReader

        ' Criteria are split here. A single field and value go to @FilterField and @FilterValue,
        ' while the search terms travel as an XModSearch XML document in @SearchXML.
        Dim searchString As String = ""
        Dim filterField As String = ""
        Dim filterValue As String = ""

        Dim sb As New System.Text.StringBuilder

        ' Only the first value in both the FilterFields and the FilterValues collections is used.
        If (Not (FilterFields Is Nothing)) AndAlso (Not (FilterValues Is Nothing)) Then
            ' Only index 0 is read, so any further filter entries are ignored. When both lists are
            ' given, each must hold at least one item, because indexing an empty ArrayList throws.
            filterField = CStr(FilterFields.Item(0))
            filterValue = CStr(FilterValues.Item(0))
        End If

        Dim searchCondition As String = ""
        If (Not (SearchFields Is Nothing)) AndAlso (Not (SearchValues Is Nothing)) Then
            ' Each search term becomes a Clause marked JoinToNext="OR". Example: fields Title and
            ' Body with values x and y give <XModSearch><Clause
            ' JoinToNext="OR"><Fields><Field>Title</Field></Fields><Value><![CDATA[x]]></Value></Clause>,
            ' then a matching clause for Body, then the closing </XModSearch>.
            sb.Append("<XModSearch>")
            Dim fieldName As String
            Dim fieldValue As String
            Dim i As Integer
            ' Values missing from a shorter SearchValues list become empty strings, which still
            ' produce a clause.
            For i = 0 To (SearchFields.Count - 1) Step 1
                fieldName = CStr(SearchFields.Item(i))
                If i <= (SearchValues.Count - 1) Then
                    fieldValue = CStr(SearchValues.Item(i))
                Else
                    fieldValue = ""
                End If
                ' Search clauses joined by "OR". A "Match any" option.
                sb.Append("<Clause JoinToNext=""OR""><Fields><Field>")
                ' The field name is written into the element as text. The value is wrapped in
                ' CDATA, so characters such as < and & inside it do not break the XML.
                sb.Append(fieldName)
                sb.Append("</Field>")
                sb.Append("</Fields>")
                sb.Append("<Value><![CDATA[" & fieldValue & "]]></Value></Clause>")
            Next
            sb.Append("</XModSearch>")
            searchCondition = sb.ToString
        End If

        ' With no search lists the string stays empty, and @SearchXML is then sent as DBNull.
        searchString = searchCondition

        ' Sets up SQL parameters and executes the Stored Procedure, returning the DataReader
        paramFormId = New SqlParameter("@FormId", FormId)
        paramListId = New SqlParameter("@ListId", IIf(ListId = -1, DBNull.Value, ListId))
        paramCurrentPage = New SqlParameter("@CurrentPage", CurrentPage)
        paramPageSize = New SqlParameter("@PageSize", PageSize)
        paramApproved = New SqlParameter("@Approved", IIf(Approved = eApproveNeeds.All, DBNull.Value, Approved))
        paramDisplayDate = New SqlParameter("@DisplayDate", IIf(DisplayDate = #12/31/9999#, DBNull.Value, DisplayDate))
        ' Both ignore flags are always sent as explicit bits, 1 or 0, whether or not a DisplayDate
        ' was given.
        paramIgnoreDisplayDate = New SqlParameter("@IgnoreDisplayDate", SqlDbType.Bit)
        If IgnoreDisplayDate Then
            paramIgnoreDisplayDate.Value = 1
        Else
            paramIgnoreDisplayDate.Value = 0
        End If
        paramIgnoreExpiryDate = New SqlParameter("@IgnoreExpiryDate", SqlDbType.Bit)
        If IgnoreExpiryDate Then
            paramIgnoreExpiryDate.Value = 1
        Else
            paramIgnoreExpiryDate.Value = 0
        End If
        ' Declared with a size of 4000 characters. An empty search string becomes DBNull, and so
        ' do an empty filter field and an empty filter value.
        paramSearchXML = New SqlParameter("@SearchXML", SqlDbType.NVarChar, 4000)
        paramSearchXML.Value = IIf(searchString = "", DBNull.Value, searchString)
        paramFilterField = New SqlParameter("@FilterField", SqlDbType.NVarChar, 100)
        paramFilterField.Value = IIf(filterField = "", DBNull.Value, filterField)

        paramFilterValue = New SqlParameter("@FilterValue", SqlDbType.NVarChar, 4000)
        paramFilterValue.Value = IIf(filterValue = "", DBNull.Value, filterValue)
        ' FilterOnValue selects between the ValueMasks.FieldValue and ValueMasks.FieldName codes
        ' for @FilterMask. SortOnFieldValue selects between the same two codes for @SortFieldMask
        ' below.
        paramFilterMask = New SqlParameter("@FilterMask", SqlDbType.SmallInt)
        If FilterOnValue Then
            paramFilterMask.Value = ValueMasks.FieldValue
        Else
            paramFilterMask.Value = ValueMasks.FieldName
        End If

        paramSortFieldName = New SqlParameter("@SortFieldName", SqlDbType.NVarChar, 80)
        paramSortFieldName.Value = IIf(SortFieldName = "", DBNull.Value, SortFieldName)
        paramSortAscending = New SqlParameter("@SortAscending", SqlDbType.Bit)
        paramSortAscending.Value = IIf(FieldSortAscending, 1, 0)
        paramSortFieldMask = New SqlParameter("@SortFieldMask", SqlDbType.SmallInt)
        If SortOnFieldValue Then
            paramSortFieldMask.Value = ValueMasks.FieldValue
        Else
            paramSortFieldMask.Value = ValueMasks.FieldName
        End If

        paramMaxRecords = New SqlParameter("@MaxRecords", IIf(MaxRecords = -1, DBNull.Value, MaxRecords))

        paramAddUser = New SqlParameter("@AddUser", IIf(AddUserId = -1, DBNull.Value, AddUserId))
        ' Here @RecordCount is an ordinary input parameter carrying 0; the total is taken from the
        ' reader instead.
        paramRecordCount = New SqlParameter("@RecordCount", 0)

        arParams = New SqlParameter() {paramFormId, paramListId, paramCurrentPage, paramPageSize, paramApproved, _
            paramDisplayDate, paramSearchXML, paramFilterField, paramFilterValue, paramFilterMask, _
            paramSortFieldName, paramSortAscending, paramSortFieldMask, paramMaxRecords, paramAddUser, _
            paramRecordCount, paramIgnoreDisplayDate, paramIgnoreExpiryDate}

        ' Once the reader is open, TotalRecords is set from its RecordsAffected property before
        ' any row is read. The result is then capped at MaxRecords when a cap is set, as in
        ' GetInstanceDataByPage.
        myDataReader = SqlHelper.ExecuteReader(ConnectionString, _
                CommandType.StoredProcedure, _
               DatabaseOwner & ObjectQualifier & "KB_XMod_GetInstanceDataByPage2", _
                arParams)

        ' Use the DataReader's RecordsAffected as the count of the recordset
        TotalRecords = myDataReader.RecordsAffected

        ' Return no more than the MaxRecords
        If MaxRecords > 0 AndAlso TotalRecords > MaxRecords Then
            TotalRecords = MaxRecords
        End If

        ' The reader is returned unread, and the caller closes it to free its connection.
        Return myDataReader
    End Function

    ''' <summary>
    ''' Returns a range of the data from the specified XMod instance records
    ''' based on the specified filters and search criteria.
    ''' </summary>
    Public Overrides Function GetInstanceDataByPage3(ByVal CurrentPage As Integer, ByVal PageSize As Integer, _
            ByRef TotalRecords As Integer, ByVal FormId As Integer, Optional ByVal DisplayDate As Date = #12/31/9999#, _
            Optional ByVal ListId As Integer = -1, Optional ByVal Approved As Integer = eApproveNeeds.All, _
            Optional ByVal FilterFields As ArrayList = Nothing, Optional ByVal FilterValues As ArrayList = Nothing, _
            Optional ByVal SearchFields As ArrayList = Nothing, Optional ByVal SearchValues As ArrayList = Nothing, _
            Optional ByVal SortFieldName As String = "", Optional ByVal FieldSortAscending As Boolean = True, _
            Optional ByVal SortOnFieldValue As Boolean = False, Optional ByVal MaxRecords As Integer = -1, _
            Optional ByVal AddUserId As Integer = -1, _
            Optional ByVal IgnoreDisplayDate As Boolean = False, Optional ByVal IgnoreExpiryDate As Boolean = False, Optional ByVal FilterOnValue As Boolean = False) As ArrayList

        ' Applies the same Approved clamping and MaxRecords normalisation as the other paged
        ' queries.
        If Approved > eApproveNeeds.Approved Then Approved = eApproveNeeds.Approved
        If Approved < eApproveNeeds.All Then Approved = eApproveNeeds.All
        If MaxRecords <= 0 Then MaxRecords = -1

        ' Parameters in the Stored Procedure
        Dim paramAddUser As SqlParameter
        Dim paramApproved As SqlParameter
        Dim paramCurrentPage As SqlParameter
        Dim paramDisplayDate As SqlParameter
        Dim paramFilterField As SqlParameter
        Dim paramFilterMask As SqlParameter
        Dim paramFilterValue As SqlParameter
        Dim paramFormId As SqlParameter
        Dim paramIgnoreDisplayDate As SqlParameter
        Dim paramIgnoreExpiryDate As SqlParameter
        Dim paramListId As SqlParameter
        Dim paramMaxRecords As SqlParameter
        Dim paramPageSize As SqlParameter
        Dim paramRecordCount As SqlParameter
        Dim paramSortAscending As SqlParameter
        Dim paramSortFieldMask As SqlParameter
        Dim paramSortFieldName As SqlParameter
        Dim paramSearchXML As SqlParameter

        ' The SQL resulting dataReader
        Dim myDataReader As IDataReader

        Dim searchString As String = ""
        Dim filterField As String = ""
        Dim filterValue As String = ""

        ' Rows are read into this list of InstanceData objects, so the caller receives no open
        ' reader and no connection stays open after the method returns.
        Dim instances As ArrayList
        Dim instance As InstanceData
        Dim sb As New System.Text.StringBuilder

        ' Filters and search terms are merged into one XModSearch document. The outer element is
        ' always written, so @SearchXML is never DBNull: with no lists it is an empty XModSearch
        ' element.
        sb.Append("<XModSearch>")

        ' Each filter value starts with a flag: "1" filters on the field value.
        If (Not (FilterFields Is Nothing)) AndAlso (Not (FilterValues Is Nothing)) Then
            Dim fieldName As String
            Dim fieldValue As String
            ' Each filter becomes an AND clause. Every supplied filter value needs at least one
            ' character, because the first character is a flag and the rest is the value. Example:
            ' 1Paris gives a clause for Paris whose Value carries a Mask attribute set to
            ' ValueMasks.FieldValue, while 0Paris gives the same clause with no Mask.
            For i As Integer = 0 To (FilterFields.Count - 1) Step 1
                fieldName = CStr(FilterFields.Item(i))
                If i <= (FilterValues.Count - 1) Then
                    fieldValue = CStr(FilterValues.Item(i))
                    ' This overwrites the method's own FilterOnValue parameter on each pass. After
                    ' the loop it holds the flag of the last filter, and that flag later selects
                    ' @FilterMask; with no filters the caller's value stays.
                    FilterOnValue = (fieldValue.Substring(0, 1) = "1")
                    fieldValue = fieldValue.Substring(1)
                Else
                    ' A field with no matching value gets an empty value and no Mask attribute.
                    fieldValue = ""
                    FilterOnValue = False
                End If

                sb.Append("<Clause JoinToNext=""AND""><Fields><Field>")
                sb.Append(fieldName)
                sb.Append("</Field>")
                sb.Append("</Fields>")
                sb.Append("<Value")
                If FilterOnValue Then
                    sb.Append(" Mask=""" & ValueMasks.FieldValue & """")
                End If
                sb.Append("><![CDATA[" & fieldValue & "]]></Value></Clause>")
            Next
        End If

        If (Not (SearchFields Is Nothing)) AndAlso (Not (SearchValues Is Nothing)) Then
            ' AND the whole of the Search
            sb.Append("<Clause JoinToNext=""AND"">")
            sb.Append("<XModSearch>")
            Dim fieldName As String
            Dim fieldValue As String
            For i As Integer = 0 To (SearchFields.Count - 1) Step 1
                fieldName = CStr(SearchFields.Item(i))
                If i <= (SearchValues.Count - 1) Then
                    fieldValue = CStr(SearchValues.Item(i))
                Else
                    fieldValue = ""
                End If
                ' Search clauses joined by "OR". A "Match any" option.
                sb.Append("<Clause JoinToNext=""OR""><Fields><Field>")
                sb.Append(fieldName)
                sb.Append("</Field>")
                sb.Append("</Fields>")
                sb.Append("<Value><![CDATA[" & fieldValue & "]]></Value></Clause>")
            Next
            sb.Append("</XModSearch>")
            sb.Append("</Clause>")
        End If
        sb.Append("</XModSearch>")
        searchString = sb.ToString

        ' Sets up SQL parameters and executes the Stored Procedure, returning the DataReader
        paramFormId = New SqlParameter("@FormId", FormId)
        paramListId = New SqlParameter("@ListId", IIf(ListId = -1, DBNull.Value, ListId))
        paramCurrentPage = New SqlParameter("@CurrentPage", CurrentPage)
        paramPageSize = New SqlParameter("@PageSize", PageSize)
        paramApproved = New SqlParameter("@Approved", IIf(Approved = eApproveNeeds.All, DBNull.Value, Approved))
        paramDisplayDate = New SqlParameter("@DisplayDate", IIf(DisplayDate = #12/31/9999#, DBNull.Value, DisplayDate))
        paramIgnoreDisplayDate = New SqlParameter("@IgnoreDisplayDate", SqlDbType.Bit)
        If IgnoreDisplayDate Then
            paramIgnoreDisplayDate.Value = 1
        Else
            paramIgnoreDisplayDate.Value = 0
        End If
        paramIgnoreExpiryDate = New SqlParameter("@IgnoreExpiryDate", SqlDbType.Bit)
        If IgnoreExpiryDate Then
            paramIgnoreExpiryDate.Value = 1
        Else
            paramIgnoreExpiryDate.Value = 0
        End If
        paramSearchXML = New SqlParameter("@SearchXML", SqlDbType.NVarChar, 4000)
        paramSearchXML.Value = IIf(searchString = "", DBNull.Value, searchString)
        ' filterField and filterValue are never assigned in this method, so @FilterField and
        ' @FilterValue are always sent as DBNull here; the filters travel only inside @SearchXML.
        paramFilterField = New SqlParameter("@FilterField", SqlDbType.NVarChar, 100)
        paramFilterField.Value = IIf(filterField = "", DBNull.Value, filterField)

        paramFilterValue = New SqlParameter("@FilterValue", SqlDbType.NVarChar, 4000)
        paramFilterValue.Value = IIf(filterValue = "", DBNull.Value, filterValue)
        paramFilterMask = New SqlParameter("@FilterMask", SqlDbType.SmallInt)
        If FilterOnValue Then
            paramFilterMask.Value = ValueMasks.FieldValue
        Else
            paramFilterMask.Value = ValueMasks.FieldName
        End If

        paramSortFieldName = New SqlParameter("@SortFieldName", SqlDbType.NVarChar, 80)
        paramSortFieldName.Value = IIf(SortFieldName = "", DBNull.Value, SortFieldName)
        paramSortAscending = New SqlParameter("@SortAscending", SqlDbType.Bit)
        paramSortAscending.Value = IIf(FieldSortAscending, 1, 0)
        paramSortFieldMask = New SqlParameter("@SortFieldMask", SqlDbType.SmallInt)
        If SortOnFieldValue Then
            paramSortFieldMask.Value = ValueMasks.FieldValue
        Else
            paramSortFieldMask.Value = ValueMasks.FieldName
        End If

        paramMaxRecords = New SqlParameter("@MaxRecords", IIf(MaxRecords = -1, DBNull.Value, MaxRecords))

        paramAddUser = New SqlParameter("@AddUser", IIf(AddUserId = -1, DBNull.Value, AddUserId))
        ' Here @RecordCount is a true output parameter, and the total is read from it after the
        ' rows have been consumed.
        paramRecordCount = New SqlParameter("@RecordCount", SqlDbType.Int)
        paramRecordCount.Direction = ParameterDirection.Output

        ' The command is built by hand rather than through SqlHelper so that this method keeps a
        ' reference to cmd and can read the output parameter afterwards.
        Dim cmd As New SqlCommand()
        Dim connection As New SqlConnection(ConnectionString)
        With cmd
            .Connection = connection
            .CommandType = CommandType.StoredProcedure
            .CommandText = DatabaseOwner & ObjectQualifier & "KB_XMod_GetInstanceDataByPage3"
            .Parameters.Add(paramFormId)
            .Parameters.Add(paramListId)
            .Parameters.Add(paramCurrentPage)
            .Parameters.Add(paramPageSize)
            .Parameters.Add(paramApproved)
            .Parameters.Add(paramDisplayDate)
            .Parameters.Add(paramSearchXML)
            .Parameters.Add(paramFilterField)
            .Parameters.Add(paramFilterValue)
            .Parameters.Add(paramFilterMask)
            .Parameters.Add(paramSortFieldName)
            .Parameters.Add(paramSortAscending)
            .Parameters.Add(paramSortFieldMask)
            .Parameters.Add(paramMaxRecords)
            .Parameters.Add(paramAddUser)
            .Parameters.Add(paramRecordCount)
            .Parameters.Add(paramIgnoreDisplayDate)
            .Parameters.Add(paramIgnoreExpiryDate)

            .Connection.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader in the
            ' Finally block also closes the connection opened just above.
            myDataReader = .ExecuteReader(CommandBehavior.CloseConnection)
        End With

        ' When the procedure returns no rows, the caller receives this empty list.
        instances = New ArrayList

        If Not myDataReader Is Nothing Then
            Try
                Do While myDataReader.Read()
                    ' InstanceData, XModId, Approved, DateAdded, DateModified, AddUser and
                    ' UpdateUser are converted directly, so each row must supply non-null values
                    ' for them. Only the two dates below are checked for DBNull.
                    instance = New InstanceData(CStr(myDataReader("InstanceData")), CInt(myDataReader("XModId")))
                    With instance
                        .Approved = CBool(myDataReader("Approved"))
                        .DateAdded = CDate(myDataReader("DateAdded"))
                        .DateModified = CDate(myDataReader("DateModified"))
                        .AddUser = CInt(myDataReader("AddUser"))
                        .UpdateUser = CInt(myDataReader("UpdateUser"))
                        ' A null DisplayDate becomes Date.MinValue and a null ExpiryDate becomes
                        ' Date.MaxValue, so both properties always hold a date.
                        If Not IsDBNull(myDataReader("DisplayDate")) Then
                            .DisplayDate = CDate(myDataReader("DisplayDate"))
                        Else
                            .DisplayDate = Date.MinValue
                        End If
                        If Not IsDBNull(myDataReader("ExpiryDate")) Then
                            .ExpiryDate = CDate(myDataReader("ExpiryDate"))
                        Else
                            .ExpiryDate = Date.MaxValue
                        End If
                    End With
                    instances.Add(instance)
                Loop
            Finally
                ' Closing in Finally releases the connection even when a conversion inside the
                ' loop throws.
                If Not myDataReader.IsClosed Then myDataReader.Close()
            End Try
            ' Output parameter values become available only after the reader is closed, which is
            ' why the count is read after the Finally block rather than inside the loop.
            TotalRecords = CType(cmd.Parameters("@RecordCount").Value, Integer)
        End If

        ' Return no more than the MaxRecords
        If MaxRecords > 0 AndAlso TotalRecords > MaxRecords Then
            ' Applies the same MaxRecords cap as the other paged queries. Example: a reported
            ' count of 80 with MaxRecords 50 becomes 50.
            TotalRecords = MaxRecords
        End If

        Return instances
    End Function


    ''' <summary>
    ''' Returns a DataSource of XMod records based on a specified Form and the dates
    ''' in which the records were added.
    ''' </summary>
    Public Overrides Function GetInstanceDataByDate(ByVal FormId As Integer, ByVal StartDate As Date, _
            ByVal EndDate As Date, Optional ByVal ListId As Integer = -1, _
            Optional ByVal Approved As Integer = eApproveNeeds.All) As IDataReader

        ' Approved is clamped and All is sent as DBNull, as in the other listing calls.
        If Approved > eApproveNeeds.Approved Then Approved = eApproveNeeds.Approved
        If Approved < eApproveNeeds.All Then Approved = eApproveNeeds.All

        ' Parameters in the Stored Procedure
        Dim arParams() As SqlParameter
        Dim paramFormId As SqlParameter
        Dim paramListId As SqlParameter
        Dim paramStartDate As SqlParameter
        Dim paramEndDate As SqlParameter
        Dim paramApproved As SqlParameter
        ' The SQL resulting dataReader
        Dim myDataReader As IDataReader

        ' Sets up SQL parameters and executes the Stored Procedure, returning the DataReader
        paramFormId = New SqlParameter("@FormId", FormId)
        ' A ListId of -1 becomes DBNull, while StartDate and EndDate are always passed exactly as
        ' given.
        paramListId = New SqlParameter("@ListId", IIf(ListId = -1, DBNull.Value, ListId))
        paramStartDate = New SqlParameter("@StartDate", StartDate)
        paramEndDate = New SqlParameter("@EndDate", EndDate)
        paramApproved = New SqlParameter("@Approved", IIf(Approved = eApproveNeeds.All, DBNull.Value, Approved))

        ' Parameters are bound by name, so their order here can differ from the signature without
        ' effect.
        arParams = New SqlParameter() {paramFormId, paramStartDate, paramEndDate, paramListId, paramApproved}
        myDataReader = SqlHelper.ExecuteReader(ConnectionString, _
                CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_GetInstanceDataByDate", _
                arParams)
        ' The reader is returned unread and holds its connection until the caller closes it.
        Return myDataReader
    End Function

    ''' <summary>
    ''' Sets or clears approval for one record; True is sent as 1 and False as 0.
    ''' </summary>
    Public Overrides Sub ApproveXMod(ByVal XModId As Integer, Optional ByVal Approve As Boolean = True)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_ApproveXMod", _
            New SqlParameter("@XModId", XModId), _
            New SqlParameter("@Approve", IIf(Approve = True, 1, 0)))
    End Sub

    Public Overrides Sub ImportUpdateXMod(ByVal XModId As Integer, ByVal PortalId As Integer, ByVal FormId As Integer, ByVal InstanceData As String, ByVal UpdateUserId As Integer, ByVal DisplayDate As Date, ByVal ExpiryDate As Date, ByVal DateAdded As Date, ByVal DateModified As Date, Optional ByVal Approved As Boolean = True, Optional ByVal AddUserId As Integer = -1)

        Dim InstanceDataParam As New SqlParameter()
        With InstanceDataParam
            .ParameterName = "@InstanceData"
            .SqlDbType = SqlDbType.NText
            .Value = InstanceData
        End With

        'Create a parameter that permits the value of NULL
        Dim AddUserIdParam As New SqlParameter("@AddUserId", SqlDbType.Int)
        If AddUserId <> -1 Then
            AddUserIdParam.Value = AddUserId
        Else
            AddUserIdParam.Value = DBNull.Value
        End If

        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_ImportUpdate", _
            New SqlParameter("@XModId", XModId), _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@FormId", FormId), _
            InstanceDataParam, _
            AddUserIdParam, _
            New SqlParameter("@UpdateUserId", UpdateUserId), _
            New SqlParameter("@DisplayDate", DisplayDate), _
            New SqlParameter("@ExpiryDate", ExpiryDate), _
            New SqlParameter("@DateAdded", DateAdded), _
            New SqlParameter("@DateModified", DateModified), _
            New SqlParameter("@Approved", IIf(Approved = True, 1, 0)))
    End Sub

    ''' <summary>
    ''' Import counterpart of AddXMod. It takes both user ids and both audit dates from the caller,
    ''' applies the same display and expiry clamping, and returns the procedure's scalar as an
    ''' Integer.
    ''' </summary>
    Public Overrides Function ImportAddXMod(ByVal PortalId As Integer, ByVal FormId As Integer, ByVal InstanceData As String, ByVal AddUserId As Integer, ByVal UpdateUserId As Integer, ByVal DisplayDate As Date, ByVal ExpiryDate As Date, ByVal DateAdded As Date, ByVal DateModified As Date, Optional ByVal Approved As Boolean = True) As Integer
        Dim InstanceDataParam As New SqlParameter()
        With InstanceDataParam
            .ParameterName = "@InstanceData"
            .SqlDbType = SqlDbType.NText
            .Value = InstanceData
        End With

        If DisplayDate < #1/1/1800# Then DisplayDate = #1/1/1800#
        If ExpiryDate > #12/31/9999# Then ExpiryDate = #12/31/9999#

        Return CType(SqlHelper.ExecuteScalar(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Modules_Import", _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@FormId", FormId), _
            InstanceDataParam, _
            New SqlParameter("@AddUserId", AddUserId), _
            New SqlParameter("@UpdateUserId", UpdateUserId), _
            New SqlParameter("@DisplayDate", DisplayDate), _
            New SqlParameter("@ExpiryDate", ExpiryDate), _
            New SqlParameter("@DateAdded", DateAdded), _
            New SqlParameter("@DateModified", DateModified), _
            New SqlParameter("@Approved", IIf(Approved = True, 1, 0))), _
            Integer)
    End Function


#End Region

#Region "Templates"

    ''' <summary>
    ''' Looks up a single template by its id.
    ''' </summary>
    Public Overrides Function GetTemplate(ByVal TemplateId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Templates_Get", _
            New SqlParameter("@TemplateId", TemplateId))
    End Function

    ''' <summary>
    ''' TemplateType is passed as given, so its -1 default reaches the procedure as -1 rather than
    ''' DBNull.
    ''' </summary>
    Public Overrides Function GetTemplates(ByVal PortalId As Integer, Optional ByVal TemplateType As Integer = -1) As IDataReader

        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Templates_List", _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@TemplateType", TemplateType))
    End Function

    Public Overrides Function GetTemplatesByTemplateKey(ByVal PortalId As Integer, ByVal TemplateKey As String) As IDataReader

        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Templates_ListByTemplateKey", _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@TemplateKey", TemplateKey))
    End Function

    ''' <summary>
    ''' The TemplateKey and FormId defaults, an empty string and -1, are sent as those values rather
    ''' than as DBNull. The procedure's scalar result is returned as an Integer.
    ''' </summary>
    Public Overrides Function AddTemplate(ByVal PortalId As Integer, ByVal TemplateName As String, ByVal TemplateType As Integer, ByVal Content As String, Optional ByVal TemplateKey As String = "", Optional ByVal FormId As Integer = -1) As Integer
        Return CType(SqlHelper.ExecuteScalar(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Templates_Add", _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@TemplateName", TemplateName), _
            New SqlParameter("@TemplateType", TemplateType), _
            New SqlParameter("@Content", Content), _
            New SqlParameter("@TemplateKey", TemplateKey), _
            New SqlParameter("@FormId", FormId)), _
            Integer)
    End Function

    ''' <summary>
    ''' Uses the same value handling as AddTemplate for the template identified by TemplateId.
    ''' </summary>
    Public Overrides Sub UpdateTemplate(ByVal TemplateId As Integer, ByVal PortalId As Integer, ByVal TemplateName As String, ByVal TemplateType As Integer, ByVal Content As String, Optional ByVal TemplateKey As String = "", Optional ByVal FormId As Integer = -1)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Templates_Update", _
            New SqlParameter("@TemplateId", TemplateId), _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@TemplateName", TemplateName), _
            New SqlParameter("@TemplateType", TemplateType), _
            New SqlParameter("@Content", Content), _
            New SqlParameter("@TemplateKey", TemplateKey), _
            New SqlParameter("@FormId", FormId))
    End Sub

    Public Overrides Sub DeleteTemplate(ByVal TemplateId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
                    DatabaseOwner & ObjectQualifier & "KB_XMod_Templates_Delete", _
                    New SqlParameter("@TemplateId", TemplateId))
    End Sub

#End Region

#Region "XMod Lists"

    Public Overrides Function GetList(ByVal ListId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Lists_Get", _
            New SqlParameter("@ListId", ListId))
    End Function

    ''' <summary>
    ''' Lists all XMod lists for one portal.
    ''' </summary>
    Public Overrides Function GetLists(ByVal PortalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Lists_List", New SqlParameter("@PortalId", PortalId))
    End Function

    ''' <summary>
    ''' Approved is clamped as in GetXMods, and All is sent as DBNull.
    ''' </summary>
    Public Overrides Function GetXModsInList(ByVal ListId As Integer, _
    Optional ByVal Approved As Integer = eApproveNeeds.All) As IDataReader

        If Approved > eApproveNeeds.Approved Then Approved = eApproveNeeds.Approved
        If Approved < eApproveNeeds.All Then Approved = eApproveNeeds.All

        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_ModulesInList", _
            New SqlParameter("@ListId", ListId), _
            New SqlParameter("@Approved", IIf(Approved = eApproveNeeds.All, DBNull.Value, Approved)))
    End Function

    ''' <summary>
    ''' Returns the scalar from KB_XMod_Lists_Add converted to Integer.
    ''' </summary>
    Public Overrides Function AddList(ByVal PortalId As Integer, ByVal ListName As String, ByVal ListDescription As String) As Integer
        Return CType(SqlHelper.ExecuteScalar(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Lists_Add", _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@ListName", ListName), _
            New SqlParameter("@ListDescription", ListDescription)), _
            Integer)
    End Function

    ''' <summary>
    ''' Links a record to a list; DeleteListXModLookup removes the same pairing by the same two ids.
    ''' </summary>
    Public Overrides Sub AddListXModLookup(ByVal ListId As Integer, ByVal XModId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
                                DatabaseOwner & ObjectQualifier & "KB_XMod_ListModule_Add", _
                                New SqlParameter("@ListId", ListId), _
                                New SqlParameter("@XModId", XModId))
    End Sub

    Public Overrides Sub UpdateList(ByVal ListId As Integer, ByVal PortalId As Integer, ByVal ListName As String, ByVal ListDescription As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Lists_Update", _
            New SqlParameter("@ListId", ListId), _
            New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@ListName", ListName), _
            New SqlParameter("@ListDescription", ListDescription))
    End Sub

    Public Overrides Sub DeleteList(ByVal ListId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Lists_Delete", _
            New SqlParameter("@ListId", ListId))
    End Sub

    Public Overrides Sub DeleteListXModLookup(ByVal ListId As Integer, ByVal XModId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_ListModule_Delete", _
            New SqlParameter("@ListId", ListId), _
            New SqlParameter("@XModId", XModId))
    End Sub

#End Region

#Region "Forms"

    ''' <summary>
    ''' A PortalId of -1 becomes DBNull, so in that case only FormId carries a value.
    ''' </summary>
    Public Overrides Function GetForm(ByVal FormId As Integer, Optional ByVal PortalId As Integer = -1) As IDataReader

        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Forms_Get", _
            New SqlParameter("@FormId", FormId), _
            New SqlParameter("@PortalId", IIf(PortalId = -1, DBNull.Value, PortalId)))
    End Function

    ''' <summary>
    ''' Lists the forms for one portal.
    ''' </summary>
    Public Overrides Function GetForms(ByVal PortalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Forms_List", New SqlParameter("@PortalId", PortalId))
    End Function

    Public Overrides Function GetFormsByFormKey(ByVal PortalId As Integer, ByVal FormKey As String) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Forms_ListByFormKey", New SqlParameter("@PortalId", PortalId), _
            New SqlParameter("@FormKey", FormKey))
    End Function

    ''' <summary>
    ''' Content is declared NText, as record data is. AddUserPermissions and MaxRecordsPerUser are
    ''' sent as given, and ManagerId is sent only when positive; otherwise the parameter value is
    ''' Nothing rather than DBNull. ManagerId is ByRef but never assigned here. The scalar result is
    ''' returned as an Integer.
    ''' </summary>
    Public Overrides Function AddForm(ByVal FormName As String, ByVal PortalId As Integer, ByVal Content As String, _
    Optional ByVal ApprovalRequired As Boolean = False, _
    Optional ByVal ApprovalRoles As String = "", _
    Optional ByVal AutoApproveRoles As String = "", _
    Optional ByVal AddUserPermissions As Integer = 19, _
    Optional ByVal FormKey As String = "", _
    Optional ByVal MaxRecordsPerUser As Integer = -1, _
    Optional ByRef ManagerId As Integer = -1) As Integer

        Dim contentParam As New SqlParameter()
        With contentParam
            .ParameterName = "@Content"
            .SqlDbType = SqlDbType.NText
            .Value = Content
        End With
        Return CType(SqlHelper.ExecuteScalar(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Forms_Add", _
            New SqlParameter("@FormName", FormName), _
            New SqlParameter("@PortalId", PortalId), _
            contentParam, _
            New SqlParameter("@ApprovalRequired", IIf(ApprovalRequired = True, 1, 0)), _
            New SqlParameter("@ApprovalRoles", ApprovalRoles), _
            New SqlParameter("@AutoApproveRoles", AutoApproveRoles), _
            New SqlParameter("@AddUserPermissions", AddUserPermissions), _
            New SqlParameter("@FormKey", FormKey), _
            New SqlParameter("@MaxRecordsPerUser", MaxRecordsPerUser), _
            New SqlParameter("@ManagerId", IIf(ManagerId > 0, ManagerId, Nothing))), _
            Integer)
    End Function

    ''' <summary>
    ''' Mirrors AddForm for the form identified by FormId, with the same NText content, the 1 or 0
    ''' approval flag and the positive-only ManagerId.
    ''' </summary>
    Public Overrides Sub UpdateForm(ByVal FormId As Integer, ByVal FormName As String, ByVal PortalId As Integer, ByVal Content As String, _
    Optional ByVal ApprovalRequired As Boolean = False, _
    Optional ByVal ApprovalRoles As String = "", _
    Optional ByVal AutoApproveRoles As String = "", _
    Optional ByVal AddUserPermissions As Integer = 19, _
    Optional ByVal FormKey As String = "", _
    Optional ByVal MaxRecordsPerUser As Integer = -1, _
    Optional ByRef ManagerId As Integer = -1)

        Dim ContentParam As New SqlParameter()
        With ContentParam
            .ParameterName = "@Content"
            .SqlDbType = SqlDbType.NText
            .Value = Content
        End With

        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Forms_Update", _
                New SqlParameter("@FormId", FormId), _
                New SqlParameter("@FormName", FormName), _
                New SqlParameter("@PortalId", PortalId), _
                ContentParam, _
                New SqlParameter("@ApprovalRequired", IIf(ApprovalRequired, 1, 0)), _
                New SqlParameter("@ApprovalRoles", ApprovalRoles), _
                New SqlParameter("@AutoApproveRoles", AutoApproveRoles), _
                New SqlParameter("@AddUserPermissions", AddUserPermissions), _
                New SqlParameter("@FormKey", FormKey), _
                New SqlParameter("@MaxRecordsPerUser", MaxRecordsPerUser), _
                New SqlParameter("@ManagerId", IIf(ManagerId > 0, ManagerId, Nothing)))

    End Sub

    Public Overrides Sub DeleteForm(ByVal FormId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_Forms_Delete", _
            New SqlParameter("@FormId", FormId))
    End Sub

    ''' <summary>
    ''' Returns the procedure's scalar for one user on one form and portal, converted to Integer.
    ''' </summary>
    Public Overrides Function GetUserRecordCount(ByVal UserId As Integer, ByVal FormId As Integer, ByVal PortalId As Integer) As Integer
        Return CType(SqlHelper.ExecuteScalar(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_GetUserRecordCount", _
            New SqlParameter("@UserId", UserId), _
            New SqlParameter("@FormId", FormId), _
            New SqlParameter("@PortalId", PortalId)), _
            Integer)
    End Function

#End Region

#Region "Comments"

    ''' <summary>
    ''' Retrieves all of the comments for a particular XMod instance
    ''' </summary>
    ''' <param name="XModID">The XMod instance ID</param>
    ''' <param name="FormID">The form ID</param>
    ''' <param name="PortalID">The portal ID</param>
    ''' <param name="SortOrder">Sort order (True = Newest first)</param>
    ''' <param name="ApprovedOnly">Approved only (True = Approved only)</param>
    Public Overrides Function GetComments(ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer, Optional ByVal SortOrder As Boolean = False, Optional ByVal ApprovedOnly As Boolean = False) As DataSet
        ' SortOrder and ApprovedOnly are Boolean values that ADO.NET sends as bits. The result is
        ' a fully loaded DataSet, so no connection stays open afterwards.
        Return SqlHelper.ExecuteDataset(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Comments_GetAll", _
                New SqlParameter("@XModID", XModID), _
                New SqlParameter("@FormID", FormID), _
                New SqlParameter("@PortalID", PortalID), _
                New SqlParameter("@SortOrder", SortOrder), _
                New SqlParameter("@ApprovedOnly", ApprovedOnly))
    End Function

    ''' <summary>
    ''' New comments are always stored unapproved, with both dates taken from the local clock of the
    ''' machine running this code. ApproveComment later changes the flag.
    ''' </summary>
    Public Overrides Sub InsertComment(ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer, ByVal Comment As String, ByVal UserID As Integer, ByVal Username As String, ByVal UserIP As String)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Comments_Add", _
                New SqlParameter("XModID", XModID), _
                New SqlParameter("FormID", FormID), _
                New SqlParameter("PortalID", PortalID), _
                New SqlParameter("Comment", Comment), _
                New SqlParameter("UserID", UserID), _
                New SqlParameter("Username", Username), _
                New SqlParameter("UserIP", UserIP), _
                New SqlParameter("Approved", False), _
                New SqlParameter("DatePosted", DateTime.Now), _
                New SqlParameter("DateModified", DateTime.Now))
    End Sub
    ''' <summary>
    ''' Returns a loaded DataSet of one user's comments on one record, form and portal.
    ''' </summary>
    Public Overrides Function GetCommentsByUser(ByVal UserID As Integer, ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer) As DataSet
        Return SqlHelper.ExecuteDataset(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Comments_GetByUser", _
                New SqlParameter("UserID", UserID), _
                New SqlParameter("XModID", XModID), _
                New SqlParameter("FormID", FormID), _
                New SqlParameter("PortalID", PortalID))
    End Function

    Public Overrides Sub DeleteComment(ByVal CommentID As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Comments_Delete", _
                New SqlParameter("CommentID", CommentID))
    End Sub

    ''' <summary>
    ''' Approval is changed by separate procedures; UnapproveComment reverses this for the same
    ''' comment id.
    ''' </summary>
    Public Overrides Sub ApproveComment(ByVal CommentID As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Comments_Approve", _
                New SqlParameter("CommentID", CommentID))
    End Sub

    Public Overrides Sub UnapproveComment(ByVal CommentID As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Comments_Unapprove", _
                New SqlParameter("CommentID", CommentID))
    End Sub

#End Region

#Region "Ratings"

    ''' <summary>
    ''' Returns all ratings for one record as a loaded DataSet.
    ''' </summary>
    Public Overrides Function GetRatings(ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer) As DataSet
        Return SqlHelper.ExecuteDataset(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Ratings_GetAll", _
                New SqlParameter("@XModID", XModID), _
                New SqlParameter("@FormID", FormID), _
                New SqlParameter("@PortalID", PortalID))
    End Function
    ''' <summary>
    ''' InsertRating counts the rows in the first table of this DataSet to decide whether the user
    ''' has already rated.
    ''' </summary>
    Public Overrides Function GetRatingByUser(ByVal UserID As Integer, ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer) As DataSet
        Return SqlHelper.ExecuteDataset(ConnectionString, CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_Ratings_GetByUser", _
                New SqlParameter("@XModID", XModID), _
                New SqlParameter("@FormID", FormID), _
                New SqlParameter("@PortalID", PortalID), _
                New SqlParameter("@UserID", UserID))
    End Function

    Public Overrides Sub InsertRating(ByVal XModID As Integer, ByVal FormID As Integer, ByVal PortalID As Integer, ByVal Rating As Integer, ByVal UserID As Integer)
        Dim ratingCount As Integer = 0
        ' The existing ratings are read before the insert decision, and the two steps run as
        ' separate calls.
        ratingCount = GetRatingByUser(UserID, XModID, FormID, PortalID).Tables(0).Rows.Count

        ' A rating is added only when the user has none yet, but a negative UserID always inserts.
        ' Example: user 7 with one stored rating is skipped silently, while user -1 is inserted on
        ' every call.
        If ratingCount < 1 OrElse UserID < 0 Then
            SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
                    DatabaseOwner & ObjectQualifier & "KB_XMod_Ratings_Add", _
                    New SqlParameter("XModID", XModID), _
                    New SqlParameter("FormID", FormID), _
                    New SqlParameter("PortalID", PortalID), _
                    New SqlParameter("Rating", Rating), _
                    New SqlParameter("UserID", UserID))
        End If
    End Sub

#End Region

#Region "System Plugins"

    ''' <summary>
    ''' The id is bound through an explicitly typed Int parameter rather than being inferred from
    ''' the value.
    ''' </summary>
    Public Overrides Function GetSystemPlugin(ByVal SystemPluginId As Integer) As IDataReader
        Dim SystemPluginIdParam As New SqlParameter("@SystemPluginId", SqlDbType.Int)
        SystemPluginIdParam.Value = SystemPluginId
        Dim arrParams() As SqlParameter = {SystemPluginIdParam}

        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_SystemPlugins_Get", _
            arrParams)
    End Function

    Public Overrides Function GetSystemPlugins(ByVal PortalId As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_SystemPlugins_GetList")
    End Function

    ''' <summary>
    ''' Title, AssemblyName and ClassName are declared as NVarChar with a size of 255. The
    ''' procedure's scalar result is returned as an Integer.
    ''' </summary>
    Public Overrides Function AddSystemPlugin(ByVal Title As String, ByVal AssemblyName As String, ByVal ClassName As String, ByVal PortalId As Integer) As Integer

        Dim TitleParam As New SqlParameter("@Title", SqlDbType.NVarChar, 255)
        Dim AssemblyNameParam As New SqlParameter("@AssemblyName", SqlDbType.NVarChar, 255)
        Dim ClassNameParam As New SqlParameter("@ClassName", SqlDbType.NVarChar, 255)
        Dim PortalIdParam As New SqlParameter("@PortalId", SqlDbType.Int)

        TitleParam.Value = Title
        AssemblyNameParam.Value = AssemblyName
        ClassNameParam.Value = ClassName
        PortalIdParam.Value = PortalId

        Dim arrParams() As SqlParameter = {TitleParam, AssemblyNameParam, ClassNameParam, PortalIdParam}

        Return CType(SqlHelper.ExecuteScalar(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_SystemPlugins_Add", _
            arrParams), Integer)

    End Function

    ''' <summary>
    ''' Runs through ExecuteScalar and discards the result, so for the caller it acts as a command
    ''' with no return value.
    ''' </summary>
    Public Overrides Sub UpdateSystemPlugin(ByVal SystemPluginId As Integer, ByVal Title As String, ByVal AssemblyName As String, ByVal ClassName As String, ByVal PortalId As Integer)

        Dim SystemPluginIdParam As New SqlParameter("@SystemPluginId", SqlDbType.Int)
        Dim TitleParam As New SqlParameter("@Title", SqlDbType.NVarChar, 255)
        Dim AssemblyNameParam As New SqlParameter("@AssemblyName", SqlDbType.NVarChar, 255)
        Dim ClassNameParam As New SqlParameter("@ClassName", SqlDbType.NVarChar, 255)
        Dim PortalIdParam As New SqlParameter("@PortalId", SqlDbType.Int)

        SystemPluginIdParam.Value = SystemPluginId
        TitleParam.Value = Title
        AssemblyNameParam.Value = AssemblyName
        ClassNameParam.Value = ClassName
        PortalIdParam.Value = PortalId

        Dim arrParams() As SqlParameter = {SystemPluginIdParam, TitleParam, AssemblyNameParam, ClassNameParam, PortalIdParam}

        SqlHelper.ExecuteScalar(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_SystemPlugins_Update", _
            arrParams)
    End Sub

    ''' <summary>
    ''' Removes one plugin by id through a typed Int parameter.
    ''' </summary>
    Public Overrides Sub DeleteSystemPlugin(ByVal SystemPluginId As Integer)
        Dim SystemPluginIdParam As New SqlParameter("@SystemPluginId", SqlDbType.Int)
        SystemPluginIdParam.Value = SystemPluginId

        Dim arrParams() As SqlParameter = {SystemPluginIdParam}

        SqlHelper.ExecuteNonQuery(ConnectionString, CommandType.StoredProcedure, _
            DatabaseOwner & ObjectQualifier & "KB_XMod_SystemPlugins_Delete", _
            arrParams)
    End Sub

#End Region

#Region "Custom Data Row Methods"

    ''' <summary>
    ''' Every element of Params must be a SqlParameter, because each one is cast with CType. A
    ''' Nothing or empty list uses the SqlHelper overload that takes no parameters.
    ''' </summary>
    Public Overrides Function GetCustomDataRow(ByVal CmdText As String, ByVal CmdType As CommandType, ByVal Params As ArrayList) As IDataReader
        If Not (Params Is Nothing) AndAlso (Params.Count > 0) Then
            ' Copied into an array because SqlHelper takes a SqlParameter array, not an ArrayList.
            Dim arParams(Params.Count - 1) As SqlParameter
            For i As Integer = 0 To Params.Count - 1 Step 1
                arParams(i) = CType(Params(i), SqlParameter)
            Next
            Return SqlHelper.ExecuteReader(ConnectionString, CmdType, CmdText, arParams)
        Else
            Return SqlHelper.ExecuteReader(ConnectionString, CmdType, CmdText)
        End If
    End Function

    ''' <summary>
    ''' Shared by the insert, update and delete wrappers. The parameter objects themselves go to
    ''' SqlHelper, so any value written to them, including the return value set here, is visible
    ''' through the caller's own references. The ArrayList itself is never replaced.
    ''' </summary>
    Private Function ExecuteCustomDataRowCommand(ByVal CmdText As String, ByVal CmdType As CommandType, ByRef Params As ArrayList) As Object
        'Execute a command without returning a recordset
        'Examine the parameters. If one has the ReturnValue direction and the type is BigInt or Int
        ' return the value from ExecuteScalar and also set the parameter.
        ' Otherwise, use ExecuteNonQuery.
        If Not (Params Is Nothing) AndAlso (Params.Count > 0) Then
            Dim arParams(Params.Count - 1) As SqlParameter
            Dim OutputParamFound As Boolean
            Dim ScalarReturnFound As Boolean
            Dim ScalarParamIndex As Integer
            ' When several ReturnValue parameters exist, ScalarParamIndex ends on the last one.
            ' ScalarReturnFound becomes true if any of them is Int or BigInt.
            For i As Integer = 0 To Params.Count - 1 Step 1
                arParams(i) = CType(Params(i), SqlParameter)
                If arParams(i).Direction = ParameterDirection.ReturnValue Then
                    OutputParamFound = True
                    ScalarParamIndex = i
                    If arParams(i).SqlDbType = SqlDbType.BigInt OrElse arParams(i).SqlDbType = SqlDbType.Int Then
                        ScalarReturnFound = True
                    End If
                End If
            Next
            ' Return-value handling applies only to stored procedures; every other command type
            ' goes straight to ExecuteNonQuery.
            If CmdType = CommandType.StoredProcedure Then
                If OutputParamFound Then
                    If ScalarReturnFound Then
                        Dim intScalarValue As Int64
                        ' Example: with an Int ReturnValue parameter, a procedure whose first
                        ' result cell is 42 makes this method return 42 as an Int64. It also
                        ' stores 42 in that parameter, replacing the value the call left there.
                        intScalarValue = CType(SqlHelper.ExecuteScalar(ConnectionString, CmdType, CmdText, arParams), Int64)
                        arParams(ScalarParamIndex).Value = intScalarValue
                        Return intScalarValue
                    Else
                        ' Without an integer return type, the affected-row count from
                        ' ExecuteNonQuery is stored in the ReturnValue parameter and also
                        ' returned.
                        Dim objResult As Object = SqlHelper.ExecuteNonQuery(ConnectionString, CmdType, CmdText, arParams)
                        'Set the parameter
                        arParams(ScalarParamIndex).Value = objResult
                        Return objResult
                    End If
                Else
                    Return SqlHelper.ExecuteNonQuery(ConnectionString, CmdType, CmdText, arParams)
                End If
            Else
                Return SqlHelper.ExecuteNonQuery(ConnectionString, CmdType, CmdText, arParams)
            End If
        Else
            Return SqlHelper.ExecuteNonQuery(ConnectionString, CmdType, CmdText)
        End If
    End Function

    ''' <summary>
    ''' Insert, update and delete differ only in name; all three pass their arguments unchanged to
    ''' ExecuteCustomDataRowCommand.
    ''' </summary>
    Public Overrides Function InsertCustomDataRow(ByVal CmdText As String, ByVal CmdType As CommandType, ByRef Params As ArrayList) As Object
        Return ExecuteCustomDataRowCommand(CmdText, CmdType, Params)
    End Function

    Public Overrides Function UpdateCustomDataRow(ByVal CmdText As String, ByVal CmdType As CommandType, ByRef Params As ArrayList) As Object
        Return ExecuteCustomDataRowCommand(CmdText, CmdType, Params)
    End Function

    Public Overrides Function DeleteCustomDataRow(ByVal CmdText As String, ByVal CmdType As CommandType, ByRef Params As ArrayList) As Object
        Return ExecuteCustomDataRowCommand(CmdText, CmdType, Params)
    End Function

#End Region

#Region "Managers"

    ''' <summary>
    ''' Returns the managers for a portal as a loaded DataSet.
    ''' </summary>
    Public Overrides Function GetManagers(ByVal portalId As Integer) As System.Data.DataSet
        Return SqlHelper.ExecuteDataset(ConnectionString, _
                CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_GetManagers", _
                New SqlParameter("@PortalID", portalId))
    End Function

    ''' <summary>
    ''' Returns one manager, matched by portal and manager id, as a loaded DataSet.
    ''' </summary>
    Public Overrides Function GetManager(ByVal portalId As Integer, ByVal managerId As Integer) As System.Data.DataSet
        Return SqlHelper.ExecuteDataset(ConnectionString, _
                CommandType.StoredProcedure, _
                DatabaseOwner & ObjectQualifier & "KB_XMod_GetManager", _
                New SqlParameter("@PortalID", portalId), _
                New SqlParameter("@ManagerID", managerId))
    End Function

    ''' <summary>
    ''' The procedure name comes from Helpers.DBQualify, given the same owner and qualifier used
    ''' elsewhere. Version is sent in its string form, and the scalar result is assigned to an
    ''' Integer by implicit conversion.
    ''' </summary>
    Public Overrides Function InstallManager(ByVal manager As XModManager) As Integer
        Dim output As Integer = SqlHelper.ExecuteScalar(ConnectionString, _
                CommandType.StoredProcedure, _
                Helpers.DBQualify(DatabaseOwner, ObjectQualifier, "KB_XMod_InstallManager"), _
                New SqlParameter("@Name", manager.Name), _
                New SqlParameter("@Version", manager.Version.ToString), _
                New SqlParameter("@Assembly", manager.Assembly), _
                New SqlParameter("@DisplayManager", manager.DisplayManager), _
                New SqlParameter("@DataManager", manager.DataManager), _
                New SqlParameter("@ControlManager", manager.ControlManager))
        Return output
    End Function

    ''' <summary>
    ''' The procedure name is built through Helpers.DBQualify, as in InstallManager, and only the
    ''' manager id is sent.
    ''' </summary>
    Public Overrides Sub UninstallManager(ByVal managerId As Integer)
        SqlHelper.ExecuteNonQuery(ConnectionString, _
                CommandType.StoredProcedure, _
                Helpers.DBQualify(DatabaseOwner, ObjectQualifier, "KB_XMod_UninstallManager"), _
                New SqlParameter("@ManagerID", managerId))
    End Sub
#End Region

End Class
