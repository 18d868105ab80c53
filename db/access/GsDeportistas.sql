-- GsDeportistas.mdb (an SQLite file standing in for the Access file): tournament names (CR3).
CREATE TABLE IF NOT EXISTS Torneos (
  idCompGeca INTEGER NOT NULL,
  Anno INTEGER NOT NULL,
  idDeporte INTEGER NOT NULL,
  Nombre TEXT NOT NULL DEFAULT '',
  NombreBrasil TEXT NOT NULL DEFAULT '',
  PRIMARY KEY (idCompGeca, Anno, idDeporte)
);
