-- BE<COM5>.mdb (\Drasara\Estadisticas\BE<COM5>\ and \Infofutbol\Estadisticas\BE<COM5>\, COM5 the
-- competition id in five digits): a competition's general statistics, an SQLite file standing in
-- for the Access file. Equipos, Jugadores and Arbitros hold one INTEGER column per statistic that
-- IdiomasPrevias.PreviasXml (NombreCampo) or ClasificacionesXmlDetalle (Columna) names; NGoles,
-- NAsistencias, NTarjetasAmarillas and NTarjetas stand for them here.
CREATE TABLE Descripcion (
  Nivel TEXT NOT NULL DEFAULT ''
);

CREATE TABLE Equipos (
  CodigoEquipo INTEGER NOT NULL PRIMARY KEY,
  NombreEquipo TEXT NOT NULL DEFAULT '',
  NPartidosJugados INTEGER NOT NULL DEFAULT 0,
  NGoles INTEGER DEFAULT 0,
  NAsistencias INTEGER DEFAULT 0,
  NTarjetasAmarillas INTEGER DEFAULT 0,
  NTarjetas INTEGER DEFAULT 0
);

-- NidJugador is the MySQL idJugador.
CREATE TABLE Jugadores (
  NidJugador INTEGER NOT NULL,
  CodigoEquipo INTEGER NOT NULL,
  NombreEquipo TEXT NOT NULL DEFAULT '',
  NombreJugador TEXT NOT NULL DEFAULT '',
  NumeroJugador INTEGER NOT NULL DEFAULT 0,
  CodDemarcacion INTEGER NOT NULL DEFAULT 0,
  NMinutosJugados INTEGER NOT NULL DEFAULT 0,
  NPartidosJugados INTEGER NOT NULL DEFAULT 0,
  NPartidosTitular INTEGER NOT NULL DEFAULT 0,
  NGolesEnContra INTEGER NOT NULL DEFAULT 0,
  NGoles INTEGER DEFAULT 0,
  NAsistencias INTEGER DEFAULT 0,
  NTarjetasAmarillas INTEGER DEFAULT 0,
  NTarjetas INTEGER DEFAULT 0,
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
