INSERT INTO tblItem (Name, Price, Qty, Active, AddedOn, Note) VALUES (@Name, @Price, @Qty, @Active, @AddedOn, @Note);
SELECT last_insert_rowid() AS NewID;
