-- SQLite mirror of src/Database/NLS.sql for the SQL Server stand-in: the same tables and columns,
-- and the stored procedure dbo.UspGetNLSData as a view of the same name.
CREATE TABLE tblNLSData (
    AccountNo NVARCHAR(4000) NULL,
    CustomerName NVARCHAR(4000) NULL,
    Amount NVARCHAR(4000) NULL
);

CREATE TABLE tblNLSLogs (
    BatchID NVARCHAR(100) NOT NULL,
    SorceFilePathName NVARCHAR(4000) NULL,
    TargetFilePathName NVARCHAR(4000) NULL,
    ErrorFilePathName NVARCHAR(4000) NULL,
    BatchLogFilePathName NVARCHAR(4000) NULL,
    IsSuccess BIT NOT NULL,
    ErrorMessage NVARCHAR NULL,
    CreatedOn DATETIME NOT NULL
);

CREATE VIEW UspGetNLSData AS
    SELECT AccountNo, CustomerName, Amount FROM tblNLSData;
