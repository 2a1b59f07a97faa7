-- LANVAVIA_Rcc: the table that the sign-in reads (SQLite form, for the stand-in in stubs/).
CREATE TABLE Employee (
    ID_Emp INTEGER PRIMARY KEY,
    Username NVARCHAR(50) NOT NULL,
    password NUMERIC NOT NULL
);
