CREATE TABLE Options (
    OptionKey NVARCHAR(100) NOT NULL,
    OptionValue NVARCHAR(4000) NULL,
    UserID INT NULL,
    LastModifiedBy NVARCHAR(100) NULL,
    LastModifiedAt DATETIME NULL
);
