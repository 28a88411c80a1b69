-- The card system's database (Card3500) in its plainest form. The SQL Server stand-in (stubs/SqlServer) creates a
-- missing Card3500 database from this file; batches are separated by GO lines.
CREATE TABLE UserList (UserID int IDENTITY(1,1) PRIMARY KEY, UserName nvarchar(50), UserPassword nvarchar(50));
CREATE TABLE SystemInfo (SystemKey nvarchar(50) PRIMARY KEY, SystemValue nvarchar(200));
CREATE TABLE Corporation (CorName nvarchar(100));
CREATE TABLE CardList (CardID int IDENTITY(1,1) PRIMARY KEY, CardNo nvarchar(30), PersonnelID int);
INSERT INTO UserList (UserName, UserPassword) VALUES ('admin', '1234');

-- 001 conversion tables (FrmDB copies them from the Access database; keys marked IDENTITY are reassigned there)
CREATE TABLE UserLog (UserID int);
CREATE TABLE Department (DeptID int IDENTITY(1,1) PRIMARY KEY, ParentID int, DeptName nvarchar(50));
CREATE TABLE PicImage (PictureID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE Personnel (PersonnelID int IDENTITY(1,1) PRIMARY KEY, DepartmentID int, PImage int, PName nvarchar(50));
CREATE TABLE PersonnelExtend (PersonnelID int, IDCode nvarchar(30));
CREATE TABLE UserDept (UserID int, DeptID int);
CREATE TABLE NationType (TypeName nvarchar(50));
CREATE TABLE JobType (TypeName nvarchar(50));
CREATE TABLE CountryType (TypeName nvarchar(50));
CREATE TABLE NativePlaceType (TypeName nvarchar(50));
CREATE TABLE IdentityCardType (TypeName nvarchar(50));
CREATE TABLE StudyType (TypeName nvarchar(50));
CREATE TABLE DegreeType (TypeName nvarchar(50));
CREATE TABLE TechnicalType (TypeName nvarchar(50));
CREATE TABLE FaithType (TypeName nvarchar(50));
CREATE TABLE FingerprintUser (PersonnelID int);
CREATE TABLE FingerprintInfo (Remark nvarchar(50));
CREATE TABLE Location (LctnID int IDENTITY(1,1) PRIMARY KEY, ParentID int, LctnName nvarchar(50));
CREATE TABLE Equipment (EquptID int IDENTITY(1,1) PRIMARY KEY, LctnID int, EquptName nvarchar(50));
CREATE TABLE EmplOfEqupt (EmplOfEquptID int IDENTITY(1,1) PRIMARY KEY, PersonnelID int, EquptID int);
CREATE TABLE UserDoor (UserID int, EquptID int);
CREATE TABLE UserLctn (UserID int, LctnID int);
CREATE TABLE TimePiece (Remark nvarchar(50));
CREATE TABLE PasswordList (EquptID int);
CREATE TABLE Holiday (Remark nvarchar(50));
CREATE TABLE VideoChunnel (EquptID int);
CREATE TABLE DeleteCardList (EquptID int);
CREATE TABLE DoorReaderList (EquptID int);
CREATE TABLE MuchCardGroup (EquptID int, PersonnelID int);
CREATE TABLE MuchCardGroupEx (EquptID int, PersonnelID int);
CREATE TABLE MapWatch (MapID int IDENTITY(1,1) PRIMARY KEY, MapImage int);
CREATE TABLE MapWatchEqupt (EquptID int, MapID int);
CREATE TABLE LEDChunnel (LEDChunnelID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE LEDChunnelEqupt (EquptID int, LEDChunnelID int);
CREATE TABLE LEDLeaf (LEDChunnelID int);
CREATE TABLE LEDLeafRow (LEDChunnelID int);
CREATE TABLE LEDSubordinate (LEDSubID int IDENTITY(1,1) PRIMARY KEY, LEDChunnelID int);
CREATE TABLE AreaList (AreaID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE AreaListOfDoor (EquptID int, AreaID int);
CREATE TABLE AreaListOfEmpl (AreaID int, PersonnelID int, EntryDoorID int, LeaveDoorID int);
CREATE TABLE MultiVerify (VerifyID int IDENTITY(1,1) PRIMARY KEY, DoorID int, ExtendDoor int);
CREATE TABLE Multi_GroupEmpl (GroupEmplID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE Multi_GroupAdmin (GroupAdminID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE MultiVerify_GroupEmpl (VerifyID int, GroupEmplID int);
CREATE TABLE Multi_GroupEmplList (GroupEmplID int, PersonnelID int);
CREATE TABLE MultiVerify_GroupAdmin (VerifyID int, GroupAdminID int);
CREATE TABLE Multi_GroupAdminList (GroupAdminID int, PersonnelID int);
CREATE TABLE AreaCheckInOut (AreaID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE AreaLockInteraction (AreaID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE AreaCheckInOutDoorList (AreaID int, EquptID int);
CREATE TABLE AreaLockInteractionDoorList (AreaID int, EquptID int);
CREATE TABLE RecordAVIList (AVIID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE RecordImage (RecordImageID int IDENTITY(1,1) PRIMARY KEY, AVIID int);
CREATE TABLE CardRecord (CardRecordID int IDENTITY(1,1) PRIMARY KEY, EquptID int, PictureID int, PersonnelID int, CardNo nvarchar(30), DataTime datetime, CodeIndex int);
CREATE TABLE WorkEquptList (EquptID int);
CREATE TABLE WorkRule (Remark nvarchar(50));
CREATE TABLE WorkDefine (Remark nvarchar(50));
CREATE TABLE WorkTimeGroup (WorkTimeGroupID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE WorkPeriod (WorkTimeGroupID int);
CREATE TABLE WorkSheet (SheetID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE WorkSheet_List (SheetID int, WorkTimeGroupID int);
CREATE TABLE WorkEmployee (SheetID int, PersonnelID int);
CREATE TABLE WorkList (PersonnelID int);
CREATE TABLE WorkLeaveType (LeaveTypeID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE WorkLeaveRecord (PersonnelID int, LeaveTypeID int);
CREATE TABLE WorkEgressionRecord (PersonnelID int);
CREATE TABLE WorkOvertimeRecord (PersonnelID int);
CREATE TABLE WorkChanageListRecord (PersonnelID int);
CREATE TABLE WorkAddRecord (PersonnelID int, WorkTimeGroupID int);
CREATE TABLE WorkDayRecord (PersonnelID int, WorkTimeGroupID int);
CREATE TABLE WorkMonthRecord (PersonnelID int);
CREATE TABLE ConferenceRoom (RoomID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE ConferenceList (CfID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE ConferenceEqupt (EquptID int, RoomID int);
CREATE TABLE ConferenceEmpl (CfID int, EmplID int, EquptID int);
CREATE TABLE PatrolEqupt (EquptID int);
CREATE TABLE PatrolRoute (RouteID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE PatrolRouteEqupt (EquptID int, RouteID int);
CREATE TABLE PatrolEmplGroup (GroupID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE PatrolEmpl (GroupID int, PersonnelID int);
CREATE TABLE PatrolProject (ProjectID int IDENTITY(1,1) PRIMARY KEY, ProjectGroupID int);
CREATE TABLE PatrolProjectRoute (ProjectID int, RouteID int);
CREATE TABLE PatrolAddRecord (PersonnelID int, EquptID int, UserID int);
CREATE TABLE PatrolMap (MapID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE PatrolMapEqupt (MapID int, EquptID int);
CREATE TABLE ElevatorGroup (ElevatorGroupID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE EmplOfElevators_IC (PersonnelID int, ElevatorGroupID int);
CREATE TABLE OfflineGroupList (Remark nvarchar(50));
CREATE TABLE Elevators (ElevatorID int IDENTITY(1,1) PRIMARY KEY, LctnID int, ElevatorGroupID int);
CREATE TABLE ElevatorPorts (ElevatorID int);
CREATE TABLE EmplOfElevators (ElevatorID int, PersonnelID int);
CREATE TABLE ElevatorPassword (ElevatorID int);
CREATE TABLE DelCardOnElevator (ElevatorID int);
CREATE TABLE ElevatorRecord (PersonnelID int, ElevatorID int);
CREATE TABLE EleInterface (EquptID int IDENTITY(1,1) PRIMARY KEY, ProtocolID int, MasterEquptID int);
CREATE TABLE EleIntercomProtocol (ProtocolID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE EleIntercomProtocolCustom (ProtocolID int);
CREATE TABLE EleInterfaceDoor (EquptID int, EleID int);
CREATE TABLE EmplICCardInfo (PersonnelID int, LctnID int);
CREATE TABLE EmplOfEqupt_IC (PersonnelID int, EquptID int);
CREATE TABLE EmplOfLctn_IC (PersonnelID int, LctnID int);
CREATE TABLE OfflineAddrTable (Remark nvarchar(50));
CREATE TABLE Equipment_FP (EquptID int IDENTITY(1,1) PRIMARY KEY);
CREATE TABLE FPEmpl (PersonnelID int);
CREATE TABLE FPRegList (Remark nvarchar(50));
CREATE TABLE FPList (Remark nvarchar(50));
CREATE TABLE FPUpload (EquptID int);
INSERT INTO Department (ParentID, DeptName) VALUES (0, '公司');
INSERT INTO Location (ParentID, LctnName) VALUES (0, '区域');

-- 008 (VALROLIO uploader): SearchCardTable gives #SearchCardTable its shape; CardRecord_VALROLIO holds each card
-- record's upload status (0 waiting, 1 uploaded). The two procedures are the stand-in's own, kept as the SQL Server
-- stand-in keeps procedures (table __procedures: name, parameter list, T-SQL body), so SQLite reads this file too.
-- pr_CheckAutoUpload_VALROLIO registers new card records as waiting, then returns the waiting count and the waiting
-- records of people with an ID code (OLE Automation date, CardRecordID, idcode); the other marks the records listed
-- in the caller's #SearchCardTable uploaded and drops that table.
CREATE TABLE SearchCardTable (SearchCard bigint);
CREATE TABLE CardRecord_VALROLIO (CardRecordID bigint PRIMARY KEY, UploadStatus int);
CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT);
INSERT INTO __procedures (name, params, body) VALUES ('pr_CheckAutoUpload_VALROLIO', '',
 'INSERT INTO CardRecord_VALROLIO (CardRecordID, UploadStatus) SELECT CardRecordID, 0 FROM CardRecord WHERE CardRecordID NOT IN (SELECT CardRecordID FROM CardRecord_VALROLIO);
  SELECT COUNT(*) FROM CardRecord_VALROLIO s INNER JOIN CardRecord r ON r.CardRecordID = s.CardRecordID INNER JOIN PersonnelExtend e ON e.PersonnelID = r.PersonnelID WHERE s.UploadStatus = 0 AND e.IDCode IS NOT NULL;
  SELECT julianday(r.DataTime) - 2415018.5, s.CardRecordID, e.IDCode FROM CardRecord_VALROLIO s INNER JOIN CardRecord r ON r.CardRecordID = s.CardRecordID INNER JOIN PersonnelExtend e ON e.PersonnelID = r.PersonnelID WHERE s.UploadStatus = 0 AND e.IDCode IS NOT NULL ORDER BY s.CardRecordID;');
INSERT INTO __procedures (name, params, body) VALUES ('pr_CheckAutoUpload_VALROLIO_UpdateCardRecordStatus', '',
 'UPDATE CardRecord_VALROLIO SET UploadStatus = 1 WHERE CardRecordID IN (SELECT SearchCard FROM #SearchCardTable);
  DROP TABLE #SearchCardTable;');
