-- The module's tables and the procedures that SqlDataProvider calls, for MariaDB (database dbo).
-- Run with the mariadb client: each run drops and replaces what it creates.

CREATE OR REPLACE TABLE KB_XMod_Modules (
    XModId INT AUTO_INCREMENT PRIMARY KEY,
    PortalId INT NOT NULL,
    FormId INT NOT NULL,
    InstanceData LONGTEXT,
    AddUser INT,
    UpdateUser INT,
    DateAdded DATETIME,
    DateModified DATETIME,
    DisplayDate DATETIME,
    ExpiryDate DATETIME,
    Approved BOOLEAN NOT NULL DEFAULT 1
);
CREATE OR REPLACE TABLE KB_XMod_Lists (ListId INT AUTO_INCREMENT PRIMARY KEY, PortalId INT, ListName VARCHAR(100), ListDescription VARCHAR(1000));
CREATE OR REPLACE TABLE KB_XMod_ListModules (ListId INT, XModId INT, PRIMARY KEY (ListId, XModId));
CREATE OR REPLACE TABLE KB_XMod_Templates (TemplateId INT AUTO_INCREMENT PRIMARY KEY, PortalId INT, TemplateName VARCHAR(100), TemplateType INT, Content LONGTEXT, TemplateKey VARCHAR(100), FormId INT);
CREATE OR REPLACE TABLE KB_XMod_Forms (
    FormId INT AUTO_INCREMENT PRIMARY KEY,
    FormName VARCHAR(100),
    PortalId INT,
    Content LONGTEXT,
    ApprovalRequired BOOLEAN,
    ApprovalRoles VARCHAR(1000),
    AutoApproveRoles VARCHAR(1000),
    AddUserPermissions INT,
    FormKey VARCHAR(100),
    MaxRecordsPerUser INT,
    ManagerId INT
);
CREATE OR REPLACE TABLE KB_XMod_Comments (
    CommentID INT AUTO_INCREMENT PRIMARY KEY,
    XModID INT,
    FormID INT,
    PortalID INT,
    Comment TEXT,
    UserID INT,
    Username VARCHAR(100),
    UserIP VARCHAR(50),
    Approved BOOLEAN,
    DatePosted DATETIME,
    DateModified DATETIME
);
CREATE OR REPLACE TABLE KB_XMod_Ratings (XModID INT, FormID INT, PortalID INT, Rating INT, UserID INT);
CREATE OR REPLACE TABLE KB_XMod_SystemPlugins (SystemPluginId INT AUTO_INCREMENT PRIMARY KEY, Title VARCHAR(255), AssemblyName VARCHAR(255), ClassName VARCHAR(255), PortalId INT);
CREATE OR REPLACE TABLE KB_XMod_Managers (
    ManagerID INT AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(100),
    Version VARCHAR(50),
    Assembly VARCHAR(255),
    DisplayManager VARCHAR(255),
    DataManager VARCHAR(255),
    ControlManager VARCHAR(255)
);

DELIMITER //

-- Records

CREATE OR REPLACE PROCEDURE KB_XMod_Modules_Get(XModId INT, PortalId INT, FormId INT)
SELECT xm.* FROM KB_XMod_Modules xm
WHERE xm.XModId = XModId AND (PortalId IS NULL OR xm.PortalId = PortalId) AND (FormId IS NULL OR xm.FormId = FormId) //

CREATE OR REPLACE PROCEDURE KB_XMod_Modules_List(PortalId INT, FormId INT, Approved INT)
SELECT xm.* FROM KB_XMod_Modules xm
WHERE xm.PortalId = PortalId AND (FormId IS NULL OR xm.FormId = FormId) AND (Approved IS NULL OR xm.Approved = Approved)
ORDER BY xm.XModId //

CREATE OR REPLACE PROCEDURE KB_XMod_ModuleLists_List(XModId INT, PortalId INT)
SELECT l.* FROM KB_XMod_Lists l JOIN KB_XMod_ListModules lm ON lm.ListId = l.ListId
WHERE lm.XModId = XModId AND (PortalId IS NULL OR l.PortalId = PortalId) //

CREATE OR REPLACE PROCEDURE KB_XMod_Modules_Add(PortalId INT, FormId INT, InstanceData LONGTEXT, UserId INT, DisplayDate DATETIME, ExpiryDate DATETIME, Approved INT)
BEGIN
    INSERT INTO KB_XMod_Modules (PortalId, FormId, InstanceData, AddUser, UpdateUser, DateAdded, DateModified, DisplayDate, ExpiryDate, Approved)
    VALUES (PortalId, FormId, InstanceData, UserId, UserId, NOW(), NOW(), DisplayDate, ExpiryDate, Approved);
    SELECT LAST_INSERT_ID() AS XModId;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_Modules_Update(XModId INT, PortalId INT, FormId INT, InstanceData LONGTEXT, AddUserId INT, UserId INT, DisplayDate DATETIME, ExpiryDate DATETIME, Approved INT)
UPDATE KB_XMod_Modules xm
SET xm.PortalId = PortalId, xm.FormId = FormId, xm.InstanceData = InstanceData, xm.AddUser = IFNULL(AddUserId, xm.AddUser), xm.UpdateUser = UserId,
    xm.DateModified = NOW(), xm.DisplayDate = DisplayDate, xm.ExpiryDate = ExpiryDate, xm.Approved = Approved
WHERE xm.XModId = XModId //

CREATE OR REPLACE PROCEDURE KB_XMod_Modules_DeleteModule(XModId INT)
BEGIN
    DELETE FROM KB_XMod_ListModules WHERE KB_XMod_ListModules.XModId = XModId;
    DELETE FROM KB_XMod_Modules WHERE KB_XMod_Modules.XModId = XModId;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_Modules_DeleteByFormId(FormId INT)
DELETE FROM KB_XMod_Modules WHERE KB_XMod_Modules.FormId = FormId //

CREATE OR REPLACE PROCEDURE KB_XMod_ApproveXMod(XModId INT, Approve INT)
UPDATE KB_XMod_Modules xm SET xm.Approved = Approve WHERE xm.XModId = XModId //

CREATE OR REPLACE PROCEDURE KB_XMod_Modules_Import(PortalId INT, FormId INT, InstanceData LONGTEXT, AddUserId INT, UpdateUserId INT, DisplayDate DATETIME, ExpiryDate DATETIME, DateAdded DATETIME, DateModified DATETIME, Approved INT)
BEGIN
    INSERT INTO KB_XMod_Modules (PortalId, FormId, InstanceData, AddUser, UpdateUser, DateAdded, DateModified, DisplayDate, ExpiryDate, Approved)
    VALUES (PortalId, FormId, InstanceData, AddUserId, UpdateUserId, DateAdded, DateModified, DisplayDate, ExpiryDate, Approved);
    SELECT LAST_INSERT_ID() AS XModId;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_Modules_ImportUpdate(XModId INT, PortalId INT, FormId INT, InstanceData LONGTEXT, AddUserId INT, UpdateUserId INT, DisplayDate DATETIME, ExpiryDate DATETIME, DateAdded DATETIME, DateModified DATETIME, Approved INT)
UPDATE KB_XMod_Modules xm
SET xm.PortalId = PortalId, xm.FormId = FormId, xm.InstanceData = InstanceData, xm.AddUser = IFNULL(AddUserId, xm.AddUser), xm.UpdateUser = UpdateUserId,
    xm.DisplayDate = DisplayDate, xm.ExpiryDate = ExpiryDate, xm.DateAdded = DateAdded, xm.DateModified = DateModified, xm.Approved = Approved
WHERE xm.XModId = XModId //

CREATE OR REPLACE PROCEDURE KB_XMod_GetInstanceDataByDate(FormId INT, StartDate DATETIME, EndDate DATETIME, ListId INT, Approved INT)
SELECT xm.* FROM KB_XMod_Modules xm
WHERE xm.FormId = FormId AND xm.DateAdded BETWEEN StartDate AND EndDate AND (Approved IS NULL OR xm.Approved = Approved)
  AND (ListId IS NULL OR xm.XModId IN (SELECT lm.XModId FROM KB_XMod_ListModules lm WHERE lm.ListId = ListId))
ORDER BY xm.DateAdded, xm.XModId //

-- Paging

-- The text of a record's node named for the field, or NULL
CREATE OR REPLACE FUNCTION KB_XMod_FieldText(InstanceData LONGTEXT, Field VARCHAR(100)) RETURNS LONGTEXT DETERMINISTIC
BEGIN
    DECLARE Start INT DEFAULT LOCATE(CONCAT('<', Field, '>'), InstanceData);
    IF Start = 0 THEN RETURN NULL; END IF;
    SET Start = Start + CHAR_LENGTH(Field) + 2;
    RETURN SUBSTRING(InstanceData, Start, LOCATE(CONCAT('</', Field, '>'), InstanceData, Start) - Start);
END //

-- Whether a record's field contains the value, or (Mask 2, FieldValue) equals it
CREATE OR REPLACE FUNCTION KB_XMod_MatchField(InstanceData LONGTEXT, Field VARCHAR(100), Value LONGTEXT, Mask VARCHAR(10)) RETURNS BOOLEAN DETERMINISTIC
RETURN IFNULL(IF(Mask = '2', KB_XMod_FieldText(InstanceData, Field) = Value, LOCATE(Value, KB_XMod_FieldText(InstanceData, Field)) > 0), FALSE) //

-- Whether a record matches an <XModSearch>: its clauses, or nested groups of clauses, each joined to the next by JoinToNext
CREATE OR REPLACE FUNCTION KB_XMod_MatchSearch(InstanceData LONGTEXT, SearchXML LONGTEXT) RETURNS BOOLEAN DETERMINISTIC
BEGIN
    DECLARE Result, GroupResult, ClauseResult BOOLEAN DEFAULT TRUE;
    DECLARE JoinToNext, GroupJoin VARCHAR(3) DEFAULT 'AND';
    DECLARE i, j INT DEFAULT 1;
    IF SearchXML IS NULL THEN RETURN TRUE; END IF;
    WHILE i <= ExtractValue(SearchXML, 'count(/XModSearch/Clause)') DO
        IF ExtractValue(SearchXML, 'count(/XModSearch/Clause[$i]/XModSearch)') = 0 THEN
            SET GroupResult = KB_XMod_MatchField(InstanceData, ExtractValue(SearchXML, '/XModSearch/Clause[$i]/Fields/Field'),
                ExtractValue(SearchXML, '/XModSearch/Clause[$i]/Value'), ExtractValue(SearchXML, '/XModSearch/Clause[$i]/Value/@Mask'));
        ELSE
            SET GroupResult = TRUE, GroupJoin = 'AND', j = 1;
            WHILE j <= ExtractValue(SearchXML, 'count(/XModSearch/Clause[$i]/XModSearch/Clause)') DO
                SET ClauseResult = KB_XMod_MatchField(InstanceData, ExtractValue(SearchXML, '/XModSearch/Clause[$i]/XModSearch/Clause[$j]/Fields/Field'),
                    ExtractValue(SearchXML, '/XModSearch/Clause[$i]/XModSearch/Clause[$j]/Value'), ExtractValue(SearchXML, '/XModSearch/Clause[$i]/XModSearch/Clause[$j]/Value/@Mask'));
                SET GroupResult = IF(GroupJoin = 'OR', GroupResult OR ClauseResult, GroupResult AND ClauseResult);
                SET GroupJoin = ExtractValue(SearchXML, '/XModSearch/Clause[$i]/XModSearch/Clause[$j]/@JoinToNext'), j = j + 1;
            END WHILE;
        END IF;
        SET Result = IF(JoinToNext = 'OR', Result OR GroupResult, Result AND GroupResult);
        SET JoinToNext = ExtractValue(SearchXML, '/XModSearch/Clause[$i]/@JoinToNext'), i = i + 1;
    END WHILE;
    RETURN Result;
END //

-- The records that match go into the temporary table KB_XMod_Found; the rows that it takes are the procedure's rows affected
CREATE OR REPLACE PROCEDURE KB_XMod_FindRecords(FormId INT, ListId INT, Approved INT, DisplayDate DATETIME, Search TEXT, SearchXML LONGTEXT,
    FilterField VARCHAR(100), FilterValue LONGTEXT, FilterMask INT, AddUser INT, IgnoreDisplayDate BOOLEAN, IgnoreExpiryDate BOOLEAN)
BEGIN
    DECLARE ShownAt DATETIME DEFAULT IFNULL(DisplayDate, NOW());
    DROP TEMPORARY TABLE IF EXISTS KB_XMod_Found;
    -- the Search clause is SQL built by the caller, on the records aliased xm
    PREPARE FindStatement FROM CONCAT('CREATE TEMPORARY TABLE KB_XMod_Found AS SELECT xm.XModId FROM KB_XMod_Modules xm ',
        'WHERE xm.FormId = ? AND (? IS NULL OR xm.Approved = ?) AND (? IS NULL OR xm.AddUser = ?) ',
        'AND (? OR xm.DisplayDate <= ?) AND (? OR xm.ExpiryDate > ?) ',
        'AND (? IS NULL OR xm.XModId IN (SELECT lm.XModId FROM KB_XMod_ListModules lm WHERE lm.ListId = ?)) ',
        'AND KB_XMod_MatchSearch(xm.InstanceData, ?) AND (? IS NULL OR KB_XMod_MatchField(xm.InstanceData, ?, ?, ?))',
        IFNULL(CONCAT(' AND (', Search, ')'), ''));
    EXECUTE FindStatement USING FormId, Approved, Approved, AddUser, AddUser, IFNULL(IgnoreDisplayDate, 0), ShownAt, IFNULL(IgnoreExpiryDate, 0), ShownAt,
        ListId, ListId, SearchXML, FilterField, FilterField, FilterValue, FilterMask;
    DEALLOCATE PREPARE FindStatement;
END //

-- A page of the records found, in order: by the text of the field SortFieldName, or its number (SortFieldMask 2), else by DateAdded;
-- only the first MaxRecords take part
CREATE OR REPLACE PROCEDURE KB_XMod_FoundPage(CurrentPage INT, PageSize INT, SortFieldName VARCHAR(80), SortAscending BOOLEAN, SortFieldMask INT, MaxRecords INT)
SELECT Sorted.XModId, Sorted.PortalId, Sorted.FormId, Sorted.InstanceData, Sorted.AddUser, Sorted.UpdateUser, Sorted.DateAdded, Sorted.DateModified,
    Sorted.DisplayDate, Sorted.ExpiryDate, Sorted.Approved
FROM (
    SELECT Keyed.*, ROW_NUMBER() OVER (ORDER BY
        IF(SortAscending, SortNumber, NULL), IF(SortAscending, NULL, SortNumber) DESC,
        IF(SortAscending, SortText, NULL), IF(SortAscending, NULL, SortText) DESC, Keyed.XModId) AS Seq
    FROM (SELECT xm.*,
              IF(SortFieldName IS NULL, DATE_FORMAT(xm.DateAdded, '%Y%m%d%H%i%s'), KB_XMod_FieldText(xm.InstanceData, SortFieldName)) AS SortText,
              IF(SortFieldMask = 2 AND TRIM(KB_XMod_FieldText(xm.InstanceData, SortFieldName)) REGEXP '^[-+]?[0-9]*[.]?[0-9]+$',
                  TRIM(KB_XMod_FieldText(xm.InstanceData, SortFieldName)) + 0, NULL) AS SortNumber
          FROM KB_XMod_Modules xm JOIN KB_XMod_Found f ON f.XModId = xm.XModId) Keyed
) Sorted
WHERE Sorted.Seq > (CurrentPage - 1) * PageSize AND Sorted.Seq <= CurrentPage * PageSize AND (MaxRecords IS NULL OR Sorted.Seq <= MaxRecords)
ORDER BY Sorted.Seq //

CREATE OR REPLACE PROCEDURE KB_XMod_GetInstanceDataByPage(FormId INT, ListId INT, CurrentPage INT, PageSize INT, Approved INT, DisplayDate DATETIME,
    Search TEXT, SortFieldName VARCHAR(80), SortAscending BOOLEAN, MaxRecords INT, AddUser INT)
BEGIN
    CALL KB_XMod_FindRecords(FormId, ListId, Approved, DisplayDate, Search, NULL, NULL, NULL, NULL, AddUser, 0, 0);
    CALL KB_XMod_FoundPage(CurrentPage, PageSize, SortFieldName, SortAscending, 1, MaxRecords);
END //

CREATE OR REPLACE PROCEDURE KB_XMod_GetCountOfInstanceDataRecords(FormId INT, ListId INT, Approved INT, DisplayDate DATETIME, Search TEXT, AddUser INT)
BEGIN
    CALL KB_XMod_FindRecords(FormId, ListId, Approved, DisplayDate, Search, NULL, NULL, NULL, NULL, AddUser, 0, 0);
    SELECT COUNT(*) FROM KB_XMod_Found;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_GetInstanceDataByPage2(FormId INT, ListId INT, CurrentPage INT, PageSize INT, Approved INT, DisplayDate DATETIME,
    SearchXML LONGTEXT, FilterField VARCHAR(100), FilterValue LONGTEXT, FilterMask INT, SortFieldName VARCHAR(80), SortAscending BOOLEAN, SortFieldMask INT,
    MaxRecords INT, AddUser INT, RecordCount INT, IgnoreDisplayDate BOOLEAN, IgnoreExpiryDate BOOLEAN)
BEGIN
    CALL KB_XMod_FindRecords(FormId, ListId, Approved, DisplayDate, NULL, SearchXML, FilterField, FilterValue, FilterMask, AddUser, IgnoreDisplayDate, IgnoreExpiryDate);
    CALL KB_XMod_FoundPage(CurrentPage, PageSize, SortFieldName, SortAscending, SortFieldMask, MaxRecords);
END //

CREATE OR REPLACE PROCEDURE KB_XMod_GetInstanceDataByPage3(FormId INT, ListId INT, CurrentPage INT, PageSize INT, Approved INT, DisplayDate DATETIME,
    SearchXML LONGTEXT, FilterField VARCHAR(100), FilterValue LONGTEXT, FilterMask INT, SortFieldName VARCHAR(80), SortAscending BOOLEAN, SortFieldMask INT,
    MaxRecords INT, AddUser INT, OUT RecordCount INT, IgnoreDisplayDate BOOLEAN, IgnoreExpiryDate BOOLEAN)
BEGIN
    CALL KB_XMod_FindRecords(FormId, ListId, Approved, DisplayDate, NULL, SearchXML, FilterField, FilterValue, FilterMask, AddUser, IgnoreDisplayDate, IgnoreExpiryDate);
    SELECT LEAST(COUNT(*), IFNULL(MaxRecords, COUNT(*))) INTO RecordCount FROM KB_XMod_Found;
    CALL KB_XMod_FoundPage(CurrentPage, PageSize, SortFieldName, SortAscending, SortFieldMask, MaxRecords);
END //

-- Templates

CREATE OR REPLACE PROCEDURE KB_XMod_Templates_Get(TemplateId INT)
SELECT t.* FROM KB_XMod_Templates t WHERE t.TemplateId = TemplateId //

CREATE OR REPLACE PROCEDURE KB_XMod_Templates_List(PortalId INT, TemplateType INT)
SELECT t.* FROM KB_XMod_Templates t WHERE t.PortalId = PortalId AND (TemplateType = -1 OR t.TemplateType = TemplateType) ORDER BY t.TemplateName //

CREATE OR REPLACE PROCEDURE KB_XMod_Templates_ListByTemplateKey(PortalId INT, TemplateKey VARCHAR(100))
SELECT t.* FROM KB_XMod_Templates t WHERE t.PortalId = PortalId AND t.TemplateKey = TemplateKey ORDER BY t.TemplateName //

CREATE OR REPLACE PROCEDURE KB_XMod_Templates_Add(PortalId INT, TemplateName VARCHAR(100), TemplateType INT, Content LONGTEXT, TemplateKey VARCHAR(100), FormId INT)
BEGIN
    INSERT INTO KB_XMod_Templates (PortalId, TemplateName, TemplateType, Content, TemplateKey, FormId) VALUES (PortalId, TemplateName, TemplateType, Content, TemplateKey, FormId);
    SELECT LAST_INSERT_ID() AS TemplateId;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_Templates_Update(TemplateId INT, PortalId INT, TemplateName VARCHAR(100), TemplateType INT, Content LONGTEXT, TemplateKey VARCHAR(100), FormId INT)
UPDATE KB_XMod_Templates t
SET t.PortalId = PortalId, t.TemplateName = TemplateName, t.TemplateType = TemplateType, t.Content = Content, t.TemplateKey = TemplateKey, t.FormId = FormId
WHERE t.TemplateId = TemplateId //

CREATE OR REPLACE PROCEDURE KB_XMod_Templates_Delete(TemplateId INT)
DELETE FROM KB_XMod_Templates WHERE KB_XMod_Templates.TemplateId = TemplateId //

-- Lists

CREATE OR REPLACE PROCEDURE KB_XMod_Lists_Get(ListId INT)
SELECT l.* FROM KB_XMod_Lists l WHERE l.ListId = ListId //

CREATE OR REPLACE PROCEDURE KB_XMod_Lists_List(PortalId INT)
SELECT l.* FROM KB_XMod_Lists l WHERE l.PortalId = PortalId ORDER BY l.ListName //

CREATE OR REPLACE PROCEDURE KB_XMod_ModulesInList(ListId INT, Approved INT)
SELECT xm.* FROM KB_XMod_Modules xm JOIN KB_XMod_ListModules lm ON lm.XModId = xm.XModId
WHERE lm.ListId = ListId AND (Approved IS NULL OR xm.Approved = Approved) ORDER BY xm.XModId //

CREATE OR REPLACE PROCEDURE KB_XMod_Lists_Add(PortalId INT, ListName VARCHAR(100), ListDescription VARCHAR(1000))
BEGIN
    INSERT INTO KB_XMod_Lists (PortalId, ListName, ListDescription) VALUES (PortalId, ListName, ListDescription);
    SELECT LAST_INSERT_ID() AS ListId;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_Lists_Update(ListId INT, PortalId INT, ListName VARCHAR(100), ListDescription VARCHAR(1000))
UPDATE KB_XMod_Lists l SET l.PortalId = PortalId, l.ListName = ListName, l.ListDescription = ListDescription WHERE l.ListId = ListId //

CREATE OR REPLACE PROCEDURE KB_XMod_Lists_Delete(ListId INT)
BEGIN
    DELETE FROM KB_XMod_ListModules WHERE KB_XMod_ListModules.ListId = ListId;
    DELETE FROM KB_XMod_Lists WHERE KB_XMod_Lists.ListId = ListId;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_ListModule_Add(ListId INT, XModId INT)
INSERT IGNORE INTO KB_XMod_ListModules (ListId, XModId) VALUES (ListId, XModId) //

CREATE OR REPLACE PROCEDURE KB_XMod_ListModule_Delete(ListId INT, XModId INT)
DELETE FROM KB_XMod_ListModules WHERE KB_XMod_ListModules.ListId = ListId AND KB_XMod_ListModules.XModId = XModId //

-- Forms

CREATE OR REPLACE PROCEDURE KB_XMod_Forms_Get(FormId INT, PortalId INT)
SELECT f.* FROM KB_XMod_Forms f WHERE f.FormId = FormId AND (PortalId IS NULL OR f.PortalId = PortalId) //

CREATE OR REPLACE PROCEDURE KB_XMod_Forms_List(PortalId INT)
SELECT f.* FROM KB_XMod_Forms f WHERE f.PortalId = PortalId ORDER BY f.FormName //

CREATE OR REPLACE PROCEDURE KB_XMod_Forms_ListByFormKey(PortalId INT, FormKey VARCHAR(100))
SELECT f.* FROM KB_XMod_Forms f WHERE f.PortalId = PortalId AND f.FormKey = FormKey ORDER BY f.FormName //

CREATE OR REPLACE PROCEDURE KB_XMod_Forms_Add(FormName VARCHAR(100), PortalId INT, Content LONGTEXT, ApprovalRequired BOOLEAN, ApprovalRoles VARCHAR(1000),
    AutoApproveRoles VARCHAR(1000), AddUserPermissions INT, FormKey VARCHAR(100), MaxRecordsPerUser INT, ManagerId INT)
BEGIN
    INSERT INTO KB_XMod_Forms (FormName, PortalId, Content, ApprovalRequired, ApprovalRoles, AutoApproveRoles, AddUserPermissions, FormKey, MaxRecordsPerUser, ManagerId)
    VALUES (FormName, PortalId, Content, ApprovalRequired, ApprovalRoles, AutoApproveRoles, AddUserPermissions, FormKey, MaxRecordsPerUser, ManagerId);
    SELECT LAST_INSERT_ID() AS FormId;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_Forms_Update(FormId INT, FormName VARCHAR(100), PortalId INT, Content LONGTEXT, ApprovalRequired BOOLEAN, ApprovalRoles VARCHAR(1000),
    AutoApproveRoles VARCHAR(1000), AddUserPermissions INT, FormKey VARCHAR(100), MaxRecordsPerUser INT, ManagerId INT)
UPDATE KB_XMod_Forms f
SET f.FormName = FormName, f.PortalId = PortalId, f.Content = Content, f.ApprovalRequired = ApprovalRequired, f.ApprovalRoles = ApprovalRoles,
    f.AutoApproveRoles = AutoApproveRoles, f.AddUserPermissions = AddUserPermissions, f.FormKey = FormKey, f.MaxRecordsPerUser = MaxRecordsPerUser, f.ManagerId = ManagerId
WHERE f.FormId = FormId //

CREATE OR REPLACE PROCEDURE KB_XMod_Forms_Delete(FormId INT)
DELETE FROM KB_XMod_Forms WHERE KB_XMod_Forms.FormId = FormId //

CREATE OR REPLACE PROCEDURE KB_XMod_GetUserRecordCount(UserId INT, FormId INT, PortalId INT)
SELECT COUNT(*) FROM KB_XMod_Modules xm WHERE xm.AddUser = UserId AND xm.FormId = FormId AND xm.PortalId = PortalId //

-- Comments

CREATE OR REPLACE PROCEDURE KB_XMod_Comments_GetAll(XModID INT, FormID INT, PortalID INT, SortOrder BOOLEAN, ApprovedOnly BOOLEAN)
SELECT c.* FROM KB_XMod_Comments c
WHERE c.XModID = XModID AND c.FormID = FormID AND c.PortalID = PortalID AND (NOT ApprovedOnly OR c.Approved)
ORDER BY IF(SortOrder, c.DatePosted, NULL) DESC, IF(SortOrder, c.CommentID, NULL) DESC, c.DatePosted, c.CommentID //

CREATE OR REPLACE PROCEDURE KB_XMod_Comments_Add(XModID INT, FormID INT, PortalID INT, Comment TEXT, UserID INT, Username VARCHAR(100), UserIP VARCHAR(50),
    Approved BOOLEAN, DatePosted DATETIME, DateModified DATETIME)
INSERT INTO KB_XMod_Comments (XModID, FormID, PortalID, Comment, UserID, Username, UserIP, Approved, DatePosted, DateModified)
VALUES (XModID, FormID, PortalID, Comment, UserID, Username, UserIP, Approved, DatePosted, DateModified) //

CREATE OR REPLACE PROCEDURE KB_XMod_Comments_GetByUser(UserID INT, XModID INT, FormID INT, PortalID INT)
SELECT c.* FROM KB_XMod_Comments c
WHERE c.UserID = UserID AND c.XModID = XModID AND c.FormID = FormID AND c.PortalID = PortalID ORDER BY c.DatePosted, c.CommentID //

CREATE OR REPLACE PROCEDURE KB_XMod_Comments_Delete(CommentID INT)
DELETE FROM KB_XMod_Comments WHERE KB_XMod_Comments.CommentID = CommentID //

CREATE OR REPLACE PROCEDURE KB_XMod_Comments_Approve(CommentID INT)
UPDATE KB_XMod_Comments c SET c.Approved = 1 WHERE c.CommentID = CommentID //

CREATE OR REPLACE PROCEDURE KB_XMod_Comments_Unapprove(CommentID INT)
UPDATE KB_XMod_Comments c SET c.Approved = 0 WHERE c.CommentID = CommentID //

-- Ratings

CREATE OR REPLACE PROCEDURE KB_XMod_Ratings_GetAll(XModID INT, FormID INT, PortalID INT)
SELECT r.* FROM KB_XMod_Ratings r WHERE r.XModID = XModID AND r.FormID = FormID AND r.PortalID = PortalID //

CREATE OR REPLACE PROCEDURE KB_XMod_Ratings_GetByUser(XModID INT, FormID INT, PortalID INT, UserID INT)
SELECT r.* FROM KB_XMod_Ratings r WHERE r.XModID = XModID AND r.FormID = FormID AND r.PortalID = PortalID AND r.UserID = UserID //

CREATE OR REPLACE PROCEDURE KB_XMod_Ratings_Add(XModID INT, FormID INT, PortalID INT, Rating INT, UserID INT)
INSERT INTO KB_XMod_Ratings (XModID, FormID, PortalID, Rating, UserID) VALUES (XModID, FormID, PortalID, Rating, UserID) //

-- System plug-ins

CREATE OR REPLACE PROCEDURE KB_XMod_SystemPlugins_Get(SystemPluginId INT)
SELECT p.* FROM KB_XMod_SystemPlugins p WHERE p.SystemPluginId = SystemPluginId //

CREATE OR REPLACE PROCEDURE KB_XMod_SystemPlugins_GetList()
SELECT p.* FROM KB_XMod_SystemPlugins p ORDER BY p.Title //

CREATE OR REPLACE PROCEDURE KB_XMod_SystemPlugins_Add(Title VARCHAR(255), AssemblyName VARCHAR(255), ClassName VARCHAR(255), PortalId INT)
BEGIN
    INSERT INTO KB_XMod_SystemPlugins (Title, AssemblyName, ClassName, PortalId) VALUES (Title, AssemblyName, ClassName, PortalId);
    SELECT LAST_INSERT_ID() AS SystemPluginId;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_SystemPlugins_Update(SystemPluginId INT, Title VARCHAR(255), AssemblyName VARCHAR(255), ClassName VARCHAR(255), PortalId INT)
UPDATE KB_XMod_SystemPlugins p SET p.Title = Title, p.AssemblyName = AssemblyName, p.ClassName = ClassName, p.PortalId = PortalId
WHERE p.SystemPluginId = SystemPluginId //

CREATE OR REPLACE PROCEDURE KB_XMod_SystemPlugins_Delete(SystemPluginId INT)
DELETE FROM KB_XMod_SystemPlugins WHERE KB_XMod_SystemPlugins.SystemPluginId = SystemPluginId //

-- Managers: installed once for every portal

CREATE OR REPLACE PROCEDURE KB_XMod_InstallManager(Name VARCHAR(100), Version VARCHAR(50), Assembly VARCHAR(255), DisplayManager VARCHAR(255),
    DataManager VARCHAR(255), ControlManager VARCHAR(255))
BEGIN
    INSERT INTO KB_XMod_Managers (Name, Version, Assembly, DisplayManager, DataManager, ControlManager) VALUES (Name, Version, Assembly, DisplayManager, DataManager, ControlManager);
    SELECT LAST_INSERT_ID() AS ManagerID;
END //

CREATE OR REPLACE PROCEDURE KB_XMod_UninstallManager(ManagerID INT)
DELETE FROM KB_XMod_Managers WHERE KB_XMod_Managers.ManagerID = ManagerID //

CREATE OR REPLACE PROCEDURE KB_XMod_GetManagers(PortalID INT)
SELECT m.* FROM KB_XMod_Managers m ORDER BY m.Name //

CREATE OR REPLACE PROCEDURE KB_XMod_GetManager(PortalID INT, ManagerID INT)
SELECT m.* FROM KB_XMod_Managers m WHERE m.ManagerID = ManagerID //

DELIMITER ;
