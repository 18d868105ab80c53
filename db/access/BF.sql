-- BF<COM5>.mdb: a competition's flow statistics (an SQLite file standing in for the Access file).
CREATE TABLE EquiposFlow (
  CodigoEquipo INTEGER NOT NULL PRIMARY KEY,
  NombreEquipo TEXT NOT NULL DEFAULT '',
  NPartidosJugados INTEGER NOT NULL DEFAULT 0,
  NRecuperaciones INTEGER
);
CREATE TABLE JugadoresFlow (
  NidJugador INTEGER NOT NULL,
  CodigoEquipo INTEGER NOT NULL,
  Nombre TEXT NOT NULL DEFAULT '',
  NombreEquipo TEXT NOT NULL DEFAULT '',
  NMinutosJugados INTEGER NOT NULL DEFAULT 0,
  NPartidosJugados INTEGER NOT NULL DEFAULT 0,
  NRecuperaciones INTEGER,
  PRIMARY KEY (NidJugador, CodigoEquipo)
);
