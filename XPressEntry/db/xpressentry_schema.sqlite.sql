-- SQLite tables of the XPressEntry service's data objects (one a Ralvaria.Models type). Columns for DataMembers that a
-- class adds later are added by the service stand-in at first use.
CREATE TABLE IF NOT EXISTS readers (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, name TEXT, guid TEXT, reader_type TEXT,
  enabled INTEGER DEFAULT 1, rfid_reader_id INTEGER, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
-- The RFID reader of a reader (readers.rfid_reader_id) and its antennas (rfid_antennas.ReaderID): one column a field of 012's
-- RFIDReaderInfo / RFIDAntennaInfo, an antenna's mode in mode.
CREATE TABLE IF NOT EXISTS rfid_readers (id INTEGER PRIMARY KEY AUTOINCREMENT, iTypeId INTEGER, iConnectionType INTEGER,
  sIPAddress TEXT, iTCPPort INTEGER, iComPort INTEGER, iBaudRate INTEGER, bIsR6000 INTEGER, bEnabled INTEGER DEFAULT 1, sUsername TEXT,
  sPassword TEXT, iSession INTEGER, iSearchMode INTEGER, iReaderMode INTEGER, bSingleTagMode INTEGER, bOnlyKnownTags INTEGER,
  bQueryMode INTEGER, iRebootAfterFailures INTEGER, iKeepAliveTimeout INTEGER, iLinkDownThreshold INTEGER, iTagCollectionInterval INTEGER,
  iWaitToSendAlarmMS INTEGER, iBadgeAllocation INTEGER, FreedomMemory BLOB, iLastReadByte INTEGER, DaysBetweenPurge INTEGER,
  FreedomVersionOld INTEGER, iSecondsUntilUpdatePersonel INTEGER, iNumberofMillisecondsVendGate INTEGER, created_at DATETIME,
  updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS rfid_antennas (id INTEGER PRIMARY KEY AUTOINCREMENT, ReaderID INTEGER, AntennaPort INTEGER, Power INTEGER,
  LocationType INTEGER, LocationID INTEGER, mode INTEGER, bProcessAsTrend INTEGER, bProcessActivitiesTwice INTEGER,
  bOnlyKnownTags INTEGER, bSingleTagMode INTEGER, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS doors (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, name TEXT, created_at DATETIME,
  updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS zones (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, name TEXT, created_at DATETIME,
  updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS badges (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, badge_no TEXT, user_id INTEGER,
  created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS badge_activities (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, user_id INTEGER,
  username TEXT, badge_id INTEGER, badge_no TEXT, access_granted INTEGER, reader_id INTEGER, door_id INTEGER, timestamp DATETIME,
  entry INTEGER, message TEXT, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS user_last_zones (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, user_id INTEGER,
  zone_id INTEGER, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS muster_activities (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, muster_site_id INTEGER,
  start_zone_id INTEGER, muster_zone_id INTEGER, user_id INTEGER, badge_id INTEGER, reader_id INTEGER, timestamp DATETIME,
  created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS events (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, name TEXT, created_at DATETIME,
  updated_at DATETIME, deleted_at DATETIME);
