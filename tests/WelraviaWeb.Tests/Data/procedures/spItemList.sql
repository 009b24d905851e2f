SELECT ItemID, Name, Price, Qty, Active, AddedOn, Note FROM tblItem WHERE Name LIKE @Prefix || '%' ORDER BY ItemID;
