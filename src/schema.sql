-- The main database (tcma) and the log database (tcma_log) that clsDB uses.
-- Every table changed through bExNonQuery with logging on has a twin of the same
-- name in tcma_log: its columns plus location_id, log_sql_action, log_sql, log_dt.
CREATE DATABASE IF NOT EXISTS tcma CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS tcma_log CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS tcma.key_setting (
    key_name VARCHAR(50) NOT NULL PRIMARY KEY,
    key_header VARCHAR(20) NOT NULL DEFAULT '',
    key_dt_format VARCHAR(20) NOT NULL DEFAULT '',
    key_next_no INT NOT NULL DEFAULT 1,
    key_zero INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS tcma_log.key_setting (
    key_name VARCHAR(50),
    key_header VARCHAR(20),
    key_dt_format VARCHAR(20),
    key_next_no INT,
    key_zero INT,
    location_id VARCHAR(20),
    log_sql_action VARCHAR(10),
    log_sql TEXT,
    log_dt DATETIME
);
