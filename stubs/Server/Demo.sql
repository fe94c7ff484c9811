CREATE TABLE VeldariaUser (Firstname nvarchar(10) PRIMARY KEY NOT NULL, Surname nvarchar(20) NOT NULL, Age int NOT NULL);
INSERT INTO VeldariaUser VALUES ('Anna', 'Galli', 28);
INSERT INTO VeldariaUser VALUES ('Bruno', 'Conti', 51);
INSERT INTO VeldariaUser VALUES ('Chiara', 'Fabbri', 37);
CREATE TABLE UgiUser (Firstname nvarchar(10) PRIMARY KEY NOT NULL, Surname nvarchar(20) NOT NULL, Age int NOT NULL);
INSERT INTO UgiUser VALUES ('Dario', 'Greco', 45);
INSERT INTO UgiUser VALUES ('Elena', 'Marino', 30);
INSERT INTO UgiUser VALUES ('Franco', 'Villa', 62);
