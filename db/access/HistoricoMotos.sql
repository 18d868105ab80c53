-- HistoricoMotos.mdb (\Drasara\Historicos\): motorcycle history read by the previews (PRF, sport 10).
-- Modalidad is the category, the competition's Division.
-- Resultados: one row per driver and Grand Prix; PtoParrilla is the grid place.
CREATE TABLE Resultados (
  Temporada INTEGER NOT NULL,
  NidGP INTEGER NOT NULL,
  NidJugador INTEGER NOT NULL,
  Jugador TEXT NOT NULL DEFAULT '',
  Pais TEXT NULL,
  NidEquipo INTEGER NOT NULL DEFAULT 0,
  Equipo TEXT NOT NULL DEFAULT '',
  Puesto INTEGER NOT NULL DEFAULT 0,
  PtoParrilla INTEGER NOT NULL DEFAULT 0,
  Modalidad INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE GrandesPremios (
  NidGP INTEGER NOT NULL PRIMARY KEY,
  NidEstadioGS INTEGER NOT NULL
);

-- Nid_Estadio is the MySQL idEstadio of the circuit; the lap records go one set per category
-- (suffix _<Division>).
CREATE TABLE Circuitos (
  Nid_Estadio INTEGER NOT NULL PRIMARY KEY,
  Estadio TEXT NOT NULL DEFAULT '',
  Ciudad TEXT NOT NULL DEFAULT '',
  Pais TEXT NOT NULL DEFAULT '',
  Capacidad INTEGER NOT NULL DEFAULT 0,
  Curvas INTEGER NOT NULL DEFAULT 0,
  CurvasDcha INTEGER NOT NULL DEFAULT 0,
  CurvasIzda INTEGER NOT NULL DEFAULT 0,
  Direccion TEXT NOT NULL DEFAULT '',
  Longitud TEXT NOT NULL DEFAULT '',
  Vueltas INTEGER NULL,
  VelocidadMax INTEGER NULL,
  RecordAño_1 INTEGER NULL,
  RecordPiloto_1 TEXT NULL,
  RecordEquipo_1 TEXT NULL,
  RecordTiempo_1 TEXT NULL,
  RecordNidJugador_1 INTEGER NULL,
  RecordNidEquipo_1 INTEGER NULL,
  RecordAño_2 INTEGER NULL,
  RecordPiloto_2 TEXT NULL,
  RecordEquipo_2 TEXT NULL,
  RecordTiempo_2 TEXT NULL,
  RecordNidJugador_2 INTEGER NULL,
  RecordNidEquipo_2 INTEGER NULL,
  RecordAño_3 INTEGER NULL,
  RecordPiloto_3 TEXT NULL,
  RecordEquipo_3 TEXT NULL,
  RecordTiempo_3 TEXT NULL,
  RecordNidJugador_3 INTEGER NULL,
  RecordNidEquipo_3 INTEGER NULL
);

-- Tipo 1 fastest lap, 3 pole, 4 top speed; Modalidad is the competition's Division.
CREATE TABLE VueltaRapida (
  NidCircuito INTEGER NOT NULL,
  Temporada INTEGER NULL,
  Modalidad INTEGER NOT NULL DEFAULT 0,
  Tipo INTEGER NOT NULL DEFAULT 1,
  Tiempo TEXT NULL,
  Jugador TEXT NULL,
  Equipo TEXT NULL,
  Pais TEXT NULL,
  NidJugador INTEGER NULL,
  NidEquipo INTEGER NULL
);

-- Final standings of earlier seasons; Puntos in tenths of a point.
CREATE TABLE ClasificacionJugadores (
  Temporada INTEGER NOT NULL,
  NidJugador INTEGER NOT NULL,
  Orden INTEGER NOT NULL DEFAULT 0,
  NidEquipo INTEGER NOT NULL DEFAULT 0,
  Equipo TEXT NOT NULL DEFAULT '',
  Puesto INTEGER NOT NULL DEFAULT 0,
  Puntos INTEGER NOT NULL DEFAULT 0,
  Poles INTEGER NOT NULL DEFAULT 0,
  Modalidad INTEGER NOT NULL DEFAULT 0
);
