-- SQLite tables that the authentication part reads and writes (logins, roles, providers, LDAP, settings).
CREATE TABLE IF NOT EXISTS client_settings (id INTEGER PRIMARY KEY AUTOINCREMENT, startup_page INTEGER, activity_columns TEXT,
  enabled_pages TEXT, enabled_muster_sites TEXT, enabled_reports TEXT, layout_locked INTEGER DEFAULT 0, enabled_bdf TEXT,
  allow_update_badge INTEGER DEFAULT 0);
CREATE TABLE IF NOT EXISTS roles (id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT, client_settings_id INTEGER,
  is_admin INTEGER DEFAULT 0, can_view_records INTEGER DEFAULT 0, can_edit_records INTEGER DEFAULT 0, can_enter_exit INTEGER DEFAULT 0,
  can_print_badges INTEGER DEFAULT 0, can_set_badge_status INTEGER DEFAULT 0,
  can_add_records INTEGER DEFAULT 0, can_delete_records INTEGER DEFAULT 0,
  created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS users (id INTEGER PRIMARY KEY AUTOINCREMENT, first_name TEXT, last_name TEXT, mi TEXT,
  created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS logins (id INTEGER PRIMARY KEY AUTOINCREMENT, username TEXT, email TEXT, password TEXT, salt TEXT,
  encryption_method INTEGER, pw_creation_date DATETIME, is_revoked INTEGER DEFAULT 0, is_denied INTEGER DEFAULT 0,
  user_id INTEGER, role_id INTEGER, approved_by INTEGER, added_from TEXT, oauth_provider_id INTEGER, oauth_user_id TEXT,
  ldap_config_id INTEGER, ldap_info TEXT, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS logins_ntids (id INTEGER PRIMARY KEY AUTOINCREMENT, login_id INTEGER, sid TEXT, ntid TEXT,
  created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS oauth_providers (id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT, enabled INTEGER DEFAULT 1,
  provider_type INTEGER, discovery_url TEXT, issuer_url TEXT, authority_url TEXT, client_id TEXT, client_secret TEXT,
  role_mappings TEXT, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS oauth_clients (id UNIQUEIDENTIFIER PRIMARY KEY, name TEXT, secret TEXT, revoked INTEGER DEFAULT 0,
  user_id INTEGER, created_at DATETIME, updated_at DATETIME);
CREATE TABLE IF NOT EXISTS ldap_configs (id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT, enabled INTEGER DEFAULT 1, host TEXT,
  port INTEGER, base_dn TEXT, use_tls INTEGER DEFAULT 0, use_ssl INTEGER DEFAULT 0, username TEXT, password TEXT,
  group_mappings TEXT, created_at DATETIME, updated_at DATETIME, deleted_at DATETIME);
CREATE TABLE IF NOT EXISTS settings (id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT UNIQUE, value TEXT, description TEXT);
