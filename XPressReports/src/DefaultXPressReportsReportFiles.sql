-- Default sections, report files and reports. The reports query the XPressEntry application database;
-- @start_date (inclusive) and @end_date (exclusive) are the report's date range.
INSERT INTO xpr_report_sections (name) VALUES ('Users');
INSERT INTO xpr_report_sections (name) VALUES ('Activity');
INSERT INTO xpr_report_files (name, title) VALUES ('UserList', 'User List');
INSERT INTO xpr_report_files (name, title) VALUES ('ActivityByDate', 'Activity by Date');
INSERT INTO xpr_filters (name, field_name) VALUES ('Company', 'company');
INSERT INTO xpr_reports (name, description, section_id, report_file_id, report_sql, report_file_type)
VALUES ('User List', 'Every user with first and last name', 1, 1,
 'SELECT id, first_name, last_name FROM users ORDER BY last_name, first_name', 0);
INSERT INTO xpr_reports (name, description, section_id, report_file_id, report_sql, report_file_type)
VALUES ('Activity by Date', 'Badge activities in the date range', 2, 2,
 'SELECT a.timestamp AS activity_time, u.first_name, u.last_name, a.message AS description FROM badge_activities a LEFT JOIN users u ON u.id = a.user_id WHERE a.timestamp >= @start_date AND a.timestamp < @end_date ORDER BY a.timestamp', 1);
