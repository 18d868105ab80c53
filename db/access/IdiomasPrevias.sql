-- IdiomasPrevias.mdb (\Drasara\BasesDatos\): the statistics that the previews (PRF) list.
-- Control is 'AccionesEquipos', 'AccionesJugadores' or 'AccionesEstrella'; NombreCampo names a
-- column of the competition's statistics file BE<COM5>.mdb (Equipos, Jugadores). Demar (stars
-- only): 0 every player, 1 goalkeepers (CodDemarcacion 1), 2 the rest.
CREATE TABLE PreviasXml (
  Control TEXT NOT NULL,
  Indice INTEGER NOT NULL,
  NombreCampo TEXT NOT NULL,
  Nivel INTEGER NOT NULL DEFAULT 0,
  idDeporte INTEGER NOT NULL DEFAULT 1,
  Demar INTEGER NOT NULL DEFAULT 0
);
