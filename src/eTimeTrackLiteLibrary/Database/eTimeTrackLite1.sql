-- core: companies, departments, categories, employees, devices, shifts
CREATE TABLE Companies (
    CompanyId INTEGER PRIMARY KEY AUTOINCREMENT,
    CompanySName TEXT COLLATE NOCASE,
    CompanyAddress TEXT COLLATE NOCASE,
    CompanyIsVisible YESNO
);
CREATE TABLE Departments (
    DepartmentId INTEGER PRIMARY KEY AUTOINCREMENT,
    DepartmentSName TEXT COLLATE NOCASE
);
CREATE TABLE Categories (
    CategoryId INTEGER PRIMARY KEY AUTOINCREMENT,
    CategoryFName TEXT COLLATE NOCASE,
    CategorySName TEXT COLLATE NOCASE,
    ConsiderEarlyPunch YESNO,
    ConsiderFirstLastPunch YESNO,
    ConsiderLatePunch YESNO,
    DeductBreakHours YESNO,
    GraceTime INT,
    EarlyGoingGraceTime INT,
    HalfDayMins INT,
    AbsentDayMins INT,
    MinOT INT,
    MaxOT INT,
    OTFormula TEXT COLLATE NOCASE,
    CalculateHalfDay YESNO,
    CalculateAbsentDay YESNO,
    PCalculateHalfDay YESNO,
    PCalculateAbsentDay YESNO,
    PHalfDayMins INT,
    PAbsentDayMins INT,
    TransferHPintoCompOff YESNO,
    TransferWOPintoCompOff YESNO,
    ForMissedPunch YESNO,
    MarkWOandHAsAbsent YESNO,
    MarkWOandHAsPreDayAbsent YESNO,
    MarkWOandHAsBothDayAbsent YESNO,
    MarkHalfDayForLate YESNO,
    HalfDayLateByMins INT,
    MarkHalfDayForEarlyGoing YESNO,
    HalfDayEarlyGoingMins INT,
    MarkAsAbsentForLate YESNO,
    ContiousLateDay INT,
    AbsentDayType TEXT COLLATE NOCASE,
    WeeklyOff1 INT,
    WeeklyOff2 INT,
    SundayWeeklyOff YESNO,
    SaturdayWeeklyOff YESNO,
    WhichSaturday TEXT COLLATE NOCASE
);
CREATE TABLE Employees (
    EmployeeId INTEGER PRIMARY KEY AUTOINCREMENT,
    EmployeeName TEXT COLLATE NOCASE,
    EmployeeCode TEXT COLLATE NOCASE,
    EmployeeCodeInDevice TEXT COLLATE NOCASE,
    StringCode TEXT COLLATE NOCASE,
    NumericCode DOUBLE,
    Gender TEXT COLLATE NOCASE,
    CompanyId INT,
    DepartmentId INT,
    CategoryId INT,
    Designation TEXT COLLATE NOCASE,
    EmployementType TEXT COLLATE NOCASE,
    Status TEXT COLLATE NOCASE,
    DOJ DATETIME,
    DOR DATETIME,
    DOC DATETIME,
    DOB DATETIME,
    Location TEXT COLLATE NOCASE,
    Grade TEXT COLLATE NOCASE,
    Team TEXT COLLATE NOCASE,
    HolidayGroup INT,
    ShiftGroupId INT,
    ShiftRosterId INT,
    EmployeeDevicePassword TEXT COLLATE NOCASE,
    EmployeeRFIDNumber TEXT COLLATE NOCASE,
    EmployeeDeviceGroup TEXT COLLATE NOCASE,
    ContactNo TEXT COLLATE NOCASE,
    PermanentAddress TEXT COLLATE NOCASE,
    WorkPlace TEXT COLLATE NOCASE,
    ExtensionNo TEXT COLLATE NOCASE,
    RecordStatus INT
);
CREATE TABLE Devices (
    DeviceId INTEGER PRIMARY KEY AUTOINCREMENT,
    DeviceFName TEXT COLLATE NOCASE,
    DeviceSName TEXT COLLATE NOCASE,
    SerialNumber TEXT COLLATE NOCASE,
    DeviceDirection TEXT COLLATE NOCASE,
    ConnectionType TEXT COLLATE NOCASE,
    IpAddress TEXT COLLATE NOCASE,
    BaudRate TEXT COLLATE NOCASE,
    ComPort TEXT COLLATE NOCASE,
    CommKey TEXT COLLATE NOCASE,
    TransactionStamp TEXT COLLATE NOCASE,
    OpStamp TEXT COLLATE NOCASE,
    LastPing DATETIME,
    LastLogDownloadDate DATETIME DEFAULT '1900-01-01 00:00:00',
    DeviceType TEXT COLLATE NOCASE,
    DownLoadType INT,
    TimeZone TEXT COLLATE NOCASE,
    DeviceLocation TEXT COLLATE NOCASE,
    TimeOut TEXT COLLATE NOCASE,
    C1 TEXT COLLATE NOCASE
);
CREATE TABLE Shifts (
    ShiftId INTEGER PRIMARY KEY AUTOINCREMENT,
    ShiftFName TEXT COLLATE NOCASE,
    ShiftSName TEXT COLLATE NOCASE,
    ShiftType TEXT COLLATE NOCASE,
    BeginTime TEXT COLLATE NOCASE,
    EndTime TEXT COLLATE NOCASE,
    ShiftDuration INT,
    Break1 YESNO DEFAULT 0,
    Break1BeginTime TEXT COLLATE NOCASE,
    Break1EndTime TEXT COLLATE NOCASE,
    Break1Duration INT,
    Break2 YESNO DEFAULT 0,
    Break2BeginTime TEXT COLLATE NOCASE,
    Break2EndTime TEXT COLLATE NOCASE,
    Break2Duration INT,
    PunchBeginDuration INT,
    PunchEndDuration INT,
    IsGraceTimeApplicable YESNO DEFAULT 0,
    GraceTime TEXT COLLATE NOCASE,
    IsPartialDayApplicable YESNO DEFAULT 0,
    PartialDay TEXT COLLATE NOCASE,
    PartialDayBeginTime TEXT COLLATE NOCASE,
    PartialDayEndTime TEXT COLLATE NOCASE,
    RecordStatus INT DEFAULT 1
);
INSERT INTO Companies (CompanyId, CompanySName, CompanyAddress, CompanyIsVisible) VALUES (1, 'Default', '', -1);
INSERT INTO Departments (DepartmentId, DepartmentSName) VALUES (1, 'Default');
INSERT INTO Categories (CategoryId, CategoryFName, CategorySName, ConsiderEarlyPunch, ConsiderFirstLastPunch, ConsiderLatePunch, DeductBreakHours, GraceTime, EarlyGoingGraceTime, HalfDayMins, AbsentDayMins, MinOT, MaxOT, OTFormula, CalculateHalfDay, CalculateAbsentDay, PCalculateHalfDay, PCalculateAbsentDay, PHalfDayMins, PAbsentDayMins, TransferHPintoCompOff, TransferWOPintoCompOff, ForMissedPunch, MarkWOandHAsAbsent, MarkWOandHAsPreDayAbsent, MarkWOandHAsBothDayAbsent, MarkHalfDayForLate, HalfDayLateByMins, MarkHalfDayForEarlyGoing, HalfDayEarlyGoingMins, MarkAsAbsentForLate, ContiousLateDay, AbsentDayType, WeeklyOff1, WeeklyOff2, SundayWeeklyOff, SaturdayWeeklyOff, WhichSaturday)
    VALUES (1, 'Default', 'Default', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, '', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, '', 0, 6, -1, 0, '');
INSERT INTO Devices (DeviceId, DeviceFName, DeviceSName, SerialNumber, DeviceDirection, ConnectionType, IpAddress, BaudRate, ComPort, CommKey, TransactionStamp, OpStamp, LastPing, DeviceType, DownLoadType, TimeZone, DeviceLocation, TimeOut, C1)
    VALUES (1, 'Manual Entry', 'ME', '', 'inout', '', '', '', '', '0', '0', '0', '1900-01-01 00:00:00', 'Attendance', 0, '330', '', '', '');
INSERT INTO Devices (DeviceId, DeviceFName, DeviceSName, SerialNumber, DeviceDirection, ConnectionType, IpAddress, BaudRate, ComPort, CommKey, TransactionStamp, OpStamp, LastPing, DeviceType, DownLoadType, TimeZone, DeviceLocation, TimeOut, C1)
    VALUES (2, 'Outdoor Duty', 'OD', '', 'inout', '', '', '', '', '0', '0', '0', '1900-01-01 00:00:00', 'Attendance', 0, '330', '', '', '');
INSERT INTO Shifts (ShiftId, ShiftFName, ShiftSName, ShiftType, BeginTime, EndTime, ShiftDuration, Break1, Break1BeginTime, Break1EndTime, Break1Duration, Break2, Break2BeginTime, Break2EndTime, Break2Duration, PunchBeginDuration, PunchEndDuration, IsGraceTimeApplicable, GraceTime, IsPartialDayApplicable, PartialDay, PartialDayBeginTime, PartialDayEndTime, RecordStatus)
    VALUES (1, 'Weekly Off', 'WO', 'Shift', '00:00', '00:00', 0, 0, '', '', 0, 0, '', '', 0, 0, 0, 0, '', 0, '', '', '', 1);
INSERT INTO Shifts (ShiftId, ShiftFName, ShiftSName, ShiftType, BeginTime, EndTime, ShiftDuration, Break1, Break1BeginTime, Break1EndTime, Break1Duration, Break2, Break2BeginTime, Break2EndTime, Break2Duration, PunchBeginDuration, PunchEndDuration, IsGraceTimeApplicable, GraceTime, IsPartialDayApplicable, PartialDay, PartialDayBeginTime, PartialDayEndTime, RecordStatus)
    VALUES (2, 'General', 'GS', 'Shift', '09:00', '18:00', 540, 0, '', '', 0, 0, '', '', 0, 0, 0, 0, '', 0, '', '', '', 1);
INSERT INTO Shifts (ShiftId, ShiftFName, ShiftSName, ShiftType, BeginTime, EndTime, ShiftDuration, Break1, Break1BeginTime, Break1EndTime, Break1Duration, Break2, Break2BeginTime, Break2EndTime, Break2Duration, PunchBeginDuration, PunchEndDuration, IsGraceTimeApplicable, GraceTime, IsPartialDayApplicable, PartialDay, PartialDayBeginTime, PartialDayEndTime, RecordStatus)
    VALUES (3, 'Unknown', 'UN', 'Shift', '00:00', '00:00', 0, 0, '', '', 0, 0, '', '', 0, 0, 0, 0, '', 0, '', '', '', 1);
INSERT INTO Shifts (ShiftId, ShiftFName, ShiftSName, ShiftType, BeginTime, EndTime, ShiftDuration, Break1, Break1BeginTime, Break1EndTime, Break1Duration, Break2, Break2BeginTime, Break2EndTime, Break2Duration, PunchBeginDuration, PunchEndDuration, IsGraceTimeApplicable, GraceTime, IsPartialDayApplicable, PartialDay, PartialDayBeginTime, PartialDayEndTime, RecordStatus)
    VALUES (4, 'Reserved', 'RS', 'Shift', '00:00', '00:00', 0, 0, '', '', 0, 0, '', '', 0, 0, 0, 0, '', 0, '', '', '', 1);

-- settings and building locations
CREATE TABLE MasterSettings (
    IsFixedShift YESNO,
    IsAutoShift YESNO,
    PunchBeginDuration INT,
    MinDiffBetweenTwoPunch INT,
    AttendanceYearStartMonth INT,
    AttendanceYearStartDate INT
);
CREATE TABLE BuildingLocations (
    BuildingLocationId INTEGER PRIMARY KEY AUTOINCREMENT,
    BuildingLocationName TEXT COLLATE NOCASE,
    Type TEXT COLLATE NOCASE,
    ParentId TEXT COLLATE NOCASE,
    Description TEXT COLLATE NOCASE,
    RecordStatus INT
);
INSERT INTO MasterSettings (IsFixedShift, IsAutoShift, PunchBeginDuration, MinDiffBetweenTwoPunch, AttendanceYearStartMonth, AttendanceYearStartDate)
    VALUES (0, -1, 240, 1, 1, 1);

-- shifts, shift groups, calendars, rotations
CREATE TABLE ShiftGroups (
    ShiftGroupId INTEGER PRIMARY KEY AUTOINCREMENT,
    ShiftGroupFName TEXT COLLATE NOCASE,
    ShiftGroupSName TEXT COLLATE NOCASE
);
CREATE TABLE ShiftGroupShifts (
    ShiftGroupId INT,
    ShiftId INT
);
CREATE TABLE ShiftCalendarShifts (
    ShiftCalendarId INT,
    ShiftId INT,
    ShiftDate DATETIME
);
CREATE TABLE CompanyDepartmentShifts (
    CompanyId INT,
    DepartmentId INT,
    ShiftId INT,
    FromDate DATETIME,
    ToDate DATETIME
);
CREATE TABLE ShiftRotationMasters (
    ShiftRotationMasterId INTEGER PRIMARY KEY AUTOINCREMENT,
    ShiftRotationMasterName TEXT COLLATE NOCASE,
    ShiftRotationType TEXT COLLATE NOCASE,
    BeginDay DATETIME,
    EndDay DATETIME,
    Day1 TEXT COLLATE NOCASE,
    ShiftId1 INT,
    Day2 TEXT COLLATE NOCASE,
    ShiftId2 INT,
    Day3 TEXT COLLATE NOCASE,
    ShiftId3 INT,
    Day4 TEXT COLLATE NOCASE,
    ShiftId4 INT,
    Day5 TEXT COLLATE NOCASE,
    ShiftId5 INT,
    Day6 TEXT COLLATE NOCASE,
    ShiftId6 INT,
    Day7 TEXT COLLATE NOCASE,
    ShiftId7 INT,
    Day8 TEXT COLLATE NOCASE,
    ShiftId8 INT,
    Day9 TEXT COLLATE NOCASE,
    ShiftId9 INT,
    Day10 TEXT COLLATE NOCASE,
    ShiftId10 INT,
    Day11 TEXT COLLATE NOCASE,
    ShiftId11 INT,
    Day12 TEXT COLLATE NOCASE,
    ShiftId12 INT,
    Day13 TEXT COLLATE NOCASE,
    ShiftId13 INT,
    Day14 TEXT COLLATE NOCASE,
    ShiftId14 INT,
    Day15 TEXT COLLATE NOCASE,
    ShiftId15 INT,
    Day16 TEXT COLLATE NOCASE,
    ShiftId16 INT,
    Day17 TEXT COLLATE NOCASE,
    ShiftId17 INT,
    Day18 TEXT COLLATE NOCASE,
    ShiftId18 INT,
    Day19 TEXT COLLATE NOCASE,
    ShiftId19 INT,
    Day20 TEXT COLLATE NOCASE,
    ShiftId20 INT,
    Day21 TEXT COLLATE NOCASE,
    ShiftId21 INT,
    Day22 TEXT COLLATE NOCASE,
    ShiftId22 INT,
    Day23 TEXT COLLATE NOCASE,
    ShiftId23 INT,
    Day24 TEXT COLLATE NOCASE,
    ShiftId24 INT,
    Day25 TEXT COLLATE NOCASE,
    ShiftId25 INT,
    Day26 TEXT COLLATE NOCASE,
    ShiftId26 INT,
    Day27 TEXT COLLATE NOCASE,
    ShiftId27 INT,
    Day28 TEXT COLLATE NOCASE,
    ShiftId28 INT,
    Day29 TEXT COLLATE NOCASE,
    ShiftId29 INT,
    Day30 TEXT COLLATE NOCASE,
    ShiftId30 INT,
    Day31 TEXT COLLATE NOCASE,
    ShiftId31 INT,
    SundayWeeklyOff INT,
    SaturdayWeeklyOff INT,
    WeeklyOff1 TEXT COLLATE NOCASE,
    WeeklyOff2 TEXT COLLATE NOCASE,
    WhichSaturday TEXT COLLATE NOCASE,
    RecordStatus INT
);
CREATE TABLE ShiftRotationMasterShifts (
    ShiftRotationMasterShiftId INTEGER PRIMARY KEY AUTOINCREMENT,
    ShiftRotationMasterId INT,
    ShiftId INT,
    ShiftDate DATETIME
);
CREATE TABLE EmployeeShiftRosters (
    EmployeeShiftRosterId INTEGER PRIMARY KEY AUTOINCREMENT,
    ShiftRosterId INT,
    EmployeeId INT,
    RecordStatus INT
);
CREATE TABLE EmpShiftFromRosters (
    ShiftRosterId INT,
    EmployeeId INT,
    ShiftId INT,
    ShiftDate DATETIME
);

-- punches, manual entries, leave, extra hours, employee shifts, holidays
CREATE TABLE DeviceLogs (
    DeviceLogId INTEGER PRIMARY KEY AUTOINCREMENT,
    DownloadDate DATETIME,
    DeviceId INT,
    UserId TEXT COLLATE NOCASE NOT NULL,
    LogDate DATETIME NOT NULL,
    Direction TEXT COLLATE NOCASE,
    AttDirection TEXT COLLATE NOCASE,
    C1 TEXT COLLATE NOCASE,
    C2 TEXT COLLATE NOCASE,
    C3 TEXT COLLATE NOCASE,
    C4 TEXT COLLATE NOCASE,
    C5 TEXT COLLATE NOCASE,
    C6 TEXT COLLATE NOCASE,
    C7 TEXT COLLATE NOCASE,
    WorkCode TEXT COLLATE NOCASE
);
CREATE TABLE LeaveTypes (
    LeaveTypeId INTEGER PRIMARY KEY AUTOINCREMENT,
    LeaveTypeSName TEXT COLLATE NOCASE,
    Gender TEXT COLLATE NOCASE,
    YearlyLimit DOUBLE,
    IsAllowNegativeBalance YESNO
);
CREATE TABLE EmployeeLeaves (
    EmployeeId INT,
    LeaveTypeId INT,
    LeaveYear INT,
    LeaveLimit DOUBLE
);
CREATE TABLE LeaveEntries (
    LeaveEntryId INTEGER PRIMARY KEY AUTOINCREMENT,
    LeaveTypeId INT,
    LeaveStatus TEXT COLLATE NOCASE,
    EmployeeId INT,
    FromDate DATETIME,
    ToDate DATETIME,
    IsApproved YESNO,
    ApprovedBy TEXT COLLATE NOCASE,
    Remarks TEXT COLLATE NOCASE,
    LastModifiedBy TEXT COLLATE NOCASE
);
CREATE TABLE SpecialEntries (
    EmployeeId INT,
    FromDate DATETIME,
    ToDate DATETIME,
    SpecialType TEXT COLLATE NOCASE,
    SpecialEntryStatus TEXT COLLATE NOCASE,
    BeginTime TEXT COLLATE NOCASE,
    EndTime TEXT COLLATE NOCASE,
    BeginTime2 TEXT COLLATE NOCASE,
    EndTime2 TEXT COLLATE NOCASE,
    Duration DOUBLE,
    IsApproved YESNO,
    ApprovedBy TEXT COLLATE NOCASE,
    Remarks TEXT COLLATE NOCASE
);
CREATE TABLE ExtraHourshift (
    ExtraHourshiftId INTEGER PRIMARY KEY AUTOINCREMENT,
    EmployeeId INT,
    OnBehalfEmployeeId INT,
    MultiShiftdate DATETIME,
    Remarks TEXT COLLATE NOCASE,
    IsCompensated INT DEFAULT 0,
    CompensatedDate DATETIME
);
CREATE TABLE EmployeeShift (
    EmployeeShiftId INTEGER PRIMARY KEY AUTOINCREMENT,
    ShiftId INT,
    EmployeeId INT,
    FromDate DATETIME,
    ToDate DATETIME,
    ShiftType TEXT COLLATE NOCASE,
    LastModifiedBy TEXT COLLATE NOCASE
);
CREATE TABLE Holidays (
    HolidayId INTEGER PRIMARY KEY AUTOINCREMENT,
    HolidayName TEXT COLLATE NOCASE,
    CompanyId INT,
    HolidayDate DATETIME,
    Description TEXT COLLATE NOCASE,
    HolidayGroups TEXT COLLATE NOCASE
);

-- devices, device logs, users, biometrics, commands, parallel database
CREATE TABLE DevicesStatus (
    DeviceStatusId INTEGER PRIMARY KEY AUTOINCREMENT,
    DeviceId INT,
    DeviceStatus TEXT COLLATE NOCASE,
    LastDeviceStatusOn DATETIME
);
CREATE TABLE DeviceConnectivityLogs (
    StatusDateTime DATETIME,
    DeviceId INT,
    Status TEXT COLLATE NOCASE,
    ConnectedFrom TEXT COLLATE NOCASE
);
CREATE TABLE DeviceOperationLogs (
    DeviceOperationLogCode INT,
    DeviceOperationLogExecutedOn DATETIME,
    SerialNumber TEXT COLLATE NOCASE
);
CREATE TABLE DeviceErrorMessages (
    SerialNumber TEXT COLLATE NOCASE,
    ErrorMessage TEXT COLLATE NOCASE,
    LogStream TEXT COLLATE NOCASE,
    CreatedDate DATETIME
);
CREATE TABLE DeviceCommands (
    DeviceCommandId INTEGER PRIMARY KEY AUTOINCREMENT,
    Type TEXT COLLATE NOCASE,
    Title TEXT COLLATE NOCASE,
    DeviceCommand TEXT COLLATE NOCASE
);
CREATE TABLE PunchTimeDetails (
    tktno TEXT COLLATE NOCASE,
    hhmm DOUBLE,
    tmmm DOUBLE,
    hh_mm DOUBLE,
    flag TEXT COLLATE NOCASE,
    date DATETIME,
    sno INT,
    INOUT TEXT COLLATE NOCASE
);
CREATE TABLE EmployeesBio (
    EmployeeId INT,
    BioType TEXT COLLATE NOCASE,
    BioVersion TEXT COLLATE NOCASE,
    BioId INT,
    Bio TEXT COLLATE NOCASE
);
CREATE TABLE LogRecordFormat (
    Status TEXT COLLATE NOCASE,
    FileName TEXT COLLATE NOCASE,
    PrefixFileName TEXT COLLATE NOCASE,
    FileFormat TEXT COLLATE NOCASE,
    Separator TEXT COLLATE NOCASE,
    DataField1 TEXT COLLATE NOCASE,
    DataField2 TEXT COLLATE NOCASE,
    DataField3 TEXT COLLATE NOCASE,
    DataField4 TEXT COLLATE NOCASE,
    DataField5 TEXT COLLATE NOCASE,
    DataField6 TEXT COLLATE NOCASE,
    DataField7 TEXT COLLATE NOCASE,
    DataField8 TEXT COLLATE NOCASE,
    DataField9 TEXT COLLATE NOCASE,
    Format1 TEXT COLLATE NOCASE,
    Format2 TEXT COLLATE NOCASE,
    Format3 TEXT COLLATE NOCASE,
    Format4 TEXT COLLATE NOCASE,
    Format5 TEXT COLLATE NOCASE,
    Format6 TEXT COLLATE NOCASE,
    Format7 TEXT COLLATE NOCASE,
    Format8 TEXT COLLATE NOCASE,
    Format9 TEXT COLLATE NOCASE,
    Lbl1 TEXT COLLATE NOCASE,
    Lbl2 TEXT COLLATE NOCASE,
    InDir TEXT COLLATE NOCASE,
    OutDir TEXT COLLATE NOCASE,
    BreakIn TEXT COLLATE NOCASE,
    BreakOut TEXT COLLATE NOCASE,
    SqlStatus TEXT COLLATE NOCASE,
    MSAccessStatus TEXT COLLATE NOCASE,
    OracleStatus TEXT COLLATE NOCASE
);
CREATE TABLE ParallelDatabaseDetails (
    DatabaseName TEXT COLLATE NOCASE,
    DatabasePassword TEXT COLLATE NOCASE,
    DatabaseType TEXT COLLATE NOCASE,
    DatabaseUserName TEXT COLLATE NOCASE,
    Direction TEXT COLLATE NOCASE,
    EmployeeCode TEXT COLLATE NOCASE,
    LogDate TEXT COLLATE NOCASE,
    Port TEXT COLLATE NOCASE,
    ReservedField1 TEXT COLLATE NOCASE,
    ReservedField1Value TEXT COLLATE NOCASE,
    ReservedField2 TEXT COLLATE NOCASE,
    ReservedField2Value TEXT COLLATE NOCASE,
    Service TEXT COLLATE NOCASE,
    ServerName TEXT COLLATE NOCASE,
    TableName TEXT COLLATE NOCASE,
    WorkCode TEXT COLLATE NOCASE,
    LogTime TEXT COLLATE NOCASE DEFAULT '',
    LogDateTime TEXT COLLATE NOCASE DEFAULT '',
    LogTimeFormat TEXT COLLATE NOCASE DEFAULT '',
    LogDateTimeFormat TEXT COLLATE NOCASE DEFAULT '',
    LogDateFormat TEXT COLLATE NOCASE DEFAULT '',
    InValue TEXT COLLATE NOCASE DEFAULT '',
    OutValue TEXT COLLATE NOCASE DEFAULT '',
    IsReservedField1 YESNO,
    IsReservedField2 YESNO,
    IsParallelDatabaseDowload YESNO
);
CREATE TABLE ParallelAttLogExportDetails (
    IsParallelDatabaseDowload TEXT COLLATE NOCASE,
    DatabaseType TEXT COLLATE NOCASE,
    Service TEXT COLLATE NOCASE,
    Port TEXT COLLATE NOCASE,
    ServerName TEXT COLLATE NOCASE,
    DatabaseName TEXT COLLATE NOCASE,
    DatabaseUserName TEXT COLLATE NOCASE,
    DatabasePassword TEXT COLLATE NOCASE,
    TableName TEXT COLLATE NOCASE,
    DBPath TEXT COLLATE NOCASE,
    AttendanceDate TEXT COLLATE NOCASE,
    AttendanceDateFormat TEXT COLLATE NOCASE,
    EmployeeCode TEXT COLLATE NOCASE,
    Company TEXT COLLATE NOCASE,
    Category TEXT COLLATE NOCASE,
    Department TEXT COLLATE NOCASE,
    Designation TEXT COLLATE NOCASE,
    EmployementType TEXT COLLATE NOCASE,
    InDate TEXT COLLATE NOCASE,
    InDateFormat TEXT COLLATE NOCASE,
    InTime TEXT COLLATE NOCASE,
    InTimeFormat TEXT COLLATE NOCASE,
    InDevice TEXT COLLATE NOCASE,
    InLocation TEXT COLLATE NOCASE,
    OutDate TEXT COLLATE NOCASE,
    OutDateFormat TEXT COLLATE NOCASE,
    OutTime TEXT COLLATE NOCASE,
    OutTimeFormat TEXT COLLATE NOCASE,
    OutDevice TEXT COLLATE NOCASE,
    OutLocation TEXT COLLATE NOCASE,
    Status TEXT COLLATE NOCASE,
    StatusCode TEXT COLLATE NOCASE,
    Duration TEXT COLLATE NOCASE,
    LateBy TEXT COLLATE NOCASE,
    EarlyBy TEXT COLLATE NOCASE,
    OverTime TEXT COLLATE NOCASE,
    IsOnLeave TEXT COLLATE NOCASE,
    LeaveType TEXT COLLATE NOCASE,
    IsOnOD TEXT COLLATE NOCASE,
    ODDuration TEXT COLLATE NOCASE,
    PunchRecords TEXT COLLATE NOCASE,
    ShiftName TEXT COLLATE NOCASE,
    IsReservedField1 TEXT COLLATE NOCASE,
    IsReservedField2 TEXT COLLATE NOCASE,
    IsReservedField3 TEXT COLLATE NOCASE,
    ReservedField1 TEXT COLLATE NOCASE,
    ReservedField1Value TEXT COLLATE NOCASE,
    ReservedField2 TEXT COLLATE NOCASE,
    ReservedField2Value TEXT COLLATE NOCASE,
    ReservedField3 TEXT COLLATE NOCASE,
    ReservedField3Value TEXT COLLATE NOCASE
);
INSERT INTO ParallelAttLogExportDetails (IsParallelDatabaseDowload, DatabaseType, Service, Port, ServerName, DatabaseName, DatabaseUserName, DatabasePassword, TableName, DBPath, AttendanceDate, AttendanceDateFormat, EmployeeCode, Company, Category, Department, Designation, EmployementType, InDate, InDateFormat, InTime, InTimeFormat, InDevice, InLocation, OutDate, OutDateFormat, OutTime, OutTimeFormat, OutDevice, OutLocation, Status, StatusCode, Duration, LateBy, EarlyBy, OverTime, IsOnLeave, LeaveType, IsOnOD, ODDuration, PunchRecords, ShiftName, IsReservedField1, IsReservedField2, IsReservedField3, ReservedField1, ReservedField1Value, ReservedField2, ReservedField2Value, ReservedField3, ReservedField3Value)
    VALUES ('', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '', '');

-- attendance
CREATE TABLE AttendanceLogs (
    AttendanceLogId INTEGER PRIMARY KEY AUTOINCREMENT,
    AttendanceDate DATETIME,
    EmployeeId INT,
    ShiftId INT,
    InTime DATETIME,
    InDeviceId TEXT COLLATE NOCASE,
    OutTime DATETIME,
    OutDeviceId TEXT COLLATE NOCASE,
    Duration INT,
    LateBy INT,
    EarlyBy INT,
    IsOnLeave INT,
    LeaveTypeId INT,
    LeaveType TEXT COLLATE NOCASE,
    LeaveDuration DOUBLE,
    LeaveRemarks TEXT COLLATE NOCASE,
    PunchRecords TEXT COLLATE NOCASE,
    Status TEXT COLLATE NOCASE,
    StatusCode TEXT COLLATE NOCASE,
    P1Status TEXT COLLATE NOCASE,
    P2Status TEXT COLLATE NOCASE,
    P3Status TEXT COLLATE NOCASE,
    IsonSpecialOff INT,
    SpecialOffType TEXT COLLATE NOCASE,
    SpecialOffRemark TEXT COLLATE NOCASE,
    SpecialOffDuration DOUBLE,
    OverTime DOUBLE,
    OverTimeE INT,
    Holiday INT,
    WeeklyOff INT,
    Absent DOUBLE,
    Present DOUBLE,
    MissedOutPunch YESNO,
    Remarks TEXT COLLATE NOCASE
);

-- payroll
CREATE TABLE SalaryStructures (
    SalaryStructureId INTEGER PRIMARY KEY AUTOINCREMENT,
    EmployeeId INT,
    EffectiveDate DATETIME,
    Basic DOUBLE,
    HRA DOUBLE,
    DA DOUBLE,
    Conveyance DOUBLE,
    TDSApplicable YESNO,
    TDS DOUBLE,
    ESICApplicable YESNO,
    ESIC DOUBLE,
    ESICEmployerContribution DOUBLE,
    PFApplicable YESNO,
    PF DOUBLE,
    PFEmployerContribution DOUBLE,
    PTApplicable YESNO,
    PT DOUBLE,
    OTApplicable YESNO,
    OTPerHour DOUBLE,
    LOPApplicable YESNO,
    LOP DOUBLE,
    IsLOPFixed YESNO,
    IsPFFloating YESNO,
    IsESICFloating YESNO,
    IsPTFloating YESNO,
    BankName TEXT COLLATE NOCASE
);
CREATE TABLE SalaryStructureEarnings (
    SalaryStructureEarningId INTEGER PRIMARY KEY AUTOINCREMENT,
    SalaryStructureId INT,
    EarningType TEXT COLLATE NOCASE,
    Amount DOUBLE,
    Remarks TEXT COLLATE NOCASE,
    IsTaxable YESNO
);
CREATE TABLE SalaryStructureDeductions (
    SalaryStructureDeductionId INTEGER PRIMARY KEY AUTOINCREMENT,
    SalaryStructureId INT,
    DeductionType TEXT COLLATE NOCASE,
    Amount DOUBLE,
    Remarks TEXT COLLATE NOCASE,
    IsTaxable YESNO
);
CREATE TABLE PayslipRecords (
    PaySlipRecordId INTEGER PRIMARY KEY AUTOINCREMENT,
    EmployeeId INT,
    IsFreezed YESNO,
    PaySlipDate DATETIME,
    Basic DOUBLE,
    HRA DOUBLE,
    DA DOUBLE,
    Conveyance DOUBLE,
    TDS DOUBLE,
    PF DOUBLE,
    PFEmployerContribution DOUBLE,
    ESIC DOUBLE,
    ESICEmployerContribution DOUBLE,
    PT DOUBLE,
    OTHours TEXT COLLATE NOCASE,
    OTPerHour DOUBLE,
    TotalOT DOUBLE,
    AbsentDays DOUBLE,
    LWOPDays DOUBLE,
    LOPPerDay DOUBLE,
    TotalLOP DOUBLE
);
CREATE TABLE PaySlipEarnings (
    PaySlipEarningId INTEGER PRIMARY KEY AUTOINCREMENT,
    PaySlipRecordId INT,
    EarningType TEXT COLLATE NOCASE,
    Amount DOUBLE,
    Remarks TEXT COLLATE NOCASE,
    IsTaxable YESNO
);
CREATE TABLE PaySlipDeductions (
    PaySlipDeductionId INTEGER PRIMARY KEY AUTOINCREMENT,
    PaySlipRecordId INT,
    DeductionType TEXT COLLATE NOCASE,
    Amount DOUBLE,
    Remarks TEXT COLLATE NOCASE,
    IsTaxable YESNO
);
CREATE TABLE LoanDetails (
    LoanId INTEGER PRIMARY KEY AUTOINCREMENT,
    EmployeeId INT,
    LoanDate DATETIME,
    LoanType TEXT COLLATE NOCASE,
    LoanAmount DOUBLE,
    InterestRate DOUBLE,
    TotalAmount DOUBLE,
    IsSalaryAdvance YESNO,
    Remarks TEXT COLLATE NOCASE
);
CREATE TABLE LoanRepayments (
    LoanRepaymentId INTEGER PRIMARY KEY AUTOINCREMENT,
    LoanId INT,
    RepaymentMonth INT,
    RepaymentYear INT,
    TotalAmount DOUBLE,
    IsAutoDeduct YESNO,
    Remarks TEXT COLLATE NOCASE
);
CREATE TABLE Reimbursements (
    ReimbursementId INTEGER PRIMARY KEY AUTOINCREMENT,
    EmployeeId INT,
    ReimbursementDate DATETIME,
    ReimbursementReason TEXT COLLATE NOCASE,
    ReimbursementAmount DOUBLE,
    IsApproved YESNO,
    Remarks TEXT COLLATE NOCASE
);

-- canteen, vehicles, visitors
CREATE TABLE CanteenItems (
    CanteenItemId INTEGER PRIMARY KEY AUTOINCREMENT,
    CanteenItemName TEXT COLLATE NOCASE,
    CanteenItemCode TEXT COLLATE NOCASE,
    CanteenItemSName TEXT COLLATE NOCASE,
    EmployeeContribution DOUBLE,
    EmployerContribution DOUBLE
);
CREATE TABLE CanteenTimings (
    CanteenTimingId INTEGER PRIMARY KEY AUTOINCREMENT,
    CanteenTimingName TEXT COLLATE NOCASE,
    CanteenTimingCode TEXT COLLATE NOCASE,
    BeginTime TEXT COLLATE NOCASE,
    EndTime TEXT COLLATE NOCASE,
    DefaultItem TEXT COLLATE NOCASE
);
CREATE TABLE Vehicles (
    VehicleId INTEGER PRIMARY KEY AUTOINCREMENT,
    VehicleNumber TEXT COLLATE NOCASE,
    VehicleBrand TEXT COLLATE NOCASE,
    VehicleModel TEXT COLLATE NOCASE,
    VehicleEdition TEXT COLLATE NOCASE,
    VehicleOwnerName TEXT COLLATE NOCASE,
    VehicleOwnerPhoneNumber TEXT COLLATE NOCASE,
    VehicleType TEXT COLLATE NOCASE,
    RecordStatus INT
);
CREATE TABLE VehicleLogs (
    VehicleLogId INTEGER PRIMARY KEY AUTOINCREMENT,
    VehicleId INT,
    VehicleIntime DATETIME,
    VehicleOutTime DATETIME,
    PurposeOfEntry TEXT COLLATE NOCASE,
    GateNumber TEXT COLLATE NOCASE,
    MaterialCarriedInside TEXT COLLATE NOCASE,
    ConcernPerson INT,
    Status TEXT COLLATE NOCASE,
    BadgeValidity TEXT COLLATE NOCASE,
    BadgeRemarks TEXT COLLATE NOCASE
);
CREATE TABLE Visitors (
    VisitorId INTEGER PRIMARY KEY AUTOINCREMENT,
    VisitorName TEXT COLLATE NOCASE,
    VisitorCompany TEXT COLLATE NOCASE,
    VisitorDesignation TEXT COLLATE NOCASE,
    VisitorLocation TEXT COLLATE NOCASE,
    VisitorAddress TEXT COLLATE NOCASE,
    VisitorPhoneNo TEXT COLLATE NOCASE,
    VisitorMobileNo TEXT COLLATE NOCASE,
    VisitorEmail TEXT COLLATE NOCASE,
    VisitorType TEXT COLLATE NOCASE,
    VisitorRemarks TEXT COLLATE NOCASE,
    IsRegularVisitor YESNO,
    IsVIPVisitor YESNO,
    RecordStatus INT
);
CREATE TABLE VisitorLogs (
    VisitorLogId INTEGER PRIMARY KEY AUTOINCREMENT,
    VisitorId INT,
    EmployeeId INT,
    Purpose TEXT COLLATE NOCASE,
    VisitorIntime DATETIME,
    VisitorOutTime DATETIME,
    GateNo TEXT COLLATE NOCASE,
    IsAlone YESNO,
    VehicleType TEXT COLLATE NOCASE,
    VechileRegNo TEXT COLLATE NOCASE,
    VisitorLogRemarks TEXT COLLATE NOCASE,
    VisitorStatus TEXT COLLATE NOCASE,
    IdCard TEXT COLLATE NOCASE,
    NoofPeople TEXT COLLATE NOCASE,
    BadgeValidity TEXT COLLATE NOCASE,
    MaterialCarried TEXT COLLATE NOCASE,
    AccessCardId INT,
    FPtemplate TEXT COLLATE NOCASE
);
CREATE TABLE VisitorFingerPrints (
    VisitorFingerPrintId INTEGER PRIMARY KEY AUTOINCREMENT,
    VisitorId INT,
    FPTemplate1 TEXT COLLATE NOCASE,
    FPTemplate2 TEXT COLLATE NOCASE
);

-- access control
CREATE TABLE Controllers (
    ControllerId INTEGER PRIMARY KEY AUTOINCREMENT,
    ControllerName TEXT COLLATE NOCASE,
    Type TEXT COLLATE NOCASE,
    DoorCount INT,
    BuildingLocationId INT,
    IsTCTIP INT,
    IPAddress TEXT COLLATE NOCASE,
    PortNumber TEXT COLLATE NOCASE,
    BaudRate TEXT COLLATE NOCASE,
    SerialPortNumber TEXT COLLATE NOCASE,
    AntiPassback INT,
    AutoSynchronizeDeviceTime YESNO,
    SwitchTwoDoorway YESNO,
    Interlock INT,
    LastLogDownloadDate DATETIME,
    RecordStatus INT
);
CREATE TABLE ControllerDoors (
    ControllerDoorId INTEGER PRIMARY KEY AUTOINCREMENT,
    ControllerId INT,
    DoorName TEXT COLLATE NOCASE,
    DoorNumber INT,
    ValidTimeZoneId INT,
    NormalOpenTimeZoneId INT,
    LockDriveDuration INT,
    PunchInterval INT,
    SensorType TEXT COLLATE NOCASE,
    DoorStatusDelay INT,
    CloseAndReverseLock INT,
    VerifyMode TEXT COLLATE NOCASE,
    DuressPassword TEXT COLLATE NOCASE,
    EmergencyPassword TEXT COLLATE NOCASE,
    CurrentPanel INT,
    AllPanel INT,
    IsAttendance YESNO,
    RecordStatus INT
);
CREATE TABLE ControllerLogs (
    ControllerLogId INTEGER PRIMARY KEY AUTOINCREMENT,
    ControllerId INT,
    DownloadDate DATETIME,
    LogDate DATETIME,
    VerifyType TEXT COLLATE NOCASE,
    InOutState TEXT COLLATE NOCASE,
    UserId DOUBLE,
    EventType TEXT COLLATE NOCASE,
    RecordStatus INT
);
CREATE TABLE ControllerHolidays (
    HolidayId INTEGER PRIMARY KEY AUTOINCREMENT,
    HolidayName TEXT COLLATE NOCASE,
    HolidayType TEXT COLLATE NOCASE,
    HolidayTypeId INT,
    HolidayDate DATETIME,
    IsAnnualCycle INT,
    RecordStatus INT
);
CREATE TABLE TimeZones (
    TimeZoneId INTEGER PRIMARY KEY AUTOINCREMENT,
    TimeZoneName TEXT COLLATE NOCASE,
    Description TEXT COLLATE NOCASE,
    SundayTiming TEXT COLLATE NOCASE,
    MondayTiming TEXT COLLATE NOCASE,
    TuesdayTiming TEXT COLLATE NOCASE,
    WednesdayTiming TEXT COLLATE NOCASE,
    ThursdayTiming TEXT COLLATE NOCASE,
    FridayTiming TEXT COLLATE NOCASE,
    SaturdayTiming TEXT COLLATE NOCASE,
    HolidayType1Timing TEXT COLLATE NOCASE,
    HolidayType2Timing TEXT COLLATE NOCASE,
    HolidayType3Timing TEXT COLLATE NOCASE,
    RecordStatus INT
);
CREATE TABLE AccessGroups (
    AccessGroupId INTEGER PRIMARY KEY AUTOINCREMENT,
    AccessGroupName TEXT COLLATE NOCASE,
    TimeZoneId INT,
    RecordStatus INT
);
CREATE TABLE AccessGroupDoors (
    AccessGroupId INT,
    ControllerId INT,
    DoorId INT,
    RecordStatus INT
);
CREATE TABLE AccessGroupMembers (
    AccessGroupId INT,
    EmployeeId INT,
    RecordStatus INT
);
CREATE TABLE LinkageSettings (
    LinkageSettingName TEXT COLLATE NOCASE,
    ControllerId INT,
    RecordStatus INT
);
CREATE TABLE MultiCardCombinations (
    MultiCardCombinationId INTEGER PRIMARY KEY AUTOINCREMENT,
    MultiCardCombinationName TEXT COLLATE NOCASE,
    ControllerId INT,
    DoorId INT,
    Group1 INT,
    Group2 INT,
    Group3 INT,
    Group4 INT,
    Group5 INT,
    RecordStatus INT
);
CREATE TABLE MultiGroups (
    MultiGroupId INTEGER PRIMARY KEY AUTOINCREMENT,
    MultiGroupName TEXT COLLATE NOCASE,
    Description TEXT COLLATE NOCASE,
    RecordStatus INT
);
CREATE TABLE MultiGroupMembers (
    MultiGroupMemberId INTEGER PRIMARY KEY AUTOINCREMENT,
    MultiGroupId INT,
    EmployeeId INT,
    RecordStatus INT
);
INSERT INTO TimeZones (TimeZoneId, TimeZoneName, Description, SundayTiming, MondayTiming, TuesdayTiming, WednesdayTiming, ThursdayTiming, FridayTiming, SaturdayTiming, HolidayType1Timing, HolidayType2Timing, HolidayType3Timing, RecordStatus)
    VALUES (1, 'Default', '', '', '', '', '', '', '', '', '', '', '', 1);

-- mail
CREATE TABLE MailDetails (
    email TEXT COLLATE NOCASE,
    SMTPHost TEXT COLLATE NOCASE,
    Port TEXT COLLATE NOCASE,
    EnableSSL YESNO,
    SMTPUserName TEXT COLLATE NOCASE,
    SMTPPassword TEXT COLLATE NOCASE
);
INSERT INTO MailDetails (email, SMTPHost, Port, EnableSSL, SMTPUserName, SMTPPassword)
    VALUES ('', '', '25', 0, '', '');

-- reports
CREATE TABLE ReportCustom (
    ReportName TEXT COLLATE NOCASE,
    ReportFieldDisplayName TEXT COLLATE NOCASE,
    ReportFieldValueName TEXT COLLATE NOCASE,
    FieldOrder INT
);
