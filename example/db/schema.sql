CREATE TABLE IF NOT EXISTS tblItem (ItemID INTEGER PRIMARY KEY, Name TEXT NOT NULL, Price REAL);
INSERT OR IGNORE INTO tblItem (ItemID, Name, Price) VALUES
 (1, 'Pencil', 0.5), (2, 'Notebook', 3.2), (3, 'Stapler', 7.9), (4, 'Ruler', 1.1), (5, 'Eraser', 0.4),
 (6, 'Marker', 1.8), (7, 'Scissors', 4.5), (8, 'Glue', 2.0), (9, 'Folder', 1.3), (10, 'Tape', 2.7),
 (11, 'Binder', 5.6), (12, 'Calculator', 12.0);
