-- Stand-in for the PN office database (MySQL variant): only the tables and columns that the
-- service and the form read and write.
CREATE TABLE IF NOT EXISTS Mitarb (
  Nr INT NOT NULL PRIMARY KEY,
  GoogleCalEmail VARCHAR(255) NULL,
  GoogleCalReToken VARCHAR(255) NULL
);
CREATE TABLE IF NOT EXISTS Kalendertermine (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  MitarbeiterNr INT NULL,
  vonDatum DATETIME NULL,
  vonZeit DATETIME NULL,
  bisDatum DATETIME NULL,
  bisZeit DATETIME NULL,
  Suchbegriff VARCHAR(255) NULL,
  Beschreibung VARCHAR(255) NULL,
  KzAufgabe TINYINT(1) NOT NULL DEFAULT 0,
  GoogleUID VARCHAR(250) NULL,
  GoogleSyncTime DATETIME NULL,
  GoogleSyncMaster VARCHAR(10) NULL,
  GoogleEditURL VARCHAR(255) NULL,
  LastUpdated DATETIME NULL,
  Belegart VARCHAR(50) NULL,
  Meldedatum DATETIME NULL,
  Meldezeit DATETIME NULL
);
CREATE TABLE IF NOT EXISTS KalenderTermineMitarbeiter (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  KalID INT NOT NULL,
  MitarbeiterNr INT NOT NULL
);
CREATE TABLE IF NOT EXISTS KalenderTermine_MobilSenden (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  KalID INT NOT NULL,
  MitNr INT NULL
);
