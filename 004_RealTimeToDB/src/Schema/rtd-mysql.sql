-- RealTimeToDB configuration schema for MySQL and MariaDB.
-- Run it in the database named in the connection string, for example:
--   mysql rtd < rtd-mysql.sql
--
-- rtd_tables: one optional row per target table (defaults: no LOAD_CODE, not history, local
--   time, any instance). TIME_ZONE: a time zone id or offset; RTD_INSTANCE_NAME: only the
--   program instance with this InstanceName setting writes the table.
-- rtd_fields: one row per column that RealTimeToDB reads or writes. Key columns need no
--   formula; RTD_FORMULA is =RTD("ProgID",,"topic",...), =Service|Topic!Item or an internal
--   formula such as =NOW() or =DATETIME(); [column] in a topic is replaced by the row's value.
-- TABLE_SCHEMA is the database of the target table. Column types, keys, identity and
-- nullability come from INFORMATION_SCHEMA.COLUMNS.

CREATE TABLE rtd_tables (
    TABLE_SCHEMA varchar(64) NOT NULL,
    TABLE_NAME varchar(64) NOT NULL,
    LOAD_CODE text NULL,
    IS_HISTORY tinyint(1) NOT NULL DEFAULT 0,
    TIME_ZONE varchar(64) NULL,
    RTD_INSTANCE_NAME varchar(64) NULL,
    PRIMARY KEY (TABLE_SCHEMA, TABLE_NAME)
);

CREATE TABLE rtd_fields (
    TABLE_SCHEMA varchar(64) NOT NULL,
    TABLE_NAME varchar(64) NOT NULL,
    COLUMN_NAME varchar(64) NOT NULL,
    ORDINAL_POSITION int NULL,
    RTD_FORMULA varchar(1024) NULL,
    IS_PRIMARY_KEY tinyint(1) NOT NULL DEFAULT 0,
    PRIMARY KEY (TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME)
);
