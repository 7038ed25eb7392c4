-- Stand-in data definition: the host's category tree in its DBWCust database.
CREATE TABLE TblCategories (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NAME VARCHAR(255) NOT NULL,
    PARENT INT NULL,
    SUBTREE INT NULL,
    SUBDIR VARCHAR(255) NULL,
    ISCLASS CHAR(1) NULL,
    ISSUBTREE CHAR(1) NULL
)
GO
