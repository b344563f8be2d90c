-- db/schema.sql in MariaDB's dialect, for the SQL Server stand-in.
CREATE TABLE IF NOT EXISTS Logs (
    id INT AUTO_INCREMENT PRIMARY KEY,
    issue VARCHAR(1000) NULL,
    location VARCHAR(500) NULL,
    logged DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);
DROP PROCEDURE IF EXISTS usp_updateLogs;
DELIMITER //
CREATE PROCEDURE usp_updateLogs(IN issue VARCHAR(1000), IN location VARCHAR(500))
BEGIN
    INSERT INTO Logs (issue, location) VALUES (issue, location);
END //
DELIMITER ;
