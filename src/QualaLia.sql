-- QualaLia database: the schema and a small seed to try every job.
-- The program creates QualaLia.db from this file when the database file is missing.
CREATE TABLE Dictionary (DictionaryID INTEGER PRIMARY KEY, dictionaryName TEXT, value TEXT);
CREATE TABLE Users (UsersID INTEGER PRIMARY KEY, login TEXT, fullName TEXT, abbreviatedName TEXT, loginToken TEXT, canConfirmScrapAmount INTEGER NOT NULL DEFAULT 0);
CREATE TABLE Customer (CustomerID INTEGER PRIMARY KEY, name TEXT, city TEXT);
CREATE TABLE Mandate (MandateID INTEGER PRIMARY KEY, customerID INTEGER, description TEXT, InvoiceLock INTEGER NOT NULL DEFAULT 0);
CREATE TABLE MandatePosition (MandatePositionID INTEGER PRIMARY KEY, mandateID INTEGER, position INTEGER, description TEXT, amount NUMERIC NOT NULL DEFAULT 0,
  deliverableAmount NUMERIC NOT NULL DEFAULT 0, deliveryComplete INTEGER NOT NULL DEFAULT 0, cancellation INTEGER NOT NULL DEFAULT 0);
CREATE TABLE Article (ArticleID INTEGER PRIMARY KEY, description TEXT, internalDescription TEXT, pictures TEXT);
CREATE TABLE ArticleExtraFields (ArticleExtraFieldsID INTEGER PRIMARY KEY, articleID INTEGER, ProductionNotice TEXT);
CREATE TABLE ProjectTemplate (ProjectTemplateID INTEGER PRIMARY KEY, headerText TEXT, customerID INTEGER, articleID INTEGER);
CREATE TABLE ProjectTemplatePosition (ProjectTemplatePositionID INTEGER PRIMARY KEY, projectTemplateID INTEGER, position INTEGER, description TEXT, workspaceID INTEGER);
CREATE TABLE Project (ProjectID INTEGER PRIMARY KEY, headerText TEXT, details TEXT, internalDescription TEXT, customerID INTEGER, articleID INTEGER,
  mandatePositionID INTEGER, projectTemplateID INTEGER, targetAmount NUMERIC NOT NULL DEFAULT 0, exportedAmount NUMERIC NOT NULL DEFAULT 0, dueTo TEXT,
  closed INTEGER NOT NULL DEFAULT 0, notStarted INTEGER NOT NULL DEFAULT 0);
CREATE TABLE ProjectPosition (ProjectPositionID INTEGER PRIMARY KEY, projectID INTEGER, position INTEGER, description TEXT, internalDescription TEXT,
  amount NUMERIC NOT NULL DEFAULT 0, targetAmount NUMERIC NOT NULL DEFAULT 0, scrapAmount NUMERIC NOT NULL DEFAULT 0, cancellation INTEGER NOT NULL DEFAULT 0, workspaceID INTEGER);
CREATE TABLE WorkingTime (WorkingTimeID INTEGER PRIMARY KEY, bdeUserID INTEGER, startTime TEXT, endTime TEXT, workspaceID INTEGER, parentWorkingTimeID INTEGER,
  pauseType INTEGER NOT NULL DEFAULT 0);
CREATE TABLE ProjectWorkingTime (ProjectWorkingTimeID INTEGER PRIMARY KEY, workingTimeID INTEGER, projectPositionID INTEGER, amount NUMERIC NOT NULL DEFAULT 0,
  scrapAmount NUMERIC NOT NULL DEFAULT 0, approvedScrapAmount NUMERIC);

INSERT INTO Dictionary VALUES (1, 'QualaLia.Workspace', 'Fräsen'), (2, 'QualaLia.Workspace', 'Montage');
INSERT INTO Users VALUES (1, 'admin', 'Anna Admin', 'AA', '1234', 1), (2, 'mmuster', 'Max Muster', 'MM', '5678', 0);
INSERT INTO Customer VALUES (1, 'Muster Metallbau GmbH', 'Musterstadt');
INSERT INTO Mandate VALUES (1, 1, 'Auftrag Gehäuse', 0);
INSERT INTO MandatePosition VALUES (1, 1, 1, 'Gehäuse Typ A', 100, 0, 0, 0), (2, 1, 2, 'Gehäuse Typ B', 50, 0, 0, 0), (3, 1, 3, 'Deckel', 20, 0, 0, 0),
  (4, 1, 4, 'Halter (storniert)', 20, 0, 0, 1);
INSERT INTO Article VALUES (1, 'Gehäuse', 'Kanten entgraten', 'gehaeuse.jpg');
INSERT INTO ArticleExtraFields VALUES (1, 1, 'Mit Schutzfolie verpacken');
INSERT INTO ProjectTemplate VALUES (1, 'Gehäusefertigung', 1, 1);
INSERT INTO ProjectTemplatePosition VALUES (1, 1, 1, 'Fräsen', 1), (2, 1, 2, 'Montage', 2);
INSERT INTO Project VALUES (1, 'Gehäuse Typ A', 'Serie 2027', NULL, 1, 1, 1, 1, 100, 0, date('now', '+14 days'), 0, 0),
  (2, 'Gehäuse Typ B', 'Muster', NULL, 1, 1, 2, 1, 60, 0, date('now', '+7 days'), 0, 0),
  (3, 'Halter', NULL, NULL, 1, 1, 4, NULL, 25, 0, date('now', '+21 days'), 0, 0);
INSERT INTO ProjectPosition VALUES (1, 1, 1, 'Fräsen', NULL, 40, 100, 0, 0, 1), (2, 1, 2, 'Montage', NULL, 30, 100, 0, 0, 2),
  (3, 2, 1, 'Fräsen', NULL, 0, 60, 0, 0, 1), (4, 2, 2, 'Montage', NULL, 0, 60, 0, 0, 2);
-- Max Muster forgot to clock out yesterday; a booking of his from the day before waits for scrap approval.
INSERT INTO WorkingTime VALUES (1, 2, datetime('now', 'localtime', 'start of day', '-1 day', '+7 hours'), NULL, 2, NULL, 0),
  (2, 2, datetime('now', 'localtime', 'start of day', '-2 days', '+7 hours'), datetime('now', 'localtime', 'start of day', '-2 days', '+15 hours'), 2, NULL, 0);
INSERT INTO ProjectWorkingTime VALUES (1, 2, 2, 30, 3, NULL);
