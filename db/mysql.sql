-- MariaDB tables that the library reads, in their plainest form.
-- Dates are text yyyymmdd and times text HHMM.

CREATE TABLE IF NOT EXISTS Competiciones (
  idCompe INT NOT NULL PRIMARY KEY,
  idDeporte INT NOT NULL DEFAULT 1,
  nbCompe VARCHAR(100) NOT NULL DEFAULT '',
  nbCompeOficial VARCHAR(100) NOT NULL DEFAULT '',
  Temporada INT NOT NULL DEFAULT 0,
  idTipoCompe INT NOT NULL DEFAULT 1,
  idTipoEquipo INT NOT NULL DEFAULT 0,
  Division INT NOT NULL DEFAULT 0,
  NJornadas INT NOT NULL DEFAULT 0,
  idTipoClasificacion INT NOT NULL DEFAULT 0,
  idCompeUnico INT NOT NULL DEFAULT 0,
  idCompeOpta INT NOT NULL DEFAULT 0,
  idSeasonOpta INT NOT NULL DEFAULT 0,
  idDirectosOpta INT NOT NULL DEFAULT 0,
  idTipoEstadio INT NOT NULL DEFAULT 0,
  PuntosGanar INT NOT NULL DEFAULT 3,
  PuntosEmpatar INT NOT NULL DEFAULT 1,
  PuntosPerder INT NOT NULL DEFAULT 0,
  idEstado INT NOT NULL DEFAULT 0,
  idCompeSDAPI VARCHAR(50) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS Televisiones (
  idTV INT NOT NULL PRIMARY KEY,
  nbTV VARCHAR(100) NOT NULL DEFAULT '',
  abrTV VARCHAR(20) NOT NULL DEFAULT '',
  idTipo INT NOT NULL DEFAULT 1,
  idsTelevisiones VARCHAR(255) NULL,
  idClase INT NOT NULL DEFAULT 1,
  idCategoria INT NOT NULL DEFAULT 1
);
