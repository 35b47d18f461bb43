-- The tables of the host's main database that the MaxxClient reads and writes (MariaDB, sql_mode MSSQL).
CREATE TABLE IF NOT EXISTS MAXX_Einstellungen (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  MaxxVerwenden TINYINT(1) NOT NULL DEFAULT 0,
  ApplikationID VARCHAR(255) NOT NULL DEFAULT '',
  Office365Tenant VARCHAR(255) NOT NULL DEFAULT '',
  SharePointURL VARCHAR(255) NOT NULL DEFAULT '',
  UmleitungsURL VARCHAR(255) NOT NULL DEFAULT '',
  Bibliothek VARCHAR(255) NOT NULL DEFAULT '',
  DatabaseGuid CHAR(36) NULL
);
CREATE TABLE IF NOT EXISTS MAXX_Benutzereinstellungen (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  BenutzerID INT NOT NULL,
  Schluessel VARCHAR(255) NOT NULL,
  Werte LONGTEXT NULL
);
