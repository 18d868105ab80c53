''' <summary>
''' CR3 (tennis live results, with GsDeportistas.mdb), DCG (top scorers), DCO (tennis and cycling
''' points) and CCO (competitions of a list).
''' </summary>
Public Class Cr3DcgDcoCcoTests
    Implements IClassFixture(Of BaseDatos)

    ''' <summary>
    ''' One fixture connection is shared by every test in the class.
    ''' </summary>
    Private ReadOnly bd As ADODB.Connection
    ''' <summary>
    ''' Each test instance gets its own temporary output root.
    ''' </summary>
    Private ReadOnly salida As New Salida

    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        ' The tables are cleared before each test so that earlier tests' rows do not reach this
        ' one.
        For Each sTabla In {"Competiciones", "Calendario", "Paises", "Alias", "Equipos", "Jugadores", "Carrusel", "ClasificacionTenis", "Listas_Items", "Conceptos"}
            bd.Execute("DELETE FROM " & sTabla)
        Next
    End Sub

    Private Shared Function A(ByVal e As XElement, ByVal sNombre As String) As String
        ' A missing attribute throws, so it fails the assertion outright instead of comparing with
        ' Nothing.
        Return e.Attribute(sNombre).Value
    End Function

    Private Sub Partido(ByVal idCompe As Integer, ByVal idCal As Integer, ByVal idEstado As Integer, ByVal sFecha As String, ByVal sFechaUTC As String, Optional ByVal sMas As String = "")
        ' Every match gets codFase 2, Jornada 3, players 11 and 12 named Ana and Eva, and
        ' countries ESP and FRA. Only the id, state and dates vary.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, codFase, Jornada, idEstado, Fecha, FechaUTC, idLoc, idVis, nbLoc, nbVis, PaisLoc, PaisVis) VALUES (" &
                   idCompe & ", " & idCal & ", 2, 3, " & idEstado & ", '" & sFecha & "', '" & sFechaUTC & "', 11, 12, 'Ana', 'Eva', 'ESP', 'FRA')")
        ' Extra columns are set by a follow-up UPDATE keyed on idCompe and idCal, so sMas must be
        ' a valid SET list.
        If sMas <> "" Then bd.Execute("UPDATE Calendario SET " & sMas & " WHERE idCompe = " & idCompe & " AND idCal = " & idCal)
    End Sub

    <Fact>
    Public Sub CR3_lista_en_juego_los_del_dia_y_los_terminados_hoy_o_ayer_con_sus_sets()
        ' Competition 9 has sport 1 and competition 10 has Division 2. Their matches 301 and 401
        ' are absent from the result.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idTipoCompe, Division) VALUES " &
                   "(7, 12, 'Abierto', 2026, 2, 1), (8, 112, 'Femenino', 2026, 11, 1), (9, 1, 'Liga', 2026, 2, 1), (10, 12, 'Challenger', 2026, 2, 2)")
        bd.Execute("INSERT INTO Alias (idTipoItem, idItem, idAlias, nbAlias) VALUES (1, 8, 4, 'Feminino')")
        bd.Execute("INSERT INTO Paises (Pais, PaisINT, nbPais, nbPaisPOR) VALUES ('ESP', 'ESP', 'España', 'Espanha')")
        salida.Access(Path.Combine("Drasara", "BasesDatos", "GsDeportistas.mdb"), "GsDeportistas", "INSERT INTO Torneos (idCompGeca, Anno, idDeporte, Nombre, NombreBrasil) VALUES (7, 2026, 12, 'Abierto de Madrid', 'Aberto de Madri');")
        ' The sets 6-4, 0-0, 6-1 should yield only 6-4.
        Partido(7, 101, 1, "20261201", "202612010900", "GSDirecto = 3, RESL1 = 6, RESV1 = 4, RESL2 = 0, RESV2 = 0, RESL3 = 6, RESV3 = 1")
        ' Match 102's Fecha is 20260101, but its FechaUTC is on the 15th, and it is listed.
        Partido(7, 102, 8, "20260101", "202612150800", "RESL1 = 7, RESV1 = 6, RtbL1 = 7, RtbV1 = 5, RESL2 = 2, RESV2 = NULL")
        Partido(8, 201, 0, "20261215", "202612151200")
        Partido(8, 202, 0, "20261216", "202612161200")
        Partido(7, 103, 7, "20261214", "202612141000", "Clf = 'L', Abandono = 1")
        Partido(7, 104, 7, "20261215", "202612151500", "Clf = 'V', idLoc2 = 15, nbLoc2 = 'Lia', nbVis2 = 'Mar', idEquipoLoc = 501, idEquipoVis = 502")
        Partido(7, 105, 7, "20261213", "202612131000")
        Partido(9, 301, 1, "20261215", "202612151000")
        Partido(10, 401, 1, "20261215", "202612151000")
        ' With idVis 0, match 106 is left out.
        Partido(7, 106, 1, "20261215", "202612151000", "idVis = 0")

        ' DCO runs first and leaves its own sFichero_XML_FG; CR3 with JOR copies under CR3's own name.
        Assert.Equal(0S, salida.Generar(bd, "DCO", "COM=7"))
        ' JOR=1 is what makes CR3 publish its own copy to OnLine.
        Assert.Equal(0S, salida.Generar(bd, "CR3", "COM=7&FEC=20261215&JOR=1"))
        ' The listing is sorted, so the result does not hang on the order the file system returns.
        ' It must hold exactly these two files.
        Assert.Equal({"CR3_00007.Xml", "DCO_00007_02_0164.Xml"}, Directory.GetFiles(Path.Combine(salida.Raiz, "OnLine")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))

        Dim crr = XDocument.Load(salida.OnLine("CR3_00007.Xml")).Root
        ' FE is FEC reformatted, 20261215 to 15-12-2026.
        Assert.Equal("15-12-2026", A(crr.Element("DG"), "FE"))
        Dim re = crr.Element("RES").Elements("RE").ToList()
        ' Match 105 on the 13th is dropped, and so is match 202 on the 16th.
        Assert.Equal({"101", "102", "201", "104", "103"}, re.Select(Function(e) A(e, "IDPAR")))

        ' CP is traced as 00007, codFase 02, Jornada 03 and idCal 00101. PL and PPL come from
        ' Paises.
        Assert.Equal({"Abierto de Madrid", "Aberto de Madri", "1", "1", "3", "1", "POB_00007_02_03_00101", "España", "ESP", "Espanha"},
                     {"DES", "DESP", "SEX", "CAT", "GD", "GDN", "CP", "PL", "PACOIL", "PPL"}.Select(Function(s) A(re(0), s)))
        ' For competition 8, DESP comes from the Alias row, since no Torneos row exists for it.
        Assert.Equal({"Femenino", "Feminino", "2", "5", "", ""}, {"DES", "DESP", "SEX", "NS", "GN", "AB"}.Select(Function(s) A(re(2), s)))
        ' For doubles, the partner names are joined with " # ", and CL and CV take idEquipoLoc and
        ' idEquipoVis.
        Assert.Equal({"2", "501", "Ana # Lia", "502", "Eva # Mar", "2"}, {"CAT", "CL", "EL", "CV", "EV", "GN"}.Select(Function(s) A(re(3), s)))
        Assert.Equal({"1", "2"}, {"GN", "AB"}.Select(Function(s) A(re(4), s)))

        ' Sets stop at the first 0-0 or empty one; a missing tie-break is written empty.
        Assert.Equal({"6-4"}, re(0).Element("SETS").Elements("SET").Select(Function(e) A(e, "ML") & "-" & A(e, "MV")))
        Dim sets = re(1).Element("SETS").Elements("SET").ToList()
        ' Only one set survives. Its tie-break 7-5 fills MLTB and MVTB, and the NULL RESV2 ends
        ' the list.
        Assert.Equal({"1", "7", "6", "7", "5"}, {"ID", "ML", "MV", "MLTB", "MVTB"}.Select(Function(s) A(sets.Single(), s)))

        ' Without FEC, the day is today.
        Dim sHoy As String = Date.Now.ToString("yyyyMMdd")
        ' Match 203 is dated today, with a FechaUTC far ahead.
        Partido(8, 203, 0, sHoy, "209912312359")
        Assert.Equal(0S, salida.Generar(bd, "CR3", "COM=7"))
        crr = XDocument.Load(salida.OnLine("CR3_00007.Xml")).Root
        ' Without FEC, FE is today's date in dd-MM-yyyy form.
        Assert.Equal(Date.Now.ToString("dd-MM-yyyy"), A(crr.Element("DG"), "FE"))
        Assert.Contains("203", crr.Element("RES").Elements("RE").Select(Function(e) A(e, "IDPAR")))
    End Sub

    <Fact>
    Public Sub DCG_lista_los_goleadores_con_sus_goles_de_penalti()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada) VALUES (9, 1, 'Liga', 2026)")
        bd.Execute("INSERT INTO Jugadores (idJugador, nbJugador) VALUES (31, 'Pedro'), (32, 'Tomas'), (33, 'Zoilo')")
        ' The ampersand in Sur & Co checks XML escaping.
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo) VALUES (1, 'Uno'), (2, 'Sur & Co')")
        ' Goals are 1 and penalty goals 4, as CRR reads Carrusel; 2 (card) and 3 do not count, nor
        ' other states, competitions or rows with no player.
        bd.Execute("INSERT INTO Carrusel (idCompe, idAccion, idEstado, idJugador, idEquipo) VALUES " &
                   "(9, 1, 0, 32, 2), (9, 4, 0, 32, 2), (9, 4, 0, 32, 2), (9, 1, 0, 31, 1), (9, 1, 0, 31, 1), (9, 2, 0, 31, 1), " &
                   "(9, 3, 0, 33, 2), (9, 1, 1, 33, 2), (8, 1, 0, 33, 2), (9, 1, 0, 0, 2), (9, 4, 0, 33, 2)")

        Assert.Equal(0S, salida.Generar(bd, "DCG", "COM=9"))

        Dim clf = XDocument.Load(salida.OnLine("DCG_00009.Xml")).Root
        Assert.Equal("Liga", A(clf.Element("DG"), "DES"))
        ' Tomas has one type-1 goal and two type-4 goals, so TO is 3 and GP is 2. Pedro's two
        ' type-1 goals give 2 and 0. Zoilo keeps only the type-4 row, so TO is 1 and GP is 1. The
        ' players are ranked by TO.
        Assert.Equal({"1 32 Tomas 2 Sur & Co 3 2", "2 31 Pedro 1 Uno 2 0", "3 33 Zoilo 2 Sur & Co 1 1"},
                     clf.Element("Jugadores").Elements("JUG").Select(Function(j) String.Join(" ", {"PTO", "NID", "NB", "CE", "NE", "TO", "GP"}.Select(Function(s) A(j, s)))))
    End Sub

    <Fact>
    Public Sub DCO_da_los_puntos_de_tenis_de_la_ultima_jornada_o_de_JOR()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idTipoCompe) VALUES (7, 112, 'WTA', 2026, 2)")
        bd.Execute("INSERT INTO Paises (Pais, PaisINT) VALUES ('ESP', 'ESP')")
        bd.Execute("INSERT INTO Jugadores (idJugador, nbJugador, ncJugador, Pais) VALUES (11, 'Ana Ruiz', 'A. Ruiz', 'ESP'), (12, 'Eva Sanz', NULL, 'FRA')")
        ' Two rounds of standings are stored, and their order flips between rounds 1 and 2.
        bd.Execute("INSERT INTO ClasificacionTenis (idCompe, Jornada, idJugador, Puesto, Puntos, Diferencia, Torneos) VALUES (7, 1, 11, 1, 500, 0, 2), (7, 1, 12, 2, 400, 100, 2), (7, 2, 12, 1, 900, 0, 3), (7, 2, 11, 2, 700, 200, 3)")
        ' ULT is taken from the Fecha of the matching round in Calendario.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, Jornada, Fecha) VALUES (7, 1, 1, '20261203'), (7, 2, 2, '20261210')")

        Assert.Equal(0S, salida.Generar(bd, "DCO", "COM=7"))
        Dim clf = XDocument.Load(salida.OnLine("DCO_00007_02_0165.Xml")).Root
        Assert.Equal("10-12-2026", A(clf.Element("DG"), "ULT"))
        Dim jug = clf.Element("Jugadores").Element("CON").Elements("JUG").ToList()
        ' Without JOR, round 2 is used. Eva's NULL ncJugador leaves NJ empty, and FRA, absent from
        ' Paises, leaves PACOI empty. CON1 to CON4 are Puntos, Diferencia, Pais and Torneos.
        Assert.Equal({"1 12  900 0 FRA  3", "2 11 A. Ruiz 700 200 ESP ESP 3"},
                     jug.Select(Function(j) String.Join(" ", {"ID", "CJ", "NJ", "CON1", "CON2", "CON3", "PACOI", "CON4"}.Select(Function(s) A(j, s)))))

        ' JOR=1 overwrites the same file with round 1, dated 03-12-2026, in Puesto order 11 then
        ' 12.
        Assert.Equal(0S, salida.Generar(bd, "DCO", "COM=7&JOR=1"))
        clf = XDocument.Load(salida.OnLine("DCO_00007_02_0165.Xml")).Root
        Assert.Equal("03-12-2026", A(clf.Element("DG"), "ULT"))
        Assert.Equal({"11", "12"}, clf.Element("Jugadores").Element("CON").Elements("JUG").Select(Function(j) A(j, "CJ")))
    End Sub

    <Fact>
    Public Sub DCO_de_ciclismo_da_equipo_y_puntos_con_torneos()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada) VALUES (5, 9, 'Vuelta', 2026)")
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo) VALUES (3, 'Equipo & Co', 'EQC')")
        bd.Execute("INSERT INTO Jugadores (idJugador, nbJugador, ncJugador, Pais, idEquipo) VALUES (21, 'Luis', 'L. Paz', 'ESP', 3), (22, 'Juan', 'J. Rey', 'ESP', NULL)")
        bd.Execute("INSERT INTO ClasificacionTenis (idCompe, Jornada, idJugador, Puesto, Puntos, Diferencia, Torneos) VALUES (5, 4, 21, 1, 120, 0, 3), (5, 4, 22, 2, 80, 0, 0)")

        Assert.Equal(0S, salida.Generar(bd, "DCO", "COM=5"))
        Dim jug = XDocument.Load(salida.OnLine("DCO_00005_02_0300.Xml")).Root.Element("Jugadores").Element("CON").Elements("JUG").ToList()
        ' Juan has no team, so EQ, IDEQ and ABREQ are empty. CON1 adds Torneos after a comma only
        ' when it is nonzero: 120,3 but plain 80.
        Assert.Equal({"21 Equipo & Co 3 EQC 120,3", "22    80"},
                     jug.Select(Function(j) String.Join(" ", {"CJ", "EQ", "IDEQ", "ABREQ", "CON1"}.Select(Function(s) A(j, s)))))
        ' Cycling writes no CON2 attribute at all.
        Assert.Null(jug(0).Attribute("CON2"))
    End Sub

    <Fact>
    Public Sub CCO_lista_las_competiciones_de_LISTA_con_el_deporte_y_la_temporada_de_la_primera()
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, Division, Pais, FechaInicio, FechaFin) VALUES " &
                   "(4, 12, 'Abierto', 2026, 1, 'ESP', '20260105', '20260112'), (6, 1, 'Liga', 2025, 1, 'XXX', NULL, NULL)")
        bd.Execute("INSERT INTO Paises (Pais, PaisINT) VALUES ('ESP', 'ESP')")
        bd.Execute("INSERT INTO Conceptos (idConcepto, idTipo) VALUES (12, 4), (1, 4)")
        ' List 5 holds 6, 4 and 99. Item 99 has no competition and is not listed, and list 3 is
        ' ignored.
        bd.Execute("INSERT INTO Listas_Items (idLista, idItem) VALUES (5, 6), (5, 4), (5, 99), (3, 1)")

        Assert.Equal(0S, salida.Generar(bd, "CCO", "COM=7&LISTA=5&DES=Calendario"))

        ' The name joins COM 7 as 00007, sport 12 and season 02026, both taken from competition 4,
        ' the first one listed.
        Dim cal = XDocument.Load(salida.OnLine("CCO_00007_12_02026.Xml")).Root
        Assert.Equal("CalendarioCompeticiones", cal.Name.LocalName)
        Assert.Equal({"Calendario", "12", "2026"}, {"DES", "DEP", "TEMP"}.Select(Function(s) A(cal.Element("DG"), s)))
        Dim com = cal.Element("ListaCompeticiones").Elements("Competicion").ToList()
        ' Competition 6's NULL dates come out empty, and its country XXX, absent from Paises,
        ' gives PACOI ZZZ.
        Assert.Equal({"4 Abierto 12 2026 20260105 20260112 ESP", "6 Liga 1 2025   ZZZ"},
                     com.Select(Function(c) String.Join(" ", {"ID", "DES", "DEP", "TEMP", "FINICIO", "FFIN", "PACOI"}.Select(Function(s) A(c, s)))))
    End Sub

End Class
