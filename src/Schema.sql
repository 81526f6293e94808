-- Tables that cls_SQLLogging writes to. The INSERTs are positional, so the column order matters.
CREATE TABLE MachineInformation (
    MachineName NVARCHAR(255) NOT NULL,
    MachineSerial NVARCHAR(255) NULL,
    ComplianceLastRunTime DATETIME NULL
);

CREATE TABLE AppReporting (
    MachineName NVARCHAR(255) NOT NULL,
    MachineSerial NVARCHAR(255) NULL,
    ComplianceRunTime DATETIME NULL,
    MachineUsername NVARCHAR(255) NULL,
    AppName NVARCHAR(255) NOT NULL,
    AppVersion NVARCHAR(100) NULL,
    AppGUID NVARCHAR(100) NULL,
    AppUninstallString NVARCHAR(2000) NULL,
    AppStatus NVARCHAR(50) NULL
);
