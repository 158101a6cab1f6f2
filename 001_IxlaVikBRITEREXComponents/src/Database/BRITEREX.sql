-- The BRITEREX database: every table and column that 001, 002 and 004 read or write, typed as
-- the code binds its parameters, and the seed data of an empty database. The build strips the
-- GO lines and feeds the rest to sqlite3 to make BRITEREXEmpty.mdb.
-- IDs are INTEGER PRIMARY KEY (autoincrementing; SELECT @@IDENTITY reads them back); text
-- compares without regard to case, as in Jet.
CREATE TABLE Users (USR_ID INTEGER PRIMARY KEY, USR_Name nvarchar(255) COLLATE NOCASE, USR_Password nvarchar(255) COLLATE NOCASE, USR_FullName nvarchar(255) COLLATE NOCASE, USR_Rights int, USR_Email nvarchar(255) COLLATE NOCASE, USR_DateLastUpdated datetime, USR_CreationDate datetime);
GO
CREATE TABLE Folders (FLD_ID INTEGER PRIMARY KEY, FLD_Name nvarchar(255) COLLATE NOCASE, FLD_Description nvarchar(255) COLLATE NOCASE, FLD_ParentID int, FLD_Type int, FLD_Options int, FLD_DateLastUpdate datetime, FLD_Protected int);
GO
CREATE TABLE Categories (CAT_ID INTEGER PRIMARY KEY, CAT_Name nvarchar(255) COLLATE NOCASE, CAT_Color bigint, CAT_DateLastUpdate datetime);
GO
CREATE TABLE ColorCodings (COL_ID INTEGER PRIMARY KEY, COL_Name nvarchar(255) COLLATE NOCASE, COL_Color bigint, COL_DateLastUpdate datetime);
GO
CREATE TABLE Contacts (CNT_ID INTEGER PRIMARY KEY, CNT_FolderID bigint, CNT_CategoryID bigint, CNT_LastName nvarchar(255) COLLATE NOCASE, CNT_FirstName nvarchar(255) COLLATE NOCASE, CNT_MI nvarchar(255) COLLATE NOCASE, CNT_Suffix nvarchar(255) COLLATE NOCASE, CNT_Dear nvarchar(255) COLLATE NOCASE,
 CNT_Address nvarchar(255) COLLATE NOCASE, CNT_City nvarchar(255) COLLATE NOCASE, CNT_State nvarchar(255) COLLATE NOCASE, CNT_Country nvarchar(255) COLLATE NOCASE, CNT_PostalCode nvarchar(255) COLLATE NOCASE, CNT_Region nvarchar(255) COLLATE NOCASE,
 CNT_Phone nvarchar(255) COLLATE NOCASE, CNT_MobilePhone nvarchar(255) COLLATE NOCASE, CNT_Email nvarchar(255) COLLATE NOCASE, CNT_URL nvarchar(255) COLLATE NOCASE, CNT_JobTitle nvarchar(255) COLLATE NOCASE, CNT_BirthDate datetime, CNT_Anniversary datetime,
 CNT_Company nvarchar(255) COLLATE NOCASE, CNT_WorkAddress nvarchar(255) COLLATE NOCASE, CNT_WorkCity nvarchar(255) COLLATE NOCASE, CNT_WorkState nvarchar(255) COLLATE NOCASE, CNT_WorkCountry nvarchar(255) COLLATE NOCASE, CNT_WorkPostalCode nvarchar(255) COLLATE NOCASE,
 CNT_WorkRegion nvarchar(255) COLLATE NOCASE, CNT_WorkPhone nvarchar(255) COLLATE NOCASE, CNT_WorkExtension nvarchar(255) COLLATE NOCASE, CNT_WorkFax nvarchar(255) COLLATE NOCASE, CNT_WorkEmail nvarchar(255) COLLATE NOCASE, CNT_WorkURL nvarchar(255) COLLATE NOCASE,
 CNT_WorkDepartment nvarchar(255) COLLATE NOCASE, CNT_WorkOffice nvarchar(255) COLLATE NOCASE, CNT_Profession nvarchar(255) COLLATE NOCASE, CNT_AssistantName nvarchar(255) COLLATE NOCASE, CNT_LastMeetingDate datetime, CNT_ReferredBy nvarchar(255) COLLATE NOCASE,
 CNT_Notes ntext COLLATE NOCASE, CNT_CustomField1 ntext COLLATE NOCASE, CNT_CustomField2 ntext COLLATE NOCASE, CNT_DateLastUpdate datetime, CNT_DefaultPhone bigint, CNT_Image1 image, CNT_Image2 image, CNT_ContactListID bigint, CNT_ColorCodingID bigint);
GO
CREATE TABLE lstContactLists (CL_ID INTEGER PRIMARY KEY, CL_Name nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE ContactListsMap (CLM_ContactListID bigint, CLM_ContactID bigint);
GO
-- Written by position (CContactLinks.LinkContact): the column order matters.
CREATE TABLE ContactItemMap (CNT_ID bigint, ItemType bigint, ItemId bigint, filename nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE PhoneLogs (PL_ID INTEGER PRIMARY KEY, PL_ContactID bigint, PL_PhoneNumber nvarchar(255) COLLATE NOCASE, PL_RecordDate datetime, PL_Subject nvarchar(255) COLLATE NOCASE, PL_Notes nvarchar(255) COLLATE NOCASE, PL_Direction int, PL_DateLastUpdate datetime);
GO
CREATE TABLE Notifications (NTF_ID INTEGER PRIMARY KEY, NTF_Subject nvarchar(255) COLLATE NOCASE, NTF_Message ntext COLLATE NOCASE, NTF_Email nvarchar(255) COLLATE NOCASE, NTF_CC nvarchar(255) COLLATE NOCASE, NTF_BCC nvarchar(255) COLLATE NOCASE, NTF_Type int, NTF_SendingDate datetime, NTF_Status int);
GO
CREATE TABLE Recurrences (REC_ID INTEGER PRIMARY KEY, REC_Type smallint, REC_EndDate datetime, REC_OccurencesNo bigint, REC_Options1 bigint, REC_Options2 bigint, REC_SubType smallint, REC_Day smallint, REC_WeekNumber smallint, REC_Month smallint);
GO
CREATE TABLE Attachements (ATC_ID INTEGER PRIMARY KEY, ATC_Name nvarchar(255) COLLATE NOCASE, ATC_DocType nvarchar(255) COLLATE NOCASE, ATC_Description ntext COLLATE NOCASE, ATC_FileName nvarchar(255) COLLATE NOCASE, ATC_Content image);
GO
CREATE TABLE Events (EVE_ID INTEGER PRIMARY KEY, EVE_FolderID bigint, EVE_ContactID bigint, EVE_CategoryID bigint, EVE_NotificationID bigint, EVE_RecurrenceID bigint, EVE_Text nvarchar(255) COLLATE NOCASE, EVE_Location nvarchar(255) COLLATE NOCASE,
 EVE_StartDate datetime, EVE_EndDate datetime, EVE_Reminder int, EVE_DateLastUpdate datetime, EVE_Type nvarchar(255) COLLATE NOCASE, EVE_LinkID bigint, EVE_ColorCodingID bigint, EVE_ScheduleSendingDate datetime, EVE_ScheduleStatus int);
GO
-- EventDates, ViewedEvents and ViewedAlarms are written by position: the column order matters.
CREATE TABLE EventDates (EventID bigint, EventDate datetime);
GO
CREATE TABLE ViewedEvents (VE_EventID bigint, VE_UserID bigint, VE_Date datetime);
GO
CREATE TABLE ViewedAlarms (VA_AlarmID bigint, VA_UserID bigint, VA_Date datetime);
GO
CREATE TABLE ScheduleUsers (SCH_ID INTEGER PRIMARY KEY, SCH_EventID bigint, SCH_ContactID bigint, SCH_Status bigint, SCH_Comments ntext COLLATE NOCASE, SCH_ReplyDate datetime);
GO
CREATE TABLE Tasks (TSK_ID INTEGER PRIMARY KEY, TSK_FolderID bigint, TSK_RecurrenceID bigint, TSK_NotificationID bigint, TSK_CategoryID bigint, TSK_Priority nvarchar(255) COLLATE NOCASE, TSK_StatusID bigint, TSK_Name ntext COLLATE NOCASE, TSK_Description ntext COLLATE NOCASE,
 TSK_DueDate datetime, TSK_StartDate datetime, TSK_AssignedTo nvarchar(255) COLLATE NOCASE, TSK_Completed bigint, TSK_DateCompleted datetime, TSK_DateLastUpdate datetime, TSK_ColorCodingID bigint);
GO
CREATE TABLE lstTaskStatus (TS_ID INTEGER PRIMARY KEY, TS_Name nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE lstTaskPriority (TP_ID INTEGER PRIMARY KEY, TP_Name nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE Notes (NOT_ID INTEGER PRIMARY KEY, NOT_FolderID int, NOT_CategoryID int, NOT_Text ntext COLLATE NOCASE, NOT_Title ntext COLLATE NOCASE, NOT_DateLastUpdate datetime, NOT_ColorCodingID bigint);
GO
CREATE TABLE Alarms (ALA_ID INTEGER PRIMARY KEY, ALA_FolderID bigint, ALA_CategoryID bigint, ALA_NotificationID bigint, ALA_RecurrenceID bigint, ALA_AttachementID bigint, ALA_Text nvarchar(255) COLLATE NOCASE, ALA_StartDate datetime, ALA_ReminderDate datetime,
 ALA_Status smallint, ALA_Reminder bigint, ALA_ColorCodingID bigint, ALA_DateLastUpdate datetime);
GO
CREATE TABLE Journals (JOR_ID INTEGER PRIMARY KEY, JOR_Text ntext COLLATE NOCASE, JOR_Date datetime, JOR_CategoryID bigint, JOR_FolderID bigint, JOR_PlainText ntext COLLATE NOCASE, JOR_FolderID2 bigint, JOR_Name ntext COLLATE NOCASE);
GO
CREATE TABLE MailMessages (MSG_ID INTEGER PRIMARY KEY, MSG_FolderID bigint, MSG_Subject nvarchar(255) COLLATE NOCASE, MSG_Message image, MSG_PlainText ntext COLLATE NOCASE, MSG_From nvarchar(255) COLLATE NOCASE, MSG_To nvarchar(255) COLLATE NOCASE,
 MSG_CC ntext COLLATE NOCASE, MSG_BCC ntext COLLATE NOCASE, MSG_ReplyTo ntext COLLATE NOCASE, MSG_DeliveredTo ntext COLLATE NOCASE, MSG_SendingDate datetime, MSG_MessageID nvarchar(255) COLLATE NOCASE, MSG_Content_Type nvarchar(255) COLLATE NOCASE,
 MSG_Content_TransferEncoding nvarchar(255) COLLATE NOCASE, MSG_Content_Charset nvarchar(255) COLLATE NOCASE, MSG_Boundary nvarchar(255) COLLATE NOCASE, MSG_ReceiveDate datetime, MSG_ScheduleStatus bigint, MSG_ScheduleSubject ntext COLLATE NOCASE,
 MSG_ScheduleRequired ntext COLLATE NOCASE, MSG_ScheduleWhen ntext COLLATE NOCASE, MSG_ScheduleLocation ntext COLLATE NOCASE, MSG_ScheduleMode bigint, MSG_Priority nvarchar(255) COLLATE NOCASE, MSG_Other nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE MailAttachments (MATC_ID INTEGER PRIMARY KEY, MSG_ID bigint, MATC_FileName nvarchar(255) COLLATE NOCASE, MATC_Content_Type nvarchar(255) COLLATE NOCASE, MATC_Content image);
GO
CREATE TABLE Expenses (EXP_ID INTEGER PRIMARY KEY, EXP_FolderID bigint, EXP_CategoryID bigint, EXP_Date datetime, EXP_Time datetime, EXP_Duration nvarchar(255) COLLATE NOCASE, EXP_Cost decimal(18,4), EXP_PaymentMethod bigint, EXP_Vendor nvarchar(255) COLLATE NOCASE,
 EXP_Title nvarchar(255) COLLATE NOCASE, EXP_Description nvarchar(255) COLLATE NOCASE, EXP_Notes nvarchar(255) COLLATE NOCASE, EXP_Type bigint, EXP_Reimbursed bit, EXP_Curr nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE lstPaymentMethod (PM_ID INTEGER PRIMARY KEY, PM_Name nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE lstPaymentCategory (PC_ID INTEGER PRIMARY KEY, PC_Name nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE lstPaymentType (PT_ID INTEGER PRIMARY KEY, PT_Name nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE lstStates (ST_ID INTEGER PRIMARY KEY, ST_Name nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE lstCountries (COU_ID INTEGER PRIMARY KEY, COU_Name nvarchar(255) COLLATE NOCASE);
GO
CREATE TABLE Tips (ID INTEGER PRIMARY KEY, tipTitle nvarchar(255) COLLATE NOCASE, tipText ntext COLLATE NOCASE);
GO
CREATE TABLE _VersionInfo (VI_Version nvarchar(255) COLLATE NOCASE, VI_Type nvarchar(255) COLLATE NOCASE);
GO
-- CSession.CreateSQLDatabase reads the SQL Server script from here.
CREATE TABLE SQL_SCRIPT (SQL_SCRIPT1 ntext);
GO
-- Seed. Rights are bits: 1 administrator, 2 editor, 4 viewer.
INSERT INTO Users (USR_Name, USR_Password, USR_FullName, USR_Rights, USR_Email, USR_DateLastUpdated, USR_CreationDate) VALUES ('Administrator', '', 'Administrator', 1, '', '2000-01-01 00:00:00', '2000-01-01 00:00:00');
GO
-- One protected root folder per CFolder.FolderType; FLD_Options 1 marks the main journal folder.
INSERT INTO Folders (FLD_Name, FLD_Description, FLD_ParentID, FLD_Type, FLD_Options, FLD_DateLastUpdate, FLD_Protected) VALUES
 ('Contacts', '', 0, 1, 0, '2000-01-01 00:00:00', 1), ('Tasks', '', 0, 2, 0, '2000-01-01 00:00:00', 1), ('Notes', '', 0, 3, 0, '2000-01-01 00:00:00', 1), ('Events', '', 0, 4, 0, '2000-01-01 00:00:00', 1),
 ('Alarms', '', 0, 6, 0, '2000-01-01 00:00:00', 1), ('Mail', '', 0, 7, 0, '2000-01-01 00:00:00', 1), ('Journal', '', 0, 8, 1, '2000-01-01 00:00:00', 1), ('Expenses', '', 0, 9, 0, '2000-01-01 00:00:00', 1);
GO
-- The event folders that CContacts.Add finds by FLD_Protected=1 and FLD_Name.
INSERT INTO Folders (FLD_Name, FLD_Description, FLD_ParentID, FLD_Type, FLD_Options, FLD_DateLastUpdate, FLD_Protected) SELECT 'Birthdays', '', FLD_ID, 4, 0, '2000-01-01 00:00:00', 1 FROM Folders WHERE FLD_Type=4 AND FLD_ParentID=0;
GO
INSERT INTO Folders (FLD_Name, FLD_Description, FLD_ParentID, FLD_Type, FLD_Options, FLD_DateLastUpdate, FLD_Protected) SELECT 'Anniversaries', '', FLD_ID, 4, 0, '2000-01-01 00:00:00', 1 FROM Folders WHERE FLD_Type=4 AND FLD_ParentID=0;
GO
-- Status IDs 1 to 5 in the order CAMFIO maps them to Outlook's task statuses.
INSERT INTO lstTaskStatus (TS_Name) VALUES ('Not Started'), ('In Progress'), ('Completed'), ('Deferred'), ('Waiting on someone else');
GO
INSERT INTO lstTaskPriority (TP_Name) VALUES ('Low'), ('Normal'), ('High');
GO
INSERT INTO lstPaymentMethod (PM_Name) VALUES ('Cash'), ('Check'), ('Credit Card'), ('Bank Transfer');
GO
INSERT INTO lstPaymentCategory (PC_Name) VALUES ('Travel'), ('Meals'), ('Lodging'), ('Office Supplies'), ('Other');
GO
INSERT INTO lstPaymentType (PT_Name) VALUES ('Business'), ('Personal');
GO
INSERT INTO lstStates (ST_Name) VALUES ('California'), ('Florida'), ('Illinois'), ('New York'), ('Texas'), ('Washington');
GO
INSERT INTO lstCountries (COU_Name) VALUES ('Australia'), ('Canada'), ('France'), ('Germany'), ('Italy'), ('United Kingdom'), ('United States');
GO
INSERT INTO Tips (tipTitle, tipText) VALUES ('Folders', 'Keep contacts, tasks, notes and events in folders of your own under the main folders.'),
 ('Birthdays', 'A contact''s birthday and anniversary show up as events in the Birthdays and Anniversaries folders.'),
 ('Import and export', 'Folders can be exported to and imported from Access, CSV, text, HTML, XML and Outlook.');
GO
INSERT INTO _VersionInfo (VI_Version, VI_Type) VALUES ('1.0', 'BRITEREX');
GO
