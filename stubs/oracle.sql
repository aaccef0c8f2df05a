-- Stand-in for Oracle's data dictionary view USER_TAB_COLUMNS, over MariaDB's information_schema.
CREATE VIEW USER_TAB_COLUMNS AS
    SELECT UPPER(TABLE_NAME) AS TABLE_NAME, UPPER(COLUMN_NAME) AS COLUMN_NAME
    FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE();
