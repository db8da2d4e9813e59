-- data-helper.db: the helper's application statistics and blocked time.
CREATE TABLE IF NOT EXISTS statsApp (date INTEGER, file TEXT, seconds INTEGER, user TEXT, UNIQUE (date, file, user));
CREATE TABLE IF NOT EXISTS statsAppStrict (date INTEGER, file TEXT, seconds INTEGER, user TEXT, UNIQUE (date, file, user));
CREATE TABLE IF NOT EXISTS statsTitle (date INTEGER, title TEXT, seconds INTEGER, user TEXT, UNIQUE (date, title, user));
CREATE TABLE IF NOT EXISTS statsTitleStrict (date INTEGER, title TEXT, seconds INTEGER, user TEXT, UNIQUE (date, title, user));
CREATE TABLE IF NOT EXISTS statsBlocked (date INTEGER, domain TEXT, user TEXT, UNIQUE (date, domain, user));
CREATE TABLE IF NOT EXISTS statsBlockedTime (date INTEGER, seconds INTEGER, break TEXT);
PRAGMA user_version = 4;
