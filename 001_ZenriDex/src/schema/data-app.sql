-- data-app.db: the settings row the blocker and the browser host read.
CREATE TABLE IF NOT EXISTS settings (key TEXT PRIMARY KEY, value TEXT);
PRAGMA user_version = 4;
