-- Tablas que usa la clase SAT. Crear la base de datos con: sqlite3 sat.db < src/SAT.sql
-- Las fechas se guardan con datetime() como texto 'AAAA-MM-DD HH:MM:SS' y se comparan con BETWEEN.
CREATE TABLE CSD (
    NoSerie TEXT,
    fechaInicialCer TEXT,
    fechaFinalCer TEXT,
    RFC TEXT,
    EstadoCer TEXT
);

-- Los limites de folio se comparan como numeros.
CREATE TABLE Folios (
    RFC TEXT,
    NoAprobacion INTEGER,
    AnoAprobacion INTEGER,
    Serie TEXT,
    FolioInicial INTEGER,
    FolioFinal INTEGER
);
