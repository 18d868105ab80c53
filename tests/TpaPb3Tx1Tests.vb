''' <summary>
''' Tests for the TPA, PB3 and TX1 products of Salida.Generar. TPA writes reference lists of
''' countries, televisions, agency categories and time zones. PB3 writes one match with team and
''' player statistics, and TX1 writes a text summary of a competition. Each output is expected both
''' on line and in the competition's store. The constructor resets fifteen tables and seeds two
''' competitions, four teams and one coach, and the PB3 tests add statistics through the shared
''' Estadisticas helper. Each product is also checked for returning -3000 on a failed query and
''' writing normally on the next run.
''' </summary>
Public Class TpaPb3Tx1Tests
    Implements IClassFixture(Of BaseDatos)

    Private ReadOnly bd As ADODB.Connection
    Private ReadOnly salida As New Salida

    ' Competition 10 (sport 3, type 2) and 11 (sport 1, type 11); teams 101 (coach 5) to 104.
    Public Sub New(ByVal base As BaseDatos)
        ' xUnit gives every test a fresh instance, so this reset runs before each one on the
        ' shared connection.
        bd = base.Conexion
        For Each sTabla In {"Competiciones", "Paises", "Televisiones", "Conceptos", "TimeZones", "Calendario", "Estadios", "Equipos", "Entrenadores",
                            "Jugadores", "ClasificacionesXmlCampos", "Estadisticas_OD_Equipos_Partidos", "Estadisticas_OD_Jugadores_Partidos", "ClasificacionFin", "Alias"}
            bd.Execute("DELETE FROM " & sTabla)
        Next
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idTipoCompe, NJornadas) VALUES (10, 3, 'Liga', 2025, 2, 30), (11, 1, 'Copa', 2025, 11, 0)")
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, idEntrenador) VALUES (101, 'Real Norte', 'RNO', 5), (102, 'Atlético Sur', 'ASU', 0), (103, 'Club Este', 'CES', 0), (104, 'Unión Oeste', 'UOE', 0)")
        bd.Execute("INSERT INTO Entrenadores (idEntrenador, nbEntrenador) VALUES (5, 'Luis Pérez')")
    End Sub

    <Fact>
    Public Sub TPA_escribe_paises_televisiones_categorias_y_zonas_y_lo_copia_en_linea()
        ' Spain is inserted after England, so the sorted output shows order by name rather than by
        ' insertion.
        bd.Execute("INSERT INTO Paises (idPais, Pais, nbPais, PaisINT, nbPaisINT, idPaisISO, AlfaISO3, nbPaisPOR) VALUES " &
                   "(2, 'ING', 'Inglaterra', 'ENG', 'England', 826, 'GBR', 'Inglaterra'), (1, 'ESP', 'España', 'ESP', 'Spain', 724, 'ESP', 'Espanha')")
        bd.Execute("INSERT INTO Televisiones (idTV, nbTV, abrTV) VALUES (1, 'Canal Uno', 'C1')")
        ' Only the type 12 concept becomes an agency category; the type 4 row is excluded.
        bd.Execute("INSERT INTO Conceptos (idTipo, idConcepto, nbConcepto, abrConcepto) VALUES (12, 1, 'Nacional', 'NAC'), (4, 2, 'Fútbol', 'FUT')")
        bd.Execute("INSERT INTO TimeZones (idZona, Pais_Zona, idPaisISO, LatLong) VALUES (1, 'España (Madrid)', 724, '+4024-00342')")

        Assert.Equal(0S, salida.Generar(bd, "TPA", "COM=10"))

        Dim raiz = XDocument.Load(salida.OnLine("TPA_00010.Xml")).Root
        Dim paises = raiz.Element("Paises").Elements("PAIS").ToList()
        ' NB is the Spanish name in upper case, and ESPAÑA sorts before INGLATERRA.
        Assert.Equal({"ESPAÑA", "INGLATERRA"}, paises.Select(Function(p) p.Attribute("NB").Value))
        ' These attributes come, in order, from nbPaisINT, PaisINT, idPaisISO, AlfaISO3 and
        ' nbPaisPOR.
        Assert.Equal("Spain|ESP|724|ESP|Espanha", String.Join("|", {"NBCOI", "SIGLASCOI", "IDISO3166", "SISO3166", "NBPOR"}.Select(Function(a) paises(0).Attribute(a).Value)))
        Assert.Equal("C1", raiz.Element("Teles").Element("TELE").Attribute("NC").Value)
        Assert.Equal({"NAC"}, raiz.Element("CatAgencia").Elements("CAT").Select(Function(c) c.Attribute("NC").Value))
        Assert.Equal("+4024-00342", raiz.Element("TimeZones").Element("TZ").Attribute("LL").Value)
        Assert.True(File.Exists(salida.Almacen(10, "TPA_00010.Xml")))

        ' A country with no international code or Portuguese name gets them empty.
        bd.Execute("INSERT INTO Paises (idPais, Pais, nbPais, nbPaisINT, idPaisISO, AlfaISO3) VALUES (3, 'AND', 'Andorra', 'Andorra', 20, 'AND')")
        ' The second run overwrites TPA_00010.Xml, and ANDORRA now sorts first.
        Assert.Equal(0S, salida.Generar(bd, "TPA", "COM=10"))
        Dim andorra = XDocument.Load(salida.OnLine("TPA_00010.Xml")).Root.Element("Paises").Element("PAIS")
        Assert.Equal("ANDORRA||", andorra.Attribute("NB").Value & "|" & andorra.Attribute("SIGLASCOI").Value & "|" & andorra.Attribute("NBPOR").Value)
        ' A failure (a type 2 TV with no list) leaves the file closed, so the next run writes it.
        bd.Execute("INSERT INTO Televisiones (idTV, nbTV, abrTV, idTipo) VALUES (2, 'Canal Dos', 'C2', 2)")
        Assert.Equal(-3000S, salida.Generar(bd, "TPA", "COM=10"))
        bd.Execute("DELETE FROM Televisiones WHERE idTV = 2")
        Assert.Equal(0S, salida.Generar(bd, "TPA", "COM=10"))
    End Sub

    ' Team and player statistics: the columns ClasificacionesXmlCampos names for the sport, as its attrPB3.
    Private Sub Estadisticas()
        ' C005 has an empty attrPB3, so it gives no attribute and no legend entry; the sport 1
        ' rows serve the second PB3 test.
        bd.Execute("INSERT INTO ClasificacionesXmlCampos (idDeporte, idTipoProtagonista, Columna, attrPB3, nbDescri) VALUES (3, 2, 'C001', 'PJ', 'Partidos'), (3, 2, 'C002', 'GOL', 'Goles'), (3, 2, 'C003', 'TIR', 'Tiros'), " &
                   "(3, 6, 'C002', 'GOL', 'Goles'), (3, 6, 'C004', 'MIN', 'Minutos'), (3, 6, 'C005', '', 'Sin atributo'), (1, 2, 'C002', 'GOL', 'Goles'), (1, 6, 'C002', 'GOL', 'Goles')")
        ' Match 500's visitor has NULL for C003, which is written below as 0; the match 600 rows
        ' belong to competition 11.
        bd.Execute("INSERT INTO Estadisticas_OD_Equipos_Partidos (idCompe, idCal, idEquipo, C001, C002, C003) VALUES " &
                   "(10, 500, 101, 1, 3, 12), (10, 500, 102, 1, 1, NULL), (11, 600, 101, 0, 1, 0), (11, 600, 102, 0, 1, 0)")
        ' Player 1003 has idDemarcacion 0 but idTipoJugador 7, which the sport 1 test reads as
        ' Pst.
        bd.Execute("INSERT INTO Jugadores (idJugador, nbJugador, idDemarcacion, idTipoJugador) VALUES (1001, 'Ana', 4, 8), (1002, 'Beto', 2, 8), (2001, 'Carla', 3, 8), (1003, 'Dani', 0, 7)")
        ' The row with idJugador 0 is left out of the players, and player 2001 has NULL minutes.
        bd.Execute("INSERT INTO Estadisticas_OD_Jugadores_Partidos (idCompe, idCal, idEquipo, idJugador, C002, C004) VALUES " &
                   "(10, 500, 101, 1001, 2, 90), (10, 500, 101, 1002, 1, 45), (10, 500, 101, 0, 9, 9), (10, 500, 102, 2001, 1, NULL), (11, 600, 101, 1003, 1, 0)")
    End Sub

    <Fact>
    Public Sub PB3_escribe_el_partido_con_las_estadisticas_de_equipos_y_jugadores_y_los_parciales()
        bd.Execute("INSERT INTO Estadios (idEstadio, nbEstadio) VALUES (9, 'Estadio Mayor')")
        ' No period 3 score is given, and the test expects the 5-5 of period 4 to be dropped.
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, CodFase, Jornada, Grupo, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, idEstadio, ResLoc, ResVis, ResL1, ResV1, ResL2, ResV2, ResL4, ResV4) " &
                   "VALUES (500, 10, 2, 5, 'a', 101, 102, 'Real Norte', 'Atlético Sur', '20251102', '2045', 9, 3, 1, 1, 0, 2, 1, 5, 5)")
        Estadisticas()

        Assert.Equal(0S, salida.Generar(bd, "PB3", "COM=10&IDCAL=500"))

        ' The file name joins competition, phase, round and both team ids, zero padded to 5, 2, 2,
        ' 5 and 5 digits.
        Dim raiz = XDocument.Load(salida.OnLine("PB3_00010_02_05_00101_00102.Xml")).Root
        Dim dg = raiz.Element("DG")
        ' Gr 'a' is upper-cased, Fecha 20251102 becomes 2025/11/02 and Hora 2045 becomes 20:45;
        ' EnL and CEnL are team 101's coach from Entrenadores.
        Assert.Equal("02|A|2025/11/02|20:45|3|1|Estadio Mayor|Luis Pérez|5", String.Join("|", {"Fa", "Gr", "Fch", "HO", "GL", "GV", "Est", "EnL", "CEnL"}.Select(Function(a) dg.Attribute(a).Value)))
        ' No penalty columns are set for this match, and PL is absent.
        Assert.Null(dg.Attribute("PL"))
        Dim local = raiz.Element("EquipoLocal")
        ' Team attributes take their attrPB3 names: GOL from C002 and TIR from C003.
        Assert.Equal("3|12", local.Attribute("GOL").Value & "|" & local.Attribute("TIR").Value)
        ' PJ (C001) is not written on the team and, as the legend check below shows, is not listed
        ' there either.
        Assert.Null(local.Attribute("PJ"))
        ' The visitor's NULL C003 is written as 0.
        Assert.Equal("0", raiz.Element("EquipoVisitante").Attribute("TIR").Value)
        ' Players with id above 0, their position from idDemarcacion for sport 3.
        Assert.Equal({"1001|4|2|90", "1002|2|1|45"}, local.Elements("Jugador").Select(Function(j) String.Join("|", {"NID", "Pst", "GOL", "MIN"}.Select(Function(a) j.Attribute(a).Value))))
        ' Player 2001's NULL minutes likewise become 0.
        Assert.Equal("0", raiz.Element("EquipoVisitante").Element("Jugador").Attribute("MIN").Value)
        ' Period scores stop at the first 0-0 period.
        Assert.Equal({"1|1|0", "2|2|1"}, raiz.Element("RCTOS").Elements("RC").Select(Function(r) r.Attribute("ID").Value & "|" & r.Attribute("MLC").Value & "|" & r.Attribute("MVC").Value))
        ' The legend lists each attrPB3 once, sorted by name, with its nbDescri; GOL is defined
        ' for both teams and players but appears once.
        Assert.Equal({"GOL|Goles", "MIN|Minutos", "TIR|Tiros"}, raiz.Element("Leyenda").Elements("ATTR").Select(Function(a) a.Attribute("NOM").Value & "|" & a.Attribute("DES").Value))
        Assert.True(File.Exists(salida.Almacen(10, "PB3_00010_02_05_00101_00102.Xml")))

        ' A team with no statistics row, a short name with "&", a player missing from Jugadores.
        bd.Execute("UPDATE Equipos SET abrEquipo = 'C&E' WHERE idEquipo = 103")
        ' Match 501 has no stadium, penalties or periods, and team 103 has no statistics row.
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, Hora) VALUES (501, 10, 2, 6, 103, 104, 'Club Este', 'Unión Oeste', '20251109', '1800')")
        bd.Execute("INSERT INTO Estadisticas_OD_Jugadores_Partidos (idCompe, idCal, idEquipo, idJugador, C002, C004) VALUES (10, 501, 103, 3001, 1, 60)")
        Assert.Equal(0S, salida.Generar(bd, "PB3", "COM=10&IDCAL=501"))
        raiz = XDocument.Load(salida.OnLine("PB3_00010_02_06_00103_00104.Xml")).Root
        ' The ampersand is escaped when the XML is written and reads back unchanged.
        Assert.Equal("C&E", raiz.Element("DG").Attribute("CORL").Value)
        local = raiz.Element("EquipoLocal")
        Assert.Null(local.Attribute("GOL"))
        ' Player 3001 has no Jugadores row, so Nb is empty and Pst is 0.
        Assert.Equal("3001||0|1|60", String.Join("|", {"NID", "Nb", "Pst", "GOL", "MIN"}.Select(Function(a) local.Element("Jugador").Attribute(a).Value)))
        ' A failure (a column the statistics lack) leaves the file closed, so the next run writes it.
        bd.Execute("INSERT INTO ClasificacionesXmlCampos (idDeporte, idTipoProtagonista, Columna, attrPB3, nbDescri) VALUES (3, 6, 'C999', 'ZZZ', 'Nada')")
        Assert.Equal(-3000S, salida.Generar(bd, "PB3", "COM=10&IDCAL=501"))
        bd.Execute("DELETE FROM ClasificacionesXmlCampos WHERE Columna = 'C999'")
        Assert.Equal(0S, salida.Generar(bd, "PB3", "COM=10&IDCAL=501"))
    End Sub

    <Fact>
    Public Sub PB3_de_otros_deportes_da_penaltis_y_tipo_de_jugador_sin_parciales()
        ' Match 600 has a NULL group, a 1-1 draw, a 4-3 penalty shoot-out and a period 1 score.
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, CodFase, Jornada, Grupo, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, ResLoc, ResVis, PenLoc, PenVis, ResL1, ResV1) " &
                   "VALUES (600, 11, 3, 1, NULL, 101, 102, 'Real Norte', 'Atlético Sur', '20251110', '2100', 1, 1, 4, 3, 1, 0)")
        Estadisticas()

        Assert.Equal(0S, salida.Generar(bd, "PB3", "COM=11&IDCAL=600"))

        Dim raiz = XDocument.Load(salida.OnLine("PB3_00011_03_01_00101_00102.Xml")).Root
        ' Phase 3 is padded to 03, the NULL group becomes a single space, and PL and PV carry the
        ' penalties.
        Assert.Equal("03| |4|3", String.Join("|", {"Fa", "Gr", "PL", "PV"}.Select(Function(a) raiz.Element("DG").Attribute(a).Value)))
        ' For sport 1, Pst is Dani's idTipoJugador 7, not his idDemarcacion 0.
        Assert.Equal("7", raiz.Element("EquipoLocal").Element("Jugador").Attribute("Pst").Value)
        ' No RCTOS element is written, even though ResL1 and ResV1 are set.
        Assert.Null(raiz.Element("RCTOS"))

        ' With no statistic columns for the sport, no statistics and an empty legend.
        bd.Execute("DELETE FROM ClasificacionesXmlCampos WHERE idDeporte = 1")
        Assert.Equal(0S, salida.Generar(bd, "PB3", "COM=11&IDCAL=600"))
        raiz = XDocument.Load(salida.OnLine("PB3_00011_03_01_00101_00102.Xml")).Root
        Assert.Null(raiz.Element("EquipoLocal").Attribute("GOL"))
        Assert.Empty(raiz.Element("Leyenda").Elements("ATTR"))
    End Sub

    <Fact>
    Public Sub PB3_sin_el_partido_devuelve_2005()
        ' A missing match is reported through the return code and the Mensaje text, with no file
        ' checked.
        Assert.Equal(-2005S, salida.Generar(bd, "PB3", "COM=10&IDCAL=999"))
        Assert.Equal("NO EXISTE PARTIDO EN CALENDARIO ID=999", salida.Mensaje)
    End Sub

    <Fact>
    Public Sub TX1_escribe_temporada_titulo_resultados_clasificacion_y_proxima_jornada_y_lo_copia_en_linea()
        ' Round 4 of phase 1 is the last played (a later date than round 3); round 5 is pending.
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, idEstado, ResLoc, ResVis) VALUES " &
                   "(501, 10, 1, 3, 101, 102, 'Real Norte', 'Atlético Sur', '20251120', 7, 1, 0), " &
                   "(511, 10, 1, 4, 104, 102, 'Unión Oeste', 'Atlético Sur', '20251201', 0, 0, 0), " &
                   "(510, 10, 1, 4, 101, 103, 'Real Norte', 'Club Este', '20251201', 7, 2, 2), " &
                   "(520, 10, 1, 5, 103, 104, 'Club Este', 'Unión Oeste', '20991220', 0, 0, 0), " &
                   "(530, 10, 1, 6, 101, 104, 'Real Norte', 'Unión Oeste', '20991227', 0, 0, 0)")
        ' The round 4 rows are inserted out of Puesto order, and team 102 appears only in round 3.
        bd.Execute("INSERT INTO ClasificacionFin (idCompe, CodFase, Jornada, idEquipo, Puesto, NPartidosJugados, NPartidosGanados, NPartidosEmpatados, NPartidosPerdidos, NGolesAFavor, NGolesEnContra, NPuntos) VALUES (10, 1, 4, 103, 2, 4, 1, 2, 1, 5, 6, 5), (10, 1, 4, 101, 1, 4, 3, 1, 0, 9, 3, 10), (10, 1, 3, 102, 1, 3, 3, 0, 0, 6, 1, 9)")
        ' Alias 67 renames the competition and team 101; the alias 50 row is not used.
        bd.Execute("INSERT INTO Alias (idTipoItem, idItem, idAlias, nbAlias) VALUES (1, 10, 67, 'Liga Norte'), (2, 101, 67, 'R. Norte'), (2, 101, 50, 'Otro')")

        Assert.Equal(0S, salida.Generar(bd, "TX1", "COM=10"))

        Dim sFichero As String = salida.Almacen(10, "TX1_00010.txt")
        ' The file starts with FF FE, the byte order mark of UTF-16 little endian, which
        ' Encoding.Unicode reads below.
        Assert.Equal({&HFF, &HFE}, File.ReadAllBytes(sFichero).Take(2).Select(Function(b) CInt(b)))
        ' The title is alias 67 in upper case; played match 510 shows its 2 - 2 while pending
        ' match 511 gets blank scores; the standings follow Puesto; only round 5 is listed as the
        ' next round.
        Assert.Equal({"[TEMPORADA]", "1=TEMPORADA 2025-2026",
                      "[TITULO]", "1=LIGA NORTE",
                      "[RESULTADOS]", "1=R. Norte - Club Este;2 - 2", "2=Unión Oeste - Atlético Sur;  -  ",
                      "[CLASIFICACION]", "1=1. R. Norte;4;3;1;0;9;3;10", "2=2. Club Este;4;1;2;1;5;6;5",
                      "[JORNADA]", "1=Club Este-Unión Oeste"}, File.ReadAllLines(sFichero, Text.Encoding.Unicode))
        ' The on-line copy matches the stored file byte for byte.
        Assert.Equal(File.ReadAllBytes(sFichero), File.ReadAllBytes(salida.OnLine("TX1_00010.txt")))

        ' FAS and JOR name the round whose results and standings are written.
        Assert.Equal(0S, salida.Generar(bd, "TX1", "COM=10&FAS=1&JOR=3"))
        ' Skip(4) passes over the TEMPORADA and TITULO sections; round 3 holds one played match
        ' and team 102's single standings row.
        Assert.Equal({"[RESULTADOS]", "1=R. Norte - Atlético Sur;1 - 0", "[CLASIFICACION]", "1=1. Atlético Sur;3;3;0;0;6;1;9"},
                     File.ReadAllLines(sFichero, Text.Encoding.Unicode).Skip(4).Take(4))

        ' A failed query gives -3000 and leaves the file closed, so the next run writes it.
        bd.Execute("RENAME TABLE ClasificacionFin TO ClasificacionFin_x")
        Assert.Equal(-3000S, salida.Generar(bd, "TX1", "COM=10"))
        bd.Execute("RENAME TABLE ClasificacionFin_x TO ClasificacionFin")
        Assert.Equal(0S, salida.Generar(bd, "TX1", "COM=10"))
    End Sub

End Class
