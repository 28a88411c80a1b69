-- 008's sample rows (T-SQL, sent through the SQL Server stand-in onto a fresh Card3500 by stubs/start.sh 008 and by
-- 008's tests): the corporation, the database version as the card system stores it (a 0 byte, then the digits),
-- a project code without a key, two people with ID codes and three card records waiting for upload.
INSERT INTO Corporation (CorName) VALUES (N'示例公司');
INSERT INTO SystemInfo (SystemKey, SystemValue) VALUES ('DataBaseVer', 0x003230313730);
INSERT INTO SystemInfo (SystemKey, SystemValue) VALUES ('VALROLIO_ProjectCode', 'P0001');
INSERT INTO Personnel (DepartmentID, PImage, PName) VALUES (1, 0, N'张三'), (1, 0, N'李四');
INSERT INTO PersonnelExtend (PersonnelID, IDCode) VALUES (1, '110101199001011234'), (2, '110101199202022345');
INSERT INTO CardRecord (EquptID, PictureID, PersonnelID, CardNo, DataTime) VALUES
 (0, 0, 1, '00012345', '2024-05-01 08:00:00'), (0, 0, 2, '00012346', '2024-05-01 08:05:00'), (0, 0, 1, '00012345', '2024-05-01 17:30:00');
