-- The tables that ProgramPropertyFunction reads. ProgramTypeID is 1 to 7, KeyTypeID 1 (main
-- property), 2 (product level) or 3 (computer).
CREATE TABLE ProgramProperty (
    ProgramTypeID INT NOT NULL,
    PropertyID INT NOT NULL,
    KeyTypeID INT NOT NULL,
    PropertyName VARCHAR(255) NULL,
    Deleted INT NOT NULL DEFAULT 0,
    PRIMARY KEY (ProgramTypeID, PropertyID)
);

CREATE TABLE ProgramPropertyValue (
    ProgramTypeID INT NOT NULL,
    PropertyID INT NOT NULL,
    KeyID INT NOT NULL,
    PropertyValue INT NULL,
    PropertyTextValue VARCHAR(255) NULL,
    PropertyDateValue DATETIME NULL,
    PRIMARY KEY (ProgramTypeID, PropertyID, KeyID)
);
