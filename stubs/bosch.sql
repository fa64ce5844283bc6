-- Stand-in for the Bosch access database (database bsuser): the PERSONS and CARDS columns that
-- the two syncs read, with a few persons and cards.
CREATE TABLE PERSONS (PERSID nvarchar(20) NOT NULL PRIMARY KEY, PERSNO nvarchar(20) NULL, LASTNAME nvarchar(100) NULL, FIRSTNAME nvarchar(100) NULL, STATUS int NULL);
CREATE TABLE CARDS (PERSID nvarchar(20) NOT NULL, CARDNO nvarchar(20) NULL, CODEDATA varbinary(20) NULL);
INSERT INTO PERSONS VALUES ('B001', '1001', 'Somchai', 'Dee', 1), ('B002', '1002', 'Suda', 'Jai', 1), ('B003', '1003', 'Anan', 'Rak', 0);
INSERT INTO CARDS VALUES ('B001', '1001', 0x0235A7E1), ('B002', '1002', 0x0B1E240F15), ('B003', '1003', 0x01020304050607);
