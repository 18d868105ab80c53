-- BE<COM5>.mdb (\Drasara\Estadisticas\BE<COM5>\, COM5 the competition id in five digits): the
-- competition's statistics, read by the football previews (PRF). Equipos and Jugadores hold one
-- INTEGER column per action that IdiomasPrevias.PreviasXml names (NombreCampo); NGoles,
-- NAsistencias and NTarjetasAmarillas stand for them here.
CREATE TABLE Descripcion (
  Nivel TEXT NOT NULL DEFAULT ''
);

CREATE TABLE Equipos (
  CodigoEquipo INTEGER NOT NULL PRIMARY KEY,
  NPartidosJugados INTEGER NOT NULL DEFAULT 0,
  NGoles INTEGER NOT NULL DEFAULT 0,
  NAsistencias INTEGER NOT NULL DEFAULT 0,
  NTarjetasAmarillas INTEGER NOT NULL DEFAULT 0
);

-- NidJugador is the MySQL idJugador.
CREATE TABLE Jugadores (
  NidJugador INTEGER NOT NULL PRIMARY KEY,
  CodigoEquipo INTEGER NOT NULL,
  NombreEquipo TEXT NOT NULL DEFAULT '',
  NombreJugador TEXT NOT NULL DEFAULT '',
  NumeroJugador INTEGER NOT NULL DEFAULT 0,
  CodDemarcacion INTEGER NOT NULL DEFAULT 0,
  NMinutosJugados INTEGER NOT NULL DEFAULT 0,
  NPartidosJugados INTEGER NOT NULL DEFAULT 0,
  NPartidosTitular INTEGER NOT NULL DEFAULT 0,
  NGoles INTEGER NOT NULL DEFAULT 0,
  NAsistencias INTEGER NOT NULL DEFAULT 0,
  NTarjetasAmarillas INTEGER NOT NULL DEFAULT 0
);
