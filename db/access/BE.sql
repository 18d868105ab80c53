-- BE<COM5>.mdb: a competition's general statistics (an SQLite file standing in for the Access
-- file). Statistic columns (NGoles, NTarjetas) are those that ClasificacionesXmlDetalle names.
CREATE TABLE Equipos (
  CodigoEquipo INTEGER NOT NULL PRIMARY KEY,
  NombreEquipo TEXT NOT NULL DEFAULT '',
  NPartidosJugados INTEGER NOT NULL DEFAULT 0,
  NGoles INTEGER, NTarjetas INTEGER
);
CREATE TABLE Jugadores (
  NidJugador INTEGER NOT NULL,
  CodigoEquipo INTEGER NOT NULL,
  NombreJugador TEXT NOT NULL DEFAULT '',
  NombreEquipo TEXT NOT NULL DEFAULT '',
  CodDemarcacion INTEGER NOT NULL DEFAULT 0,
  NMinutosJugados INTEGER NOT NULL DEFAULT 0,
  NPartidosJugados INTEGER NOT NULL DEFAULT 0,
  NGolesEnContra INTEGER NOT NULL DEFAULT 0,
  NGoles INTEGER, NTarjetas INTEGER,
  PRIMARY KEY (NidJugador, CodigoEquipo)
);
CREATE TABLE Arbitros (
  ID INTEGER NOT NULL PRIMARY KEY,
  NombreArbitro TEXT NOT NULL DEFAULT '',
  NPartidos INTEGER NOT NULL DEFAULT 0,
  NTarjetas INTEGER
);
-- The match files of the season, each under \Drasara\Estadisticas\BE<COM5>\.
CREATE TABLE BasePartidos (
  BDPartido TEXT NOT NULL PRIMARY KEY,
  TablaPartido TEXT NOT NULL
);
