-- The dive-site table of the logbook, with the columns that the program reads and writes.
CREATE TABLE Place (
    ID INTEGER PRIMARY KEY,
    Place TEXT,
    Lat TEXT,
    Lon TEXT,
    Updated TEXT,
    Rating INTEGER,
    Comments TEXT,
    UUID TEXT
);
