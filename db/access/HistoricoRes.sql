-- HistoricoRes.mdb, HistoricoResBC.mdb and HistoricoResBM.mdb (\Drasara\Historicos\): the results history of
-- football (sport 1), sport 3 and sport 4, read by the previews (PRF); the three hold the same tables.
-- Equivalencias maps the competition's idCompeUnico to the history's divisions.
CREATE TABLE Equivalencias (
  idUnico INTEGER NOT NULL,
  Division INTEGER NOT NULL,
  LocVis INTEGER NOT NULL DEFAULT 0,
  Completa INTEGER NULL,
  AñoResultados INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE Resultados (
  Temporada INTEGER NOT NULL,
  Division INTEGER NOT NULL,
  CodFase INTEGER NOT NULL DEFAULT 0,
  Jornada INTEGER NOT NULL DEFAULT 0,
  Fecha TEXT NULL,
  CodigoLoc INTEGER NOT NULL,
  CodigoVis INTEGER NOT NULL,
  GolesLoc INTEGER NOT NULL DEFAULT 0,
  GolesVis INTEGER NOT NULL DEFAULT 0,
  PuestoLoc INTEGER NOT NULL DEFAULT 0,
  PuestoVis INTEGER NOT NULL DEFAULT 0,
  PuntosLoc INTEGER NOT NULL DEFAULT 0,
  PuntosVis INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE Palmares (
  Temporada INTEGER NOT NULL,
  Division INTEGER NOT NULL,
  CodigoEquipo INTEGER NOT NULL,
  CodFase INTEGER NOT NULL DEFAULT 0,
  Puesto INTEGER NOT NULL DEFAULT 0,
  PJ INTEGER NOT NULL DEFAULT 0,
  PG INTEGER NOT NULL DEFAULT 0,
  PP INTEGER NOT NULL DEFAULT 0,
  GF INTEGER NOT NULL DEFAULT 0,
  GC INTEGER NOT NULL DEFAULT 0
);
