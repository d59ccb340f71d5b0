-- The tables that DSLS (004), the Group Administrator (002) and its wildcard library (003) read and write.
-- Columns and keys follow the code that uses them and the Access DDL in DSLS/modADONET.vb; the
-- keys are the ones the code relies on when it skips duplicates (error 2627).

-- Names seen in the logs, with what the Group Administrator adds to them.
CREATE TABLE tblAppName (AppName nvarchar(255) NOT NULL PRIMARY KEY, Description nvarchar(255) NULL,
  NoLog bit NOT NULL DEFAULT 0, MaxLic int NULL);
CREATE TABLE tblServerNames (ServerName nvarchar(100) NOT NULL PRIMARY KEY, Description nvarchar(255) NULL, MaxLic int NULL);
CREATE TABLE tblUserDetails (UserName nvarchar(100) NOT NULL PRIMARY KEY, UserDescription1 nvarchar(255) NULL,
  UserDescription2 nvarchar(255) NULL, UserDescription3 nvarchar(255) NULL);
CREATE TABLE tblHostDetails (HostName nvarchar(100) NOT NULL PRIMARY KEY, HostDescription1 nvarchar(255) NULL,
  HostDescription2 nvarchar(255) NULL, HostIPv4 nvarchar(15) NULL, HostIPv6 nvarchar(39) NULL);

-- Groups and memberships.
CREATE TABLE tblAppGroups (AppGroupName nvarchar(100) NOT NULL PRIMARY KEY, Description nvarchar(255) NULL, MaxLic int NULL);
CREATE TABLE tblAppGroupsJunction (AppGroupName nvarchar(100) NOT NULL, AppName nvarchar(100) NOT NULL,
  PRIMARY KEY (AppGroupName, AppName));
CREATE TABLE tblServerGroups (ServerGroupName nvarchar(100) NOT NULL PRIMARY KEY, Description nvarchar(255) NULL, MaxLic int NULL);
CREATE TABLE tblServerGroupsJunction (ServerGroupName nvarchar(100) NOT NULL, ServerName nvarchar(100) NOT NULL,
  PRIMARY KEY (ServerGroupName, ServerName));
CREATE TABLE tblGroups (GroupId int IDENTITY(1,1) NOT NULL PRIMARY KEY, GroupName nvarchar(100) NOT NULL,
  GroupDescription nvarchar(255) NULL, MaxLic int NULL);
CREATE TABLE tblUserNameGroup (UserName nvarchar(100) NOT NULL, GroupId int NOT NULL, PRIMARY KEY (UserName, GroupId));
CREATE TABLE tblHostGroups (HostGroupId int IDENTITY(1,1) NOT NULL PRIMARY KEY, HostGroupName nvarchar(100) NOT NULL,
  HostGroupDescription nvarchar(255) NULL, MaxLic int NULL);
-- HostName holds a host's name or one of its addresses.
CREATE TABLE tblUserNameHostGroup (HostName nvarchar(100) NOT NULL, HostGroupId int NOT NULL, PRIMARY KEY (HostName, HostGroupId));
-- ItemType is Feature, Server, User, Host, HostIPv4 or HostIPv6.
CREATE TABLE tblWildcard (ItemType nvarchar(10) NOT NULL, Wildcard nvarchar(100) NOT NULL, ItemGroup nvarchar(100) NOT NULL);

-- Completed sessions; a session read again from the same log is a duplicate key.
CREATE TABLE tblUserDetailedLog (ServerName nvarchar(100) NOT NULL, UserName nvarchar(100) NOT NULL,
  UserHost nvarchar(100) NOT NULL, AppName nvarchar(100) NOT NULL, DateField datetime NOT NULL, LingerDate datetime NULL,
  CheckedOutDate datetime NOT NULL, LicHandle int NOT NULL, Licenses int NULL, ProjectID int NULL,
  PRIMARY KEY (DateField, ServerName, UserName, UserHost, AppName, CheckedOutDate, LicHandle));
-- Sessions still open at the last read; rewritten on each read.
CREATE TABLE tblUserDetailedLogPrev (ServerName nvarchar(100) NULL, UserName nvarchar(100) NULL, UserHost nvarchar(100) NULL,
  AppName nvarchar(100) NULL, DateField datetime NULL, LingerDate datetime NULL, CheckedOutDate datetime NULL,
  LicHandle int NULL, Licenses int NULL, CheckedOutDateOrg datetime NULL, LicenseSystem nvarchar(100) NULL, ProjectID int NULL);
-- Denials; the key spans every column, so only a denial stored already is refused.
CREATE TABLE tblDeniedUserLog (UserName nvarchar(100) NOT NULL, HostName nvarchar(100) NOT NULL, AppName nvarchar(100) NOT NULL,
  FirstDenial datetime NOT NULL, LastDenial datetime NOT NULL, [OUT] datetime NOT NULL, Denials int NOT NULL,
  PRIMARY KEY (UserName, HostName, AppName, FirstDenial, LastDenial, [OUT], Denials));
-- Licence usage per feature and time.
CREATE TABLE log (ServerName nvarchar(100) NOT NULL, [DateTime] datetime NOT NULL, AppName nvarchar(255) NOT NULL,
  MaxLic int NULL, UsedLic int NULL, Linger int NULL, PRIMARY KEY (ServerName, [DateTime], AppName));
