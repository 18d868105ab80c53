''' <summary>
''' The fixture feeds CAL, CNC, CNF, CDV and CND (CNC_Preparar).
''' </summary>
Public Class CncTests
    Implements IClassFixture(Of BaseDatos)

    ''' <summary>
    ''' One connection from the class fixture serves every test in the class, so rows left by one
    ''' test stay visible to the next unless the constructor clears them.
    ''' </summary>
    Private ReadOnly bd As ADODB.Connection
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own Salida and with it its
    ''' own temporary folder.
    ''' </summary>
    Private ReadOnly salida As New Salida

    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        ' The delete runs before each test, because all tests share the fixture's database. Every
        ' table a test fills must be in this list, or its rows leak into later tests.
        For Each sTabla In {"Competiciones", "CompeticionesFases", "Calendario", "CalendarioDavis", "CalendarioArbitros", "Arbitros",
                            "Estadios", "Televisiones", "Equipos", "EquiposTemporadas", "Jugadores", "CalendarioPruebas", "ClasificacionPruebas"}
            bd.Execute("DELETE FROM " & sTabla)
        Next
    End Sub

    ''' <summary>
    ''' Reads the stored copy at Raiz\Almacen\&lt;competition padded to five digits&gt;\sFichero.
    ''' For example, 42 and CNC_00042.Xml give Almacen\00042\CNC_00042.Xml.
    ''' </summary>
    Private Function Leer(ByVal iCom As Integer, ByVal sFichero As String) As XElement
        Return XDocument.Load(salida.Almacen(iCom, sFichero)).Root
    End Function

    Private Shared Function Ids(ByVal nodos As IEnumerable(Of XElement)) As String()
        ' Any element without an ID attribute makes Value throw, so a missing ID fails the test
        ' instead of being skipped.
        Return nodos.Select(Function(n) n.Attribute("ID").Value).ToArray()
    End Function

    ' The idCal of the rows of sTabla marked as sent, in order.
    Private Function Enviados(ByVal sTabla As String) As String
        Dim rs As New ADODB.Recordset
        ' GROUP_CONCAT gives NULL when no row is marked, and Convert.ToString turns that DBNull
        ' into an empty string. The ids are grouped across all competitions in the table.
        rs.Open("SELECT GROUP_CONCAT(idCal ORDER BY idCal) AS ids FROM " & sTabla & " WHERE Enviado = 1", bd)
        Enviados = Convert.ToString(rs.Fields("ids").Value)
        rs.Close()
    End Function

    <Fact>
    Public Sub CAL_de_una_liga_escribe_CNC_y_su_copia_CNF_con_FN_y_FG_y_marca_los_partidos_enviados()
        ' The competition declares two rounds. The teams, stadium and referee rows exist so that
        ' the match attributes can be filled from them.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe, NJornadas) VALUES (42, 1, 'Liga', 1, 2)")
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo) VALUES (1, 'Rojos', 'ROJ'), (2, 'Azules', 'AZU')")
        bd.Execute("INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (42, 1), (42, 2)")
        bd.Execute("INSERT INTO Estadios (idEstadio, nbEstadio) VALUES (5, 'Estadio Uno')")
        bd.Execute("INSERT INTO Arbitros (idArbitro, nbArbitro) VALUES (9, 'Pérez')")
        bd.Execute("INSERT INTO CalendarioArbitros (idCompe, idCal, idOrden, idArbitro) VALUES (42, 1, 1, 9)")
        ' Round 1 has idEstado 7, a 2-1 score and stadium 5. Round 2 has a NULL Hora and idEstadio
        ' 0.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, Jornada, Fecha, Hora, idEstado, idLoc, idVis, nbLoc, nbVis, ResLoc, ResVis, idEstadio) VALUES " &
                   "(42, 1, 1, '20261010', '1800', 7, 1, 2, 'Rojos', 'Azules', 2, 1, 5), (42, 2, 2, '20261020', NULL, 0, 2, 1, 'Azules', 'Rojos', 0, 0, 0)")

        ' A CAL request is expected to produce both CNC and CNF, and return 0.
        Assert.Equal(0S, salida.Generar(bd, "CAL", "COM=42"))

        Dim dg = Leer(42, "CNC_00042.Xml").Element("DG")
        ' In the CNC file, both FN and FG carry the CNC file name.
        Assert.Equal({"CNC_00042.Xml", "CNC_00042.Xml"}, {dg.Attribute("FN").Value, dg.Attribute("FG").Value})
        ' Round 1 is the last played; round 2 is next, and DSIG two days before it.
        Assert.Equal({"01", "02", "20261018"}, {dg.Attribute("ULT").Value, dg.Attribute("JSIG").Value, dg.Attribute("DSIG").Value})

        Dim cnf = Leer(42, "CNF_00042.Xml")
        ' The CNF copy is not a byte copy of CNC, since its FN and FG name the CNF file itself.
        Assert.Equal({"CNF_00042.Xml", "CNF_00042.Xml"}, {cnf.Element("DG").Attribute("FN").Value, cnf.Element("DG").Attribute("FG").Value})
        Assert.Equal({"01", "02"}, Ids(cnf.Element("Fase").Elements("Jor")))
        Dim par = cnf.Descendants("Par").First()
        ' FEC is reformatted from 20261010 to 10-10-2026. EST comes from Estadios row 5, and ARB
        ' from CalendarioArbitros (42, 1) through Arbitros row 9. CORL is the abrEquipo of home
        ' team 1.
        Assert.Equal({"1", "Rojos", "Azules", "2", "1", "10-10-2026", "1800", "Estadio Uno", "Pérez", "ROJ"},
                     {"ID", "EL", "EV", "GL", "GV", "FEC", "HOR", "EST", "ARB", "CORL"}.Select(Function(a) par.Attribute(a).Value))
        ' A NULL Hora comes out as a single space, not an empty attribute.
        Assert.Equal(" ", cnf.Descendants("Par").Last().Attribute("HOR").Value)

        ' The published CNF must match the stored one exactly.
        Assert.Equal(File.ReadAllText(salida.Almacen(42, "CNF_00042.Xml")), File.ReadAllText(salida.OnLine("CNF_00042.Xml")))
        Assert.True(File.Exists(salida.OnLine("CNC_00042.Xml")))
        ' Both rounds are marked as sent, the unplayed one included.
        Assert.Equal("1,2", Enviados("Calendario"))
    End Sub

    <Fact>
    Public Sub CNC_de_eliminatorias_da_una_Fase_por_fase_y_CNF_deja_fuera_los_equipos_por_decidir()
        ' The cup has no NJornadas of its own. Its rounds per phase come from CompeticionesFases.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (50, 1, 'Copa', 2)")
        ' Phase 2 is inserted before phase 1, and the output keeps the order 2 then 1.
        bd.Execute("INSERT INTO CompeticionesFases (idCompe, CodFase, DesFase, TFases, NJornadas) VALUES (50, 2, 'Semifinales', 2, 1), (50, 1, 'Final', 2, 1)")
        ' The final's teams have ids -1 and -2. Its Clf holds free text with an ampersand, to
        ' check that XML escaping round-trips.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, Fecha, idEstado, idLoc, idVis, nbLoc, nbVis, ResLoc, ResVis, PenLoc, PenVis, Clf) VALUES " &
                   "(50, 1, 2, 1, '20261010', 7, 1, 2, 'Rojos', 'Azules', 1, 1, 4, 3, 'L'), (50, 2, 2, 1, '20261011', 7, 3, 4, 'Verdes', 'Negros', 0, 2, 0, 0, 'V'), " &
                   "(50, 3, 1, 1, '20261101', 0, -1, -2, 'Ganador 1', 'Ganador 2', 0, 0, 0, 0, 'A puerta cerrada & sin público')")

        Assert.Equal(0S, salida.Generar(bd, "CNC", "COM=50"))
        Dim cnc = Leer(50, "CNC_00050.Xml")
        Assert.Equal("2,1", cnc.Element("DG").Attribute("NFAS").Value)
        Dim fases = cnc.Elements("Fase").ToList()
        Assert.Equal({"02", "01"}, Ids(fases))
        ' With no group, GR is written as a single space.
        Assert.Equal({"Semifinales", "2", " "}, {fases(0).Attribute("DES").Value, fases(0).Attribute("TFAS").Value, fases(0).Attribute("GR").Value})
        Dim semi = fases(0).Descendants("Par").ToList()
        ' Clf L picks the home side, so CON2 is Rojos and CODG is 1. PL and PV carry the 4-3
        ' shootout beside the 1-1 score.
        Assert.Equal({"1", "1", "4", "3", "Rojos", "1"}, {"GL", "GV", "PL", "PV", "CON2", "CODG"}.Select(Function(a) semi(0).Attribute(a).Value))
        ' Clf V picks the away side, so the second semifinal yields Negros and id 4.
        Assert.Equal({"Negros", "4"}, {semi(1).Attribute("CON2").Value, semi(1).Attribute("CODG").Value})
        Assert.Equal({"3"}, Ids(fases(1).Descendants("Par")))
        ' When the teams are undecided, CON2 carries the Clf text unchanged.
        Assert.Equal("A puerta cerrada & sin público", fases(1).Descendants("Par")(0).Attribute("CON2").Value)

        Assert.Equal(0S, salida.Generar(bd, "CNF", "COM=50"))
        Dim cnf = Leer(50, "CNF_00050.Xml")
        ' CNF drops phase 01, whose only match has negative team ids.
        Assert.Equal({"02"}, Ids(cnf.Elements("Fase")))
        Assert.Equal({"1", "2"}, Ids(cnf.Descendants("Par")))
        Assert.True(File.Exists(salida.OnLine("CNF_00050.Xml")))
        ' After both runs, only rows 1 and 2 are marked. Row 3, which CNF leaves out, stays
        ' unmarked.
        Assert.Equal("1,2", Enviados("Calendario"))
    End Sub

    <Fact>
    Public Sub CDV_escribe_cada_eliminatoria_Davis_con_sus_partidos_y_marca_ambas_tablas()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (60, 12, 'Davis', 11)")
        ' The TV list ,3,8, is expected back in CTVS as 3,8, without its outer commas.
        bd.Execute("INSERT INTO Televisiones (idTV, nbTV, idsTelevisiones) VALUES (3, 'Canal 3', ',3,8,')")
        bd.Execute("INSERT INTO CalendarioDavis (idCompe, idCal, Fecha, idEstado, idLoc, idVis, nbLoc, nbVis, PaisLoc, PaisVis, ResLoc) VALUES " &
                   "(60, 100, '20261120', 1, 1, 3, 'España', 'Francia', 'ESP', 'FRA', 1)")
        ' Rubber 102 is not televised.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, idCalDavis, Orden, Fecha, idEstado, idLoc, idVis, nbLoc, nbVis, ResLoc, ResL1, ResV1, ResL2, ResV2, idTV, Clf) VALUES " &
                   "(60, 101, 100, 1, '20261120', 7, 11, 21, 'Uno', 'Tres', 2, 6, 4, 6, 3, 3, 'L'), (60, 102, 100, 2, '20261120', 0, 12, 22, 'Dos', 'Cuatro', 0, 0, 0, 0, 0, 0, '')")

        Assert.Equal(0S, salida.Generar(bd, "CDV", "COM=60"))

        ' The CDV output is read from the OnLine folder, not from storage.
        Dim eliminatoria = XDocument.Load(salida.OnLine("CDV_00060.Xml")).Root.Element("Fase").Element("Jor").Element("Par")
        Assert.Equal({"100", "España", "Francia", "1"}, {"ID", "EL", "EV", "GL"}.Select(Function(a) eliminatoria.Attribute(a).Value))
        Dim partidos = eliminatoria.Elements("Ptd").ToList()
        Assert.Equal({"101", "102"}, Ids(partidos))
        ' CON1 joins the sets as home-away pairs split by semicolons: 6-4 from ResL1/ResV1 and 6-3
        ' from ResL2/ResV2. TV is the name of idTV 3.
        Assert.Equal({"6-4;6-3", "Canal 3", "3,8"}, {partidos(0).Attribute("CON1").Value, partidos(0).Attribute("TV").Value, partidos(0).Attribute("CTVS").Value})
        ' With idTV 0, TV is still present but empty.
        Assert.Equal("", partidos(1).Attribute("TV").Value)
        Assert.Equal("100", Enviados("CalendarioDavis"))
        ' Both the tie and its rubbers are marked sent.
        Assert.Equal("101,102", Enviados("Calendario"))
    End Sub

    <Fact>
    Public Sub CND_da_el_resultado_de_un_partido_de_tenis_sin_terminar_y_CNC_lo_deja_a_cero()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (80, 12, 'Torneo', 2)")
        ' The match has idEstado 1, a 1-0 score and sets 6-2 and 3-1.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, Fecha, idEstado, idLoc, idVis, nbLoc, nbVis, ResLoc, ResVis, ResL1, ResV1, ResL2, ResV2) VALUES " &
                   "(80, 1, '20260601', 1, 11, 21, 'Uno', 'Tres', 1, 0, 6, 2, 3, 1)")

        Assert.Equal(0S, salida.Generar(bd, "CND", "COM=80"))
        Dim par = Leer(80, "CND_00080.Xml").Descendants("Par").Single()
        ' CND reports the partial score and sets.
        Assert.Equal({"1", "0", "6-2;3-1"}, {par.Attribute("GL").Value, par.Attribute("GV").Value, par.Attribute("CON1").Value})

        Assert.Equal(0S, salida.Generar(bd, "CNC", "COM=80"))
        par = Leer(80, "CNC_00080.Xml").Descendants("Par").Single()
        ' CNC on the same row zeroes GL and GV and leaves CON1 empty.
        Assert.Equal({"0", "0", ""}, {par.Attribute("GL").Value, par.Attribute("GV").Value, par.Attribute("CON1").Value})
    End Sub

    <Fact>
    Public Sub CAL_de_motos_recorre_las_tres_competiciones_con_sus_pruebas_y_ganadores()
        ' The three competitions share sport 10 and type 7, and each has its own idCompeUnico.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe, idCompeUnico) VALUES " &
                   "(500, 10, 'Uno', 7, 7300), (501, 10, 'Dos', 7, 7301), (502, 10, 'Tres', 7, 7302)")
        bd.Execute("INSERT INTO Jugadores (idJugador, ncJugador) VALUES (31, 'Piloto A'), (32, 'Piloto B')")
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, Jornada, Fecha, idEstado, nbLoc) VALUES (500, 1, 1, '20260301', 7, 'GP'), (501, 1, 1, '20260301', 7, 'GP'), (502, 1, 1, '20260301', 7, 'GP')")
        ' The race exists in all three competitions, while the practice exists only in 500 and
        ' 502.
        bd.Execute("INSERT INTO CalendarioPruebas (idCompe, idCal, idPrueba, idPruebaUnico, nbPrueba, Orden, Fecha, Hora, idEstado) VALUES " &
                   "(500, 1, 1, -1, 'Carrera', 1, '20260301', '2000', 7), (501, 1, 1, -1, 'Carrera', 1, '20260301', '1800', 7), (502, 1, 1, -1, 'Carrera', 1, '20260301', '1600', 7), " &
                   "(500, 1, 2, -2, 'Libres', 2, '20260228', '1000', 7), (502, 1, 2, -2, 'Libres', 2, '20260228', '0900', 7)")
        bd.Execute("INSERT INTO ClasificacionPruebas (idCompe, idClf, Jornada, idPruebaUnico, Puesto, idJugador) VALUES (500, 1, 1, 1, 1, 31), (502, 1, 1, 1, 1, 32)")

        ' One request for 501 is expected to produce output for all three competitions.
        Assert.Equal(0S, salida.Generar(bd, "CAL", "COM=501"))

        For Each iCom In {500, 501, 502}
            Assert.True(File.Exists(salida.OnLine(String.Format("CNF_{0:00000}.Xml", iCom))))
        Next
        Dim par = Leer(500, "CNC_00500.Xml").Descendants("Par").Single()
        ' The second championship has no winner nor practice: its slots stay empty.
        Assert.Equal({"S", "Piloto A##Piloto B", "31##32"}, {par.Attribute("PRB").Value, par.Attribute("PTO1").Value, par.Attribute("IDPTO1").Value})
        Dim prueba = par.Element("Prb")
        ' THOR lists each competition's time in the order 500, 501, 502. PHOR is 500's own time.
        Assert.Equal({"1", "Carrera", "2000", "2000,1800,1600"}, {"ID", "PDES", "PHOR", "THOR"}.Select(Function(a) prueba.Attribute(a).Value))
        ' The practice gives 1000,,0900, an empty middle slot for 501.
        Assert.Equal("1000,,0900", par.Elements("Prb").Last().Attribute("THOR").Value)
        ' Each competition's idCal 1 is marked, and GROUP_CONCAT over all competitions gives
        ' 1,1,1.
        Assert.Equal("1,1,1", Enviados("Calendario"))
    End Sub

End Class
