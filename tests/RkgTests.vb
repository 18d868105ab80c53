''' <summary>
''' Integration tests for the RKG product of Salida.Generar. Each test seeds ranking definitions in
''' the shared database and builds per-competition Access databases through Salida.Access. It then
''' calls Generar with a query string and reads back the XML files left in the on-line folder or in
''' the competition's store. For football, the figures come from the BE general database and the BF
''' flow database; for another sport they come from the accumulated statistics tables. Every test
''' relies on the constructor having emptied the ten tables it touches and reinserted teams 1 and 2,
''' and on Generar returning 0 before any file is read.
''' </summary>
Public Class RkgTests
    Implements IClassFixture(Of BaseDatos)

    Private ReadOnly bd As ADODB.Connection
    Private ReadOnly salida As New Salida

    ''' <summary>
    ''' xUnit builds a new instance for every test while the BaseDatos fixture and its connection
    ''' are shared by the class, so deleting and reseeding here keeps rows from one test out of the
    ''' next; Calendario and the accumulated tables are in the list because the second test fills
    ''' them.
    ''' </summary>
    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        For Each sTabla In {"Competiciones", "Servicios", "ClasificacionesXml", "ClasificacionesXmlDetalle", "ClasificacionesXmlAttr",
                            "Estadisticas_OD_Equipos_Acumuladas", "Estadisticas_OD_Jugadores_Acumuladas", "EquiposTemporadas", "Equipos", "Calendario"}
            bd.Execute("DELETE FROM " & sTabla)
        Next
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo) VALUES (1, 'Rayo', 'RAY'), (2, 'Atleti', 'ATM')")
    End Sub

    ''' <summary>
    ''' Reads one attribute from each element in document order; an element lacking it makes
    ''' Attribute return Nothing and the .Value call throw, so a missing attribute fails the test
    ''' instead of being skipped.
    ''' </summary>
    Private Function Atributos(ByVal elementos As IEnumerable(Of XElement), ByVal sAtributo As String) As String()
        Return elementos.Select(Function(e) e.Attribute(sAtributo).Value).ToArray()
    End Function

    <Fact>
    Public Sub RKG_futbol_escribe_las_tablas_de_Servicios_desde_BE_y_BF()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe) VALUES (42, 1, 'Liga')")
        ' Table 103 is served under OTR but gets no ClasificacionesXml row, and table 107 is the
        ' only service tied to a team (1); both cases are checked below.
        bd.Execute("INSERT INTO Servicios (idCompe, idTabla, idEquipo, siglasProducto) VALUES (42, 101, 0, 'DCF'), (42, 102, 0, 'OCF'), (42, 103, 0, 'OTR'), (42, 104, 0, 'OCF')," &
                   " (42, 105, 0, 'OCF'), (42, 106, 0, 'DCF'), (42, 107, 1, 'DCF'), (42, 108, 0, 'DCF')")
        ' NumeroItems 0 leaves tables 101, 106 and 107 uncut in the assertions below, while 102
        ' keeps two players per figure and 108 keeps 35.
        bd.Execute("INSERT INTO ClasificacionesXml (idTabla, siglasProducto, idProtagonista, NumeroItems, idListaAttr, idTipoOrden, OrderBy) VALUES (101, 'DCF', 1, 0, 0, 1, ''), (102, 'OCF', 2, 2, 0, 1, ''), (104, 'OCF', 1, 2, 1, 1, '')," &
                   " (105, 'OCF', 3, 5, 1, 1, ''), (106, 'DCF', 2, 0, 0, 2, 'NRecuperaciones DESC'), (107, 'DCF', 2, 0, 0, 2, 'NRecuperaciones DESC'), (108, 'DCF', 2, 35, 0, 2, 'NGoles DESC')")
        ' Attribute list 1 maps a column to an XML attribute per protagonist: referees (3) get PJ
        ' from NPartidos and teams (1) from NPartidosJugados, as tables 105 and 104 show.
        bd.Execute("INSERT INTO ClasificacionesXmlAttr (idListaAttr, idProtagonista, idDetalle, Columna, AttrXml) VALUES (1, 3, 1, 'NPartidos', 'PJ'), (1, 1, 1, 'NPartidosJugados', 'PJ')")
        ' chkFlow '1' marks a figure read from the BF flow database and '0' one from BE; table
        ' 106's WhereSelect filters the flow rows before they are counted and split.
        bd.Execute("INSERT INTO ClasificacionesXmlDetalle (idTabla, idDetalle, Columna, SeccionXml, WhereSelect, Media, chkFlow) VALUES (101, 1, 'NGoles', 'GOL', '', '1', '0'), (101, 2, 'NRecuperaciones', 'REC', '', '0', '1')," &
                   " (102, 1, 'NGoles', 'GOL', '', '1', '0'), (102, 2, 'NRecuperaciones', 'REC', '', '0', '1'), (104, 1, 'NRecuperaciones', 'REC', '', '0', '1'), (105, 1, 'NTarjetas', 'TAR', '', '1', '0')," &
                   " (106, 1, 'NRecuperaciones', 'REC', 'NRecuperaciones > 0', '0', '1'), (107, 1, 'NRecuperaciones', 'REC', '', '0', '1'), (107, 2, 'NGoles', 'GOL', '', '0', '0'), (108, 1, 'NGoles', 'GOL', '', '0', '0')")
        Dim sCarpeta As String = Path.Combine("Infofutbol", "Estadisticas")
        ' BE for competition 42 gets three named players plus players 100 to 139 of team 1 from
        ' the recursive CTE, 43 in all, which pushes the rankings past the 30-per-file split.
        salida.Access(Path.Combine(sCarpeta, "BE00042", "BE00042.mdb"), "BE",
               "INSERT INTO Equipos (CodigoEquipo, NombreEquipo, NPartidosJugados, NGoles, NTarjetas) VALUES (1, 'Rayo', 10, 15, 3), (2, 'Atleti', 10, 0, 5)",
               "INSERT INTO Jugadores (NidJugador, CodigoEquipo, NombreJugador, NombreEquipo, CodDemarcacion, NMinutosJugados, NPartidosJugados, NGolesEnContra, NGoles, NTarjetas) VALUES (7, 1, 'Pepe', 'Rayo', 2, 900, 10, 0, 6, 1), (8, 2, 'Juan', 'Atleti', 3, 450, 5, 0, 9, 0), (9, 2, 'Luis', 'Atleti', 3, 90, 1, 0, 1, 0)",
               "WITH RECURSIVE n(x) AS (SELECT 100 UNION ALL SELECT x + 1 FROM n WHERE x < 139) INSERT INTO Jugadores (NidJugador, CodigoEquipo, NombreJugador, NombreEquipo, NMinutosJugados, NPartidosJugados, NGoles) SELECT x, 1, 'J' || x, 'Rayo', 90, 1, 0 FROM n",
               "INSERT INTO Arbitros (ID, NombreArbitro, NPartidos, NTarjetas) VALUES (1, 'Uno', 4, 12), (2, 'Dos', 3, 6)")
        ' BF holds players 7 and 8 plus 100 to 131 of team 1: 34 in all, 33 of them in team 1.
        salida.Access(Path.Combine(sCarpeta, "BF00042", "BF00042.mdb"), "BF",
               "INSERT INTO EquiposFlow (CodigoEquipo, NombreEquipo, NPartidosJugados, NRecuperaciones) VALUES (1, 'Rayo', 10, 40), (2, 'Atleti', 10, 20)",
               "INSERT INTO JugadoresFlow (NidJugador, CodigoEquipo, Nombre, NombreEquipo, NMinutosJugados, NPartidosJugados, NRecuperaciones) VALUES (7, 1, 'Pepe', 'Rayo', 54000, 10, 30), (8, 2, 'Juan', 'Atleti', 27000, 5, 50)",
               "WITH RECURSIVE n(x) AS (SELECT 100 UNION ALL SELECT x + 1 FROM n WHERE x < 131) INSERT INTO JugadoresFlow (NidJugador, CodigoEquipo, Nombre, NombreEquipo, NMinutosJugados, NPartidosJugados, NRecuperaciones) SELECT x, 1, 'J' || x, 'Rayo', 5400, 1, 1 FROM n")

        ' A single call with only COM=42 is expected to produce every table defined for the
        ' competition, so all files checked below come from this one run.
        Assert.Equal(0S, salida.Generar(bd, "RKG", "COM=42"))

        ' DCF: each team, by name, with its general figures and average per match, then its flow figures.
        Dim equipos = XDocument.Load(salida.OnLine("DCF_00042_01_00101.Xml")).Root.Element("Equipos").Elements("EQU").ToList()
        ' CE is the team id padded to four digits, so Atleti comes first as 0002.
        Assert.Equal({"0002", "0001"}, Atributos(equipos, "CE"))
        Assert.Equal({"GOL", "REC"}, Atributos(equipos(1).Elements("CON"), "ID"))
        ' Rayo's GOL total 15 comes from BE Equipos and its REC total 40 from BF EquiposFlow.
        Assert.Equal({"15", "40"}, Atributos(equipos(1).Elements("CON"), "TO"))
        ' ME divides the total by Rayo's 10 matches, with two decimals: 15 / 10 = 1.50 and 40 / 10
        ' = 4.00.
        Assert.Equal({"1.50", "4.00"}, Atributos(equipos(1).Elements("CON"), "ME"))

        ' OCF: the players ranked per figure, general then flow, cut at NumeroItems.
        Dim secciones = XDocument.Load(salida.OnLine("OCF_00042_02_00102.Xml")).Root.Element("Jugadores").Elements("CON").ToList()
        Assert.Equal({"GOL", "REC"}, Atributos(secciones, "ID"))
        ' With NumeroItems 2, only Juan (9 goals) and Pepe (6) remain; Luis with 1 and the
        ' zero-goal players are cut.
        Assert.Equal({"8", "7"}, Atributos(secciones(0).Elements("JUG"), "CJ"))
        Assert.Equal({"9", "6"}, Atributos(secciones(0).Elements("JUG"), "TO"))
        ' For players, ME is minutes per goal: Juan 450 / 9 = 50.00, Pepe 900 / 6 = 150.00.
        Assert.Equal({"50.00", "150.00"}, Atributos(secciones(0).Elements("JUG"), "ME"))
        ' The REC ranking uses BF values: Juan 50 before Pepe 30.
        Assert.Equal({"8", "7"}, Atributos(secciones(1).Elements("JUG"), "CJ"))
        ' No file is expected for table 103, which has a service but no definition in
        ' ClasificacionesXml.
        Assert.False(File.Exists(salida.Almacen(42, "OTR_00042_01_00103.Xml")))

        ' OCF of teams: a flow figure read from EquiposFlow.
        Dim flujo = XDocument.Load(salida.OnLine("OCF_00042_01_00104.Xml")).Root.Element("Equipos").Element("CON")
        ' Rayo (40 recoveries) ranks above Atleti (20), and PJ comes from attribute list 1's
        ' NPartidosJugados mapping for teams.
        Assert.Equal({"Rayo", "Atleti"}, Atributos(flujo.Elements(), "NE"))
        Assert.Equal({"10", "10"}, Atributos(flujo.Elements(), "PJ"))

        ' OCF of referees with an attribute list.
        Dim arbitros = XDocument.Load(salida.OnLine("OCF_00042_03_00105.Xml")).Root.Element("Arbitros").Element("CON").Elements().ToList()
        ' NID pads the referee ID to five digits, and PJ takes NPartidos through the same
        ' attribute list.
        Assert.Equal({"00001", "00002"}, Atributos(arbitros, "NID"))
        Assert.Equal({"4", "3"}, Atributos(arbitros, "PJ"))

        ' DCF ordered by a flow figure with its own WHERE, counted in the flow table and split every 30.
        Dim porFlujo = XDocument.Load(salida.OnLine("DCF_00042_02_00106.Xml")).Root.Element("Jugadores").Elements("JUG").ToList()
        ' Juan (50) and Pepe (30) lead; every other flow player has 1, so all pass NRecuperaciones
        ' > 0.
        Assert.Equal({"8", "7"}, Atributos(porFlujo, "ID").Take(2))
        ' The 34 flow players split 30 into the main file and the remaining 4 into the file
        ' suffixed -02.
        Assert.Equal(30, porFlujo.Count)
        Assert.Equal(4, XDocument.Load(salida.OnLine("DCF_00042_02_00106-02.Xml")).Root.Element("Jugadores").Elements("JUG").Count())

        ' The same for one team (Servicios names team 1): one file with all its 33 players.
        Dim delEquipo = XDocument.Load(salida.OnLine("DCF_00042_02_00107.Xml")).Root.Element("Jugadores").Elements("JUG").ToList()
        ' Team 1 has 33 players in the flow table, more than the 30 that split table 106, yet the
        ' team table stays in one file; Pepe leads with 30 recoveries.
        Assert.Equal(33, delEquipo.Count)
        Assert.Equal("7", delEquipo(0).Attribute("ID").Value)
        Assert.False(File.Exists(salida.OnLine("DCF_00042_02_00107-02.Xml")))

        ' All teams capped at 35 of 43 players: 30 in the first file, 5 in the second.
        Assert.Equal({"8", "7", "9"}, Atributos(XDocument.Load(salida.OnLine("DCF_00042_02_00108.Xml")).Root.Element("Jugadores").Elements("JUG"), "ID").Take(3))
        ' Ordered by NGoles DESC (Juan 9, Pepe 6, Luis 1), the 43 BE players are cut to 35, so the
        ' second file, suffixed -01 here, holds 35 - 30 = 5.
        Assert.Equal(30, XDocument.Load(salida.OnLine("DCF_00042_02_00108.Xml")).Root.Element("Jugadores").Elements("JUG").Count())
        Assert.Equal(5, XDocument.Load(salida.OnLine("DCF_00042_02_00108-01.Xml")).Root.Element("Jugadores").Elements("JUG").Count())

        ' A competition with flow figures only: the flow ranking needs no general database.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe) VALUES (46, 1, 'Copa')")
        ' Competition 46 gets only a BF database; no BE file exists under BE00046.
        salida.Access(Path.Combine(sCarpeta, "BF00046", "BF00046.mdb"), "BF",
               "INSERT INTO JugadoresFlow (NidJugador, CodigoEquipo, Nombre, NombreEquipo, NMinutosJugados, NPartidosJugados, NRecuperaciones) VALUES (7, 1, 'Pepe', 'Rayo', 54000, 10, 30)")
        ' TABLA and SIGLAS pick table 107 alone, whose definition was seeded for competition 42
        ' and is reused here for 46.
        Assert.Equal(0S, salida.Generar(bd, "RKG", "COM=46&TABLA=107&SIGLAS=DCF"))
        Dim soloFlujo = XDocument.Load(salida.OnLine("DCF_00046_02_00107.Xml")).Root.Element("Jugadores").Elements("JUG").ToList()
        Assert.Equal({"7"}, Atributos(soloFlujo, "ID"))
        ' The GOL detail of table 107 yields no section here, which leaves REC as the only CON.
        Assert.Equal({"REC"}, Atributos(soloFlujo(0).Elements("CON"), "ID"))
    End Sub

    <Fact>
    Public Sub RKG_otro_deporte_lee_la_tabla_TABLA_de_MySQL()
        ' Sport 3 is not football, so the figures are read from the Estadisticas_OD tables of the
        ' shared database instead of Access files.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe) VALUES (43, 3, 'ACB')")
        ' Rounds (1,3) and (2,9) have idEstado 7 and (1,4) has 0; the DG element below is expected
        ' to name phase 1, round 3.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, codFase, Jornada, idEstado) VALUES (43, 1, 1, 3, 7), (43, 2, 1, 4, 0), (43, 3, 2, 9, 7)")
        bd.Execute("INSERT INTO ClasificacionesXml (idTabla, siglasProducto, idProtagonista, idTipoOrden, OrderBy) VALUES (201, 'DCF', 1, 2, 'C002 DESC')")
        bd.Execute("INSERT INTO ClasificacionesXmlDetalle (idTabla, idDetalle, Columna, SeccionXml, WhereSelect, Media, chkFlow) VALUES (201, 1, 'C002', 'PTS', '', '1', '0'), (201, 2, 'C003', 'REB', '', '0', '0')")
        ' Team 3 has no Equipos row, since the constructor seeds teams 1 and 2 only.
        bd.Execute("INSERT INTO Estadisticas_OD_Equipos_Acumuladas (idCompe, idEquipo, C001, C002, C003) VALUES (43, 1, 10, 800, 300), (43, 2, 10, 900, 200), (43, 3, 10, 700, 100)")
        bd.Execute("INSERT INTO ClasificacionesXml (idTabla, siglasProducto, idProtagonista, NumeroItems) VALUES (202, 'OCF', 1, 5), (203, 'DCF', 2, 101)")
        bd.Execute("INSERT INTO ClasificacionesXmlDetalle (idTabla, idDetalle, Columna, SeccionXml, WhereSelect, Media, chkFlow) VALUES (202, 1, 'C002', 'PTS', '', '1', '0'), (203, 1, 'C002', 'PTS', '', '1', '0')")
        ' The recursive CTE feeds players 1 to 105 of team 1 into INSERT ... SELECT, each with
        ' C002 equal to its id.
        bd.Execute("INSERT INTO Estadisticas_OD_Jugadores_Acumuladas (idCompe, idEquipo, idJugador, C001, C002) WITH RECURSIVE n AS (SELECT 1 AS x UNION ALL SELECT x + 1 FROM n WHERE x < 105) SELECT 43, 1, x, 1, x FROM n")

        Assert.Equal(0S, salida.Generar(bd, "RKG", "COM=43&TABLA=201&SIGLAS=DCF"))

        Dim clf = XDocument.Load(salida.Almacen(43, "DCF_00043_01_00201.Xml")).Root
        Assert.Equal("1", clf.Element("DG").Attribute("CODF").Value)
        Assert.Equal("3", clf.Element("DG").Attribute("JOR").Value)
        Dim equipos = clf.Element("Equipos").Elements("EQU").ToList()
        ' The order follows OrderBy 'C002 DESC': 900, 800, 700.
        Assert.Equal({"0002", "0001", "0003"}, Atributos(equipos, "CE"))
        ' A team with no Equipos row still carries NE, written empty.
        Assert.Equal("", equipos(2).Attribute("NE").Value)
        ' The CON elements follow idDetalle: for team 2, PTS 900 then REB 200.
        Assert.Equal({"900", "200"}, Atributos(equipos(0).Elements("CON"), "TO"))
        ' Unlike the football DCF, no ME attribute is written, even though PTS has Media '1'.
        Assert.Null(equipos(0).Element("CON").Attribute("ME"))

        ' OCF of teams: the team missing from Equipos is ranked with an empty name.
        Assert.Equal(0S, salida.Generar(bd, "RKG", "COM=43&TABLA=202&SIGLAS=OCF"))
        Dim ocf = XDocument.Load(salida.Almacen(43, "OCF_00043_01_00202.Xml")).Root.Element("Equipos").Element("CON").Elements().ToList()
        Assert.Equal({"0002", "0001", "0003"}, Atributos(ocf, "CE"))
        Assert.Equal({"Atleti", "Rayo", ""}, Atributos(ocf, "NE"))

        ' Players capped at 101 of 105: 100 in the first file, 1 in the second.
        Assert.Equal(0S, salida.Generar(bd, "RKG", "COM=43&TABLA=203&SIGLAS=DCF"))
        ' NumeroItems 101 caps the 105 players, and the first file takes 100 of them.
        Assert.Equal(100, XDocument.Load(salida.Almacen(43, "DCF_00043_02_00203.Xml")).Root.Element("Jugadores").Elements("JUG").Count())
        ' The one remaining player, ID 101, goes to the file suffixed -02.
        Assert.Equal({"101"}, Atributos(XDocument.Load(salida.Almacen(43, "DCF_00043_02_00203-02.Xml")).Root.Element("Jugadores").Elements("JUG"), "ID"))
    End Sub

    <Fact>
    Public Sub RKG_Zamora_crea_su_tabla_y_ordena_a_los_porteros_por_coeficiente()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe) VALUES (44, 1, 'Liga')")
        ' Both tables order by NGolesEnContra; 301 lists players (protagonist 2), and 302 uses
        ' protagonist 10 with one file per team.
        bd.Execute("INSERT INTO ClasificacionesXml (idTabla, siglasProducto, idProtagonista, idTipoOrden, OrderBy, NumeroItems) VALUES (301, 'DCF', 2, 2, 'NGolesEnContra', 0), (302, 'DCF', 10, 2, 'NGolesEnContra', 0)")
        bd.Execute("INSERT INTO ClasificacionesXmlDetalle (idTabla, idDetalle, Columna, SeccionXml, WhereSelect, Media, chkFlow) VALUES (301, 1, 'NGoles', 'GOL', '', '0', '0'), (301, 2, 'NRecuperaciones', 'REC', '', '0', '1'), (302, 1, 'NGoles', 'GOL', '', '0', '0')")
        ' Table 302 is expected to write one file for each of the two teams listed here for
        ' competition 44.
        bd.Execute("INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (44, 1), (44, 2)")
        Dim sBE As String = Path.Combine("Infofutbol", "Estadisticas", "BE00044", "BE00044.mdb")
        ' Only BE is seeded for 44, so the REC figure (chkFlow 1) has no flow database;
        ' BasePartidos names the four match databases created below under Drasara.
        salida.Access(sBE, "BE",
               "INSERT INTO Equipos (CodigoEquipo, NombreEquipo, NPartidosJugados, NGoles, NTarjetas) VALUES (1, 'Rayo', 4, 0, 0), (2, 'Atleti', 4, 0, 0)",
               "INSERT INTO Jugadores (NidJugador, CodigoEquipo, NombreJugador, NombreEquipo, CodDemarcacion, NMinutosJugados, NPartidosJugados, NGolesEnContra, NGoles, NTarjetas) VALUES (1, 1, 'Portero A', 'Rayo', 1, 360, 4, 3, 0, 0), (2, 2, 'Portero B', 'Atleti', 1, 360, 4, 6, 1, 0)," &
               " (3, 2, 'Suplente', 'Atleti', 1, 70, 1, 2, 0, 0), (4, 1, 'Delantero', 'Rayo', 3, 360, 4, 0, 5, 0)",
               "INSERT INTO BasePartidos (BDPartido, TablaPartido) VALUES ('P1.mdb', 'Partido'), ('P2.mdb', 'Partido'), ('P3.mdb', 'Partido'), ('P4.mdb', 'Partido')")
        ' Each match database has both goalkeepers with 90 minutes; the substitute has 70 minutes
        ' in P1 and 0 in the other three.
        For Each sPartido In {"P1", "P2", "P3", "P4"}
            salida.Access(Path.Combine("Drasara", "Estadisticas", "BE00044", sPartido & ".mdb"), "Partido",
                   "INSERT INTO Partido (NIDJugador, CodigoEquipo, NombreJugador, NomEquipo, NumeroJugador, CodDemarcacion, NMinutosJugados) VALUES (1, 1, 'Portero A', 'Rayo', 1, 1, 90), (2, 2, 'Portero B', 'Atleti', 1, 1, 90), (3, 2, 'Suplente', 'Atleti', 13, 1, " & If(sPartido = "P1", 70, 0) & ")")
        Next

        Assert.Equal(0S, salida.Generar(bd, "RKG", "COM=44&TABLA=301&SIGLAS=DCF"))

        Dim jugadores = XDocument.Load(salida.OnLine("DCF_00044_02_00301.Xml")).Root.Element("Jugadores").Elements("JUG").ToList()
        ' Only the two regular goalkeepers are listed: the substitute (1 match, 70 minutes) and
        ' the forward with CodDemarcacion 3 are absent.
        Assert.Equal({"1", "2"}, Atributos(jugadores, "ID"))
        ' CO is goals conceded per 90 minutes, ascending: 3 / (360 / 90) = 0.75 and 6 / 4 = 1.5;
        ' commas are mapped to points because the value may carry a comma as its decimal
        ' separator.
        Assert.Equal({"0.75", "1.5"}, Atributos(jugadores, "CO").Select(Function(s) s.Replace(",", ".")))
        ' The first CON of each goalkeeper is GOL: Portero A 0, Portero B 1.
        Assert.Equal({"0", "1"}, Atributos(jugadores.Select(Function(j) j.Element("CON")), "TO"))

        ' Per team (protagonist 10): each team's file holds its own goalkeepers.
        Assert.Equal(0S, salida.Generar(bd, "RKG", "COM=44&TABLA=302&SIGLAS=DCF"))
        ' Per-team file names append the team id padded to five digits, and each file holds only
        ' that team's goalkeeper.
        Assert.Equal({"1"}, Atributos(XDocument.Load(salida.OnLine("DCF_00044_10_00302_00001.Xml")).Root.Element("Jugadores").Elements("JUG"), "ID"))
        Assert.Equal({"2"}, Atributos(XDocument.Load(salida.OnLine("DCF_00044_10_00302_00002.Xml")).Root.Element("Jugadores").Elements("JUG"), "ID"))
    End Sub

End Class
