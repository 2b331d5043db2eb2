-- Stands in for: HANA's SYS catalog views that the code reads, and its SYSTEM user.
-- Run by start.sh as MariaDB's root; safe to run again.
CREATE OR REPLACE VIEW sys.m_tables AS
  SELECT UPPER(TABLE_SCHEMA) AS SCHEMA_NAME, UPPER(TABLE_NAME) AS TABLE_NAME, 'COLUMN' AS TABLE_TYPE
  FROM information_schema.TABLES WHERE TABLE_TYPE = 'BASE TABLE';
CREATE OR REPLACE VIEW sys.tables AS
  SELECT UPPER(TABLE_SCHEMA) AS SCHEMA_NAME, UPPER(TABLE_NAME) AS TABLE_NAME
  FROM information_schema.TABLES WHERE TABLE_TYPE = 'BASE TABLE';
-- DEFINITION is the whole CREATE statement, so the text can be sent back as it is.
CREATE OR REPLACE VIEW sys.procedures AS
  SELECT UPPER(db) AS SCHEMA_NAME, name AS PROCEDURE_NAME,
    CONCAT('CREATE PROCEDURE "', UPPER(db), '"."', name, '"(',
      CONVERT(param_list USING utf8mb4), ')', CHAR(10 USING utf8mb4), CONVERT(body USING utf8mb4)) AS DEFINITION
  FROM mysql.proc WHERE type = 'PROCEDURE';
DROP USER IF EXISTS ''@'localhost';
CREATE USER IF NOT EXISTS 'SYSTEM'@'localhost' IDENTIFIED BY 'hana';
GRANT ALL ON *.* TO 'SYSTEM'@'localhost' WITH GRANT OPTION;
