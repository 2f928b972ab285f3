-- Schema and seed of the program's database (GetDBData creates the file from it when missing).
CREATE TABLE Meter (AutoNo INTEGER PRIMARY KEY, MeterName TEXT, MeterID TEXT, UserNo INTEGER);
CREATE TABLE UserProfile (AutoNo INTEGER PRIMARY KEY, MeterNo INTEGER, MeterUserNo INTEGER, ConWay INTEGER, MeterComPort INTEGER, MeterBLEMAC TEXT);
CREATE TABLE SoftSetting (ConWayShow INTEGER);
INSERT INTO Meter VALUES (1, 'Glucose Meter', 'BG', 1);
INSERT INTO Meter VALUES (2, 'Pressure Meter', 'BP', 2);
INSERT INTO Meter VALUES (3, 'Thermometer', 'IRT', 1);
INSERT INTO Meter VALUES (4, 'Glucose Pressure Meter', 'BGandBP', 1);
INSERT INTO Meter VALUES (5, 'Oximeter', 'SPO2', 1);
INSERT INTO UserProfile VALUES (1, 1, 1, 0, 0, '000000000000');
INSERT INTO SoftSetting VALUES (0);
