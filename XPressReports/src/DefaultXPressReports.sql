-- XPressReports tables (statements end with a semicolon at the end of a line).
CREATE TABLE xpr_report_sections (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  name VARCHAR(100) NOT NULL
);
CREATE TABLE xpr_report_files (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  name VARCHAR(100) NOT NULL,
  title VARCHAR(200)
);
CREATE TABLE xpr_filters (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  name VARCHAR(100) NOT NULL,
  field_name VARCHAR(100) NOT NULL
);
CREATE TABLE xpr_reports (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  name VARCHAR(100) NOT NULL,
  description VARCHAR(500),
  section_id INTEGER,
  report_file_id INTEGER,
  report_sql TEXT NOT NULL,
  report_file_type INTEGER NOT NULL DEFAULT 0,
  deleted_at DATETIME
);
CREATE TABLE xpr_holidays (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  name VARCHAR(100) NOT NULL,
  start_date DATETIME NOT NULL,
  end_date DATETIME NOT NULL
);
CREATE TABLE xpr_scheduled_reports (
  id INTEGER PRIMARY KEY AUTOINCREMENT,
  name VARCHAR(100) NOT NULL,
  report_id INTEGER NOT NULL,
  interval VARCHAR(200),
  date_range INTEGER NOT NULL DEFAULT 0,
  report_alert_type INTEGER NOT NULL DEFAULT 0,
  report_alert_data VARCHAR(500),
  report_alert_filename VARCHAR(200),
  send_empty_report INTEGER NOT NULL DEFAULT 0,
  apply_holidays INTEGER NOT NULL DEFAULT 0,
  exclude_timeframe_enabled INTEGER NOT NULL DEFAULT 0,
  exclude_timeframe_start_date DATETIME,
  exclude_timeframe_end_date DATETIME,
  last_run_at DATETIME,
  last_status INTEGER,
  last_message TEXT,
  deleted_at DATETIME
);
