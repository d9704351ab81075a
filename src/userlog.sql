-- The user-log database beside the company database: one row per report run (WriteUserlog).

CREATE TABLE userlog (
    username TEXT,
    udate DATETIME,
    utime DATETIME,
    rtype TEXT,
    recno TEXT,
    cname TEXT,
    valuetext TEXT
);
