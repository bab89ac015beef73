-- Cimera main database: tables, views, indexes and the rows the code looks up by id.
-- Plain SQLite. Create a database with:  sqlite3 Main.db < CimeraMain.sql
-- Tables and columns are those the server's SQL reads and writes. Text columns compare
-- without regard to case, as on SQL Server and Jet. Times of items, links and the audit trail
-- are INTEGER seconds since 2000-01-01 UTC; job and archive times are 'yyyy-MM-dd HH:mm:ss' text.

-- System status: one row. SYSDBSchema must match CimeraDb.GetSchemaLevel (9.1); SYSStatus 1 = Stopped.
CREATE TABLE SYS (
	SYSStatus INTEGER NOT NULL,
	SYSCacheLevel INTEGER NOT NULL,
	SYSDBSchema VARCHAR(20) NOT NULL
);

-- Item stems and non-versionable items
CREATE TABLE CI (
	CIID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	CIUID VARCHAR(255) COLLATE NOCASE NULL,
	CIParent VARCHAR(50) COLLATE NOCASE NULL,
	CIBucket VARCHAR(50) COLLATE NOCASE NULL,
	CIName VARCHAR(255) COLLATE NOCASE NULL,
	CIDescription VARCHAR(255) COLLATE NOCASE NULL,
	CISerial VARCHAR(255) COLLATE NOCASE NULL,
	CIVariant VARCHAR(255) COLLATE NOCASE NULL,
	CIOwner VARCHAR(100) COLLATE NOCASE NULL,
	CIType VARCHAR(50) COLLATE NOCASE NOT NULL,
	CIObjSpec VARCHAR(255) COLLATE NOCASE NULL,
	CIData TEXT NOT NULL,
	CIUserData TEXT NULL,
	CIUpdated INTEGER NULL,
	CICreated INTEGER NULL
);
CREATE INDEX CI_Parent ON CI (CIParent);
CREATE INDEX CI_TypeName ON CI (CIType, CIName);

-- Every item: one row per stem or non-versionable item (CIVCIID = own id) and per version
CREATE TABLE CIV (
	CIObjID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	CIObjType TINYINT NOT NULL,
	CIVCIID VARCHAR(50) COLLATE NOCASE NOT NULL,
	CIVersionName VARCHAR(255) COLLATE NOCASE NULL,
	CIVersionDescription VARCHAR(255) COLLATE NOCASE NULL,
	CIVersionData TEXT NULL,
	CIVersionUserData TEXT NULL,
	CIVersionUpdated INTEGER NULL,
	CIVersionCreated INTEGER NULL,
	CIStatus VARCHAR(50) COLLATE NOCASE NULL,
	CIAssignee VARCHAR(100) COLLATE NOCASE NULL,
	CIFile VARCHAR(255) COLLATE NOCASE NULL,
	CIVObjSpec VARCHAR(255) COLLATE NOCASE NULL
);
CREATE INDEX CIV_CIID ON CIV (CIVCIID);

-- Links: two rows per link, one for each direction, with the same OLKID
CREATE TABLE OLK (
	OLKID VARCHAR(50) COLLATE NOCASE NOT NULL,
	OLKVLKID VARCHAR(50) COLLATE NOCASE NOT NULL,
	OLKDir CHAR(1) COLLATE NOCASE NOT NULL,
	OLKObj1ID VARCHAR(50) COLLATE NOCASE NOT NULL,
	OLKObj2ID VARCHAR(50) COLLATE NOCASE NOT NULL
);
CREATE INDEX OLK_ID ON OLK (OLKID);
CREATE INDEX OLK_Obj1 ON OLK (OLKObj1ID, OLKVLKID, OLKDir);
CREATE INDEX OLK_Obj2 ON OLK (OLKObj2ID);

-- Link data
CREATE TABLE OLD (
	OLDOLKID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	OLDData TEXT NULL,
	OLDCreated INTEGER NULL,
	OLDUpdated INTEGER NULL
);

-- Field values of items and links, for queries (one row per value)
CREATE TABLE FLR (
	FLRObjectID VARCHAR(50) COLLATE NOCASE NOT NULL,
	FLRField VARCHAR(50) COLLATE NOCASE NOT NULL,
	FLRFieldType SMALLINT NULL,
	FLRText VARCHAR(255) COLLATE NOCASE NULL,
	FLRInteger INTEGER NULL,
	FLRFloat FLOAT NULL
);
CREATE INDEX FLR_Object ON FLR (FLRObjectID);
CREATE INDEX FLR_Field ON FLR (FLRField);

-- Objects held in the server cache (buckets, item types, links, valid links, life cycles,
-- statuses, users, groups, roles), as XML
CREATE TABLE MTD (
	MTDObjID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	MTDData TEXT NOT NULL
);

-- Earlier states of MTD rows
CREATE TABLE MTX (
	MTXTimeStamp VARCHAR(20) NOT NULL,
	MTXObjID VARCHAR(50) COLLATE NOCASE NOT NULL,
	MTXData TEXT NULL
);
CREATE INDEX MTX_Object ON MTX (MTXObjID);

-- Cache change levels
CREATE TABLE CAU (
	CAUCacheLevel INTEGER NOT NULL,
	CAUObjID VARCHAR(51) COLLATE NOCASE NOT NULL
);
CREATE INDEX CAU_Level ON CAU (CAUCacheLevel);
CREATE INDEX CAU_Object ON CAU (CAUObjID);

-- Statuses and valid link parts, kept beside their MTD rows for joins
CREATE TABLE STA (
	STAID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	STAWorkflow TINYINT NOT NULL,
	STAFinal TINYINT NOT NULL
);
CREATE TABLE VLP (
	VLPVLKID VARCHAR(50) COLLATE NOCASE NOT NULL,
	VLPDir CHAR(1) COLLATE NOCASE NOT NULL,
	VLPListLink TINYINT NOT NULL,
	PRIMARY KEY (VLPVLKID, VLPDir)
);

-- Next numbers, by key
CREATE TABLE NAK (
	NAKKeyName VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	NAKNextNumber INTEGER NOT NULL
);

-- Object specs (OBJControl)
CREATE TABLE OBJ (
	OBJID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	OBJSpec VARCHAR(255) COLLATE NOCASE NULL
);

-- Reporting queue
CREATE TABLE RPQ (
	RPQID INTEGER PRIMARY KEY AUTOINCREMENT,
	RPQAction TINYINT NOT NULL,
	RPQObject TEXT NOT NULL
);

-- Scheduled jobs
CREATE TABLE JOB (
	JOBID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	JOBName VARCHAR(255) COLLATE NOCASE NOT NULL,
	JOBDesc VARCHAR(255) COLLATE NOCASE NULL,
	JOBStatus INTEGER NOT NULL,
	JOBLastRun VARCHAR(20) NULL,
	JOBNextRunDue VARCHAR(20) NULL,
	JobItem VARCHAR(255) COLLATE NOCASE NULL,
	JOBHighestRC INTEGER NOT NULL,
	JOBSuccessNotifyees TEXT NULL,
	JOBFailureNotifyees TEXT NULL,
	JOBCalendar TEXT NOT NULL,
	JOBUpdateLevel INTEGER NOT NULL
);

-- Passwords: the key that SecurityServices.GetKeyFromPassword derives from the password
CREATE TABLE PSW (
	PSWUSRID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	PSWPassword VARCHAR(100) NOT NULL
);

-- Resource access profiles and their access list entries
CREATE TABLE PRO (
	PROID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	PROClass VARCHAR(255) COLLATE NOCASE NOT NULL,
	PROResource VARCHAR(255) COLLATE NOCASE NOT NULL,
	PROUACC TINYINT NOT NULL,
	PROUpdateLevel INTEGER NOT NULL
);
CREATE TABLE ALE (
	ALEPROID VARCHAR(50) COLLATE NOCASE NOT NULL,
	ALEGroup VARCHAR(50) COLLATE NOCASE NULL,
	ALERoleOrUser VARCHAR(50) COLLATE NOCASE NULL,
	ALEAccess TINYINT NOT NULL
);
CREATE INDEX ALE_Profile ON ALE (ALEPROID);

-- Published queries and dashboards, and the groups they are published to
CREATE TABLE PUB (
	PUBID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	PUBName VARCHAR(255) COLLATE NOCASE NOT NULL,
	PUBDesc VARCHAR(255) COLLATE NOCASE NULL,
	PUBCategory VARCHAR(255) COLLATE NOCASE NULL,
	PUBOwner VARCHAR(50) COLLATE NOCASE NOT NULL,
	PUBItemData TEXT NOT NULL,
	PUBType VARCHAR(10) COLLATE NOCASE NOT NULL
);
CREATE TABLE PUG (
	PUGPUBID VARCHAR(50) COLLATE NOCASE NOT NULL,
	PUGGroupId VARCHAR(50) COLLATE NOCASE NOT NULL
);
CREATE INDEX PUG_PUB ON PUG (PUGPUBID);

-- External data sources
CREATE TABLE EXT (
	EXTID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	EXTName VARCHAR(255) COLLATE NOCASE NOT NULL,
	EXTDesc VARCHAR(255) COLLATE NOCASE NULL,
	EXTType INTEGER NOT NULL,
	EXTConnString TEXT NULL,
	EXTSql TEXT NULL,
	EXTTYPID VARCHAR(50) COLLATE NOCASE NULL,
	EXTOptions INTEGER NOT NULL,
	EXTLastSuccessfulRun VARCHAR(20) NULL,
	EXTTimeZoneID INTEGER NOT NULL,
	EXTUpdateLevel INTEGER NOT NULL
);

-- Group memberships: member (user or group), group, role
CREATE TABLE GRM (
	GRMObjID VARCHAR(50) COLLATE NOCASE NOT NULL,
	GRMGRPID VARCHAR(50) COLLATE NOCASE NOT NULL,
	GRMROLID VARCHAR(50) COLLATE NOCASE NOT NULL
);
CREATE INDEX GRM_Member ON GRM (GRMObjID);

-- Audit trail: activities, their actions and their reason items
CREATE TABLE ACV (
	ACVID VARCHAR(50) COLLATE NOCASE NOT NULL PRIMARY KEY,
	ACVDateTime INTEGER NOT NULL,
	ACVUser VARCHAR(50) COLLATE NOCASE NOT NULL,
	ACVSession VARCHAR(100) COLLATE NOCASE NULL,
	ACVType TINYINT NOT NULL,
	ACVObjectID VARCHAR(50) COLLATE NOCASE NULL,
	ACVObjectSpec VARCHAR(255) COLLATE NOCASE NULL,
	ACVReasonText TEXT NULL
);
CREATE INDEX ACV_DateTime ON ACV (ACVDateTime);
CREATE TABLE ACT (
	ACTACVID VARCHAR(50) COLLATE NOCASE NOT NULL,
	ACTSeqNo INTEGER NOT NULL,
	ACTDateTime INTEGER NOT NULL,
	ACTType TINYINT NOT NULL,
	ACTPrimaryObjID VARCHAR(50) COLLATE NOCASE NOT NULL,
	ACTPrimaryObjSpec VARCHAR(255) COLLATE NOCASE NULL,
	ACTSecondaryObjID1 VARCHAR(50) COLLATE NOCASE NULL,
	ACTSecondaryObjSpec1 VARCHAR(255) COLLATE NOCASE NULL,
	ACTSecondaryObjID2 VARCHAR(50) COLLATE NOCASE NULL,
	ACTSecondaryObjSpec2 VARCHAR(255) COLLATE NOCASE NULL,
	ACTFieldActions TEXT NULL,
	PRIMARY KEY (ACTACVID, ACTSeqNo)
);
CREATE INDEX ACT_DateTime ON ACT (ACTDateTime);
CREATE TABLE ACR (
	ACRACVID VARCHAR(50) COLLATE NOCASE NOT NULL,
	ACRCIObjID VARCHAR(50) COLLATE NOCASE NOT NULL,
	ACRCIObjSpec VARCHAR(255) COLLATE NOCASE NULL
);
CREATE INDEX ACR_Activity ON ACR (ACRACVID);

-- Every item with its stem's columns (for a stem or non-versionable item, its own)
CREATE VIEW CISVIEW AS
	SELECT * FROM CIV LEFT JOIN CI ON CIV.CIVCIID = CI.CIID;

-- Every item as an object: its type, bucket, status and specs
CREATE VIEW OBJVIEW AS
	SELECT CIV.CIObjID AS OBJID, CIV.CIObjType AS OBJType, CI.CIType AS OBJCIType, CI.CIBucket AS OBJBucket,
		CIV.CIStatus AS OBJStatus, CI.CIObjSpec AS OBJCIObjSpec, CIV.CIVObjSpec AS OBJCIVObjSpec
	FROM CIV LEFT JOIN CI ON CIV.CIVCIID = CI.CIID;

-- Seed rows
INSERT INTO SYS (SYSStatus, SYSCacheLevel, SYSDBSchema) VALUES (1, 0, '9.1');

-- Cache objects the code refers to by id. The XML is the form each class's XMLSerializeObject
-- writes and its XML constructor reads.
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('TYP:$ROOT',
'<SO ClassName="ItemType"><BaseClass /><Values><ObjID>TYP:$ROOT</ObjID><ContainerTypeObjID /><SupplementalTypeObjIDs /><Name>Item</Name><Desc>Every item type descends from this one</Desc><LifeCycleObjID /><Category>2</Category><IsVersionable>False</IsVersionable><IsFile>False</IsFile><IsChangeAgent>False</IsChangeAgent><IsListAllowed>True</IsListAllowed><CIFields><SO ClassName="FieldDefCollection"><BaseClass /><Values><Item key="FLD:A$CIOBJID"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIOBJID</ObjID><Type>1</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CINAME"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CINAME</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIUID"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIUID</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIDESCRIPTION"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIDESCRIPTION</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CISERIAL"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CISERIAL</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIVARIANT"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIVARIANT</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:O$CITYPE"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:O$CITYPE</ObjID><Type>23</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:O$CIBUCKET"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:O$CIBUCKET</ObjID><Type>24</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:O$CIOWNER"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:O$CIOWNER</ObjID><Type>20</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CICREATED"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CICREATED</ObjID><Type>11</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIUPDATED"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIUPDATED</ObjID><Type>11</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item></Values></SO></CIFields><CIFieldRules /><CIDisplayItems /><CISections /><CIVFields /><CIVFieldRules /><CIVDisplayItems /><CIVSections /><AutoGenPrefix /><ReasonRules /><ReasonTypeObjIDs /><CIObjSpecFormat>[FLD:A$CINAME]</CIObjSpecFormat><CIVObjSpecFormat /><Thresholds /><CISortFields /><CIVSortFields /><Uniqueness>2</Uniqueness><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('TYP:$NONVER',
'<SO ClassName="ItemType"><BaseClass /><Values><ObjID>TYP:$NONVER</ObjID><ContainerTypeObjID>TYP:$ROOT</ContainerTypeObjID><SupplementalTypeObjIDs /><Name>Non-versionable Item</Name><Desc>Base of the non-versionable item types</Desc><LifeCycleObjID /><Category>2</Category><IsVersionable>False</IsVersionable><IsFile>False</IsFile><IsChangeAgent>False</IsChangeAgent><IsListAllowed>True</IsListAllowed><CIFields><SO ClassName="FieldDefCollection"><BaseClass /><Values><Item key="FLD:O$CISTATUS"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:O$CISTATUS</ObjID><Type>25</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIFILE"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIFILE</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item></Values></SO></CIFields><CIFieldRules /><CIDisplayItems /><CISections /><CIVFields /><CIVFieldRules /><CIVDisplayItems /><CIVSections /><AutoGenPrefix /><ReasonRules /><ReasonTypeObjIDs /><CIObjSpecFormat /><CIVObjSpecFormat /><Thresholds /><CISortFields /><CIVSortFields /><Uniqueness>2</Uniqueness><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('TYP:$VER',
'<SO ClassName="ItemType"><BaseClass /><Values><ObjID>TYP:$VER</ObjID><ContainerTypeObjID>TYP:$ROOT</ContainerTypeObjID><SupplementalTypeObjIDs /><Name>Versionable Item</Name><Desc>Base of the versionable item types</Desc><LifeCycleObjID /><Category>2</Category><IsVersionable>True</IsVersionable><IsFile>False</IsFile><IsChangeAgent>False</IsChangeAgent><IsListAllowed>True</IsListAllowed><CIFields /><CIFieldRules /><CIDisplayItems /><CISections /><CIVFields><SO ClassName="FieldDefCollection"><BaseClass /><Values><Item key="FLD:A$CIOBJID"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIOBJID</ObjID><Type>1</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIVCIID"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIVCIID</ObjID><Type>13</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIVERSIONNAME"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIVERSIONNAME</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIVERSIONDESCRIPTION"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIVERSIONDESCRIPTION</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIVERSIONCREATED"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIVERSIONCREATED</ObjID><Type>11</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIVERSIONUPDATED"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIVERSIONUPDATED</ObjID><Type>11</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:O$CISTATUS"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:O$CISTATUS</ObjID><Type>25</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$CIFILE"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$CIFILE</ObjID><Type>1</Type><Audit>True</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item></Values></SO></CIVFields><CIVFieldRules /><CIVDisplayItems /><CIVSections /><AutoGenPrefix /><ReasonRules /><ReasonTypeObjIDs /><CIObjSpecFormat /><CIVObjSpecFormat>[FLD:A$CIVERSIONNAME]</CIVObjSpecFormat><Thresholds /><CISortFields /><CIVSortFields /><Uniqueness>2</Uniqueness><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('LNK:$ROOT',
'<SO ClassName="Link"><BaseClass /><Values><ObjID>LNK:$ROOT</ObjID><Name>Link</Name><Desc>Every link descends from this one</Desc><ForwardText>links to</ForwardText><BackwardText>is linked from</BackwardText><LinkType>1</LinkType><Fields><SO ClassName="FieldDefCollection"><BaseClass /><Values><Item key="FLD:A$LKOBJID"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$LKOBJID</ObjID><Type>1</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:O$LKVALIDLINK"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:O$LKVALIDLINK</ObjID><Type>23</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$LKDIR"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$LKDIR</ObjID><Type>1</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$LKSOURCEOBJID"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$LKSOURCEOBJID</ObjID><Type>13</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$LKTARGETOBJID"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$LKTARGETOBJID</ObjID><Type>13</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$LKCREATED"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$LKCREATED</ObjID><Type>11</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item><Item key="FLD:A$LKUPDATED"><SO ClassName="FieldDef"><BaseClass /><Values><ObjID>FLD:A$LKUPDATED</ObjID><Type>11</Type><Audit>False</Audit><RangeLow /><RangeHigh /><TextLength>0</TextLength></Values></SO></Item></Values></SO></Fields><FieldRules /><Sections /><DisplayItems><SO ClassName="FormDisplayItemCollection"><BaseClass /><Values><Item key="FLD:A$LKOBJID"><SO ClassName="FormDisplayItem"><BaseClass /><Values><SectionID>TAB:$SYSTEMINFO</SectionID><ObjectID>FLD:A$LKOBJID</ObjectID><ControlHeight>-2</ControlHeight><ControlWidth>-2</ControlWidth><LabelText>Link ID</LabelText><DisplayItemLabelText /><HelpText /><PreferredPosition>2</PreferredPosition><PositionNegotiation>2</PositionNegotiation><DisplayOnNewLine>1</DisplayOnNewLine><LabelAlignment>1</LabelAlignment><PixelsBeforeLabel>-2</PixelsBeforeLabel><PixelsBeforeControl>-2</PixelsBeforeControl><LabelWidth>-2</LabelWidth><HideFromLists>2</HideFromLists><HideFromDisplayItemExpression /><ControlFormat /><Comments /></Values></SO></Item><Item key="FLD:O$LKVALIDLINK"><SO ClassName="FormDisplayItem"><BaseClass /><Values><SectionID>TAB:$SYSTEMINFO</SectionID><ObjectID>FLD:O$LKVALIDLINK</ObjectID><ControlHeight>-2</ControlHeight><ControlWidth>-2</ControlWidth><LabelText>Valid Link</LabelText><DisplayItemLabelText /><HelpText /><PreferredPosition>2</PreferredPosition><PositionNegotiation>2</PositionNegotiation><DisplayOnNewLine>1</DisplayOnNewLine><LabelAlignment>1</LabelAlignment><PixelsBeforeLabel>-2</PixelsBeforeLabel><PixelsBeforeControl>-2</PixelsBeforeControl><LabelWidth>-2</LabelWidth><HideFromLists>2</HideFromLists><HideFromDisplayItemExpression /><ControlFormat /><Comments /></Values></SO></Item><Item key="FLD:A$LKDIR"><SO ClassName="FormDisplayItem"><BaseClass /><Values><SectionID>TAB:$SYSTEMINFO</SectionID><ObjectID>FLD:A$LKDIR</ObjectID><ControlHeight>-2</ControlHeight><ControlWidth>-2</ControlWidth><LabelText>Direction</LabelText><DisplayItemLabelText /><HelpText /><PreferredPosition>2</PreferredPosition><PositionNegotiation>2</PositionNegotiation><DisplayOnNewLine>1</DisplayOnNewLine><LabelAlignment>1</LabelAlignment><PixelsBeforeLabel>-2</PixelsBeforeLabel><PixelsBeforeControl>-2</PixelsBeforeControl><LabelWidth>-2</LabelWidth><HideFromLists>2</HideFromLists><HideFromDisplayItemExpression /><ControlFormat /><Comments /></Values></SO></Item><Item key="FLD:A$LKSOURCEOBJID"><SO ClassName="FormDisplayItem"><BaseClass /><Values><SectionID>TAB:$SYSTEMINFO</SectionID><ObjectID>FLD:A$LKSOURCEOBJID</ObjectID><ControlHeight>-2</ControlHeight><ControlWidth>-2</ControlWidth><LabelText>Source Item</LabelText><DisplayItemLabelText /><HelpText /><PreferredPosition>2</PreferredPosition><PositionNegotiation>2</PositionNegotiation><DisplayOnNewLine>1</DisplayOnNewLine><LabelAlignment>1</LabelAlignment><PixelsBeforeLabel>-2</PixelsBeforeLabel><PixelsBeforeControl>-2</PixelsBeforeControl><LabelWidth>-2</LabelWidth><HideFromLists>2</HideFromLists><HideFromDisplayItemExpression /><ControlFormat /><Comments /></Values></SO></Item><Item key="FLD:A$LKTARGETOBJID"><SO ClassName="FormDisplayItem"><BaseClass /><Values><SectionID>TAB:$SYSTEMINFO</SectionID><ObjectID>FLD:A$LKTARGETOBJID</ObjectID><ControlHeight>-2</ControlHeight><ControlWidth>-2</ControlWidth><LabelText>Target Item</LabelText><DisplayItemLabelText /><HelpText /><PreferredPosition>2</PreferredPosition><PositionNegotiation>2</PositionNegotiation><DisplayOnNewLine>1</DisplayOnNewLine><LabelAlignment>1</LabelAlignment><PixelsBeforeLabel>-2</PixelsBeforeLabel><PixelsBeforeControl>-2</PixelsBeforeControl><LabelWidth>-2</LabelWidth><HideFromLists>2</HideFromLists><HideFromDisplayItemExpression /><ControlFormat /><Comments /></Values></SO></Item><Item key="FLD:A$LKCREATED"><SO ClassName="FormDisplayItem"><BaseClass /><Values><SectionID>TAB:$SYSTEMINFO</SectionID><ObjectID>FLD:A$LKCREATED</ObjectID><ControlHeight>-2</ControlHeight><ControlWidth>-2</ControlWidth><LabelText>Created</LabelText><DisplayItemLabelText /><HelpText /><PreferredPosition>2</PreferredPosition><PositionNegotiation>2</PositionNegotiation><DisplayOnNewLine>1</DisplayOnNewLine><LabelAlignment>1</LabelAlignment><PixelsBeforeLabel>-2</PixelsBeforeLabel><PixelsBeforeControl>-2</PixelsBeforeControl><LabelWidth>-2</LabelWidth><HideFromLists>2</HideFromLists><HideFromDisplayItemExpression /><ControlFormat /><Comments /></Values></SO></Item><Item key="FLD:A$LKUPDATED"><SO ClassName="FormDisplayItem"><BaseClass /><Values><SectionID>TAB:$SYSTEMINFO</SectionID><ObjectID>FLD:A$LKUPDATED</ObjectID><ControlHeight>-2</ControlHeight><ControlWidth>-2</ControlWidth><LabelText>Updated</LabelText><DisplayItemLabelText /><HelpText /><PreferredPosition>2</PreferredPosition><PositionNegotiation>2</PositionNegotiation><DisplayOnNewLine>1</DisplayOnNewLine><LabelAlignment>1</LabelAlignment><PixelsBeforeLabel>-2</PixelsBeforeLabel><PixelsBeforeControl>-2</PixelsBeforeControl><LabelWidth>-2</LabelWidth><HideFromLists>2</HideFromLists><HideFromDisplayItemExpression /><ControlFormat /><Comments /></Values></SO></Item></Values></SO></DisplayItems><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');
-- The link of VLK:$HISTORY. Valid links name a link of their own: the root link's fields are the
-- system fields every link inherits, which the reporting database gives each valid link's table anyway.
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('LNK:$HISTORY',
'<SO ClassName="Link"><BaseClass /><Values><ObjID>LNK:$HISTORY</ObjID><Name>History</Name><Desc>Links a version to the version it was made from</Desc><ForwardText>was followed by</ForwardText><BackwardText>was made from</BackwardText><LinkType>1</LinkType><Fields /><FieldRules /><Sections /><DisplayItems /><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('VLK:$HISTORY',
'<SO ClassName="ValidLink"><BaseClass /><Values><ObjID>VLK:$HISTORY</ObjID><Name>History</Name><Desc>Links each version to the version it was made from</Desc><LinkObjID>LNK:$HISTORY</LinkObjID><Type>0</Type><MultipleLinks>False</MultipleLinks><InterObjType>0</InterObjType><MatchingFieldObjID /><Part1><SO ClassName="ValidLinkPart"><BaseClass /><Values><ValidLinkTypes><SO ClassName="ValidLinkTypes"><BaseClass /><Values><Item1><SO ClassName="ValidTypeCriteria"><BaseClass /><Values><CIObjType>4</CIObjType><CITypeObjID>TYP:$VER</CITypeObjID><ValidStatusList /></Values></SO></Item1></Values></SO></ValidLinkTypes><Access>2</Access><MinCount>0</MinCount><MaxCount>0</MaxCount><ListLink>False</ListLink><RevInherit>False</RevInherit><CopyOnClone>False</CopyOnClone></Values></SO></Part1><Part2><SO ClassName="ValidLinkPart"><BaseClass /><Values><ValidLinkTypes><SO ClassName="ValidLinkTypes"><BaseClass /><Values><Item1><SO ClassName="ValidTypeCriteria"><BaseClass /><Values><CIObjType>4</CIObjType><CITypeObjID>TYP:$VER</CITypeObjID><ValidStatusList /></Values></SO></Item1></Values></SO></ValidLinkTypes><Access>2</Access><MinCount>0</MinCount><MaxCount>0</MaxCount><ListLink>False</ListLink><RevInherit>False</RevInherit><CopyOnClone>False</CopyOnClone></Values></SO></Part2><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('USR:$ADMIN',
'<SO ClassName="User"><BaseClass /><Values><ObjID>USR:$ADMIN</ObjID><Userid>ADMIN</Userid><Firstname>Cimera</Firstname><Surname>Administrator</Surname><Email /><Administrator>True</Administrator><Enabled>True</Enabled><AccessLevel>2</AccessLevel><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('USR:$SYSTEM',
'<SO ClassName="User"><BaseClass /><Values><ObjID>USR:$SYSTEM</ObjID><Userid>SYSTEM</Userid><Firstname>Cimera</Firstname><Surname>System</Surname><Email /><Administrator>True</Administrator><Enabled>True</Enabled><AccessLevel>2</AccessLevel><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');
INSERT INTO MTD (MTDObjID, MTDData) VALUES ('ROL:$PUBLISHER',
'<SO ClassName="Role"><BaseClass /><Values><ObjID>ROL:$PUBLISHER</ObjID><Name>Publisher</Name><Description>May publish queries and dashboards for a group</Description><CacheUpdateLevel>0</CacheUpdateLevel></Values></SO>');

-- Valid link parts of VLK:$HISTORY (forward and reverse, not list links)
INSERT INTO VLP (VLPVLKID, VLPDir, VLPListLink) VALUES ('VLK:$HISTORY', 'F', 0);
INSERT INTO VLP (VLPVLKID, VLPDir, VLPListLink) VALUES ('VLK:$HISTORY', 'R', 0);

-- Password of USR:$ADMIN (userid ADMIN): "cimera". The value is SecurityServices.GetKeyFromPassword("cimera")
-- as computed under Mono. Change it after the first logon.
INSERT INTO PSW (PSWUSRID, PSWPassword) VALUES ('USR:$ADMIN', 'ZVMYU1LW+aGRCV9Pd2FXu0oNCc1iFRRjXsvE7q38vz4=#kQlfT3dhV7u79uQkFTHqMQ==');
