-- SyraBex staff rostering: the program's own database (SQL Server, T-SQL).
-- Tables, the view dbo.vew_UserDetails, the functions dbo.udf_DateBetween and
-- dbo.udf_StaffIsWorking, and the rows a new install needs (log on as admin / admin).
-- Stored procedures follow with the pages that call them.

-- ApplicationLicense (licence key; row RecNum = 1 must exist)
CREATE TABLE dbo.tbl_SystemSettings (
    RecNum int NOT NULL PRIMARY KEY,
    LicenseKey nvarchar(255) NULL
)
GO

-- manage_user_details (user type list), vew_UserDetails; 1 and 2 are administrators, 2 the restricted one
CREATE TABLE dbo.tbl_VERSUserType (
    UserTypeID int NOT NULL PRIMARY KEY,
    UserType nvarchar(100) NULL,
    Status bit NULL DEFAULT 1
)
GO

-- logon1, UserDetails, SecurityCheck, manage_user_details, user_list, vew_UserDetails
CREATE TABLE dbo.tbl_VERSUsers (
    UserID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserType int NOT NULL,
    Username nvarchar(255) NULL,
    Password nvarchar(255) NULL,
    Title nvarchar(50) NULL,
    FirstName nvarchar(255) NULL,
    LastName nvarchar(255) NULL,
    JobTitle nvarchar(255) NULL,
    Organization nvarchar(255) NULL,
    Address nvarchar(255) NULL,
    City nvarchar(255) NULL,
    State nvarchar(255) NULL,
    Zip nvarchar(255) NULL,
    Country nvarchar(255) NULL,
    HomePhone nvarchar(255) NULL,
    WorkPhone nvarchar(255) NULL,
    MobilePhone nvarchar(255) NULL,
    Page nvarchar(255) NULL,
    EmailAddress nvarchar(255) NULL,
    Signature nvarchar(max) NULL,
    Notes nvarchar(max) NULL,
    LogonStatus bit NOT NULL DEFAULT 0,
    CanRunReports bit NULL DEFAULT 0,
    CanRunAdminReports bit NULL DEFAULT 0
)
GO

-- ReportDetails, Report1.asmx
CREATE TABLE dbo.tbl_Reports (
    ReportID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DateEntered datetime NULL,
    LastUpdated datetime NULL,
    ReportName nvarchar(255) NULL,
    Description nvarchar(max) NULL,
    Report nvarchar(max) NULL,
    Security int NULL DEFAULT 0,
    Status bit NULL DEFAULT 0
)
GO

-- SendEmail (templates by EmailID)
CREATE TABLE dbo.tbl_EmailTemplates (
    EmailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EmailTitle nvarchar(255) NULL,
    TemplateText nvarchar(max) NULL
)
GO

-- SendEmail.ReplaceTags (joined with tbl_AccountDetails on UserID)
CREATE TABLE dbo.tbl_Memberships (
    UserID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName nvarchar(255) NULL,
    Password nvarchar(255) NULL,
    ActivationCode nvarchar(255) NULL
)
GO

-- SendEmail.ReplaceTags
CREATE TABLE dbo.tbl_AccountDetails (
    UserID int NOT NULL PRIMARY KEY,
    Title nvarchar(50) NULL,
    FirstName nvarchar(255) NULL,
    MiddleName nvarchar(255) NULL,
    LastName nvarchar(255) NULL,
    EmailAddress nvarchar(255) NULL
)
GO

-- StaffDetails, Staff, ManageStaff, Roster, wsStaffMember, ApplicationLicense
CREATE TABLE dbo.tbl_VERSStaffMember (
    pkStaffID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fkContactID int NOT NULL DEFAULT 0,
    EmployeeID nvarchar(50) NULL,
    FirstName nvarchar(255) NOT NULL,
    LastName nvarchar(255) NOT NULL,
    AccessLevel int NOT NULL DEFAULT 0,
    IsSupervisor bit NULL DEFAULT 0,
    IsCoordinator bit NULL DEFAULT 0,
    Casual bit NULL DEFAULT 0,
    CashTrained bit NULL DEFAULT 0,
    FTE float NULL,
    Notes nvarchar(max) NULL,
    Archive bit NOT NULL DEFAULT 0,
    DateEntered datetime NULL,
    LastUpdated datetime NULL
)
GO

-- ManageStaff (flag check boxes: 1 IsSupervisor, 2 IsCoordinator, 3 Casual, 4 CashTrained)
CREATE TABLE dbo.tbl_VERSSystemLabel (
    LabelID int NOT NULL PRIMARY KEY,
    CustomLabel nvarchar(255) NULL
)
GO

-- LocationDetails, Location, ManageStaff, SystemRosters, StaffDetails, Roster
CREATE TABLE dbo.tbl_VERSLocation (
    pkLocationID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LocationName nvarchar(255) NULL,
    DisplayName nvarchar(255) NULL,
    Address1 nvarchar(255) NULL,
    Address2 nvarchar(255) NULL,
    City nvarchar(255) NULL,
    Phone1 nvarchar(50) NULL,
    Phone2 nvarchar(50) NULL,
    Fax1 nvarchar(50) NULL,
    Fax2 nvarchar(50) NULL,
    Notes nvarchar(max) NULL,
    MaxLeaveAllow int NULL,
    Archive bit NOT NULL DEFAULT 0,
    DateEntered datetime NULL,
    LastUpdated datetime NULL
)
GO

-- StaffDetails.SetStaffLocations, ManageStaff
CREATE TABLE dbo.tbl_VERSLocationStaff (
    fkStaffID int NOT NULL,
    fkLocationID int NOT NULL,
    IsDefault bit NULL DEFAULT 0
)
GO

-- LocationShiftDetails, LocationShift, locationshift.asmx, ApplicationLicense, udf_StaffIsWorking
CREATE TABLE dbo.tbl_VERSLocationShift (
    pkShiftID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fkLocationID int NULL,
    IsCoordinatorShift bit NOT NULL DEFAULT 0,
    IsCurrent bit NULL DEFAULT 0,
    StartTime datetime NULL,
    EndTime datetime NULL,
    MinNoOfStaff int NULL,
    MaxNoOfStaff int NULL,
    Notes nvarchar(max) NULL,
    DateEntered datetime NULL,
    LastUpdated datetime NULL
)
GO

-- LocationShiftDetails, LocationShift, locationshift.asmx, Roster (WeekDay 1 = Monday .. 7 = Sunday)
CREATE TABLE dbo.tbl_VERSDayShift (
    fkShiftID int NOT NULL,
    WeekDay int NOT NULL
)
GO

-- RosterDetails, Roster, SystemRosters, rosterfunctions.asmx, wsRosterValidation
CREATE TABLE dbo.tbl_VERSRoster (
    pkRosterID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fkLocationID int NULL,
    RosterName nvarchar(255) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    DateEntered datetime NULL,
    LastUpdated datetime NULL,
    Archive bit NOT NULL DEFAULT 0
)
GO

-- Roster, sp_AddNewRosterShift / sp_DeleteRosterShift (wsStaffMember), udf_StaffIsWorking
CREATE TABLE dbo.tbl_VERSRosterShift (
    fkRosterID int NOT NULL,
    fkStaffID int NOT NULL,
    fkShiftID int NOT NULL,
    WeekNum int NOT NULL,
    WeekDay int NOT NULL,
    SlotNo int NULL
)
GO

-- RosterNotes (one note per roster, week and weekday)
CREATE TABLE dbo.tbl_VERSNotes (
    fkRosterID int NOT NULL,
    WeekNum int NOT NULL,
    WeekDayID int NOT NULL,
    Notes nvarchar(max) NOT NULL,
    DateEntered datetime NULL,
    LastUpdated datetime NULL
)
GO

-- ManageAbsenceType, AbsenceType, RosterLocation, ManageStaff
CREATE TABLE dbo.tbl_VERSAbsenceType (
    pkAbsenceTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AbsenceType nvarchar(255) NOT NULL,
    DateEntered datetime NULL,
    LastUpdated datetime NULL
)
GO

-- StaffAvailability, Roster
CREATE TABLE dbo.tbl_VERSStaffMemberAvailability (
    pkAvailabilityID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fkStaffID int NOT NULL,
    fkAbsenceType int NULL,
    UnavailableStart datetime NOT NULL,
    UnavailableEnd datetime NOT NULL
)
GO

-- ManageRules
CREATE TABLE dbo.tbl_VERSRules (
    pkRuleID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RuleName nvarchar(255) NOT NULL,
    RuleValue nvarchar(255) NOT NULL,
    LastUpdated datetime NULL
)
GO

-- EventsManager, RecordEvent, EventsView, ListEvents, get_EventImage, events, CalendarModule, Roster
CREATE TABLE dbo.tbl_EventCalendar (
    EventID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EventTitle nvarchar(255) NULL,
    CategoryID int NULL,
    DateEntered datetime NULL,
    LastEdit datetime NULL,
    EventLocation nvarchar(255) NULL,
    EventLink nvarchar(255) NULL,
    EventEmail nvarchar(255) NULL,
    EventStartDate datetime NULL,
    EventEndDate datetime NULL,
    EventSummary nvarchar(max) NULL,
    EventDetails nvarchar(max) NULL,
    EventInst nvarchar(255) NULL,
    EventTime nvarchar(255) NULL,
    EventCost nvarchar(255) NULL,
    EventContact nvarchar(max) NULL,
    EventPublish bit NOT NULL DEFAULT 0,
    NonWorkingEvent bit NULL DEFAULT 0,
    EventFile1 nvarchar(255) NULL,
    EventImage1 image NULL,
    EventSize1 int NULL,
    EventWidth1 int NULL,
    EventHeight1 int NULL,
    UserName nvarchar(255) NULL
)
GO

-- eventcategories, EventsManager, RecordEvent, CalendarModule
CREATE TABLE dbo.tbl_EventCategory (
    CategoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CategoryTitle nvarchar(100) NULL,
    CategoryDesc nvarchar(250) NULL
)
GO

-- EventsManager, CalendarModule, Roster (ItemID: a location or category ID)
CREATE TABLE dbo.tbl_EventPublish (
    EventID int NOT NULL,
    ItemID int NOT NULL
)
GO

-- LocationDetails, eventcategories, EventsManager, CalendarModule (ItemID supplied by the caller)
CREATE TABLE dbo.tbl_PublishingList (
    ItemID int NOT NULL PRIMARY KEY,
    ItemName nvarchar(255) NULL,
    ItemCode nvarchar(3) NULL,
    DateEntered datetime NULL,
    LastUpdated datetime NULL,
    PublishStatus bit NULL DEFAULT 0
)
GO

-- eventcategories, EventsManager, CalendarModule (group ItemID, member MemberID)
CREATE TABLE dbo.tbl_PublishingGroupMembers (
    ItemID int NOT NULL,
    MemberID int NOT NULL
)
GO

-- CalendarModule.Get_UserDefaultSites (reads UserID, RegionCode, StateCode)
CREATE VIEW dbo.vew_UserDetails AS
SELECT u.UserID, u.Username, u.FirstName, u.LastName, u.EmailAddress, u.UserType,
       t.UserType AS UserTypeName, u.State AS StateCode, u.Country AS RegionCode
FROM dbo.tbl_VERSUsers u LEFT OUTER JOIN dbo.tbl_VERSUserType t ON t.UserTypeID = u.UserType
GO

-- Roster.aspx.vb: 1 when @Date lies between @StartDate and @EndDate, inclusive
CREATE FUNCTION dbo.udf_DateBetween (@Date datetime, @StartDate datetime, @EndDate datetime) RETURNS int AS
BEGIN
    RETURN (CASE WHEN @Date >= @StartDate AND @Date <= @EndDate THEN 1 ELSE 0 END)
END
GO

-- Roster.aspx.vb: 1 when the staff member holds a rostered shift overlapping the period.
-- A shift's date is the roster start + 7 days per earlier week + the days up to its weekday
-- (Monday = 1; 1900-01-01 was a Monday); a shift ending at or before its start ends next day.
CREATE FUNCTION dbo.udf_StaffIsWorking (@StaffID int, @StartDate datetime, @EndDate datetime) RETURNS int AS
BEGIN
    RETURN (SELECT CASE WHEN EXISTS (
        SELECT 1
        FROM dbo.tbl_VERSRosterShift rs
        INNER JOIN dbo.tbl_VERSRoster r ON r.pkRosterID = rs.fkRosterID
        INNER JOIN dbo.tbl_VERSLocationShift ls ON ls.pkShiftID = rs.fkShiftID
        WHERE rs.fkStaffID = @StaffID
        AND DATEADD(minute, DATEPART(hour, ls.StartTime) * 60 + DATEPART(minute, ls.StartTime),
            DATEADD(day, (rs.WeekNum - 1) * 7 + (rs.WeekDay + 6 - DATEDIFF(day, '19000101', r.StartDate) % 7) % 7, r.StartDate)) < @EndDate
        AND DATEADD(minute, DATEPART(hour, ls.EndTime) * 60 + DATEPART(minute, ls.EndTime)
                + CASE WHEN ls.EndTime <= ls.StartTime THEN 1440 ELSE 0 END,
            DATEADD(day, (rs.WeekNum - 1) * 7 + (rs.WeekDay + 6 - DATEDIFF(day, '19000101', r.StartDate) % 7) % 7, r.StartDate)) > @StartDate
    ) THEN 1 ELSE 0 END)
END
GO

INSERT INTO dbo.tbl_SystemSettings (RecNum, LicenseKey) VALUES (1, NULL)
GO

INSERT INTO dbo.tbl_VERSUserType (UserTypeID, UserType, Status) VALUES (1, 'Administrator', 1)
INSERT INTO dbo.tbl_VERSUserType (UserTypeID, UserType, Status) VALUES (2, 'Demo Administrator', 1)
INSERT INTO dbo.tbl_VERSUserType (UserTypeID, UserType, Status) VALUES (3, 'User', 1)
GO

INSERT INTO dbo.tbl_VERSSystemLabel (LabelID, CustomLabel) VALUES (1, 'Team Leader')
INSERT INTO dbo.tbl_VERSSystemLabel (LabelID, CustomLabel) VALUES (2, 'Coordinator')
INSERT INTO dbo.tbl_VERSSystemLabel (LabelID, CustomLabel) VALUES (3, 'Casual')
INSERT INTO dbo.tbl_VERSSystemLabel (LabelID, CustomLabel) VALUES (4, 'Cash Trained')
GO

INSERT INTO dbo.tbl_VERSUsers (UserType, Username, Password, FirstName, LastName, LogonStatus, CanRunReports, CanRunAdminReports)
VALUES (1, 'admin', 'admin', 'System', 'Administrator', 1, 1, 1)
GO

-- Location.aspx: one page of locations sorted by @SortBy (1 LocationName, 2 Address1, 3 City,
-- 4 Phone1), descending when @SortOrder = -1; @ReqCriteria is a WHERE clause or empty.
CREATE PROCEDURE dbo.sp_Get_Locations_By_Page
    @ReqCriteria nvarchar(4000) = '',
    @SortBy int = 1,
    @SortOrder int = 1,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int = 0 OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Order nvarchar(100)
    DECLARE @First int
    DECLARE @Last int
    DECLARE @sql nvarchar(4000)
    SET @Order = CASE @SortBy WHEN 2 THEN 'Address1' WHEN 3 THEN 'City' WHEN 4 THEN 'Phone1' ELSE 'LocationName' END
    IF @SortOrder = -1 SET @Order = @Order + ' DESC'
    IF @CurrentPage < 1 SET @CurrentPage = 1
    SET @First = (@CurrentPage - 1) * @PageSize
    SET @Last = @First + @PageSize
    SET @sql = N'SELECT @n = COUNT(*) FROM tbl_VERSLocation ' + ISNULL(@ReqCriteria, '')
    EXEC sp_executesql @sql, N'@n int OUTPUT', @n = @TotalRecords OUTPUT
    SET @sql = N'SELECT pkLocationID, LocationName, Address1, City, Phone1, Archive FROM (SELECT pkLocationID, LocationName, Address1, City, Phone1, Archive, ROW_NUMBER() OVER (ORDER BY '
        + @Order + ', pkLocationID) AS RowNum FROM tbl_VERSLocation ' + ISNULL(@ReqCriteria, '')
        + ') p WHERE RowNum > @First AND RowNum <= @Last ORDER BY RowNum'
    EXEC sp_executesql @sql, N'@First int, @Last int', @First = @First, @Last = @Last
END
GO

-- LocationShift.aspx: one row per shift and weekday of a location, sorted by @SortBy (1 shift,
-- 2 day, 3 start, 4 end, 5 minimum, 6 maximum staff), descending when @SortOrder = -1.
CREATE PROCEDURE dbo.sp_Get_LocationShift
    @LocationID int,
    @SortBy int = 1,
    @SortOrder int = 1
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Order nvarchar(100)
    DECLARE @sql nvarchar(4000)
    SET @Order = CASE @SortBy WHEN 2 THEN 'd.WeekDay' WHEN 3 THEN 's.StartTime' WHEN 4 THEN 's.EndTime'
        WHEN 5 THEN 's.MinNoOfStaff' WHEN 6 THEN 's.MaxNoOfStaff' ELSE 's.pkShiftID' END
    IF @SortOrder = -1 SET @Order = @Order + ' DESC'
    SET @sql = N'SELECT s.pkShiftID, d.WeekDay, CASE d.WeekDay WHEN 1 THEN ''Monday'' WHEN 2 THEN ''Tuesday'' WHEN 3 THEN ''Wednesday'''
        + ' WHEN 4 THEN ''Thursday'' WHEN 5 THEN ''Friday'' WHEN 6 THEN ''Saturday'' ELSE ''Sunday'' END AS DayName,'
        + ' s.StartTime, s.EndTime, s.MinNoOfStaff, s.MaxNoOfStaff FROM tbl_VERSLocationShift s'
        + ' INNER JOIN tbl_VERSDayShift d ON d.fkShiftID = s.pkShiftID WHERE s.fkLocationID = @LocationID ORDER BY '
        + @Order + ', s.pkShiftID, d.WeekDay'
    EXEC sp_executesql @sql, N'@LocationID int', @LocationID = @LocationID
END
GO

-- Staff: the staff list, unavailability, the staff services and the seeded rules.

-- Staff.aspx.vb: one page of staff sorted by column @SortBy (1 FirstName .. 6 Casual) in @SortOrder
-- (1 / -1); @ReqCriteria is the page's WHERE text; the count of all matches in @TotalRecords
CREATE PROCEDURE dbo.sp_Get_Staffs_By_Page
    @ReqCriteria nvarchar(1000) = '',
    @SortBy int = 1,
    @SortOrder int = 1,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int = 0 OUTPUT
AS
BEGIN
    DECLARE @Order nvarchar(100), @First int, @Last int, @sql nvarchar(4000)
    SET @sql = N'SELECT @Total = COUNT(*) FROM tbl_VERSStaffMember ' + ISNULL(@ReqCriteria, '')
    EXEC sp_executesql @sql, N'@Total int OUTPUT', @Total = @TotalRecords OUTPUT
    SET @Order = CASE @SortBy WHEN 2 THEN 'LastName' WHEN 3 THEN 'AccessLevel' WHEN 4 THEN 'IsSupervisor' WHEN 5 THEN 'IsCoordinator' WHEN 6 THEN 'Casual' ELSE 'FirstName' END
        + CASE WHEN @SortOrder < 0 THEN ' DESC' ELSE ' ASC' END
    SET @First = (@CurrentPage - 1) * @PageSize
    SET @Last = @First + @PageSize
    SET @sql = N'SELECT pkStaffID, FirstName, LastName, AccessLevel, IsSupervisor, IsCoordinator, Casual, Archive FROM (SELECT pkStaffID, FirstName, LastName, AccessLevel, IsSupervisor, IsCoordinator, Casual, Archive, ROW_NUMBER() OVER (ORDER BY '
        + @Order + ', pkStaffID) AS RowNum FROM tbl_VERSStaffMember ' + ISNULL(@ReqCriteria, '') + ') AS p WHERE RowNum > @First AND RowNum <= @Last ORDER BY RowNum'
    EXEC sp_executesql @sql, N'@First int, @Last int', @First = @First, @Last = @Last
END
GO

-- StaffAvailability.aspx.vb: a staff member's unavailable periods with their absence type
CREATE PROCEDURE dbo.sp_ShowUnavailableStaff
    @StaffID int
AS
SELECT a.pkAvailabilityID, a.UnavailableStart, a.UnavailableEnd, a.fkAbsenceType, t.AbsenceType
FROM tbl_VERSStaffMemberAvailability a LEFT OUTER JOIN tbl_VERSAbsenceType t ON t.pkAbsenceTypeID = a.fkAbsenceType
WHERE a.fkStaffID = @StaffID
ORDER BY a.UnavailableStart, a.pkAvailabilityID
GO

-- wsStaffMember.GetStaffMember: the current staff in name order
CREATE PROCEDURE dbo.sp_GetStaffMembers
AS
SELECT pkStaffID, fkContactID, EmployeeID, FirstName, LastName, AccessLevel, IsSupervisor, IsCoordinator, Casual, CashTrained, FTE
FROM tbl_VERSStaffMember WHERE Archive = 0
ORDER BY LastName, FirstName
GO

-- wsStaffMember.CheckCurrentLeaveCount: for each location the staff member works at, how many of its
-- current staff are unavailable at some time in the period, beside the location's MaxLeaveAllow
CREATE PROCEDURE dbo.sp_CurrentOnLeaveCount
    @StaffID int,
    @StartDateTime datetime,
    @EndDateTime datetime
AS
SELECT l.pkLocationID, l.LocationName, l.MaxLeaveAllow,
    (SELECT COUNT(DISTINCT a.fkStaffID) FROM tbl_VERSStaffMemberAvailability a
        INNER JOIN tbl_VERSLocationStaff o ON o.fkStaffID = a.fkStaffID
        INNER JOIN tbl_VERSStaffMember s ON s.pkStaffID = a.fkStaffID
        WHERE o.fkLocationID = l.pkLocationID AND s.Archive = 0
        AND a.UnavailableStart <= @EndDateTime AND a.UnavailableEnd >= @StartDateTime) AS OnLeaveCount
FROM tbl_VERSLocationStaff ls INNER JOIN tbl_VERSLocation l ON l.pkLocationID = ls.fkLocationID
WHERE ls.fkStaffID = @StaffID
ORDER BY l.LocationName
GO

-- wsStaffMember.GetAvailableStaff and Roster.aspx.vb: current staff of the roster's location who are
-- not on this shift of the roster day already, not unavailable and not rostered elsewhere between
-- @StartTime and @EndTime (no time given: not checked); whose name holds @FullName, whose Casual flag
-- is @Casual, and coordinators only for a coordinator shift. Home-location staff first.
CREATE PROCEDURE dbo.sp_GetAvailableStaffMembers
    @WeekNum int,
    @RosterID int,
    @ShiftID int,
    @WeekDay int,
    @FullName nvarchar(255) = '',
    @StartTime nvarchar(50) = '',
    @EndTime nvarchar(50) = '',
    @CoordinatorShift bit = 0,
    @Casual bit = 0
AS
BEGIN
    DECLARE @Start datetime, @End datetime
    IF ISNULL(@StartTime, '') <> '' AND ISNULL(@EndTime, '') <> ''
    BEGIN
        SET @Start = @StartTime
        SET @End = @EndTime
    END
    SELECT s.pkStaffID, s.FirstName, s.LastName, s.FirstName + ' ' + s.LastName AS FullName, s.EmployeeID, s.AccessLevel, s.IsCoordinator, s.Casual
    FROM tbl_VERSStaffMember s
    INNER JOIN tbl_VERSLocationStaff ls ON ls.fkStaffID = s.pkStaffID
    INNER JOIN tbl_VERSRoster r ON r.fkLocationID = ls.fkLocationID
    WHERE r.pkRosterID = @RosterID AND s.Archive = 0
    AND ISNULL(s.Casual, 0) = ISNULL(@Casual, 0)
    AND (ISNULL(@CoordinatorShift, 0) = 0 OR s.IsCoordinator = 1)
    AND (ISNULL(@FullName, '') = '' OR s.FirstName + ' ' + s.LastName LIKE '%' + @FullName + '%' OR s.LastName + ', ' + s.FirstName LIKE '%' + @FullName + '%')
    AND NOT EXISTS (SELECT 1 FROM tbl_VERSRosterShift rs WHERE rs.fkRosterID = @RosterID AND rs.WeekNum = @WeekNum
        AND rs.WeekDay = @WeekDay AND rs.fkShiftID = @ShiftID AND rs.fkStaffID = s.pkStaffID)
    AND (@Start IS NULL OR (NOT EXISTS (SELECT 1 FROM tbl_VERSStaffMemberAvailability a WHERE a.fkStaffID = s.pkStaffID
        AND a.UnavailableStart <= @End AND a.UnavailableEnd >= @Start)
        AND dbo.udf_StaffIsWorking(s.pkStaffID, @Start, @End) = 0))
    ORDER BY ls.IsDefault DESC, s.LastName, s.FirstName
END
GO

-- The rules the roster checks read (wsRosterValidation: sp_CheckRosterWeekendShifts,
-- sp_CheckStaffHoursCompleted, sp_CheckShiftAccessLevel), by pkRuleID: ManageRules may rename them
SET IDENTITY_INSERT dbo.tbl_VERSRules ON
INSERT INTO dbo.tbl_VERSRules (pkRuleID, RuleName, RuleValue) VALUES (1, 'Weekend shifts required per roster', '1')
INSERT INTO dbo.tbl_VERSRules (pkRuleID, RuleName, RuleValue) VALUES (2, 'Hours required per day at full time', '8')
INSERT INTO dbo.tbl_VERSRules (pkRuleID, RuleName, RuleValue) VALUES (3, 'Minimum access level on each shift', '1')
SET IDENTITY_INSERT dbo.tbl_VERSRules OFF
GO

-- Rosters: the roster list, the weekly roster's shifts, roster slots and the roster checks.

-- SystemRosters.aspx.vb: one page of rosters with their location, sorted by column @SortBy (1-5) in
-- @SortOrder (1 / -1); @ReqCriteria is the page's WHERE text; the count of all matches in @TotalRecords
CREATE PROCEDURE dbo.sp_Get_SystemRosters_By_Page
    @ReqCriteria nvarchar(1000) = '',
    @SortBy int = 1,
    @SortOrder int = 1,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int = 0 OUTPUT
AS
BEGIN
    DECLARE @From nvarchar(1200), @Order nvarchar(100), @sql nvarchar(4000)
    SET @From = ' FROM tbl_VERSRoster INNER JOIN tbl_VERSLocation ON tbl_VERSLocation.pkLocationID = tbl_VERSRoster.fkLocationID ' + ISNULL(@ReqCriteria, '')
    SET @sql = N'SELECT @Total = COUNT(*)' + @From
    EXEC sp_executesql @sql, N'@Total int OUTPUT', @Total = @TotalRecords OUTPUT
    IF @CurrentPage < 1 SET @CurrentPage = 1
    SET @Order = CASE @SortBy WHEN 2 THEN 'LocationName' WHEN 3 THEN 'RosterName' WHEN 4 THEN 'StartDate' WHEN 5 THEN 'EndDate' ELSE 'pkRosterID' END
        + CASE WHEN @SortOrder < 0 THEN ' DESC' ELSE ' ASC' END
    SET @sql = 'SELECT pkRosterID, LocationName, RosterName, StartDate, EndDate, Archive FROM (SELECT ROW_NUMBER() OVER (ORDER BY ' + @Order
        + ', pkRosterID) AS RowNum, pkRosterID, LocationName, RosterName, StartDate, EndDate, tbl_VERSRoster.Archive' + @From
        + ') AS p WHERE RowNum > ' + CAST((@CurrentPage - 1) * @PageSize AS nvarchar(10)) + ' AND RowNum <= ' + CAST(@CurrentPage * @PageSize AS nvarchar(10)) + ' ORDER BY RowNum'
    EXEC (@sql)
END
GO

-- Roster.aspx.vb: one row per current shift of the roster's location, in start-time order;
-- @ViewType 1 keeps the shifts that run on a weekday (1-5), 2 those that run on Saturday or Sunday
CREATE PROCEDURE dbo.sp_Get_ShiftTimes_ByDayView
    @RosterID int,
    @ViewType int = NULL
AS
SELECT ls.fkLocationID, ls.pkShiftID AS fkShiftID, ls.MinNoOfStaff, ls.MaxNoOfStaff, ls.StartTime, ls.EndTime, ls.IsCoordinatorShift,
    LTRIM(RIGHT(CONVERT(varchar(20), ls.StartTime, 100), 7)) + ' - ' + LTRIM(RIGHT(CONVERT(varchar(20), ls.EndTime, 100), 7)) AS ShiftTime
FROM tbl_VERSLocationShift ls INNER JOIN tbl_VERSRoster r ON r.fkLocationID = ls.fkLocationID
WHERE r.pkRosterID = @RosterID AND ls.IsCurrent = 1
AND (ISNULL(@ViewType, 0) NOT IN (1, 2) OR EXISTS (SELECT 1 FROM tbl_VERSDayShift ds WHERE ds.fkShiftID = ls.pkShiftID
    AND ((@ViewType = 1 AND ds.WeekDay <= 5) OR (@ViewType = 2 AND ds.WeekDay >= 6))))
ORDER BY ls.StartTime, ls.pkShiftID
GO

-- wsStaffMember.AddStaffToRosterShift: puts a staff member in a slot of a shift on one day of a
-- roster week, unless the shift already holds its maximum or this person (no row is then added)
CREATE PROCEDURE dbo.sp_AddNewRosterShift
    @RosterID int,
    @SlotNo int,
    @ShiftID int,
    @WeekNum int,
    @WeekDay int,
    @StaffID int
AS
INSERT INTO tbl_VERSRosterShift (fkRosterID, fkStaffID, fkShiftID, WeekNum, WeekDay, SlotNo)
SELECT @RosterID, @StaffID, @ShiftID, @WeekNum, @WeekDay, @SlotNo
FROM tbl_VERSLocationShift
WHERE pkShiftID = @ShiftID
AND ISNULL(MaxNoOfStaff, 0) > (SELECT COUNT(*) FROM tbl_VERSRosterShift WHERE fkRosterID = @RosterID AND fkShiftID = @ShiftID AND WeekNum = @WeekNum AND WeekDay = @WeekDay)
AND NOT EXISTS (SELECT 1 FROM tbl_VERSRosterShift WHERE fkRosterID = @RosterID AND fkShiftID = @ShiftID AND WeekNum = @WeekNum AND WeekDay = @WeekDay AND fkStaffID = @StaffID)
GO

-- wsStaffMember.DeleteStaffFromRosterShift: takes a staff member off a shift on one day of a roster week
CREATE PROCEDURE dbo.sp_DeleteRosterShift
    @RosterID int,
    @ShiftID int,
    @WeekNum int,
    @WeekDay int,
    @StaffID int
AS
DELETE FROM tbl_VERSRosterShift
WHERE fkRosterID = @RosterID AND fkShiftID = @ShiftID AND WeekNum = @WeekNum AND WeekDay = @WeekDay AND fkStaffID = @StaffID
GO

-- wsRosterValidation: part-time staff (FTE under 1) of the roster's location with fewer weekend
-- shifts (Saturday, Sunday) in the roster than rule 1 asks
CREATE PROCEDURE dbo.sp_CheckRosterWeekendShifts
    @RosterID int
AS
SELECT s.pkStaffID, s.FirstName, s.LastName
FROM tbl_VERSStaffMember s
INNER JOIN tbl_VERSLocationStaff ls ON ls.fkStaffID = s.pkStaffID
INNER JOIN tbl_VERSRoster r ON r.fkLocationID = ls.fkLocationID
WHERE r.pkRosterID = @RosterID AND s.Archive = 0 AND s.FTE < 1
AND (SELECT COUNT(*) FROM tbl_VERSRosterShift rs WHERE rs.fkRosterID = @RosterID AND rs.fkStaffID = s.pkStaffID AND rs.WeekDay >= 6)
    < (SELECT CAST(RuleValue AS int) FROM tbl_VERSRules WHERE pkRuleID = 1)
ORDER BY s.LastName, s.FirstName
GO

-- wsRosterValidation: staff rostered on that day of that roster week for fewer hours than rule 2
-- asks of full-time staff, in proportion to their FTE (none: full time)
CREATE PROCEDURE dbo.sp_CheckStaffHoursCompleted
    @RosterID int,
    @WeekNum int,
    @WeekDay int
AS
SELECT s.pkStaffID, s.FirstName, s.LastName
FROM tbl_VERSStaffMember s
WHERE s.pkStaffID IN (SELECT fkStaffID FROM tbl_VERSRosterShift WHERE fkRosterID = @RosterID AND WeekNum = @WeekNum AND WeekDay = @WeekDay)
AND (SELECT SUM(DATEDIFF(minute, ls.StartTime, ls.EndTime) + CASE WHEN ls.EndTime <= ls.StartTime THEN 1440 ELSE 0 END)
    FROM tbl_VERSRosterShift rs INNER JOIN tbl_VERSLocationShift ls ON ls.pkShiftID = rs.fkShiftID
    WHERE rs.fkRosterID = @RosterID AND rs.WeekNum = @WeekNum AND rs.WeekDay = @WeekDay AND rs.fkStaffID = s.pkStaffID)
    < (SELECT CAST(RuleValue AS float) * 60 FROM tbl_VERSRules WHERE pkRuleID = 2) * ISNULL(s.FTE, 1)
ORDER BY s.LastName, s.FirstName
GO

-- wsRosterValidation: the staff of each shift on a roster day that has nobody at the access level
-- rule 3 asks, with the shift, the week and the weekday
CREATE PROCEDURE dbo.sp_CheckShiftAccessLevel
    @RosterID int
AS
SELECT s.pkStaffID, s.FirstName, s.LastName,
    LTRIM(RIGHT(CONVERT(varchar(20), ls.StartTime, 100), 7)) + ' - ' + LTRIM(RIGHT(CONVERT(varchar(20), ls.EndTime, 100), 7)) AS ShiftTime,
    rs.WeekNum, rs.WeekDay, CAST(ru.RuleValue AS int) AS MinAccessLevel
FROM tbl_VERSRosterShift rs
INNER JOIN tbl_VERSStaffMember s ON s.pkStaffID = rs.fkStaffID
INNER JOIN tbl_VERSLocationShift ls ON ls.pkShiftID = rs.fkShiftID
INNER JOIN tbl_VERSRules ru ON ru.pkRuleID = 3
WHERE rs.fkRosterID = @RosterID
AND NOT EXISTS (SELECT 1 FROM tbl_VERSRosterShift rs2 INNER JOIN tbl_VERSStaffMember s2 ON s2.pkStaffID = rs2.fkStaffID
    WHERE rs2.fkRosterID = @RosterID AND rs2.fkShiftID = rs.fkShiftID AND rs2.WeekNum = rs.WeekNum AND rs2.WeekDay = rs.WeekDay
    AND s2.AccessLevel >= CAST(ru.RuleValue AS int))
ORDER BY rs.WeekNum, rs.WeekDay, ls.StartTime, s.LastName, s.FirstName
GO

-- One page of events (CalendarModule, events.aspx): @ReqCriteria is a WHERE fragment ('' or starting
-- with Where) over tbl_EventCalendar, tbl_EventCategory and tbl_EventPublish; sort numbers 1 EventID,
-- 2 EventTitle, 3 CategoryTitle, 4 EventStartDate, 5 EventEndDate, 6 EventPublish; @SortOrder -1 descends.
CREATE PROCEDURE dbo.sp_Get_Events_By_Page
    @ReqCriteria nvarchar(max), @SortBy int, @SortOrder int, @CurrentPage int, @PageSize int, @TotalRecords int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @From nvarchar(max), @Order nvarchar(100), @First int, @Sql nvarchar(max)
    SET @From = ' FROM tbl_EventCalendar LEFT OUTER JOIN tbl_EventCategory ON tbl_EventCategory.CategoryID = tbl_EventCalendar.CategoryID'
    SET @Order = 'tbl_EventCalendar.EventID'
    IF @SortBy = 2 SET @Order = 'tbl_EventCalendar.EventTitle'
    IF @SortBy = 3 SET @Order = 'tbl_EventCategory.CategoryTitle'
    IF @SortBy = 4 SET @Order = 'tbl_EventCalendar.EventStartDate'
    IF @SortBy = 5 SET @Order = 'tbl_EventCalendar.EventEndDate'
    IF @SortBy = 6 SET @Order = 'tbl_EventCalendar.EventPublish'
    IF @SortOrder = -1 SET @Order = @Order + ' DESC'
    SET @Order = @Order + ', tbl_EventCalendar.EventID'
    SET @From = @From + ' WHERE tbl_EventCalendar.EventID IN (SELECT tbl_EventCalendar.EventID' + @From
        + ' LEFT OUTER JOIN tbl_EventPublish ON tbl_EventPublish.EventID = tbl_EventCalendar.EventID ' + ISNULL(@ReqCriteria, '') + ')'
    IF @CurrentPage < 1 SET @CurrentPage = 1
    SET @First = (@CurrentPage - 1) * @PageSize
    SET @Sql = 'SELECT @Total = COUNT(*)' + @From
    EXEC sp_executesql @Sql, N'@Total int OUTPUT', @Total = @TotalRecords OUTPUT
    SET @Sql = 'SELECT EventID, EventTitle, CategoryTitle, EventStartDate, EventEndDate, EventPublish, EventFile1, UserName FROM (SELECT tbl_EventCalendar.EventID, tbl_EventCalendar.EventTitle, ISNULL(tbl_EventCategory.CategoryTitle, '''') AS CategoryTitle, tbl_EventCalendar.EventStartDate, tbl_EventCalendar.EventEndDate, tbl_EventCalendar.EventPublish, tbl_EventCalendar.EventFile1, tbl_EventCalendar.UserName, ROW_NUMBER() OVER (ORDER BY ' + @Order + ') AS RowNo'
        + @From + ') AS EventPage WHERE RowNo > ' + CAST(@First AS nvarchar(12)) + ' AND RowNo <= ' + CAST(@First + @PageSize AS nvarchar(12)) + ' ORDER BY RowNo'
    EXEC (@Sql)
END
GO
