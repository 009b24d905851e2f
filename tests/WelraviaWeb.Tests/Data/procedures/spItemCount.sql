SELECT COUNT(*) AS Total FROM tblItem WHERE Name LIKE @Prefix || '%';
