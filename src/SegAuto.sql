CREATE TABLE movimento (MovDatEnt datetime NOT NULL, MovDatSai datetime NULL);
