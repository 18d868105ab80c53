''' <summary>
''' Checks the PRF output of Salida.Generar against a database emptied before each test, plus Access
''' files written through Salida.Access under Drasara. The football tests share Futbol, which seeds
''' competition 7 with match 100 and two played matchdays. They generate for COM=7&amp;IDCAL=100,
''' load the XML and compare attributes, then some change rows and generate again to reach other
''' branches. The Formula 1 test seeds competition 8 from its own tables and a history file, and
''' generates for a matchday instead of a match. Every generation is expected to return 0, and the
''' file is read back from the OnLine location.
''' </summary>
Public Class PrfTests
    Implements IClassFixture(Of BaseDatos)

    ''' <summary>
    ''' Comes from the class fixture, so every test in the class shares one connection.
    ''' </summary>
    Private ReadOnly bd As ADODB.Connection
    ''' <summary>
    ''' A new instance per test, because xUnit builds the class again for each test.
    ''' </summary>
    Private ReadOnly salida As New Salida

    ''' <summary>
    ''' Runs before each test, so no test sees rows left by another.
    ''' </summary>
    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        ' Covers every table the tests write to, including ClasificacionPruebas and
        ' EquiposTemporadas, which only the Formula 1 test fills.
        For Each sTabla In {"Competiciones", "CompeticionesFases", "Calendario", "Clasificacion", "Estadios", "Televisiones", "Equipos", "Paises",
                            "Entrenadores", "Arbitros", "CalendarioArbitros", "Jugadores", "JugadoresTemporadas", "EquiposTemporadas", "ClasificacionPruebas"}
            bd.Execute("DELETE FROM " & sTabla)
        Next
        ' These three codes are the only Pais values that the team, player and history rows use.
        bd.Execute("INSERT INTO Paises (Pais, PaisINT) VALUES ('ESP', 'ESP'), ('FRA', 'FRA'), ('ITA', 'ITA')")
    End Sub

    ''' <summary>
    ''' Competition 7 (sport 1, type iTipo), match 100 of phase 1 matchday 3: Norte (10) v Sur (20), with
    ''' two played matchdays each, the standings after matchdays 1 and 2, squads, and IdiomasPrevias.
    ''' </summary>
    Private Sub Futbol(ByVal iTipo As Integer)
        ' idCompeUnico 70 is the key that the Equivalencias rows in the history file share, and
        ' iTipo is the one input the callers vary.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idTipoCompe, idCompeUnico) VALUES (7, 1, 'Liga', 2024, " & iTipo & ", 70)")
        bd.Execute("INSERT INTO CompeticionesFases (idCompe, codFase, NGrupos) VALUES (7, 1, 0)")
        bd.Execute("INSERT INTO Estadios (idEstadio, nbEstadio, Capacidad) VALUES (5, 'Estadio Norte', 40000)")
        ' The idsTelevisiones value ',3,7,' reaches DG as CTVS=3,7, without the outer commas.
        bd.Execute("INSERT INTO Televisiones (idTV, nbTV, idsTelevisiones) VALUES (3, 'Tele', ',3,7,')")
        ' The rows with idEstado 7 are the played games: matchday 1 has Norte 2-0 Este and Sur 0-3
        ' Oeste, and matchday 2 has Oeste 1-1 Norte (penalties 4-3) and Este 1-2 Sur.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, codFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, idEstadio, idTV, idEstado, ResLoc, ResVis, PenLoc, PenVis) VALUES " &
                   "(7, 100, 1, 3, 10, 20, 'Norte', 'Sur', '20240915', '2100', 5, 3, 0, 0, 0, 0, 0), (7, 101, 1, 3, 30, 40, 'Este', 'Oeste', '20240915', '1900', 5, 0, 0, 0, 0, 0, 0)," &
                   "(7, 91, 1, 1, 10, 30, 'Norte', 'Este', '', '', 5, 0, 7, 2, 0, 0, 0), (7, 92, 1, 2, 40, 10, 'Oeste', 'Norte', '', '', 5, 0, 7, 1, 1, 4, 3)," &
                   "(7, 93, 1, 1, 20, 40, 'Sur', 'Oeste', '', '', 5, 0, 7, 0, 3, 0, 0), (7, 94, 1, 2, 30, 20, 'Este', 'Sur', '', '', 5, 0, 7, 1, 2, 0, 0)")
        ' Norte has rows for matchdays 1 and 2 but Sur only for matchday 2, so the tests can show
        ' which matchday is read and what a missing row gives.
        bd.Execute("INSERT INTO Clasificacion (idCompe, codFase, Jornada, idEquipo, Puesto, NPuntos, NPartidosJugados, NPartidosGanados, NPartidosEmpatados, NGolesAFavor, NGolesEnContra, NPuntosCasa, NPuntosFuera) VALUES " &
                   "(7, 1, 1, 10, 2, 3, 1, 1, 0, 2, 0, 3, 0), (7, 1, 2, 10, 1, 4, 2, 1, 1, 3, 1, 3, 1), (7, 1, 2, 20, 3, 3, 2, 1, 0, 2, 4, 0, 3)")
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, Pais, idEntrenador) VALUES (10, 'Norte', 'NOR', 'ESP', 1), (20, 'Sur', 'SUR', 'FRA', 2)")
        bd.Execute("INSERT INTO Entrenadores (idEntrenador, nbEntrenador) VALUES (1, 'Ana Entrena'), (2, 'Luis Entrena')")
        bd.Execute("INSERT INTO Arbitros (idArbitro, nbArbitro) VALUES (1, 'Pedro Pita')")
        bd.Execute("INSERT INTO CalendarioArbitros (idCompe, idCal, idOrden, idArbitro) VALUES (7, 100, 1, 1)")
        ' Goleador and Delantero have position 4 and Portero position 1, and Portero ends up with
        ' no action elements in either squad test.
        bd.Execute("INSERT INTO Jugadores (idJugador, nbJugador, ncJugador, idDemarcacion, FechaNac, Altura, Peso, Pais) VALUES " &
                   "(101, 'Goleador', 'Juan Goleador', 4, '19900512', 180, 75, 'ESP'), (102, 'Portero', 'Pablo Portero', 1, '19880101', 190, 85, 'ESP'), (201, 'Delantero', 'Dani Delantero', 4, '19950202', 175, 70, 'FRA')")
        bd.Execute("INSERT INTO JugadoresTemporadas (idCompe, idJugador, idEquipo, Dorsal) VALUES (7, 101, 10, 9), (7, 102, 10, 1), (7, 201, 20, 11)")
        ' NAsistencias is the one team action at level 2, and AccionesEstrella is the one row with
        ' a Demar other than 0.
        salida.Access(Path.Combine("Drasara", "BasesDatos", "IdiomasPrevias.mdb"), "IdiomasPrevias",
               "INSERT INTO PreviasXml (Control, Indice, NombreCampo, Nivel, idDeporte, Demar) VALUES " &
               "('AccionesEquipos', 1, 'NGoles', 0, 1, 0), ('AccionesEquipos', 2, 'NAsistencias', 2, 1, 0), ('AccionesJugadores', 1, 'NGoles', 0, 1, 0)," &
               "('AccionesEstrella', 1, 'NGoles', 0, 1, 2)")
    End Sub

    <Fact>
    Public Sub PRF_de_futbol_escribe_datos_clasificacion_resultados_historico_y_estadisticas()
        Futbol(1)
        ' Of the division-1 meetings, only 2023 and 2022 have 10 at home and 20 away; 2021
        ' reverses the pairing, and the other two 2023 rows have team 50 or division 2, so each
        ' exclusion is exercised.
        salida.Access(Path.Combine("Drasara", "Historicos", "HistoricoRes.mdb"), "HistoricoRes",
               "INSERT INTO Equivalencias (idUnico, Division, LocVis, Completa) VALUES (70, 1, 0, 1);" &
               "INSERT INTO Resultados (Temporada, Division, CodFase, Jornada, Fecha, CodigoLoc, CodigoVis, GolesLoc, GolesVis, PuestoLoc, PuestoVis, PuntosLoc, PuntosVis) VALUES " &
               "(2023, 1, 1, 5, '20230301', 10, 20, 2, 1, 3, 8, 12, 7), (2022, 1, 1, 7, NULL, 10, 20, 0, 0, 5, 6, 10, 9), (2021, 1, 1, 9, NULL, 20, 10, 4, 0, 1, 2, 20, 18)," &
               "(2023, 1, 1, 3, '20230201', 10, 50, 1, 0, 4, 9, 6, 3), (2023, 2, 1, 8, '20230401', 10, 20, 5, 5, 1, 1, 1, 1);" &
               "INSERT INTO Palmares (Temporada, Division, CodigoEquipo, Puesto, PJ, PG, PP, GF, GC) VALUES (2023, 1, 10, 1, 38, 25, 5, 70, 30), (2023, 1, 20, 8, 38, 14, 12, 50, 45), (2022, 1, 20, 2, 38, 20, 8, 60, 40)")
        ' Player 301 of Este belongs to neither squad, yet he is still expected among the leaders.
        salida.Access(Path.Combine("Drasara", "Estadisticas", "BE00007", "BE00007.mdb"), "BE",
               "INSERT INTO Descripcion (Nivel) VALUES ('1,2,3,4');" &
               "INSERT INTO Equipos (CodigoEquipo, NPartidosJugados, NGoles, NAsistencias) VALUES (10, 2, 3, 1), (20, 2, 2, 0);" &
               "INSERT INTO Jugadores (NidJugador, CodigoEquipo, NombreEquipo, NombreJugador, NumeroJugador, CodDemarcacion, NMinutosJugados, NPartidosJugados, NGoles) VALUES " &
               "(101, 10, 'Norte', 'Goleador', 9, 4, 180, 2, 3), (201, 20, 'Sur', 'Delantero', 11, 4, 90, 1, 2), (301, 30, 'Este', 'Otro', 7, 4, 90, 1, 1)")

        ' The file name below is built from competition, phase, matchday and both team ids, each
        ' zero padded.
        Assert.Equal(0S, salida.Generar(bd, "PRF", "COM=7&IDCAL=100"))

        Dim sFichero As String = "PRF_00007_01_03_00010_00020.Xml"
        Dim raiz = XDocument.Load(salida.Almacen(7, sFichero)).Root
        ' The stored copy and the online copy must hold the same text.
        Assert.Equal(File.ReadAllText(salida.Almacen(7, sFichero)), File.ReadAllText(salida.OnLine(sFichero)))
        ' There are three DatJug elements, one for each JugadoresTemporadas row of competition 7.
        Assert.Equal({"DG", "ClfActual", "Resultados", "Historico", "Palmares", "AccEquipos", "AccJugadores", "DatJug", "DatJug", "DatJug"},
                     raiz.Elements().Select(Function(e) e.Name.LocalName))

        Dim dg = raiz.Element("DG")
        ' Dates become dd-MM-yyyy, CORV and PACOIV come from Sur's abrEquipo and Pais, and ENTL is
        ' Norte's coach.
        For Each par In {"ID=0007", "JOR=03", "FA=01", "CL=0010", "EV=Sur", "FE=15-09-2024", "ES=Estadio Norte", "AR=Pedro Pita", "ENTL=Ana Entrena",
                         "CAP=40000", "NE=4", "CORV=SUR", "NDAT=2", "PACOIV=FRA", "CTVS=3,7", "IDPAR=100", "FN=" & sFichero}
            ' Only the key is split off, so a value containing '=' still compares whole, while a
            ' missing attribute throws instead of mismatching.
            Assert.Equal(par, par.Split("="c)(0) & "=" & dg.Attribute(par.Split("="c)(0)).Value)
        Next

        ' Standings after matchday 2, the last before the match.
        Dim equ = raiz.Element("ClfActual").Elements("EQU").ToList()
        ' These are Norte's matchday 2 figures: position 1, 4 points, 2 played, 3 for, 1 against,
        ' 3 at home and 1 away. The matchday 1 row, which has position 2, is not used.
        Assert.Equal({"1", "4", "2", "3", "1", "3", "1"}, {"PTO", "PUN", "PJ", "GF", "GC", "PUNC", "PUNF"}.Select(Function(a) equ(0).Attribute(a).Value))
        Assert.Equal({"Sur", "3", "3"}, {"NOM", "PTO", "PUN"}.Select(Function(a) equ(1).Attribute(a).Value))

        ' Earlier results, each with the position at its own matchday; away goals are the team's own.
        Dim jor = raiz.Element("Resultados").Elements("RES").First().Elements("JOR").ToList()
        ' Norte won 2-0 at home on matchday 1 (GC, with position 2 from that matchday) and drew
        ' 1-1 at Oeste on matchday 2 (EF, with position 1); here the 4-3 penalties leave it a
        ' draw.
        Assert.Equal({"1|GC|2|2|0|0030|Este", "2|EF|1|1|1|0040|Oeste"},
                     jor.Select(Function(j) String.Join("|", {"ID", "RES", "PUE", "NGF", "NGC", "CEQ", "NEQ"}.Select(Function(a) j.Attribute(a).Value))))
        ' Sur lost 0-3 at home (PC) and won 2-1 at Este (GF), so each code pairs the outcome with
        ' home or away.
        Assert.Equal({"PC", "GF"}, raiz.Element("Resultados").Elements("RES").Last().Elements("JOR").Select(Function(j) j.Attribute("RES").Value))

        ' League (LocVis 0): the same home/away pairing only, in the divisions of idCompeUnico 70.
        Dim his = raiz.Element("Historico")
        ' The two kept meetings are 2-1 in 2023 and 0-0 in 2022. They give two played, one win, no
        ' loss, one draw, 2 goals for and 1 against, the last win in 2023 and the last draw in
        ' 2022.
        Assert.Equal({"2", "1", "0", "1", "2023", "2022", "2", "1"}, {"NPAR", "NPG", "NPP", "NPE", "UVL", "UPE", "NGF", "NGC"}.Select(Function(a) his.Attribute(a).Value))
        Dim tem = his.Elements("TEMP").First()
        ' HPOL/HPOV and the UJ pairs repeat the match row's positions 3 and 8 and points 12 and 7.
        ' HPOMJL 4 and HPUMJL 6 come from team 10's matchday 3 row against team 50, while team 20
        ' has no such row, hence the zeros.
        Assert.Equal({"2023", "5", "01", "2", "1", "3", "8", "4", "6", "0", "0", "3", "12", "8", "7", "2023/03/01"},
                     {"ID", "JOR", "FAS", "HRL", "HRV", "HPOL", "HPOV", "HPOMJL", "HPUMJL", "HPOMJV", "HPUMJV", "HPOUJL", "HPUUJL", "HPOUJV", "HPUUJV", "Fch"}.Select(Function(a) tem.Attribute(a).Value))

        Dim pal = raiz.Element("Palmares").Elements("TEMP").ToList()
        ' In 2023 both teams have a Palmares row (positions 1 and 8, wins 25 and 14); in 2022 only
        ' team 20 does, so the home values become 0 and the season is not skipped.
        Assert.Equal({"2023|1|8|25|14", "2022|0|2|0|20"}, pal.Select(Function(p) String.Join("|", {"ID", "PTOL", "PTOV", "PGL", "PGV"}.Select(Function(a) p.Attribute(a).Value))))

        ' Team actions up to the competition's level (2), with the mean per game.
        Dim acc = raiz.Element("AccEquipos").Elements("ACC").ToList()
        ' MED divides by Norte's two games and uses a comma decimal: 3 goals give 1,5 and 1 assist
        ' gives 0,5.
        Assert.Equal({"NGoles|3|1,5", "NAsistencias|1|0,5"}, acc(0).Elements("CON").Select(Function(c) c.Attribute("ID").Value & "|" & c.Attribute("TOT").Value & "|" & c.Attribute("MED").Value))
        ' The second ACC is Sur's, with its 2 goals.
        Assert.Equal("2", acc(1).Element("CON").Attribute("TOT").Value)

        ' Player leaders: home, away and the rest (with their team), minutes per action.
        Dim lideres = raiz.Element("AccJugadores").Elements("AccJug").Select(Function(a) a.Elements("CON").First()).ToList()
        ' MED is minutes per goal: 180/3 = 60, 90/2 = 45 and 90/1 = 90. A player from neither team
        ' carries his team's name in brackets.
        Assert.Equal({"9|Goleador|3|60", "11|Delantero|2|45", "7|Otro (Este)|1|90"},
                     lideres.Select(Function(c) String.Join("|", {"DOR", "JUG", "TOT", "MED"}.Select(Function(a) c.Attribute(a).Value))))

        ' The players in the statistics file come first with their actions, then the rest of the squad with zeros.
        Dim jug = raiz.Elements("DatJug").ToList()
        ' ID is 1 for the home team and 2 for the away team. MJ is the minutes from the statistics
        ' file, and it is 0 for Portero, who has no row there.
        Assert.Equal({"1|00101|180|Juan Goleador|12-05-1990|180 cm|75 kg", "1|00102|0|Pablo Portero|01-01-1988|190 cm|85 kg", "2|00201|90|Dani Delantero|02-02-1995|175 cm|70 kg"},
                     jug.Select(Function(j) String.Join("|", {"ID", "NID", "MJ", "NOM", "NAC", "ALT", "PES"}.Select(Function(a) j.Attribute(a).Value))))
        ' MED is minutes per goal (180/3) and MEDPAR is goals per game (3/2).
        Assert.Equal({"NGoles", "3", "60", "1,5"}, {"ID", "TOT", "MED", "MEDPAR"}.Select(Function(a) jug(0).Element("CON").Attribute(a).Value))
        Assert.Empty(jug(1).Elements("CON"))

        ' A visitor with no standings row at that matchday gets zeros, not the home team's figures.
        bd.Execute("DELETE FROM Clasificacion WHERE idEquipo = 20")
        Assert.Equal(0S, salida.Generar(bd, "PRF", "COM=7&IDCAL=100"))
        equ = XDocument.Load(salida.OnLine(sFichero)).Root.Element("ClfActual").Elements("EQU").ToList()
        Assert.Equal({"Sur", "0", "0", "0", "0"}, {"NOM", "PTO", "PUN", "PJ", "PUNC"}.Select(Function(a) equ(1).Attribute(a).Value))

        ' Another type of competition (LocVis 0) reads the meetings of the two teams both ways, and no other match.
        bd.Execute("UPDATE Competiciones SET idTipoCompe = 3 WHERE idCompe = 7")
        Assert.Equal(0S, salida.Generar(bd, "PRF", "COM=7&IDCAL=100"))
        his = XDocument.Load(salida.OnLine(sFichero)).Root.Element("Historico")
        ' Adding the 2021 defeat 4-0 at Sur gives three played, one of each result, 2+0+0 = 2
        ' goals for and 1+0+4 = 5 against.
        Assert.Equal({"3", "1", "1", "1", "2", "5"}, {"NPAR", "NPG", "NPP", "NPE", "NGF", "NGC"}.Select(Function(a) his.Attribute(a).Value))
    End Sub

    <Fact>
    Public Sub PRF_con_equivalencias_lee_el_cruce_en_ambos_campos_y_cuenta_desde_el_equipo_local()
        ' Type 2 with Equivalencias rows for divisions 1 and 20, both LocVis 1.
        Futbol(2)
        ' The 2022 meeting is in division 20, with Sur winning 3-0 at home.
        salida.Access(Path.Combine("Drasara", "Historicos", "HistoricoRes.mdb"), "HistoricoRes",
               "INSERT INTO Equivalencias (idUnico, Division, LocVis, Completa, AñoResultados) VALUES (70, 1, 1, 0, 1990), (70, 20, 1, 0, 1990);" &
               "INSERT INTO Resultados (Temporada, Division, CodFase, Jornada, CodigoLoc, CodigoVis, GolesLoc, GolesVis) VALUES (2023, 1, 1, 5, 10, 20, 2, 1), (2022, 20, 1, 4, 20, 10, 3, 0);" &
               "INSERT INTO Palmares (Temporada, Division, CodigoEquipo, Puesto) VALUES (2023, 1, 10, 3), (2022, 20, 20, 1)")

        Assert.Equal(0S, salida.Generar(bd, "PRF", "COM=7&IDCAL=100"))

        Dim raiz = XDocument.Load(salida.OnLine("PRF_00007_01_03_00010_00020.Xml")).Root
        Dim his = raiz.Element("Historico")
        ' Goals are counted from Norte's side in both meetings: 2+0 = 2 for and 1+3 = 4 against,
        ' with one win and one loss. DESDE is AñoResultados.
        Assert.Equal({"2", "1", "1", "2023", "2022", "2", "4", "1990"}, {"NPAR", "NPG", "NPP", "UVL", "UVV", "NGF", "NGC", "DESDE"}.Select(Function(a) his.Attribute(a).Value))
        ' HRL and HRV take the same side, so Sur's stored 3-0 at home reads 0|3, and DIV keeps
        ' each row's division.
        Assert.Equal({"2023|1|2|1", "2022|20|0|3"}, his.Elements("TEMP").Select(Function(t) String.Join("|", {"ID", "DIV", "HRL", "HRV"}.Select(Function(a) t.Attribute(a).Value))))
        ' With several divisions, division 20 is marked on the season.
        Assert.Equal({"2023|3|0", "2022 (E)|0|1"}, raiz.Element("Palmares").Elements("TEMP").Select(Function(t) String.Join("|", {"ID", "PTOL", "PTOV"}.Select(Function(a) t.Attribute(a).Value))))
    End Sub

    <Fact>
    Public Sub PRF_sin_historico_ni_estadisticas_deja_fuera_sus_secciones_y_saca_la_clasificacion_del_calendario()
        ' No history or statistics file is written, so only the database feeds the output.
        Futbol(2)

        Assert.Equal(0S, salida.Generar(bd, "PRF", "COM=7&IDCAL=100"))

        Dim raiz = XDocument.Load(salida.OnLine("PRF_00007_01_03_00010_00020.Xml")).Root
        ' Historico, Palmares and AccJugadores are left out, and NDAT is 0.
        Assert.Equal({"DG", "ClfActual", "Resultados", "AccEquipos", "DatJug", "DatJug", "DatJug"}, raiz.Elements().Select(Function(e) e.Name.LocalName))
        Assert.Equal("0", raiz.Element("DG").Attribute("NDAT").Value)

        ' A cup without groups counts the played matches; penalties settle the draw 1-1 (4-3) as a win.
        Dim equ = raiz.Element("ClfActual").Elements("EQU").ToList()
        ' Norte played 2, beat Este 2-0 and lost the 1-1 at Oeste on penalties 4-3, which gives 1
        ' win, 0 draws, 1 loss, 3 for and 1 against, while position and points stay 0.
        Assert.Equal({"0", "0", "2", "1", "0", "1", "3", "1"}, {"PTO", "PUN", "PJ", "PG", "PE", "PP", "GF", "GC"}.Select(Function(a) equ(0).Attribute(a).Value))
        Assert.Null(equ(0).Attribute("PUNC"))
        ' Without standings rows, the position in earlier results is empty.
        Assert.Equal("", raiz.Element("Resultados").Element("RES").Element("JOR").Attribute("PUE").Value)

        ' Only the level-0 action, with zeros; the whole squad with zeros for the actions of its position.
        Dim con = raiz.Element("AccEquipos").Element("ACC").Elements("CON").Single()
        ' The level-2 action NAsistencias is dropped, and MED is empty rather than 0.
        Assert.Equal({"NGoles", "0", ""}, {"ID", "TOT", "MED"}.Select(Function(a) con.Attribute(a).Value))
        Dim jug = raiz.Elements("DatJug").ToList()
        ' MJ is 0 for all three players, and Goleador and Delantero get one action each while
        ' Portero gets none.
        Assert.Equal({"00101|0|1", "00102|0|0", "00201|0|1"}, jug.Select(Function(j) j.Attribute("NID").Value & "|" & j.Attribute("MJ").Value & "|" & j.Elements("CON").Count()))
    End Sub

    <Fact>
    Public Sub PRF_de_formula_1_escribe_calendario_con_circuitos_pilotos_y_equipos()
        ' Sport 11 gives the Formula 1 layout, with two rounds at circuits 50 and 60.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idTipoCompe, Division, idCompeUnico) VALUES (8, 11, 'Mundial F1', 2024, 1, 1, 80)")
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, Jornada, idEstadio) VALUES (8, 1, 1, 50), (8, 2, 2, 60)")
        bd.Execute("INSERT INTO Jugadores (idJugador, ncJugador, idDeporte, FechaNac, Altura, Peso, Pais) VALUES (1, 'Piloto A', 11, '19950101', 175, 68, 'ESP'), (2, 'Piloto B', 11, '19970303', 180, 70, 'FRA')")
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, Pais, idEntrenador) VALUES (11, 'Equipo Rojo', 'ROJ', 'ITA', 5), (12, 'Equipo Azul', 'AZU', 'FRA', 0)")
        bd.Execute("INSERT INTO Entrenadores (idEntrenador, nbEntrenador, idTipoEntrenador) VALUES (5, 'Jefe Rojo', 1)")
        bd.Execute("INSERT INTO JugadoresTemporadas (idCompe, idJugador, idEquipo, Dorsal, idPuesto) VALUES (8, 1, 11, 16, 1), (8, 2, 12, 10, 1)")
        bd.Execute("INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (8, 11), (8, 12)")
        ' For driver 1 in round 1, the idClf 1 rows give position 1 in prueba 1 and 3 in prueba 5,
        ' and the idClf 99 row gives position 1 with 250 points. The idJugador 0 row is team 11's
        ' position 2.
        bd.Execute("INSERT INTO ClasificacionPruebas (idCompe, idClf, idPruebaUnico, Jornada, idJugador, idEquipo, Puesto, Puntos) VALUES " &
                   "(8, 1, 1, 1, 1, 11, 1, 0), (8, 1, 5, 1, 1, 11, 3, 0), (8, 99, 101, 1, 1, 11, 1, 250), (8, 99, 104, 1, 0, 11, 2, 0), (8, 1, 1, 1, 2, 12, 2, 0)")
        ' Circuit 50 is reached through round 1's idEstadio and GrandesPremios 5, whose results
        ' and laps feed that round, while circuit 60 has no row.
        salida.Access(Path.Combine("Drasara", "Historicos", "HistoricoF1.mdb"), "HistoricoF1",
               "INSERT INTO Circuitos (Nid_Estadio, Estadio, Ciudad, Pais, Capacidad, Curvas, CurvasDcha, CurvasIzda, Direccion, Longitud, Vueltas, VelocidadMax, RecordAño, RecordPiloto, RecordEquipo, RecordTiempo, RecordNidJugador, RecordNidEquipo) VALUES (50, 'Circuito Uno', 'Montmeló', 'ESP', 140000, 16, 9, 7, 'horario', '4.657', 66, 330, 2021, 'Piloto A', 'Equipo Rojo', '1:16.330', 1, 11);" &
               "INSERT INTO GrandesPremios (NidGP, NidEstadioGS) VALUES (5, 50);" &
               "INSERT INTO Resultados (Temporada, NidGP, NidJugador, Jugador, Pais, NidEquipo, Equipo, Puesto, PtoParrilla) VALUES (2023, 5, 1, 'Piloto A', 'ESP', 11, 'Equipo Rojo', 1, 2), (2023, 5, 2, 'Piloto B', 'FRA', 12, 'Equipo Azul', 2, 1), (2022, 5, 2, 'Piloto B', NULL, 12, 'Equipo Azul', 1, 1);" &
               "INSERT INTO VueltaRapida (NidCircuito, Temporada, Modalidad, Tipo, Tiempo, Jugador, Equipo, Pais, NidJugador, NidEquipo) VALUES (50, 2023, 1, 3, '1:17.000', 'Piloto B', 'Equipo Azul', 'FRA', 2, 12), " &
               "(50, 2023, 1, 1, '1:18.100', 'Piloto A', 'Equipo Rojo', 'ESP', 1, 11), (50, 2021, 1, 3, '1:15.500', 'Piloto A', 'Equipo Rojo', 'ESP', 1, 11), (50, 2021, 1, 1, '1:19.000', 'Piloto B', 'Equipo Azul', 'FRA', 2, 12);" &
               "INSERT INTO ClasificacionJugadores (Temporada, NidJugador, Orden, NidEquipo, Equipo, Puesto, Puntos) VALUES (2023, 1, 1, 11, 'Equipo Rojo', 1, 2505), (2023, 2, 2, 12, 'Equipo Azul', 2, 2000);" &
               "INSERT INTO ClasificacionEquipos (Temporada, NidEquipo, Puesto) VALUES (2023, 11, 1)")

        ' JOR picks a matchday, and the file is named by the competition alone.
        Assert.Equal(0S, salida.Generar(bd, "PRF", "COM=8&JOR=2"))

        Dim raiz = XDocument.Load(salida.OnLine("PRF_00008.Xml")).Root
        Assert.True(File.Exists(salida.Almacen(8, "PRF_00008.Xml")))
        Assert.Equal({"0008", "02", "11", "2024"}, {"ID", "JOR", "DEP", "TEMP"}.Select(Function(a) raiz.Element("DG").Attribute(a).Value))

        ' Each round: its circuit, its records (the fastest pole and lap), and the earlier winners there with pole and fastest lap.
        Dim cal = raiz.Element("Calendario").Elements("CAL").ToList()
        ' POLETPO is the best Tipo 3 time of any season (1:15.500 beats 1:17.000), and VRAPIDATPO
        ' is the best Tipo 1 time (1:18.100 beats 1:19.000).
        Assert.Equal({"1", "Montmeló", "66", "2021", "Piloto A", "1:16.330", "Circuito Uno", "ESP", "1:15.500", "1:18.100"},
                     {"ID", "CIU", "VUE", "RECORDTEM", "RECORDPIL", "RECORDTPO", "NOMEST", "PACOI", "POLETPO", "VRAPIDATPO"}.Select(Function(a) cal(0).Attribute(a).Value))
        ' In each season the winner is Puesto 1, the team is upper-cased, and JUGP is the driver
        ' with PtoParrilla 1. RECORDTPO is that season's Tipo 1 time, which is empty for 2022.
        Assert.Equal({"2023|Piloto A|EQUIPO ROJO|Piloto B|1:18.100", "2022|Piloto B|EQUIPO AZUL|Piloto B|"},
                     cal(0).Elements("TEM").Select(Function(t) String.Join("|", {"ID", "JUG", "EQU", "JUGP", "RECORDTPO"}.Select(Function(a) t.Attribute(a).Value))))
        ' Circuit 60 has no data, so round 2 is written without attributes or children.
        Assert.Null(cal(1).Attribute("CIU"))
        Assert.Empty(cal(1).Elements())

        ' Drivers: career totals (history before 2024 plus this season), this season's rounds, earlier seasons.
        Dim jug = raiz.Element("Jugadores").Elements("JUG").First()
        ' Career totals add the 2023 history to this season: wins 1+1, podiums 1+1, no pole with
        ' grid places 2 and 3, points 2505 and 250 shown divided by ten as 250,5+25 = 275,5, and
        ' two grands prix.
        Assert.Equal({"1", "Piloto A", "11", "ESP", "1", "2", "2", "0", "275,5", "2"},
                     {"ID", "NOM", "CE", "PACOI", "NCAM", "NVIC", "NPOD", "NPOL", "NPUN", "NGP"}.Select(Function(a) jug.Attribute(a).Value))
        ' PTO comes from prueba 1, PAR from prueba 5 and GRAL from the idClf 99 row.
        Assert.Equal({"1", "1", "Equipo Rojo", "3", "1"}, {"ID", "PTO", "EQU", "PAR", "GRAL"}.Select(Function(a) jug.Element("Temporada").Element("JOR").Attribute(a).Value))
        ' The stored 2505 points read as 250,5.
        Assert.Equal({"2023", "1", "EQUIPO ROJO", "1", "250,5", "11"}, {"ID", "PTO", "EQU", "NVIC", "NPUN", "IDEQU"}.Select(Function(a) jug.Element("Historico").Element("TEM").Attribute(a).Value))

        ' Teams, by name, with their two drivers.
        Dim equ = raiz.Element("Equipos").Elements("EQU").ToList()
        ' Sorted by name, Equipo Azul (12) comes before Equipo Rojo (11).
        Assert.Equal({"12", "11"}, equ.Select(Function(e) e.Attribute("ID").Value))
        ' Each driver id and name is followed by ", ". NCAM comes from ClasificacionEquipos, and
        ' NCAMPIL from driver 1's 2023 title with team 11.
        Assert.Equal({"Jefe Rojo", "1", "1", "2", "1, ", "Piloto A, "}, {"ENT", "NCAM", "NCAMPIL", "NVIC", "JUGNID", "JUGNOM"}.Select(Function(a) equ(1).Attribute(a).Value))
        ' GRAL 2 is the idJugador 0 row for team 11, and PTO2 is empty because the team has a
        ' single driver.
        Assert.Equal({"1", "2", "1", "3", ""}, {"ID", "GRAL", "PTO1", "PAR1", "PTO2"}.Select(Function(a) equ(1).Element("Temporada").Element("JOR").Attribute(a).Value))
        Assert.Equal("2023", equ(1).Element("Historico").Element("TEM").Attribute("ID").Value)
    End Sub

End Class
