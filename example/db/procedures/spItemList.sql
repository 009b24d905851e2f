SELECT ItemID, Name, Price FROM tblItem;
