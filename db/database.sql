-- The database and the user of the default BILLPRINT_DB setting; run as MariaDB's root.
DROP DATABASE IF EXISTS billprint;
CREATE DATABASE billprint;
CREATE USER IF NOT EXISTS 'billprint'@'localhost' IDENTIFIED BY 'billprint';
GRANT ALL ON billprint.* TO 'billprint'@'localhost';
