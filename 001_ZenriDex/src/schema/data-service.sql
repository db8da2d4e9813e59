-- data-service.db: the store apps the service found (SetAdditionalWin10 reads file).
CREATE TABLE IF NOT EXISTS apps (file TEXT PRIMARY KEY);
