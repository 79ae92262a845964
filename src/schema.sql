-- The tables of SmsDb that WAUpload reads and writes; it runs on SQL Server and on SQLite.
CREATE TABLE userdetail (userid VARCHAR(50) PRIMARY KEY, Sendtype VARCHAR(1), waurl VARCHAR(500), WINSID VARCHAR(100), WATokenNo VARCHAR(100));
CREATE TABLE SENDSMS (userid VARCHAR(50), senddate DATE, simno VARCHAR(10), CREDIT VARCHAR(10), MobileNo VARCHAR(20), MsgDet NTEXT, delstatus INT);
