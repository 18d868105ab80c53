''' <summary>
''' Checks the POP and POB match-sheet outputs of Salida.Generar for football, basketball and
''' tennis. The constructor empties sixteen tables and inserts the stadium, countries, teams with
''' their coaches, referees and players that all tests share. Partido adds one competition and one
''' match with its referees and squads, taking extra Calendario columns and values as two text
''' fragments. Valores reads attributes from an element in the order given. Each test generates,
''' loads the file and compares attribute lists, then changes rows and generates again to check edge
''' cases.
''' </summary>
Public Class PopPobTests
    Implements IClassFixture(Of BaseDatos)

    Private ReadOnly bd As ADODB.Connection
    Private ReadOnly salida As New Salida

    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        ' Whole tables are emptied because xUnit runs the constructor before each test, so ids
        ' such as 45 and 678 can be inserted again each time.
        For Each t In {"Competiciones", "Calendario", "Estadios", "Televisiones", "CalendarioArbitros", "Arbitros", "Equipos", "Paises", "Entrenadores",
                       "EquiposTemporadas", "Equipaciones", "Jugadores", "JugadoresTemporadas", "Estadisticas_OD_Equipos_Partidos", "Estadisticas_OD_Jugadores_Partidos", "ClasificacionTenis"}
            bd.Execute("DELETE FROM " & t)
        Next
        bd.Execute("INSERT INTO Estadios (idEstadio, nbEstadio, Capacidad) VALUES (1, 'Estadio Central', 40000)")
        bd.Execute("INSERT INTO Paises (Pais, PaisINT) VALUES ('ESP', 'ESP'), ('FRA', 'FRA')")
        ' Each team points to its coach through idEntrenador, which becomes EnL and EnV.
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, Pais, idEntrenador) VALUES (45, 'Local', 'LOC', 'ESP', 1), (678, 'Visitante', 'VIS', 'FRA', 2)")
        bd.Execute("INSERT INTO Entrenadores (idEntrenador, nbEntrenador) VALUES (1, 'Míster Uno'), (2, 'Míster Dos')")
        bd.Execute("INSERT INTO Arbitros (idArbitro, nbArbitro) VALUES (8, 'Árbitro Principal'), (9, 'Asistente'), (10, 'Tercero')")
        bd.Execute("INSERT INTO Jugadores (idJugador, nbJugador, idDemarcacion) VALUES (1001, 'Bernal', 1), (1002, 'Alonso', 4), (1003, 'Castro', 2), (2001, 'Dumas', 3), (2002, 'Evans', 3)")
    End Sub

    ' A match idCal of competition iCom between 45 and 678, at the stadium, with its referees (idOrden 2 before 1)
    ' and the squads: 1001 and 1002 starters, 1003 substitute for 45; 2001 starter and 2002 not called for 678.
    Private Sub Partido(ByVal iCom As Integer, ByVal iDep As Integer, ByVal idCal As Integer, ByVal sMas As String, ByVal sValores As String)
        ' sMas and sValores are appended to the column and value lists, so each must start with ',
        ' ' and name the same number of columns.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idCompeUnico) VALUES (" & iCom & ", " & iDep & ", 'Liga', 2024, 3)")
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, Fecha, Hora, idLoc, idVis, nbLoc, nbVis, idEstadio" & sMas & ") VALUES (" &
                   iCom & ", " & idCal & ", 1, 15, '20240310', '2030', 45, 678, 'Local', 'Visitante', 1" & sValores & ")")
        bd.Execute("INSERT INTO CalendarioArbitros (idCompe, idCal, idOrden, idArbitro) VALUES (" & iCom & ", " & idCal & ", 2, 9), (" & iCom & ", " & idCal & ", 1, 8)")
        ' idPuesto 1 rows come out as starters (T) and 10 as substitutes (R), and player 2002 with
        ' idPuesto 0 is left out.
        bd.Execute("INSERT INTO JugadoresTemporadas (idCompe, idJugador, idEquipo, Dorsal, idPuesto, idPosicion) VALUES " &
                   String.Format("({0}, 1001, 45, 1, 1, 1), ({0}, 1002, 45, 9, 1, 10), ({0}, 1003, 45, 12, 10, 5), ({0}, 2001, 678, 7, 1, 6), ({0}, 2002, 678, 20, 0, 0)", iCom))
    End Sub

    ''' <summary>
    ''' Reads attributes in the given order and throws NullReferenceException as soon as one is
    ''' missing, so absent attributes are asserted with Attribute directly.
    ''' </summary>
    Private Function Valores(ByVal e As XElement, ByVal ParamArray atributos() As String) As IEnumerable(Of String)
        Return atributos.Select(Function(a) e.Attribute(a).Value)
    End Function

    <Fact>
    Public Sub POP_escribe_la_ficha_con_arbitro_tele_equipaciones_y_plantillas_y_sus_copias_segun_DIRECTO()
        bd.Execute("INSERT INTO Televisiones (idTV, nbTV, idsTelevisiones, idClase, idCategoria) VALUES (5, 'Tele', ',3,7,', 1, 1)")
        ' idCalOpta 9001 is written as WIDPAR, and GSDirecto 2 decides the on-line copies checked
        ' later.
        Partido(10, 1, 77, ", idTV, GSDirecto, idCalOpta", ", 5, 2, 9001")
        bd.Execute("INSERT INTO EquiposTemporadas (idCompe, idEquipo, idSistema, idEquipacion, JorFaseConfirmada) VALUES (10, 45, 442, 2, 115), (10, 678, 433, 0, 0)")
        ' Only kit 2 of team 45 is read: its three garments give EC1 to EC3 in idPrenda order,
        ' upper-cased. The kit 1 row is ignored.
        bd.Execute("INSERT INTO Equipaciones (idEquipo, idEquipacion, idPrenda, codColorHtml) VALUES (45, 2, 1, '#ff0000'), (45, 2, 2, '#ffffff'), (45, 2, 3, '#000000'), (45, 1, 1, '#00ff00')")

        Assert.Equal(0S, salida.Generar(bd, "POP", "COM=10&IDCAL=77&DIRECTO=99"))

        ' The file name joins the competition (five digits), phase and round (two each) and both
        ' team ids (five each).
        Const sFichero As String = "POP_00010_01_15_00045_00678.Xml"
        Dim raiz = XDocument.Load(salida.Almacen(10, sFichero)).Root
        Assert.Equal("Partido", raiz.Name.LocalName)
        ' DG pads the competition to five digits and team codes to four, writes the date as
        ' yyyy/MM/dd and the hour with a colon, and takes Arb and CArb from the idOrden 1 referee.
        Assert.Equal({"00010", "Local", "0045", "Visitante", "0678", "Míster Uno", "Míster Dos", "15", "01", "2024/03/10", "20:30", "Estadio Central", "40000", "Árbitro Principal", "8", "LOC", "VIS", "ESP", "FRA", "3,7", "9001", sFichero},
                     Valores(raiz.Element("DG"), "ID", "EL", "CL", "EV", "CV", "EnL", "EnV", "Jn", "Fa", "Fch", "HO", "Est", "CAPA", "Arb", "CArb", "CORL", "CORV", "PACOIL", "PACOIV", "CTVS", "WIDPAR", "FN"))

        ' The home side plays its second kit and its squad is confirmed for this match (phase 1, round 15).
        Dim loc = raiz.Element("EquipoLocal")
        Assert.Equal({"Local", "0045", "442", "#FF0000", "#FFFFFF", "#000000", "2", "1"}, Valores(loc, "Nb", "CE", "ST", "EC1", "EC2", "EC3", "UF", "AC"))
        ' Pst gives T or R from idPuesto, Dem gives P, A or D from idDemarcacion 1, 4 and 2, PS
        ' copies idPosicion, and NID pads the player id to five digits.
        Assert.Equal({"1|01001|Bernal|T|P|1", "9|01002|Alonso|T|A|10", "12|01003|Castro|R|D|5"},
                     loc.Elements("Jugador").Select(Function(j) String.Join("|", Valores(j, "Dorsal", "NID", "Nb", "Pst", "Dem", "PS"))))
        Dim vis = raiz.Element("EquipoVisitante")
        ' Kit 0 gives empty colours with UF 1, and JorFaseConfirmada 0 gives AC 0.
        Assert.Equal({"433", "", "1", "0"}, Valores(vis, "ST", "EC1", "UF", "AC"))
        Assert.Equal({"Dumas"}, vis.Elements("Jugador").Select(Function(j) j.Attribute("Nb").Value))

        ' With DIRECTO=99, the match is copied on-line under all three prefixes.
        For Each s In {"POP_", "PO2_", "PO3_"}
            Assert.True(File.Exists(salida.OnLine(sFichero.Replace("POP_", s))), s)
        Next

        ' A delayed TV match (GSDirecto 2) with DIRECTO below 99 goes on-line only as PO3_.
        Dim salida2 As New Salida
        Assert.Equal(0S, salida2.Generar(bd, "POP", "COM=10&IDCAL=77&DIRECTO=1"))
        ' salida2 is a new Salida, and the assert lists every file in its OnLine folder, so only
        ' this run's output may be there.
        Assert.Equal({"PO3_00010_01_15_00045_00678.Xml"}, Directory.GetFiles(Path.Combine(salida2.Raiz, "OnLine")).Select(Function(f) Path.GetFileName(f)))

        ' An empty TV list gives an empty CTVS; a squad entry without a number an empty Dorsal.
        bd.Execute("UPDATE Televisiones SET idsTelevisiones = ''")
        bd.Execute("UPDATE JugadoresTemporadas SET Dorsal = NULL WHERE idJugador = 1003")
        Assert.Equal(0S, salida.Generar(bd, "POP", "COM=10&IDCAL=77&DIRECTO=99"))
        raiz = XDocument.Load(salida.Almacen(10, sFichero)).Root
        Assert.Equal("", raiz.Element("DG").Attribute("CTVS").Value)
        Assert.Equal({"1", "9", ""}, raiz.Element("EquipoLocal").Elements("Jugador").Select(Function(j) j.Attribute("Dorsal").Value))
    End Sub

    <Fact>
    Public Sub POB_de_baloncesto_terminado_escribe_las_estadisticas_y_los_cuartos()
        ' Its TV list is empty.
        bd.Execute("INSERT INTO Televisiones (idTV, nbTV, idsTelevisiones, idClase, idCategoria) VALUES (6, 'Tele', '', 1, 1)")
        ' idEstado 7 is the finished state in which the statistics tables are read. The fifth
        ' period, 0-0, is left out of RTCOS.
        Partido(30, 3, 88, ", idTV, idEstado, ResLoc, ResVis, ResL1, ResV1, ResL2, ResV2, ResL3, ResV3, ResL4, ResV4, ResL5, ResV5", ", 6, 7, 88, 80, 20, 18, 25, 22, 23, 20, 20, 20, 0, 0")
        ' A third referee with order 3 gives Arb3; Arb1 and Arb2 follow orders 1 and 2.
        bd.Execute("INSERT INTO CalendarioArbitros (idCompe, idCal, idOrden, idArbitro) VALUES (30, 88, 3, 10)")
        ' Team columns map C019 to PM, C012 to NA, C005 to T2 and C004 to T2OK. NC has no column
        ' here and is written as 0.
        bd.Execute("INSERT INTO Estadisticas_OD_Equipos_Partidos (idCompe, idCal, idEquipo, C019, C012, C005, C004) VALUES (30, 88, 45, 88, 40, 50, 30), (30, 88, 678, 80, 35, 45, 28)")
        ' Only player 1002 has a statistics row; the other players get zeros.
        bd.Execute("INSERT INTO Estadisticas_OD_Jugadores_Partidos (idCompe, idCal, idEquipo, idJugador, C019, C002, C012, C005, C004) VALUES (30, 88, 45, 1002, 21, 30, 6, 10, 7)")

        Assert.Equal(0S, salida.Generar(bd, "POB", "COM=30&IDCAL=88"))

        Const sFichero As String = "POB_00030_01_15_00045_00678.Xml"
        Dim raiz = XDocument.Load(salida.OnLine(sFichero)).Root
        Assert.Equal({"7", "88", "80", "Árbitro Principal", "Asistente", "Tercero", "Míster Uno", "ESP", "", sFichero},
                     Valores(raiz.Element("DG"), "EP", "PL", "PV", "Arb1", "Arb2", "Arb3", "EnL", "PACOIL", "CTVS", "FN"))
        Dim loc = raiz.Element("EquipoLocal")
        Assert.Equal({"88", "40", "50", "30", "0"}, Valores(loc, "PM", "NA", "T2", "T2OK", "NC"))
        Assert.Equal({"80", "35"}, Valores(raiz.Element("EquipoVisitante"), "PM", "NA"))
        ' Players by name; TJ is C002 * 60, VA adds ten columns and takes six: 21 + 6 + 7 - 10.
        Dim jug = loc.Elements("Jugador").ToList()
        ' Players are listed by name, not by dorsal.
        Assert.Equal({"Alonso", "Bernal", "Castro"}, jug.Select(Function(j) j.Attribute("Nb").Value))
        ' Here Pst and Dem carry the raw idPosicion 10 and idDemarcacion 4, not the letters POP
        ' writes.
        Assert.Equal({"21", "1800", "6", "10", "7", "24", "10", "4"}, Valores(jug(0), "NP", "TJ", "NA", "T2", "T2OK", "VA", "Pst", "Dem"))
        Assert.Equal({"0", "0"}, Valores(jug(1), "NP", "VA"))
        ' Each RC pairs the home and away scores of one period, ResLn and ResVn.
        Assert.Equal({"1:20-18", "2:25-22", "3:23-20", "4:20-20"},
                     raiz.Element("RTCOS").Elements("RC").Select(Function(r) r.Attribute("ID").Value & ":" & r.Attribute("MLC").Value & "-" & r.Attribute("MVC").Value))

        ' Before the end the statistics are not read. A squad entry without a number has an empty Dorsal.
        bd.Execute("UPDATE Calendario SET idEstado = 1 WHERE idCal = 88")
        bd.Execute("UPDATE JugadoresTemporadas SET Dorsal = NULL WHERE idJugador = 1002")
        Assert.Equal(0S, salida.Generar(bd, "POB", "COM=30&IDCAL=88"))
        raiz = XDocument.Load(salida.OnLine(sFichero)).Root
        Assert.Equal({"0", "0", ""}, {raiz.Element("EquipoLocal").Attribute("PM").Value, raiz.Element("EquipoLocal").Element("Jugador").Attribute("NP").Value,
                                      raiz.Element("EquipoLocal").Element("Jugador").Attribute("Dorsal").Value})

        ' A squad entry whose player is missing from Jugadores fails the job; no file goes on-line.
        bd.Execute("INSERT INTO JugadoresTemporadas (idCompe, idJugador, idEquipo, Dorsal, idPuesto) VALUES (30, 1004, 45, 4, 1)")
        ' A fresh Salida keeps the earlier on-line file of salida from hiding whether this failing
        ' run wrote one.
        Dim salida2 As New Salida
        ' Generar throws here instead of returning an error code.
        Assert.ThrowsAny(Of Exception)(Function() salida2.Generar(bd, "POB", "COM=30&IDCAL=88"))
        Assert.False(File.Exists(salida2.OnLine(sFichero)))
    End Sub

    <Fact>
    Public Sub POB_de_tenis_escribe_el_resultado_con_los_rankings_de_los_jugadores()
        ' Tennis takes each side's country from PaisLoc and PaisVis, and the ids 45 and 678 are
        ' the ones looked up in the ranking lists.
        Partido(40, 12, 99, ", PaisLoc, PaisVis", ", 'ESP', 'FRA'")
        ' The ATP list (7400) of the latest date in the season; the ITF list (7453) lacks player 678.
        bd.Execute("INSERT INTO ClasificacionTenis (idCompe, idJugador, Fecha, Puesto) VALUES " &
                   "(7400, 45, '20240301', 5), (7400, 678, '20240301', 12), (7400, 45, '20240101', 9), (7453, 45, '20240301', 3), (7453, 99, '20240301', 1)")

        Assert.Equal(0S, salida.Generar(bd, "POB", "COM=40&IDCAL=99"))

        ' A tennis file name ends with the match id, 99, instead of the two side ids.
        Dim raiz = XDocument.Load(salida.OnLine("POB_00040_01_15_00099.Xml")).Root
        ' FEC takes the place of Fch here, and IDPAR is the idCal.
        Assert.Equal({"15", "01", "2024/03/10", "99"}, Valores(raiz.Element("DG"), "Jn", "Fa", "FEC", "IDPAR"))
        Dim res = raiz.Element("RESULTADO").Elements("RES").ToList()
        ' ID 1 is the home side and 2 the away side. A player missing from list 7453 gets PCC
        ' '+200' rather than an empty value.
        Assert.Equal({"1|45|Local|ESP|ESP|5|3", "2|678|Visitante|FRA|FRA|12|+200"},
                     res.Select(Function(r) String.Join("|", Valores(r, "ID", "NID", "EQ", "PAIS", "PAISCOI", "PAP", "PCC"))))
        ' No EquipoLocal squad element is written for tennis.
        Assert.Null(raiz.Element("EquipoLocal"))
    End Sub

End Class
