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
