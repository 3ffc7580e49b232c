-- SQLite tables of the XPressEntry service's data objects (one a Ralvaria.Models type). Columns for DataMembers that a
-- class adds later are added by the service stand-in at first use.
CREATE TABLE IF NOT EXISTS readers (id INTEGER PRIMARY KEY AUTOINCREMENT, external_id TEXT, name TEXT, guid TEXT, reader_type TEXT,
  enabled INTEGER DEFAULT 1, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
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
CREATE TABLE IF NOT EXISTS operations_log (id INTEGER PRIMARY KEY AUTOINCREMENT, reader_id INTEGER, operation INTEGER,
  user_id INTEGER, message TEXT, created_at DATETIME);
