-- What WelraRia's own code calls on SQL Server: DataUtil.writeLog runs usp_updateLogs, which keeps
-- each entry in Logs.
CREATE TABLE Logs (
    id INT IDENTITY(1,1) PRIMARY KEY,
    issue VARCHAR(1000) NULL,
    location VARCHAR(500) NULL,
    logged DATETIME NOT NULL DEFAULT GETDATE()
);
GO
CREATE PROCEDURE usp_updateLogs @issue VARCHAR(1000), @location VARCHAR(500)
AS
    INSERT INTO Logs (issue, location) VALUES (@issue, @location);
GO
