-- The table of the host's user database that holds the maxx licence (MariaDB).
CREATE TABLE IF NOT EXISTS LizenzMaxx (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Lizenz VARCHAR(255) NOT NULL DEFAULT ''
);
