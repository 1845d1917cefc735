-- Schema of the NLS database: the table that TableName names (the ColumnList columns, as text,
-- in the sheet's order), the batch log table that NLSData.LogTable writes, and the stored
-- procedure that NLSData.ExtractDataFromDB reads.
CREATE TABLE dbo.tblNLSData (
    AccountNo NVARCHAR(4000) NULL,
    CustomerName NVARCHAR(4000) NULL,
    Amount NVARCHAR(4000) NULL
);
GO

CREATE TABLE dbo.tblNLSLogs (
    BatchID NVARCHAR(100) NOT NULL,
    SorceFilePathName NVARCHAR(4000) NULL,
    TargetFilePathName NVARCHAR(4000) NULL,
    ErrorFilePathName NVARCHAR(4000) NULL,
    BatchLogFilePathName NVARCHAR(4000) NULL,
    IsSuccess BIT NOT NULL,
    ErrorMessage NVARCHAR(MAX) NULL,
    CreatedOn DATETIME NOT NULL
);
GO

CREATE PROCEDURE dbo.UspGetNLSData
    @CallingFrom CHAR(1)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT AccountNo, CustomerName, Amount FROM dbo.tblNLSData;
END
GO
