''' <summary>
''' CMP and CMJ: the competition's data (teams, players, referees, coaches, presidents,
''' stadiums, kits) from rows the tests make, checked and copied on-line and to \Drasara\CMP\.
''' </summary>
Public Class CmpTests
    Implements IClassFixture(Of BaseDatos)

    Private ReadOnly bd As ADODB.Connection
    Private ReadOnly salida As New Salida

    ''' <summary>
    ''' xUnit builds a new CmpTests for every test while sharing one BaseDatos. This constructor
    ''' therefore empties the listed tables and reloads the same countries, stadiums, teams and
    ''' players before each test, whatever the previous test left behind.
    ''' </summary>
    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        For Each sTabla In {"Competiciones", "Paises", "Equipos", "EquiposTemporadas", "Equipaciones", "Jugadores",
                            "JugadoresTemporadas", "Arbitros", "ArbitrosTemporadas", "CalendarioArbitros", "Entrenadores",
                            "EntrenadoresTemporadas", "Presidentes", "Estadios", "EstadiosTemporadas", "Calendario",
                            "CalendarioDavis", "ClasificacionPruebas", "ClasificacionTenis", "CompeticionesUID", "Palmares_Jugadores"}
            bd.Execute("DELETE FROM " & sTabla)
        Next
        ' The & in team 10's name must come back as the attribute value "Club & Norte", which
        ' XDocument.Parse gives only if the feed escaped it. Player 1001 has the unusable birth
        ' date '9999' and no Opta id.
        bd.Execute("INSERT INTO Paises (Pais, PaisINT) VALUES ('ESP', 'ESP'), ('ARG', 'ARG');" &
                   "INSERT INTO Estadios (idEstadio, nbEstadio, Pais, Localidad, Capacidad, Coordenadas) VALUES " &
                   "(30, 'Estadio Norte', 'ESP', 'Villa', 40000, '(40.4,-3.7)'), (31, 'Campo Sur', 'ESP', 'Pueblo', 8000, ''), (32, 'Pista', 'ESP', 'Centro', 500, '');" &
                   "INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, Pais, Localidad, idEstadio, idPresidente, PaginaWeb, idEquipoOpta, idEquipoSDAPI) VALUES " &
                   "(10, 'Club & Norte', 'NOR', 'ESP', 'Villa', 30, 50, 'www.norte.es', 100, 'sdN'), (11, 'Club Sur', 'SUR', 'ESP', 'Pueblo', 31, 0, '', 101, 'sdS');" &
                   "INSERT INTO Jugadores (idJugador, idEquipo, nbJugador, Pais, FechaNac, idDemarcacion, Dorsal, idConcepto6, idJugadorOpta) VALUES " &
                   "(1000, 10, 'Juan', 'ARG', '19950102', 4, 7, 2, 5000), (1001, 11, 'Luis', 'ESP', '9999', 1, 1, 1, NULL), (1002, 11, 'Pablo', 'ESP', '19900101', 2, 5, 1, NULL)")
    End Sub

    ''' <summary>
    ''' Runs one feed and requires result 0. It then checks that the store copy, the on-line copy
    ''' and the \Drasara\CMP\ copy under salida.Raiz have identical text before parsing it; iCom 7
    ''' gives the file name CMP_00007.Xml.
    ''' </summary>
    Private Function Generar(ByVal sTipo As String, ByVal iCom As Integer) As XElement
        Assert.Equal(0S, salida.Generar(bd, sTipo, "COM=" & iCom))
        Dim sFichero As String = sTipo & "_" & iCom.ToString("00000") & ".Xml"
        Dim sTexto As String = File.ReadAllText(salida.Almacen(iCom, sFichero))
        Assert.Equal(sTexto, File.ReadAllText(salida.OnLine(sFichero)))
        Assert.Equal(sTexto, File.ReadAllText(Path.Combine(salida.Raiz, "Drasara", "CMP", sFichero)))
        Return XDocument.Parse(sTexto).Root
    End Function

    ''' <summary>
    ''' Reads one attribute from every child of a section in document order, so the expected arrays
    ''' also check ordering; a child lacking the attribute throws NullReferenceException.
    ''' </summary>
    Private Shared Function Ids(ByVal raiz As XElement, ByVal sSeccion As String, Optional ByVal sAtributo As String = "ID") As String()
        Return raiz.Element(sSeccion).Elements().Select(Function(e) e.Attribute(sAtributo).Value).ToArray()
    End Function

    <Fact>
    Public Sub CMP_de_una_liga_de_futbol_escribe_cada_seccion_y_sus_dos_copias()
        ' Competition 7 has idTipoEquipo 2, and of the two unique competitions only 70 shares it.
        ' Kits exist for team 12, which has no season row, and a second referee 61 appears only in
        ' CalendarioArbitros.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idTipoEquipo, idCompeUnico, idCompeOpta, idTipoEstadio) VALUES (7, 1, 'Liga', 2024, 2, 70, 23, 1);" &
                   "INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (7, 10), (7, 11);" &
                   "INSERT INTO JugadoresTemporadas (idCompe, idJugador, idEquipo, Dorsal) VALUES (7, 1000, 10, 9), (7, 1001, 11, 1);" &
                   "INSERT INTO CompeticionesUID (idCompeUnico, idTipoEquipo) VALUES (70, 2), (71, 1);" &
                   "INSERT INTO Palmares_Jugadores (idTipoProtagonista, idProtagonista, idCompeUnico, NPJ) VALUES (6, 1000, 70, 30), (6, 1000, 70, 12), (6, 1000, 71, 5), (6, 1001, 71, 8);" &
                   "INSERT INTO Arbitros (idArbitro, nbArbitro, Pais, FechaNac) VALUES (60, 'Arbitro', 'ESP', '9999');" &
                   "INSERT INTO ArbitrosTemporadas (idCompe, idArbitro) VALUES (7, 60); INSERT INTO CalendarioArbitros (idCompe, idCal, idOrden, idArbitro) VALUES (7, 1, 1, 60), (7, 1, 2, 61);" &
                   "INSERT INTO Entrenadores (idEntrenador, nbEntrenador, Pais, FechaNac, idTipoEntrenador) VALUES (80, 'Mister', 'ESP', '19700101', 2);" &
                   "INSERT INTO EntrenadoresTemporadas (idCompe, idEntrenador, idEquipo) VALUES (7, 80, 10);" &
                   "INSERT INTO Presidentes (idPresidente, nbPresidente) VALUES (50, 'Presidente');" &
                   "INSERT INTO EstadiosTemporadas (idCompe, idEstadio) VALUES (7, 32);" &
                   "INSERT INTO Calendario (idCompe, idCal, Jornada, idLoc, idVis, idEstadio) VALUES (7, 1, 1, 10, 11, 30);" &
                   "INSERT INTO Equipaciones (idEquipo, idEquipacion, idPrenda, codColorHtml) VALUES (10, 1, 2, '#ffffff'), (10, 1, 1, '#ff0000'), (12, 1, 1, '#000000')")

        ' With no \Drasara\CMP\ folder the archive copy fails after the on-line one is made.
        Assert.Equal(-2003S, salida.Generar(bd, "CMP", "COM=7"))
        Assert.StartsWith("ERROR al copiar ", salida.Mensaje)
        Assert.EndsWith("\Drasara\CMP\CMP_00007.Xml", salida.Mensaje)
        ' The on-line file exists although the call failed, so the on-line copy is made before the
        ' archive copy.
        Assert.True(File.Exists(salida.OnLine("CMP_00007.Xml")))

        Directory.CreateDirectory(Path.Combine(salida.Raiz, "Drasara", "CMP"))
        Dim cmp = Generar("CMP", 7)

        Dim dg = cmp.Element("DG")
        Assert.Equal({"7", "Liga", "1", "2", "CMP_00007.Xml", "23", "70", "2024"},
                     {"ID", "DES", "DEP", "TEQU", "FN", "WIDCOMP", "IDUNICO", "TEMP"}.Select(Function(a) dg.Attribute(a).Value))

        Dim eq = cmp.Element("Equipos").Elements("Eq").ToList()
        Assert.Equal({"10", "11"}, Ids(cmp, "Equipos"))
        Assert.Equal({"Club & Norte", "Villa", "30", "http://www.norte.es", "100"},
                     {"NB", "LO", "NES", "URL", "WIDEQ"}.Select(Function(a) eq(0).Attribute(a).Value))
        Assert.Equal("", eq(1).Attribute("URL").Value)

        ' CE is the season's team; CL the player's club; NIN the club matches played (Palmares).
        Dim jg = cmp.Element("Jugadores").Elements("Jg").ToList()
        ' Player 1002 belongs to team 11 but has no JugadoresTemporadas row for competition 7, so
        ' only 1000 and 1001 appear.
        Assert.Equal({"1000", "1001"}, Ids(cmp, "Jugadores"))
        ' Worked values for player 1000: DO is 9 from JugadoresTemporadas, not the 7 in Jugadores.
        ' NIN 42 is 30 + 12 from the rows under idCompeUnico 70, whose idTipoEquipo 2 matches
        ' competition 7; the 5 under 71 (idTipoEquipo 1) is left out.
        Assert.Equal({"10", "19950102", "9", "Club & Norte", "10", "42", "ESP", "5000"},
                     {"CE", "FCH", "DO", "CL", "CodCL", "NIN", "PAE", "WIDJG"}.Select(Function(a) jg(0).Attribute(a).Value))
        ' Player 1001 shows how missing data is written: birth date '9999' becomes an empty FCH,
        ' its only palmarès row, under 71, yields NIN -1, and a NULL idJugadorOpta gives WIDJG -1.
        Assert.Equal({"", "-1", "-1"}, {"FCH", "NIN", "WIDJG"}.Select(Function(a) jg(1).Attribute(a).Value))
        ' A league's CMP has no JugadoresMun section; the CMJ feed of the next test has one.
        Assert.Null(cmp.Element("JugadoresMun"))

        ' Referee 61 has no Arbitros or ArbitrosTemporadas row and is not listed; 60's '9999'
        ' birth date gives an empty FCH, as for players.
        Assert.Equal({"60"}, Ids(cmp, "Arbitros"))
        Assert.Equal("", cmp.Element("Arbitros").Element("Ar").Attribute("FCH").Value)
        Dim en = cmp.Element("Entrenadores").Element("En")
        Assert.Equal({"80", "Mister", "10", "2"}, {"ID", "NB", "CE", "TIPO"}.Select(Function(a) en.Attribute(a).Value))
        Dim pr = cmp.Element("Presidentes").Element("Pr")
        ' CE ties the president to team 10, whose idPresidente is 50; team 11's idPresidente 0
        ' yields no entry.
        Assert.Equal({"50", "Presidente", "10"}, {"ID", "NB", "CE"}.Select(Function(a) pr.Attribute(a).Value))

        ' Fixture venue, the teams' grounds and the season's stadiums, each once.
        Assert.Equal({"30", "31", "32"}, Ids(cmp, "Estadios"))
        Dim es = cmp.Element("Estadios").Element("Es")
        ' Coordenadas '(40.4,-3.7)' is split at the comma, without the parentheses, into CGLA 40.4
        ' and CGLO -3.7.
        Assert.Equal({"Estadio Norte", "40000", "40.4", "-3.7"}, {"NB", "CP", "CGLA", "CGLO"}.Select(Function(a) es.Attribute(a).Value))

        Dim eqp = cmp.Element("Equipaciones").Elements("Eqp").ToList()
        ' Garments come back in idPrenda order, 1 before 2, although inserted as 2 then 1, and
        ' team 12's kit is absent.
        Assert.Equal({"1", "2"}, Ids(cmp, "Equipaciones", "CodPrd"))
        ' The colour is upper-cased: '#ff0000' is written as '#FF0000'.
        Assert.Equal({"10", "1", "#FF0000"}, {"CE", "IDEqp", "CodColor"}.Select(Function(a) eqp(0).Attribute(a).Value))
    End Sub

    <Fact>
    Public Sub CMJ_municipal_anade_la_proxima_jornada_y_los_jugadores_clasificados()
        ' Matchdays 1 and 2 have idEstado 7, 3 has 1 and 4 has 0. ClasificacionPruebas gives
        ' players 1002 and 1000 with idClf 1, player 1001 with idClf 2, and a row for idJugador 0.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe, idTipoEquipo, idTipoEstadio) VALUES (9, 1, 'Municipal', 7, 1, 1);" &
                   "INSERT INTO Calendario (idCompe, idCal, Jornada, idEstado, idEstadio) VALUES (9, 1, 1, 7, 30), (9, 2, 2, 7, 30), (9, 3, 3, 1, 31), (9, 4, 4, 0, 30);" &
                   "INSERT INTO ClasificacionPruebas (idCompe, idClf, idPruebaUnico, Jornada, idJugador, idEquipo) VALUES (9, 1, 1, 1, 1002, 11), (9, 1, 1, 1, 1000, 10), (9, 2, 1, 1, 1001, 11), (9, 1, 1, 1, 0, 11)")
        Directory.CreateDirectory(Path.Combine(salida.Raiz, "Drasara", "CMP"))

        ' The first matchday with a fixture not finished (idEstado < 7), and its stadium.
        Dim cmj = Generar("CMJ", 9)
        Dim dg = cmj.Element("DG")
        ' Matchday 3 is the first whose state is below 7, so JOR is '03', in two digits, and its
        ' stadium 31 supplies NES and EST.
        Assert.Equal({"CMJ_00009.Xml", "0", "03", "31", "Campo Sur"}, {"FN", "FA", "JOR", "NES", "EST"}.Select(Function(a) dg.Attribute(a).Value))
        ' Only the idClf 1 rows with a real player are listed, as 1000 then 1002, though 1002 was
        ' inserted first; 1001 (idClf 2) and idJugador 0 drop out.
        Assert.Equal({"1000", "1002"}, Ids(cmj, "JugadoresMun"))
        Assert.Equal("10", cmj.Element("JugadoresMun").Element("Jg").Attribute("CE").Value)

        ' With every fixture finished, the last matchday.
        bd.Execute("UPDATE Calendario SET idEstado = 7")
        dg = Generar("CMJ", 9).Element("DG")
        ' Once all four matchdays are finished, the last one, 4, is used, with its stadium 30.
        Assert.Equal({"04", "30", "Estadio Norte"}, {"JOR", "NES", "EST"}.Select(Function(a) dg.Attribute(a).Value))
    End Sub

    <Fact>
    Public Sub CMP_de_tenis_toma_los_jugadores_del_calendario_y_los_equipos_de_la_Davis()
        ' Competition 8 (idTipoCompe 11) is the team event and 5 (idTipoCompe 1) an individual
        ' one; both use sport 12 and stadium type 3.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idTipoCompe, idTipoEstadio) VALUES (8, 12, 'Davis', 2024, 11, 3), (5, 12, 'Abierto', 2024, 1, 3);" &
                   "INSERT INTO CalendarioDavis (idCompe, idCal, idLoc, idVis) VALUES (8, 1, 11, 10), (8, 2, 10, 0);" &
                   "INSERT INTO Calendario (idCompe, idCal, idLoc, idLoc2, idVis, idVis2, idEstadio) VALUES (8, 1, 1002, 1000, 1001, 0, 32), (8, 2, 1000, 0, 1002, 0, 32), (5, 1, 1001, 0, 1000, 0, 32);" &
                   "INSERT INTO ClasificacionTenis (idCompe, idJugador, Fecha, Puesto) VALUES (7400, 1000, '20240610', 5), (7400, 1002, '20240101', 3), (7400, 1002, '20231201', 9), (7453, 1000, '20231201', 7);" &
                   "INSERT INTO ArbitrosTemporadas (idCompe, idArbitro) VALUES (8, 60); INSERT INTO Arbitros (idArbitro) VALUES (60);" &
                   "INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (8, 10); INSERT INTO Equipaciones (idEquipo, idEquipacion, idPrenda, codColorHtml) VALUES (10, 1, 1, '#ff0000');" &
                   "INSERT INTO EntrenadoresTemporadas (idCompe, idEntrenador, idEquipo) VALUES (8, 80, 10); INSERT INTO Entrenadores (idEntrenador) VALUES (80)")
        Directory.CreateDirectory(Path.Combine(salida.Raiz, "Drasara", "CMP"))

        Dim cmp = Generar("CMP", 8)
        ' Teams come from CalendarioDavis: 11 and 10 appear in id order, and the 0 of the second
        ' tie is skipped.
        Assert.Equal({"10", "11"}, Ids(cmp, "Equipos"))
        Assert.Equal("sdN", cmp.Element("Equipos").Element("Eq").Attribute("WIDEQ").Value)
        ' For this sport WIDEQ is idEquipoSDAPI ('sdN'), and no NES attribute is written.
        Assert.Null(cmp.Element("Equipos").Element("Eq").Attribute("NES"))

        ' Every player of the fixtures once, with the season's last ATP ranking (+200 when not in it).
        Assert.Equal({"1000", "1001", "1002"}, Ids(cmp, "Jugadores"))
        Dim jg = cmp.Element("Jugadores").Elements("Jg").ToList()
        ' Player 1000 has no club or number in tennis, so CE and DO are empty and CL is absent;
        ' RAP 5 is its row at 20240610, the latest Fecha under 7400.
        Assert.Equal({"", "", "5", ""}, {"CE", "DO", "RAP", "RWR"}.Select(Function(a) jg(0).Attribute(a).Value))
        Assert.Null(jg(0).Attribute("CL"))
        ' Player 1002 has rows under 7400 only for earlier dates (3 and 9) and 1001 has none, so
        ' both get +200; only the latest ranking date counts.
        Assert.Equal({"+200", "+200"}, {jg(1), jg(2)}.Select(Function(j) j.Attribute("RAP").Value))

        ' No referees, coaches, presidents or kits; for stadium type 3 only the fixtures' venues.
        For Each sSeccion In {"Arbitros", "Entrenadores", "Presidentes", "Equipaciones"}
            ' Rows for competition 8 exist in ArbitrosTemporadas, EntrenadoresTemporadas and, for
            ' team 10, Equipaciones, yet these sections stay empty.
            Assert.Empty(cmp.Element(sSeccion).Elements())
        Next
        ' Team 10's own ground 30 is not listed; only 32, the fixtures' venue, is.
        Assert.Equal({"32"}, Ids(cmp, "Estadios"))

        ' Outside the Davis, tennis lists no teams.
        Dim abierto = Generar("CMP", 5)
        Assert.Empty(abierto.Element("Equipos").Elements())
        ' Competition 5 has one fixture, 1001 against 1000, which yields the two players in id
        ' order and no teams.
        Assert.Equal({"1000", "1001"}, Ids(abierto, "Jugadores"))
    End Sub

End Class
