-- Rows of 001's sample Access database (stands in for an Access .mdb of the card system), put after the tables of
-- Database/Card3500.sql by sample.sh: departments and locations with parent/child references, users, personnel,
-- cards, a door and its records. Access keys differ from the new keys SQL Server will give them.
DELETE FROM UserList; DELETE FROM Department; DELETE FROM Location;
INSERT INTO UserList (UserID, UserName, UserPassword) VALUES (1, 'admin', '1234'), (4, 'operator', '456');
INSERT INTO UserLog (UserID) VALUES (4);
INSERT INTO SystemInfo (SystemKey, SystemValue) VALUES ('CompanyName', '示例公司');
INSERT INTO Corporation (CorName) VALUES ('示例公司');
INSERT INTO Department (DeptID, ParentID, DeptName) VALUES (1, 0, '公司'), (5, 1, '工程部'), (9, 5, '工程一组');
INSERT INTO UserDept (UserID, DeptID) VALUES (4, 9);
INSERT INTO PicImage (PictureID) VALUES (3);
INSERT INTO Personnel (PersonnelID, DepartmentID, PImage, PName) VALUES (10, 9, 3, '张三'), (11, 5, 0, '李四');
INSERT INTO CardList (CardID, CardNo, PersonnelID) VALUES (1, '00012345', 10), (2, '00012346', 11);
INSERT INTO Location (LctnID, ParentID, LctnName) VALUES (1, 0, '区域'), (6, 1, '一楼');
INSERT INTO Equipment (EquptID, LctnID, EquptName) VALUES (20, 6, '大门');
INSERT INTO EmplOfEqupt (EmplOfEquptID, PersonnelID, EquptID) VALUES (1, 10, 20), (2, 11, 20);
INSERT INTO UserDoor (UserID, EquptID) VALUES (4, 20);
INSERT INTO CardRecord (CardRecordID, EquptID, PictureID, PersonnelID, CardNo) VALUES (1, 20, 0, 10, '00012345'), (2, 20, 0, 11, '00012346');
