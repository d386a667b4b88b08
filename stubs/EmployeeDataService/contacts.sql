CREATE TABLE Contact (ContactID int NOT NULL PRIMARY KEY, DisplayName nvarchar(255) NULL);
INSERT INTO Contact (ContactID, DisplayName) VALUES (1, 'Avery, Jordan');
INSERT INTO Contact (ContactID, DisplayName) VALUES (2, 'Blake, Morgan');
INSERT INTO Contact (ContactID, DisplayName) VALUES (3, 'Casey, Riley')
