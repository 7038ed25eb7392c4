-- Demo vault: a user, a few documents, two binders and four numbering formats.
INSERT INTO DBWORKS_USERS (USER_ID, FULLNAME, GROUP_ID) VALUES ('demo', 'Demo User', 'DESIGN')
GO
INSERT INTO DOCUMENT (ID, DESCRIPTION, T, STATE, REVISION, FILE_NAME, FILE_DIRECTORY, CREATION_DATE) VALUES
    ('P-1001', 'Bracket', 'P', 'RELEASED', 'A', 'P-1001.SLDPRT', 'C:\Vault\Parts', '2024-01-10 09:00:00'),
    ('P-1002', 'Shaft', 'P', 'CHECKED_IN', 'B', 'P-1002.SLDPRT', 'C:\Vault\Parts', '2024-02-11 09:00:00'),
    ('A-2001', 'Pump', 'A', 'NEW', 'A', 'A-2001.SLDASM', 'C:\Vault\Assemblies', '2024-03-12 09:00:00'),
    ('P-1002', 'Shaft', 'D', 'CHECKED_IN', 'B', 'P-1002.SLDDRW', 'C:\Vault\Drawings', '2024-02-12 09:00:00')
GO
INSERT INTO AUTONUMBERBINDERS (NAME, LINKFORMATNUMBERS, LINKEDNUMBER) VALUES ('Mechanical', 1, 1002), ('Electrical', 0, 0)
GO
INSERT INTO AUTONUMBER (DESCRIPTION, NUMBERVAL, NUMBERFORMAT, BINDER, BASEPATH, MINRESERVATION, MAXRESERVATION) VALUES
    ('Parts', 1002, 'P-####', 'Mechanical', 'C:\Vault\Parts', 1, 50),
    ('Assemblies', 1002, 'A-####', 'Mechanical', 'C:\Vault\Assemblies', 1, 50),
    ('Cables', 10, 'E-####', 'Electrical', 'C:\Vault\Electrical', 1, 20),
    ('Documents', 500, 'D-####', NULL, 'C:\Vault\Documents', 1, 20)
GO
