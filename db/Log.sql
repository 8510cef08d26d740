-- Log.dat: the system log file (LogSystem Processor, frmLogViewer; the Handler's error log).
-- Plain T-SQL; the SQL Server / Access stand-in (stubs/SqlServerStandIn) builds a new Log.dat from it.

CREATE TABLE [SystemLog] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Source] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [Username] nvarchar(100) NULL,
    [Archived] int NOT NULL DEFAULT 0,
    [DateTime] datetime NULL,
    [LogType] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SystemInfo] (
    [Code] nvarchar(50) NOT NULL,
    [Description] nvarchar(255) NULL
)
GO
