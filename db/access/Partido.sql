-- A match file named in BasePartidos.BDPartido, with its players in the table that
-- BasePartidos.TablaPartido names (here Partido).
CREATE TABLE Partido (
  NIDJugador INTEGER NOT NULL,
  CodigoEquipo INTEGER NOT NULL,
  NombreJugador TEXT NOT NULL DEFAULT '',
  NomEquipo TEXT NOT NULL DEFAULT '',
  NumeroJugador INTEGER NOT NULL DEFAULT 0,
  CodDemarcacion INTEGER NOT NULL DEFAULT 0,
  NMinutosJugados INTEGER NOT NULL DEFAULT 0
);
