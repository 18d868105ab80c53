-- HistoricoF1.mdb (\Drasara\Historicos\): Formula 1 history read by the previews (PRF, sport 11).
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
  PtoParrilla INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE GrandesPremios (
  NidGP INTEGER NOT NULL PRIMARY KEY,
  NidEstadioGS INTEGER NOT NULL
);

-- Nid_Estadio is the MySQL idEstadio of the circuit.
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
  RecordAño INTEGER NULL,
  RecordPiloto TEXT NULL,
  RecordEquipo TEXT NULL,
  RecordTiempo TEXT NULL,
  RecordNidJugador INTEGER NULL,
  RecordNidEquipo INTEGER NULL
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
  Puntos INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE ClasificacionEquipos (
  Temporada INTEGER NOT NULL,
  NidEquipo INTEGER NOT NULL,
  Puesto INTEGER NOT NULL DEFAULT 0
);
