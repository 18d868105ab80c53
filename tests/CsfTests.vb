''' <summary>
''' Checks the CSF standings output of Salida.Generar for leagues, cups, a type 4 classification,
''' tennis and racing. xUnit builds the class once per test, so the constructor empties every table
''' the tests touch and inserts two countries and three teams as a common baseline. Each test then
''' adds its own competition, calendar and standings rows. Csf runs the request, insists on a zero
''' return and loads the stored file by the name the test expects, so a wrong file name fails as a
''' missing file. Clasificacion inserts the common standings columns from object rows.
''' </summary>
Public Class CsfTests
    Implements IClassFixture(Of BaseDatos)

    ''' <summary>
    ''' Fixture connection; a test's rows stay in it until the next constructor run deletes them.
    ''' </summary>
    Private ReadOnly bd As ADODB.Connection
    Private ReadOnly salida As New Salida

    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        ' Whole tables are emptied, so team ids 1 to 3 and the country codes inserted next can be
        ' reused by every test without clashes.
        For Each sTabla In {"Competiciones", "CompeticionesFases", "Paises", "Equipos", "Jugadores", "JugadoresTemporadas",
                            "Calendario", "Clasificacion", "CalendarioPruebas", "CalendarioPruebasPlantilla", "ClasificacionPruebas"}
            bd.Execute("DELETE FROM " & sTabla)
        Next
        bd.Execute("INSERT INTO Paises (Pais, PaisINT) VALUES ('ES', 'ESP'), ('IT', 'ITA')")
        ' Team 1's name holds an ampersand and an accent to check that they come back unchanged
        ' from the XML. Team countries are mapped through Paises to the three-letter PaisINT.
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, Pais) VALUES (1, 'Norte & Cía', 'NOR', 'ES'), (2, 'Sur', 'SUR', 'IT'), (3, 'Este', 'EST', 'ES')")
    End Sub

    ' Generates CSF and returns the written file, which must exist.
    Private Function Csf(ByVal iCom As Integer, ByVal sParam As String, ByVal sFichero As String) As XElement
        ' COM is always given; sParam adds the rest and must start with '&' when not empty.
        Assert.Equal(0S, salida.Generar(bd, "CSF", "COM=" & iCom & sParam))
        Return XDocument.Load(salida.Almacen(iCom, sFichero)).Root
    End Function

    ''' <summary>
    ''' Throws NullReferenceException when the attribute is missing, so tests use Attribute directly
    ''' where absence is expected.
    ''' </summary>
    Private Shared Function Atr(ByVal e As XElement, ByVal sNombre As String) As String
        Return e.Attribute(sNombre).Value
    End Function

    ' idCompe, codFase, Jornada, Grupo, idEquipo, Puesto, NPuntos
    Private Sub Clasificacion(ByVal ParamArray filas()() As Object)
        ' Each row is an Object array passed as String.Format's argument list, in the column order
        ' noted above. Grupo is the only value quoted, so an empty group is stored as ''.
        For Each f In filas
            bd.Execute(String.Format("INSERT INTO Clasificacion (idCompe, codFase, Jornada, Grupo, idEquipo, Puesto, NPuntos) VALUES ({0}, {1}, {2}, '{3}', {4}, {5}, {6})", f))
        Next
    End Sub

    <Fact>
    Public Sub CSF_liga_escribe_la_tabla_de_la_jornada_pedida_y_la_copia_en_linea_y_como_CGF()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (71, 1, 'Liga', 1)")
        ' Calendario supplies each round's date; round 2's 20240908 becomes the DG FE below.
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, Jornada, Fecha) VALUES (7101, 71, 2, '20240908'), (7102, 71, 3, '20240915')")
        ' Rounds 1 and 2 give the places compared for VA; the round 3 row must be ignored when
        ' JOR=2 is asked for.
        Clasificacion({71, 0, 1, "", 2, 1, 3}, {71, 0, 1, "", 1, 2, 1}, {71, 0, 1, "", 3, 3, 0},
                      {71, 0, 2, "", 3, 3, 1}, {71, 0, 2, "", 2, 2, 3}, {71, 0, 3, "", 3, 1, 7})
        ' Team 1's round 2 row is inserted alone to fill the full-stat columns. Its home and away
        ' fields become PUNC, PGC, GFC, PUNF, PEF and GCF.
        bd.Execute("INSERT INTO Clasificacion (idCompe, codFase, Jornada, idEquipo, Puesto, NPuntos, NPartidosJugados, NPartidosGanados, NPartidosEmpatados, " &
                   "NGolesAFavor, NGolesEnContra, NPuntosCasa, NPartidosGanadosCasa, NGolesAFavorCasa, NPuntosFuera, NPartidosEmpatadosFuera, NGolesEnContraFuera) " &
                   "VALUES (71, 0, 2, 1, 1, 4, 2, 1, 1, 3, 1, 3, 1, 2, 1, 1, 1)")

        ' League file names carry the round: CSF_00071_02.Xml.
        Dim raiz = Csf(71, "&JOR=2", "CSF_00071_02.Xml")

        Dim dg = raiz.Element("DG")
        Assert.Equal("02", Atr(dg, "JOR"))
        Assert.Equal("08-09-2024", Atr(dg, "FE"))
        ' FG names the CGF_ copy, which has the same text as the CSF file.
        Assert.Equal("CGF_00071.Xml", Atr(dg, "FG"))
        Dim equipos = raiz.Element("CLF").Elements("Equipo").ToList()
        ' An empty group is written as a single space.
        Assert.Equal(" ", Atr(raiz.Element("CLF"), "GRP"))
        ' Teams come in Puesto order, and COD pads the team id to four digits.
        Assert.Equal({"1", "2", "3"}, equipos.Select(Function(e) Atr(e, "PTO")))
        Assert.Equal({"0001", "0002", "0003"}, equipos.Select(Function(e) Atr(e, "COD")))
        ' PUN is NPuntos of round 2. From round 1 to round 2, team 1 went from 2nd to 1st (+1),
        ' team 2 from 1st to 2nd (-1), and team 3 stayed 3rd (0).
        Assert.Equal({"4", "3", "1"}, equipos.Select(Function(e) Atr(e, "PUN")))
        ' VA: places gained since round 1.
        Assert.Equal({"1", "-1", "0"}, equipos.Select(Function(e) Atr(e, "VA")))
        Dim primero = equipos(0)
        Assert.Equal("Norte & Cía", Atr(primero, "NOM"))
        Assert.Equal("NOR", Atr(primero, "COR"))
        ' PACOI is Paises.PaisINT for the team's Pais, so ES becomes ESP.
        Assert.Equal("ESP", Atr(primero, "PACOI"))
        Assert.Equal({"2", "1", "1", "3", "1"}, {"PJ", "PG", "PE", "GF", "GC"}.Select(Function(a) Atr(primero, a)))
        Assert.Equal({"3", "1", "2", "1", "1", "1"}, {"PUNC", "PGC", "GFC", "PUNF", "PEF", "GCF"}.Select(Function(a) Atr(primero, a)))
        ' This competition sets no idTipoClasificacion; RACHA shows up in this file only in the
        ' type 4 test.
        Assert.Null(primero.Attribute("RACHA"))

        ' The same text is expected in four places: the CSF file and the CGF_ copy, each in both
        ' Almacen and OnLine.
        Dim sTexto As String = File.ReadAllText(salida.Almacen(71, "CSF_00071_02.Xml"))
        Assert.Equal(sTexto, File.ReadAllText(salida.OnLine("CSF_00071_02.Xml")))
        Assert.Equal(sTexto, File.ReadAllText(salida.Almacen(71, "CGF_00071.Xml")))
        Assert.Equal(sTexto, File.ReadAllText(salida.OnLine("CGF_00071.Xml")))
    End Sub

    <Fact>
    Public Sub CSF_sin_JOR_toma_la_ultima_jornada_de_la_primera_fase_con_clasificacion()
        ' League: the last round with standings.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (72, 1, 'Liga', 1), (73, 1, 'Copa', 2)")
        ' Rounds 1 and 4 have standings and round 4 is taken, even with no Calendario rows for the
        ' competition; the file is named with that round.
        Clasificacion({72, 0, 1, "", 1, 1, 3}, {72, 0, 4, "", 2, 1, 9})
        Dim raiz = Csf(72, "", "CSF_00072_04.Xml")
        Assert.Equal("04", Atr(raiz.Element("DG"), "JOR"))
        Assert.Equal("0002", Atr(raiz.Element("CLF").Element("Equipo"), "COD"))

        ' Cup: the lowest phase, its type and qualifiers from CompeticionesFases, one CLF per group,
        ' and a further copy named with the round.
        bd.Execute("INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NClasificados) VALUES (73, 3, 3, 2), (73, 5, 3, 1)")
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, codFase, Jornada, Fecha) VALUES (7301, 73, 3, 2, '20240301')")
        ' The lowest CodFase, 3, is chosen over 5, even though phase 5 has the later round (6).
        ' Within phase 3, the last round with standings is 2.
        Clasificacion({73, 5, 6, "A", 1, 1, 9}, {73, 3, 1, "A", 1, 1, 3}, {73, 3, 2, "B", 3, 1, 6}, {73, 3, 2, "A", 2, 1, 4}, {73, 3, 2, "A", 1, 2, 3})
        raiz = Csf(73, "", "CSF_00073_03.Xml")
        Dim dg = raiz.Element("DG")
        ' TFases 3 is written both as TFAS and as the phase name Cuartos. CODF pads the phase to
        ' two digits, and FE is the date of phase 3, round 2 in Calendario.
        Assert.Equal({"03", "02", "3", "Cuartos", "01-03-2024"}, {"CODF", "JOR", "TFAS", "FASE", "FE"}.Select(Function(a) Atr(dg, a)))
        Dim grupos = raiz.Elements("CLF").ToList()
        ' Groups come out A before B, though B's row was inserted first.
        Assert.Equal({"A", "B"}, grupos.Select(Function(g) Atr(g, "GRP")))
        ' NCF is the NClasificados of phase 3.
        Assert.Equal("2", Atr(grupos(0), "NCF"))
        ' Within group A, the round 2 rows are ordered by Puesto: team 2 first, team 1 second. The
        ' phase 3 round 1 row is left out.
        Assert.Equal({"0002", "0001"}, grupos(0).Elements("Equipo").Select(Function(e) Atr(e, "COD")))
        ' Cup files are named by phase (CSF_00073_03), plus this copy naming both phase and round.
        Assert.True(File.Exists(salida.Almacen(73, "CSF_00073_03_02.Xml")))
        Assert.True(File.Exists(salida.OnLine("CGF_00073.Xml")))
    End Sub

    <Fact>
    Public Sub CSF_rechaza_una_fase_que_no_es_de_liga_sin_escribir_nada()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (74, 1, 'Copa', 2)")
        ' The only phase, 2, has TFases 1; CSF refuses it with -2009 and writes no file.
        bd.Execute("INSERT INTO CompeticionesFases (idCompe, CodFase, TFases) VALUES (74, 2, 1)")
        Clasificacion({74, 2, 1, "", 1, 1, 3})

        Assert.Equal(-2009S, salida.Generar(bd, "CSF", "COM=74"))
        Assert.False(File.Exists(salida.Almacen(74, "CSF_00074_02.Xml")))
    End Sub

    <Fact>
    Public Sub CSF_tipo_4_escribe_porcentaje_GB_conferencia_racha_y_ultimos_partidos()
        ' idTipoClasificacion 4 turns on the attributes checked below: PUN in thousandths, GB in
        ' hundredths, conference counts, RACHA and ULT10.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe, idTipoClasificacion) VALUES (75, 2, 'Canasta', 4, 4)")
        ' Team 2, newest first: win, win, loss; the match after the round's date does not count.
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, Jornada, Fecha, idLoc, idVis, ResLoc, ResVis, idEstado) VALUES " &
                   "(7501, 75, 1, '20241001', 2, 1, 70, 80, 7), (7502, 75, 2, '20241003', 1, 2, 70, 90, 7), (7503, 75, 3, '20241005', 2, 1, 75, 60, 7), " &
                   "(7504, 75, 4, '20241007', 2, 1, 60, 75, 7)")
        ' NPuntos 667 is written as 0.667 and GB 150 as 1.5; the Replace calls make the asserts
        ' pass under a culture with a decimal comma. The round 4 row is ignored because JOR=3.
        bd.Execute("INSERT INTO Clasificacion (idCompe, Jornada, idEquipo, Puesto, NPuntos, GB, ConJ, ConG, ConP) VALUES " &
                   "(75, 3, 2, 1, 667, 0, 3, 2, 1), (75, 3, 1, 2, 333, 150, 3, 1, 2), (75, 4, 1, 1, 500, 0, 0, 0, 0)")

        ' This type pads the round to four digits in the file name: CSF_00075_0003.Xml.
        Dim equipos = Csf(75, "&JOR=3", "CSF_00075_0003.Xml").Element("CLF").Elements("Equipo").ToList()

        Assert.Equal("0.667", Atr(equipos(0), "PUN").Replace(",", "."))
        Assert.Equal("1.5", Atr(equipos(1), "GB").Replace(",", "."))
        Assert.Equal("0", Atr(equipos(0), "GB"))
        ' PJCONF, PGCONF and PPCONF copy ConJ, ConG and ConP.
        Assert.Equal({"3", "2", "1"}, {"PJCONF", "PGCONF", "PPCONF"}.Select(Function(a) Atr(equipos(0), a)))
        ' Matches up to the round 3 date, newest first: team 2 beat team 1 75-60 at home (7503),
        ' won 90-70 away (7502) and lost 70-80 at home (7501), so RACHA is 2; team 1 lost twice
        ' after a win, giving -2. Over those three games, ULT10 is 2-1 for team 2 and 1-2 for team
        ' 1. 7504, dated after round 3, is left out.
        Assert.Equal({"2", "-2"}, equipos.Select(Function(e) Atr(e, "RACHA")))
        Assert.Equal({"2-1", "1-2"}, equipos.Select(Function(e) Atr(e, "ULT10")))
    End Sub

    <Fact>
    Public Sub CSF_tenis_de_dobles_nombra_a_los_dos_jugadores()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (76, 12, 'Dobles', 1), (77, 12, 'Individual', 1)")
        bd.Execute("INSERT INTO Jugadores (idJugador, idDeporte, nbJugador, Pais) VALUES (12001234, 12, 'Ana', 'ES'), (12000567, 12, 'Eva', 'IT'), (1234, 12, 'Sola', 'IT')")
        ' The doubles match and its standings row share the pair id 123400567; the singles match
        ' uses player 1234 directly.
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, Jornada, idLoc, idVis, idLoc2) VALUES (7601, 76, 1, 123400567, 1, 5), (7702, 77, 1, 1234, 1, 0)")
        Clasificacion({76, 0, 1, "", 123400567, 1, 2}, {77, 0, 1, "", 1234, 1, 2})

        Dim pareja = Csf(76, "&JOR=1", "CSF_00076_01.Xml").Element("CLF").Element("Equipo")
        ' The pair id is resolved to two players, written as 'Ana # Eva', and COR is empty for the
        ' pair.
        Assert.Equal("Ana # Eva", Atr(pareja, "NOM"))
        Assert.Equal("", Atr(pareja, "COR"))

        Dim sola = Csf(77, "&JOR=1", "CSF_00077_01.Xml").Element("CLF").Element("Equipo")
        ' A singles id is looked up directly in Jugadores, and PACOI follows the player's country,
        ' IT to ITA.
        Assert.Equal("Sola", Atr(sola, "NOM"))
        Assert.Equal("ITA", Atr(sola, "PACOI"))
    End Sub

    <Fact>
    Public Sub CSF_carreras_escribe_la_etapa_y_la_general_con_los_puntos_por_jornada()
        ' NJornadas 3 sets the three slots of the CONT and CONP lists; a round without data shows
        ' '-'.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe, NJornadas) VALUES (78, 11, 'Motor', 7, 3)")
        bd.Execute("INSERT INTO Jugadores (idJugador, idDeporte, nbJugador, ncJugador, Pais) VALUES (101, 11, 'Piloto Uno', 'P. Uno', 'ES'), (102, 11, 'Piloto Dos', 'P. Dos', 'IT')")
        ' Dorsal comes from JugadoresTemporadas for this competition: 46 for driver 102.
        bd.Execute("INSERT INTO JugadoresTemporadas (idJugador, idCompe, Dorsal) VALUES (101, 78, 7), (102, 78, 46)")
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, Jornada, Fecha, nbLoc) VALUES (7801, 78, 1, '20240310', 'GP Uno'), (7802, 78, 2, '20240324', 'GP Dos')")
        ' In round 2, idPrueba 1 is the race behind the stage CLF. idPrueba 2, with idPruebaUnico
        ' 101, is the general, whose nbPrueba Mundial becomes its ParDES.
        bd.Execute("INSERT INTO CalendarioPruebas (idCompe, Jornada, idPrueba, idPruebaUnico, nbPrueba, Orden) VALUES (78, 2, 1, 1, 'Carrera', 1), (78, 2, 2, 101, 'Mundial', 2), (78, 2, 3, 30, 'Libres', 3)")
        ' idClf, Jornada, idPrueba, idPruebaUnico, Puesto, idJugador, idEquipo, minutes, seconds, thousandths, Puntos, Abandono
        bd.Execute("INSERT INTO ClasificacionPruebas (idCompe, idClf, Jornada, idPrueba, idPruebaUnico, Puesto, idJugador, idEquipo, Tiempo_min, Tiempo_seg, Tiempo_dec, Puntos, Abandono) VALUES " &
                   "(78, 1, 1, 1, 1, 1, 101, 1, 40, 10, 500, 250, 0), (78, 1, 1, 1, 1, 2, 102, 2, 40, 12, 0, 200, 0), (78, 1, 1, 9, 0, 1, 101, 1, 0, 0, 0, 5, 0), " &
                   "(78, 1, 2, 1, 1, 1, 102, 2, 39, 0, 0, 250, 0), (78, 1, 2, 1, 1, 2, 101, 1, 39, 5, 100, 200, 1), " &
                   "(78, 99, 1, 2, 101, 1, 101, 1, 0, 0, 0, 255, 0), (78, 99, 1, 2, 101, 2, 102, 2, 0, 0, 0, 200, 0), " &
                   "(78, 99, 2, 2, 101, 1, 102, 2, 0, 0, 0, 450, 0), (78, 99, 2, 2, 101, 2, 101, 1, 0, 0, 0, 255, 0)")

        ' No JOR: the last round with individual results, 2.
        Dim raiz = Csf(78, "", "CSF_00078_02.Xml")

        ' With no JOR, the round is the last one with idClf 1 rows, here 2. DG writes it unpadded,
        ' dates it from Calendario round 2 and gives CLFGRAL 999999.
        Dim dg = raiz.Element("DG")
        Assert.Equal({"2", "24-03-2024", "999999"}, {"JOR", "Fch", "CLFGRAL"}.Select(Function(a) Atr(dg, a)))
        Dim jornadas = raiz.Elements("JOR").ToList()
        ' One JOR element holds the round and one, with ID 999999, holds the general.
        Assert.Equal({"2", "999999"}, jornadas.Select(Function(j) Atr(j, "ID")))
        Assert.Equal("GP Dos", Atr(jornadas(0), "DESC"))

        Dim etapa = jornadas(0).Elements("CLF").Single()
        ' The stage CLF takes ID from the round, ParDES from Calendario.nbLoc, and PrbID and
        ' PrbDES from the idPrueba 1 row, with PrbID padded to two digits.
        Assert.Equal({"2", "GP Dos", "01", "Carrera"}, {"ID", "ParDES", "PrbID", "PrbDES"}.Select(Function(a) Atr(etapa, a)))
        Dim puestos = etapa.Elements("Puesto").ToList()
        Assert.Equal({"1", "2"}, puestos.Select(Function(p) Atr(p, "ID")))
        ' The winner is driver 102: NJ is the short ncJugador, NE the team's nbEquipo, DO the
        ' dorsal, and PACOI comes through Paises.
        Assert.Equal({"P. Dos", "Sur", "46", "ITA"}, {"NJ", "NE", "DO", "PACOI"}.Select(Function(a) Atr(puestos(0), a)))
        ' CON2 is the time as hh:mm:ss.fff, so Tiempo_dec 100 gives .100.
        Assert.Equal({"00:39:00.000", "00:39:05.100"}, puestos.Select(Function(p) Atr(p, "CON2")))
        ' CON7 repeats the winner's time and gives the others their gap: 00:39:05.100 minus
        ' 00:39:00.000 is +00:00:05.100.
        Assert.Equal({"00:39:00.000", "+00:00:05.100"}, puestos.Select(Function(p) Atr(p, "CON7")))
        ' CON8 comes from Puntos: 250 gives 25 and 200 gives 20.
        Assert.Equal({"25", "20"}, puestos.Select(Function(p) Atr(p, "CON8")))

        Dim general = jornadas(1).Elements("CLF").Single()
        Assert.Equal({"01", "Mundial", "1"}, {"ID", "ParDES", "PrbID"}.Select(Function(a) Atr(general, a)))
        puestos = general.Elements("Puesto").ToList()
        ' The general follows the round 2 idClf 99 rows: 102 first with 450, then 101 with 255,
        ' written as 45 and 25.5.
        Assert.Equal({"102", "101"}, puestos.Select(Function(p) Atr(p, "CJ")))
        Assert.Equal({"45", "25.5"}, puestos.Select(Function(p) Atr(p, "CON2")))
        Assert.Equal({"1", "1"}, puestos.Select(Function(p) Atr(p, "CON4")))
        ' Points per round (race plus event 0, retirements left out), then the overall places.
        Assert.Equal({"20,25,-", "25.5,-,-"}, puestos.Select(Function(p) Atr(p, "CONT")))
        ' For CONT, driver 102 scored 200 and 250 in the race, giving 20,25. Driver 101 had 250
        ' plus 5 from the idPruebaUnico 0 event in round 1, giving 25.5, then retired in round 2,
        ' giving '-'. CONP lists the idClf 99 places: 102 was 2nd then 1st, and 101 was 1st then
        ' 2nd. Round 3 has no rows.
        Assert.Equal({"2,1,-", "1,2,-"}, puestos.Select(Function(p) Atr(p, "CONP")))
        ' Racing output also gets the CGF_ on-line copy.
        Assert.True(File.Exists(salida.OnLine("CGF_00078.Xml")))
    End Sub

    <Fact>
    Public Sub CSF_ciclismo_sin_resultados_individuales_toma_la_jornada_de_la_general()
        ' idCompeUnico 790 ties the competition to the template rows, against which DG PETA and
        ' PGRAL are checked: 1, and 102 for the row stored as -102.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe, NJornadas, idCompeUnico) VALUES (79, 9, 'Vuelta', 7, 3, 790)")
        bd.Execute("INSERT INTO CalendarioPruebasPlantilla (idCompeUnico, idPruebaUnico, Orden) VALUES (790, 1, 1), (790, -102, 2), (790, 30, 3)")
        bd.Execute("INSERT INTO Jugadores (idJugador, idDeporte, nbJugador, ncJugador, Pais) VALUES (101, 9, 'Ciclista', 'C. Uno', 'ES')")
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, Jornada, Fecha, nbLoc) VALUES (7901, 79, 2, '20240821', 'B - C')")
        bd.Execute("INSERT INTO CalendarioPruebas (idCompe, Jornada, idPrueba, idPruebaUnico, nbPrueba, Orden) VALUES (79, 2, 1, 1, 'Etapa', 1), (79, 2, 3, 102, 'Puntos', 3)")
        ' Every result has idClf 99, so there are no individual results, and the round comes from
        ' the general's rows: round 2.
        bd.Execute("INSERT INTO ClasificacionPruebas (idCompe, idClf, Jornada, idPrueba, idPruebaUnico, Puesto, idJugador, idEquipo, Tiempo_hor, Tiempo_min, Puntos) VALUES " &
                   "(79, 99, 2, 1, 1, 1, 101, 1, 4, 10, 0), (79, 99, 2, 3, 102, 1, 101, 1, 0, 0, 125)")

        Dim raiz = Csf(79, "", "CSF_00079_02.Xml")

        Assert.Equal({"2", "1", "102"}, {"JOR", "PETA", "PGRAL"}.Select(Function(a) Atr(raiz.Element("DG"), a)))
        Dim jornadas = raiz.Elements("JOR").ToList()
        Dim etapa = jornadas(0).Element("CLF").Element("Puesto")
        ' The stage time has no thousandths part, so 4 hours 10 minutes gives 04:10:00. Here NE is
        ' the team's abrEquipo, NOR, whereas the motor test got nbEquipo.
        Assert.Equal({"04:10:00", "NOR"}, {"CON2", "NE"}.Select(Function(a) Atr(etapa, a)))
        Dim puntos = jornadas(1).Element("CLF")
        ' The points classification CLF has ID 2; its 125 points are written as 12, and CON7 stays
        ' empty.
        Assert.Equal("2", Atr(puntos, "ID"))
        Assert.Equal({"12", ""}, {"CON2", "CON7"}.Select(Function(a) Atr(puntos.Element("Puesto"), a)))
    End Sub

End Class
