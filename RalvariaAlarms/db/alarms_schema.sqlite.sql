-- SQLite tables that the alarms part reads and writes. The alarm targets also read users
-- (email, telephone_cell, telephone, deleted_at), logins (email, user_id, role_id, deleted_at),
-- groups, groups_users (group_id, user_id) and roles from the shared tables.
CREATE TABLE IF NOT EXISTS alarm_activities (id INTEGER PRIMARY KEY AUTOINCREMENT, description TEXT, source TEXT,
  timestamp DATETIME, source_type INTEGER, reader_id INTEGER, door_id INTEGER, enter_exit INTEGER, gps_location TEXT,
  created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS alerts_muster_activities (id INTEGER PRIMARY KEY AUTOINCREMENT, alert_id INTEGER, user_id INTEGER,
  muster_activity_id INTEGER, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS alarm_targets (id INTEGER PRIMARY KEY AUTOINCREMENT, alarm_source_type INTEGER, table_name TEXT,
  record_id INTEGER, enabled INTEGER DEFAULT 1, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS alarm_notifications (id INTEGER PRIMARY KEY AUTOINCREMENT, destination TEXT, description TEXT,
  alarm_id INTEGER, alarm_source TEXT, alarm_source_type INTEGER, notification_type INTEGER, retry_count INTEGER DEFAULT 0,
  sent_at DATETIME, timestamp DATETIME, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS twilio_messages_recieved (id INTEGER PRIMARY KEY AUTOINCREMENT, Sid TEXT, AccountSid TEXT, Body TEXT,
  DateCreated DATETIME, DateSent DATETIME, DateUpdated DATETIME, Direction TEXT, FromPhone TEXT, Price TEXT, Status TEXT,
  ToPhone TEXT, created_at DATETIME, updated_at DATETIME);
