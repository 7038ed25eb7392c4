-- Demo category tree.
INSERT INTO TblCategories (NAME, PARENT, SUBDIR) VALUES ('ROOT', NULL, 'C:\Vault'), ('Mechanical', 1, 'Mechanical'), ('Electrical', 1, 'Electrical'), ('Pumps', 2, 'Pumps')
GO
