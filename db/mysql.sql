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

CREATE TABLE IF NOT EXISTS Calendario (
  idCompe INT NOT NULL,
  idCal INT NOT NULL,
  idEstado INT NOT NULL DEFAULT 0,
  ResLoc INT NOT NULL DEFAULT 0,
  ResVis INT NOT NULL DEFAULT 0,
  PRIMARY KEY (idCompe, idCal)
);

-- The pools: each round (JornadaQuiniela) of a pools competition (idCompeQuiniela) has its
-- fifteen matches (Orden 1 to 15), each one a Calendario match (idCompe, idCal).
CREATE TABLE IF NOT EXISTS Quiniela_Jornadas (
  idCompeQuiniela INT NOT NULL,
  JornadaQuiniela INT NOT NULL,
  Fecha VARCHAR(8) NOT NULL DEFAULT '',
  ApuestasActivas INT NOT NULL DEFAULT 0,
  Recaudacion DECIMAL(15,2) NOT NULL DEFAULT 0,
  Premios DECIMAL(15,2) NOT NULL DEFAULT 0,
  Bote DECIMAL(15,2) NOT NULL DEFAULT 0,
  idEstado INT NOT NULL DEFAULT 0,
  PRIMARY KEY (idCompeQuiniela, JornadaQuiniela)
);

-- Winners and prize per category: idAciertos 10 to 15 hits.
CREATE TABLE IF NOT EXISTS Quiniela_Cantidades (
  idCompeQuiniela INT NOT NULL,
  JornadaQuiniela INT NOT NULL,
  idAciertos INT NOT NULL,
  Acertantes INT NOT NULL DEFAULT 0,
  Cantidad DECIMAL(15,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (idCompeQuiniela, JornadaQuiniela, idAciertos)
);

CREATE TABLE IF NOT EXISTS Quiniela_Calendario (
  idCompeQuiniela INT NOT NULL,
  JornadaQuiniela INT NOT NULL,
  Orden INT NOT NULL,
  idCompe INT NOT NULL DEFAULT 0,
  idCal INT NOT NULL DEFAULT 0,
  CodFase INT NOT NULL DEFAULT 0,
  Jornada INT NOT NULL DEFAULT 0,
  idLoc INT NOT NULL DEFAULT 0,
  idVis INT NOT NULL DEFAULT 0,
  ResLoc INT NOT NULL DEFAULT -1,
  ResVis INT NOT NULL DEFAULT -1,
  Signo VARCHAR(5) NOT NULL DEFAULT '',
  SignoP VARCHAR(5) NOT NULL DEFAULT '',
  idEstado INT NOT NULL DEFAULT 0,
  NoActualizar INT NOT NULL DEFAULT 0,
  PRIMARY KEY (idCompeQuiniela, JornadaQuiniela, Orden)
);

CREATE TABLE IF NOT EXISTS Quiniela_Equipos (
  idEquipo INT NOT NULL PRIMARY KEY,
  nbEquipo VARCHAR(100) NOT NULL DEFAULT ''
);
