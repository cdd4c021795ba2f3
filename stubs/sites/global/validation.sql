CREATE TABLE Regions (Name TEXT);
INSERT INTO Regions VALUES ('South');
INSERT INTO Regions VALUES ('North');
INSERT INTO Regions VALUES ('East');
INSERT INTO Regions VALUES ('North');
CREATE TABLE Customers (CustomerNo INTEGER, Name TEXT, City TEXT);
INSERT INTO Customers VALUES (1, 'ACME', 'Springfield');
INSERT INTO Customers VALUES (2, 'Globex', 'Cypress Creek');
INSERT INTO Customers VALUES (3, 'Initech', 'Austin');
