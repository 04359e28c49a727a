-- The label jobs, the stored templates and the three procedures ServiceEtiquetas calls (MariaDB).
CREATE TABLE IF NOT EXISTS Trabajos (
    Id INT AUTO_INCREMENT PRIMARY KEY,
    Modelo INT NOT NULL,
    Impresora VARCHAR(100) NOT NULL,
    Datos TEXT NOT NULL,
    Estado CHAR(1) NOT NULL DEFAULT 'P',
    Log VARCHAR(50) NULL,
    Fecha DATETIME NULL
);

CREATE TABLE IF NOT EXISTS Plantillas (
    Id INT PRIMARY KEY,
    Plantilla TEXT NOT NULL
);

DROP PROCEDURE IF EXISTS WETIQ_TRAER_PENDIENTES;
CREATE PROCEDURE WETIQ_TRAER_PENDIENTES()
    SELECT Id, Modelo, Impresora, Datos FROM Trabajos WHERE Estado = 'P' ORDER BY Id;

DROP PROCEDURE IF EXISTS WETIQ_TRABAJOS_UPDATE;
CREATE PROCEDURE WETIQ_TRABAJOS_UPDATE(IN Id INT, IN Estado CHAR(1), IN Log VARCHAR(50), IN Fecha DATETIME)
    UPDATE Trabajos SET Trabajos.Estado = Estado, Trabajos.Log = Log, Trabajos.Fecha = Fecha WHERE Trabajos.Id = Id;

DROP PROCEDURE IF EXISTS WETIQ_TRAER_PLANTILLA;
CREATE PROCEDURE WETIQ_TRAER_PLANTILLA(IN Id INT)
    SELECT Plantillas.Plantilla FROM Plantillas WHERE Plantillas.Id = Id;
