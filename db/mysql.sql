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

CREATE TABLE IF NOT EXISTS Paises (
  Pais VARCHAR(3) NOT NULL PRIMARY KEY,
  PaisINT VARCHAR(3) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS Equipos (
  idEquipo INT NOT NULL PRIMARY KEY,
  nbEquipo VARCHAR(100) NULL,
  abrEquipo VARCHAR(20) NULL,
  Pais VARCHAR(10) NULL,
  Provincia VARCHAR(100) NULL,
  Localidad VARCHAR(100) NULL,
  idEstadio INT NULL,
  idPresidente INT NULL,
  InternacionalRkg INT NULL,
  PaginaWeb VARCHAR(255) NULL,
  idEquipoOpta INT NULL,
  idEquipoSDAPI VARCHAR(50) NULL,
  Fundacion INT NULL
);

CREATE TABLE IF NOT EXISTS EquiposTemporadas (
  idCompe INT NOT NULL,
  idEquipo INT NOT NULL,
  PRIMARY KEY (idCompe, idEquipo)
);

CREATE TABLE IF NOT EXISTS Equipaciones (
  idEquipo INT NOT NULL,
  idEquipacion INT NOT NULL,
  idPrenda INT NOT NULL,
  codColorHtml VARCHAR(7) NULL,
  PRIMARY KEY (idEquipo, idEquipacion, idPrenda)
);

CREATE TABLE IF NOT EXISTS Jugadores (
  idJugador INT NOT NULL PRIMARY KEY,
  idDeporte INT NULL,
  idEquipo INT NULL,
  nbJugador VARCHAR(100) NULL,
  ncJugador VARCHAR(100) NULL,
  abrJugador VARCHAR(50) NULL,
  Pais VARCHAR(10) NULL,
  FechaNac VARCHAR(8) NULL,
  idDemarcacion INT NULL,
  idDemarcacionDet INT NULL,
  Altura INT NULL,
  Peso INT NULL,
  Dorsal INT NULL,
  idConcepto5 INT NOT NULL DEFAULT 0,
  idConcepto6 INT NOT NULL DEFAULT 0,
  idJugadorOpta INT NULL,
  InternacionalNro INT NULL
);

CREATE TABLE IF NOT EXISTS JugadoresTemporadas (
  idCompe INT NOT NULL,
  idJugador INT NOT NULL,
  idEquipo INT NULL,
  Dorsal INT NULL,
  PRIMARY KEY (idCompe, idJugador)
);

CREATE TABLE IF NOT EXISTS Arbitros (
  idArbitro INT NOT NULL PRIMARY KEY,
  nbArbitro VARCHAR(100) NULL,
  Pais VARCHAR(10) NULL,
  FechaNac VARCHAR(8) NULL,
  Profesion VARCHAR(100) NULL,
  InternacionalNro INT NULL,
  Colegio VARCHAR(100) NULL
);

CREATE TABLE IF NOT EXISTS ArbitrosTemporadas (
  idCompe INT NOT NULL,
  idArbitro INT NOT NULL,
  PRIMARY KEY (idCompe, idArbitro)
);

CREATE TABLE IF NOT EXISTS CalendarioArbitros (
  idCompe INT NOT NULL,
  idCal INT NOT NULL,
  idOrden INT NOT NULL DEFAULT 1,
  idArbitro INT NOT NULL,
  PRIMARY KEY (idCompe, idCal, idOrden)
);

CREATE TABLE IF NOT EXISTS Entrenadores (
  idEntrenador INT NOT NULL PRIMARY KEY,
  nbEntrenador VARCHAR(100) NULL,
  Pais VARCHAR(10) NULL,
  FechaNac VARCHAR(8) NULL,
  idTipoEntrenador INT NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS EntrenadoresTemporadas (
  idCompe INT NOT NULL,
  idEntrenador INT NOT NULL,
  idEquipo INT NOT NULL DEFAULT 0,
  PRIMARY KEY (idCompe, idEntrenador, idEquipo)
);

CREATE TABLE IF NOT EXISTS Presidentes (
  idPresidente INT NOT NULL PRIMARY KEY,
  nbPresidente VARCHAR(100) NULL
);

CREATE TABLE IF NOT EXISTS Estadios (
  idEstadio INT NOT NULL PRIMARY KEY,
  nbEstadio VARCHAR(100) NULL,
  Pais VARCHAR(10) NULL,
  Localidad VARCHAR(100) NULL,
  Provincia VARCHAR(100) NULL,
  Capacidad INT NULL,
  Largo INT NULL,
  Ancho INT NULL,
  idZonaHoraria INT NULL,
  Direccion VARCHAR(255) NULL,
  Coordenadas VARCHAR(50) NULL,
  Fundacion INT NULL,
  FechaUltModif VARCHAR(8) NULL
);

CREATE TABLE IF NOT EXISTS EstadiosTemporadas (
  idCompe INT NOT NULL,
  idEstadio INT NOT NULL,
  PRIMARY KEY (idCompe, idEstadio)
);

CREATE TABLE IF NOT EXISTS Calendario (
  idCompe INT NOT NULL,
  idCal INT NOT NULL,
  Jornada INT NOT NULL DEFAULT 0,
  idEstado INT NOT NULL DEFAULT 0,
  idLoc INT NULL,
  idLoc2 INT NULL,
  idVis INT NULL,
  idVis2 INT NULL,
  idEstadio INT NULL,
  PRIMARY KEY (idCompe, idCal)
);

CREATE TABLE IF NOT EXISTS CalendarioDavis (
  idCompe INT NOT NULL,
  idCal INT NOT NULL,
  idLoc INT NULL,
  idVis INT NULL,
  PRIMARY KEY (idCompe, idCal)
);

CREATE TABLE IF NOT EXISTS ClasificacionPruebas (
  idCompe INT NOT NULL,
  idClf INT NOT NULL DEFAULT 0,
  idPruebaUnico INT NOT NULL DEFAULT 0,
  Jornada INT NOT NULL DEFAULT 0,
  idJugador INT NULL,
  idEquipo INT NULL
);

CREATE TABLE IF NOT EXISTS ClasificacionTenis (
  idCompe INT NOT NULL,
  idJugador INT NOT NULL,
  Fecha VARCHAR(8) NOT NULL,
  Puesto INT NOT NULL DEFAULT 0,
  PRIMARY KEY (idCompe, idJugador, Fecha)
);

CREATE TABLE IF NOT EXISTS CompeticionesUID (
  idCompeUnico INT NOT NULL PRIMARY KEY,
  idTipoEquipo INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Palmares_Jugadores (
  idTipoProtagonista INT NOT NULL,
  idProtagonista INT NOT NULL,
  idCompeUnico INT NOT NULL,
  idEquipo INT NOT NULL DEFAULT 0,
  Year INT NOT NULL DEFAULT 0,
  NPJ INT NOT NULL DEFAULT 0
);
