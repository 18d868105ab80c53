''' <summary>
''' Exercises Salida.Generar for the CRR, CRF and ALI requests against the shared fixture database.
''' Each test deletes and inserts the rows it needs, calls Generar with a parameter string, checks
''' the short return code, then reads the XML that Generar left under Almacen or OnLine. Limpiar
''' must run before a test's inserts because rows keyed by the same idCompe survive from earlier
''' runs. Partidos is the common reader of the match elements. Tables that Limpiar does not cover,
''' such as Alias, Equipos, AliasConfig and Quiniela_Calendario, are cleared by the tests that use
''' them.
''' </summary>
Public Class CrrAliTests
    Implements IClassFixture(Of BaseDatos)

    ''' <summary>
    ''' Connection owned by the BaseDatos fixture, which xUnit shares across the tests of this
    ''' class; no test here closes it.
    ''' </summary>
    Private ReadOnly bd As ADODB.Connection
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with its own Salida and
    ''' reads Mensaje only from its own calls.
    ''' </summary>
    Private ReadOnly salida As New Salida

    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
    End Sub

    ''' <summary>
    ''' Deleting by idCompe in each of the five tables lets a test be rerun; otherwise the later
    ''' INSERTs would clash with or add to rows left by the previous run. Each test uses its own
    ''' competition ids (71 to 77), so one test's cleanup does not touch another's data.
    ''' </summary>
    Private Sub Limpiar(ByVal iCom As Integer)
        For Each sTabla As String In {"Competiciones", "CompeticionesFases", "Calendario", "Carrusel", "EquiposTemporadas"}
            bd.Execute("DELETE FROM " & sTabla & " WHERE idCompe = " & iCom)
        Next
    End Sub

    ''' <summary>
    ''' Returns the RE match elements in document order, which the tests rely on when they index
    ''' re(0) and re(1). A file without a RES element fails with a NullReferenceException rather
    ''' than giving an empty list.
    ''' </summary>
    Private Function Partidos(ByVal sFichero As String) As List(Of XElement)
        Return XDocument.Load(sFichero).Root.Element("RES").Elements("RE").ToList()
    End Function

    <Fact>
    Public Sub CRR_de_futbol_escribe_goles_tarjetas_y_minuto_y_la_copia_CR1()
        Limpiar(71)
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe, NJornadas) VALUES (71, 1, 'Liga', 1, 38)")
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, CodFase, Jornada, Fecha, Hora, idEstado, idLoc, nbLoc, idVis, nbVis, ResLoc, ResVis) VALUES " &
                   "(40001, 71, 1, 5, '20261215', '1800', 7, 10, 'Norte', 11, 'Sur', 2, 1), " &
                   "(40002, 71, 1, 5, '20261215', '2000', 3, 12, 'Este', 13, 'Oeste', 0, 1)")
        ' The second half of the match under way started 25 minutes ago by the PC clock.
        Dim sInicio2 As String = DateTime.Now.AddMinutes(-25).ToString("HHmm")
        ' Match 40001 gets rows with idAccion 1, 2, 3 and 1007, and match 40002 gets two timed
        ' rows and one idAccion 1 row. The asserts below show that idAccion 1 and 3 rows become
        ' GOL elements, the idAccion 2 row the TAR element, and the 1007 HoraReal the HF
        ' attribute.
        bd.Execute("INSERT INTO Carrusel (idCompe, idCal, idAccion, Parte, Minuto, HoraReal, idEquipo, idJugador, nbJugador) VALUES " &
                   "(71, 40001, 1, 1, 12, '', 10, 501, 'Uno'), (71, 40001, 2, 1, 30, '', 11, 602, 'Dos'), " &
                   "(71, 40001, 1, 2, 10, '', 11, 603, 'Tres'), (71, 40001, 3, 2, 40, '', 10, 504, 'Cuatro'), " &
                   "(71, 40001, 1007, 2, 50, '1952', 0, 0, ''), " &
                   "(71, 40002, 1001, 1, 0, '1900', 0, 0, ''), (71, 40002, 1003, 2, 0, '" & sInicio2 & "', 0, 0, ''), " &
                   "(71, 40002, 1, 1, 20, '', 13, 701, 'Cinco')")

        ' Phase 1, round 5 and the date select both matches; a zero return means the files were
        ' written.
        Assert.Equal(0S, salida.Generar(bd, "CRR", "COM=71&FAS=1&JOR=5&FEC=20261215"))

        ' The stored name pads the competition to five digits and phase and round to two: 71, 1, 5
        ' give CRR_00071_01_05.Xml.
        Dim sFichero As String = salida.Almacen(71, "CRR_00071_01_05.Xml")
        ' The on-line copy has the same text but a fixed name, CR1_ plus the competition, and
        ' DG/FG names that copy.
        Assert.Equal(File.ReadAllText(sFichero), File.ReadAllText(salida.OnLine("CR1_00071.Xml")))
        Assert.Equal("CR1_00071.Xml", XDocument.Load(sFichero).Root.Element("DG").Attribute("FG").Value)
        Dim re = Partidos(sFichero)
        ' Matches come out in idCal order, 40001 before 40002.
        Assert.Equal({"40001", "40002"}, re.Select(Function(r) r.Attribute("IDPAR").Value))

        ' NG counts the three goal rows and NT the one card row; HF is the HoraReal 1952 written
        ' with a colon.
        Assert.Equal({"3", "1", "19:52"}, {"NG", "NT", "HF"}.Select(Function(a) re(0).Attribute(a).Value))
        ' Each GOL carries the running score after it and the match minute, with second-half
        ' minutes offset by 45: part 2 minute 10 becomes 55 and minute 40 becomes 85. Team 10 is
        ' the home side, so its goal raises ML to 1-0, team 11 makes it 1-1, then 2-1. TI is 0 for
        ' the idAccion 1 rows and 2 for the idAccion 3 row.
        Assert.Equal({"1-0 12 0 Uno", "1-1 55 0 Tres", "2-1 85 2 Cuatro"},
                     re(0).Elements("GOL").Select(Function(g) g.Attribute("ML").Value & "-" & g.Attribute("MV").Value & " " & g.Attribute("MI").Value & " " & g.Attribute("TI").Value & " " & g.Attribute("JU").Value))
        Dim tar = re(0).Element("TAR")
        ' The card by team 11 at minute 30 carries the score at that moment, 1-0 after the minute
        ' 12 goal. CE is the team id padded to four digits.
        Assert.Equal({"1", "0", "30", "0011"}, {"ML", "MV", "MI", "CE"}.Select(Function(a) tar.Attribute(a).Value))

        ' ES is the match's idEstado, 3.
        Assert.Equal("3", re(1).Attribute("ES").Value)
        ' MIN is worked out from the PC clock against a second-half start stored only to the
        ' minute. The range 71 to 72 covers the dropped seconds and a minute boundary passed
        ' during the run.
        Assert.InRange(CInt(re(1).Attribute("MIN").Value), 71, 72)
        ' Of the three Carrusel rows of 40002, only the goal row becomes a GOL; the two timed rows
        ' do not.
        Assert.Single(re(1).Elements("GOL"))
    End Sub

    <Fact>
    Public Sub CRR_de_baloncesto_escribe_los_cuartos_y_el_resultado_de_ida()
        Limpiar(72)
        ' Phase data comes from CompeticionesFases here. Phase 2 has two rounds, and 40003 and
        ' 40004 are its rounds 1 and 2, with home and away swapped.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (72, 3, 'Copa', 2)")
        bd.Execute("INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (72, 2, 2, 2)")
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, CodFase, Jornada, Fecha, idEstado, idLoc, nbLoc, idVis, nbVis, ResLoc, ResVis, Minuto, Clf, " &
                   "ResL1, ResV1, ResL2, ResV2, ResL3, ResV3, ResL4, ResV4, ResL5, ResV5) VALUES " &
                   "(40003, 72, 2, 1, '20261210', 7, 10, 'Norte', 11, 'Sur', 80, 75, 40, '', 20, 18, 20, 19, 20, 18, 20, 20, NULL, NULL), " &
                   "(40004, 72, 2, 2, '20261214', 4, 11, 'Sur', 10, 'Norte', 60, 50, 30, 'L', 22, 10, 0, 0, 20, 20, NULL, NULL, 5, 5)")

        ' Only round 2 is requested, so the file holds just 40004; 40003 matters only for its
        ' result.
        Assert.Equal(0S, salida.Generar(bd, "CRR", "COM=72&FAS=2&JOR=2"))

        Dim re = Partidos(salida.Almacen(72, "CRR_00072_02_02.Xml")).Single()
        ' A 0-0 period is skipped and the first NULL period ends the list.
        Assert.Equal({"1:22-10", "3:20-20"}, re.Element("RCTOS").Elements("RC").Select(Function(c) c.Attribute("ID").Value & ":" & c.Attribute("MLC").Value & "-" & c.Attribute("MLV").Value))
        ' This basketball competition writes no NG goal count.
        Assert.Null(re.Attribute("NG"))
        ' MIN is Calendario.Minuto. With Clf 'L', CON2 and CODG name the home side of this match,
        ' Sur with id 11. IGL and IGV give the first-leg score from the second leg's sides: 40003
        ' ended Norte 80 Sur 75, and Sur now plays at home, so IGL is 75 and IGV 80.
        Assert.Equal({"30", "Sur", "11", "75", "80"}, {"MIN", "CON2", "CODG", "IGL", "IGV"}.Select(Function(a) re.Attribute(a).Value))
    End Sub

    <Fact>
    Public Sub CRR_halla_la_jornada_por_la_fecha_sola_o_devuelve_2010()
        Limpiar(73)
        ' The request gives no round, so FEC alone must select phase 1, round 3, because 40006 is
        ' the only match on 20261213.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (73, 1, 'Liga', 1)")
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, CodFase, Jornada, Fecha, Hora, idLoc, idVis) VALUES " &
                   "(40005, 73, 1, 3, '20261212', '1600', 10, 11), (40006, 73, 1, 3, '20261213', '1200', 12, 13), " &
                   "(40007, 73, 1, 4, '20261220', '1200', 11, 12)")

        Assert.Equal(0S, salida.Generar(bd, "CRF", "COM=73&FEC=20261213"))

        ' The phase and round found from the date appear zero-padded both in the file name and in
        ' DG, with FE written as day-month-year.
        Dim sFichero As String = salida.Almacen(73, "CRF_00073_01_03.Xml")
        Dim dg = XDocument.Load(sFichero).Root.Element("DG")
        Assert.Equal({"03", "01", "13-12-2026", "CRF_00073_01_03.Xml"}, {"JO", "FA", "FE", "FG"}.Select(Function(a) dg.Attribute(a).Value))
        ' The matches of the date first, then the round's other dates.
        Assert.Equal({"40006", "40005"}, Partidos(sFichero).Select(Function(r) r.Attribute("IDPAR").Value))
        ' Unlike CRR, CRF is copied on-line under its own name, and no CR1_ file is written for
        ' this competition.
        Assert.True(File.Exists(salida.OnLine("CRF_00073_01_03.Xml")))
        Assert.False(File.Exists(salida.OnLine("CR1_00073.Xml")))

        ' A date with no match in any round gives -2010, and Mensaje names the competition and the
        ' FEC value.
        Assert.Equal(-2010S, salida.Generar(bd, "CRR", "COM=73&FEC=20261201"))
        Assert.StartsWith("NO EXISTEN PARTIDOS PARA LA COMPETICION = 73 FEC=20261201", salida.Mensaje)
    End Sub

    <Fact>
    Public Sub ALI_escribe_el_alias_de_la_competicion_y_los_de_sus_equipos()
        Limpiar(74)
        ' Limpiar does not cover Alias, Equipos and AliasConfig, so they are cleared here.
        ' Removing every sport 1 AliasConfig row means only the list inserted below applies.
        bd.Execute("DELETE FROM Alias WHERE idItem IN (74, 741, 742)")
        bd.Execute("DELETE FROM Equipos WHERE idEquipo IN (741, 742)")
        bd.Execute("DELETE FROM AliasConfig WHERE idDeporte = 1")
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (74, 1, 'Liga', 1)")
        ' lstAlias lists the alias ids to write: 1 and 50 become ALIAS1 and ALIAS50, and 2 becomes
        ' the plain ALIAS attribute.
        bd.Execute("INSERT INTO AliasConfig (idDeporte, lstAlias) VALUES (1, '1,2,50')")
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo) VALUES (741, 'Real Norte'), (742, 'Atletico Sur')")
        ' Teams come from EquiposTemporadas for the competition, including 743, which has no
        ' Equipos row and so no name to fall back on.
        bd.Execute("INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (74, 741), (74, 742), (74, 743)")
        ' Rows of idTipoItem 1 belong to the competition and rows of 2 to teams. 'Sur & Cia'
        ' checks that the ampersand survives XML escaping.
        bd.Execute("INSERT INTO Alias (idTipoItem, idItem, idAlias, nbAlias) VALUES (1, 74, 50, 'La Liga'), (2, 741, 2, 'Norte'), (2, 742, 1, 'Sur Uno'), (2, 742, 50, 'Sur & Cia')")

        Assert.Equal(0S, salida.Generar(bd, "ALI", "COM=74"))

        ' ALI output is read from OnLine; the stored copy is only checked for existence at the
        ' end.
        Dim raiz = XDocument.Load(salida.OnLine("ALI_00074.Xml")).Root
        Assert.Equal("La Liga", raiz.Element("DG").Attribute("ALIAS50").Value)
        ' Each listed alias falls back to the team's name; alias 2 is written as ALIAS. Team 743 has no Equipos row.
        Assert.Equal({"741:Real Norte|Norte|Real Norte", "742:Sur Uno|Atletico Sur|Sur & Cia", "743:||"},
                     raiz.Element("Equipos").Elements("Eq").OrderBy(Function(e) e.Attribute("ID").Value).Select(Function(e) e.Attribute("ID").Value & ":" & e.Attribute("ALIAS1").Value & "|" & e.Attribute("ALIAS").Value & "|" & e.Attribute("ALIAS50").Value))
        Assert.True(File.Exists(salida.Almacen(74, "ALI_00074.Xml")))
    End Sub

    <Fact>
    Public Sub ALI_toma_los_equipos_de_la_quiniela_y_los_grandes_premios_del_motor()
        ' Three competitions in one test: 75 and 77 of type 10 take teams from pool fixtures, and
        ' 76 of sport 11 takes grand prix rows.
        Limpiar(75) : Limpiar(76) : Limpiar(77)
        bd.Execute("DELETE FROM Quiniela_Calendario WHERE idCompeQuiniela IN (75, 77)")
        bd.Execute("DELETE FROM Alias WHERE idTipoItem = 3 AND idItem = 761")
        bd.Execute("DELETE FROM Equipos WHERE idEquipo IN (751, 752, 753)")
        ' The rows of sports 0, 1 and 11 are removed and only sport 0 is inserted, so the sport 0
        ' list is what both the pool and the motor competition use.
        bd.Execute("DELETE FROM AliasConfig WHERE idDeporte IN (0, 1, 11)")
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe) VALUES (75, 1, 'Quiniela', 10), (76, 11, 'Mundial', 1), (77, 1, 'Quiniela', 10)")
        bd.Execute("INSERT INTO AliasConfig (idDeporte, lstAlias) VALUES (0, '2')")
        bd.Execute("INSERT INTO Equipos (idEquipo, nbEquipo) VALUES (751, 'A'), (752, 'B'), (753, 'C')")
        ' Team 751 appears in both fixtures but must be written once; the expected list has three
        ' entries.
        bd.Execute("INSERT INTO Quiniela_Calendario (idCompeQuiniela, JornadaQuiniela, Orden, idLoc, idVis) VALUES (75, 1, 1, 751, 752), (75, 1, 2, 753, 751)")
        ' DES is Calendario.nbLoc, and idEstadio is the item whose type 3 alias is looked up.
        ' idEstadio 0 finds none, so ALIAS falls back to DES. The GPs are expected in round order,
        ' 40009 (round 1) before 40008, whatever the insert order.
        bd.Execute("INSERT INTO Calendario (idCal, idCompe, Jornada, Fecha, nbLoc, idEstadio) VALUES (40008, 76, 2, '20260301', 'GP del Sur', 761), (40009, 76, 1, '20260201', 'GP del Norte', 0)")
        bd.Execute("INSERT INTO Alias (idTipoItem, idItem, idAlias, nbAlias) VALUES (3, 761, 2, 'GP Sur')")

        Assert.Equal(0S, salida.Generar(bd, "ALI", "COM=75"))
        ' Only alias 2 is listed, and no alias rows exist for these teams, so each ALIAS equals
        ' the Equipos name.
        Assert.Equal({"751:A", "752:B", "753:C"}, XDocument.Load(salida.OnLine("ALI_00075.Xml")).Root.Element("Equipos").Elements("Eq").
                     Select(Function(e) e.Attribute("ID").Value & ":" & e.Attribute("ALIAS").Value).OrderBy(Function(s) s))

        Assert.Equal(0S, salida.Generar(bd, "ALI", "COM=76"))
        Dim gps = XDocument.Load(salida.OnLine("ALI_00076.Xml")).Root.Element("GPs").Elements("GP")
        Assert.Equal({"1:GP del Norte:GP del Norte", "2:GP del Sur:GP Sur"}, gps.Select(Function(g) g.Attribute("ID").Value & ":" & g.Attribute("DES").Value & ":" & g.Attribute("ALIAS").Value))

        ' A pool with no fixtures yet has no teams; with no AliasConfig row at all, no alias attributes.
        Assert.Equal(0S, salida.Generar(bd, "ALI", "COM=77"))
        ' With no Quiniela_Calendario rows for 77, the Equipos element is still written, just
        ' empty.
        Assert.Empty(XDocument.Load(salida.OnLine("ALI_00077.Xml")).Root.Element("Equipos").Elements())
        ' The counts below are the attributes beyond ID for teams (0) and the total on each GP (2,
        ' namely ID and DES).
        bd.Execute("DELETE FROM AliasConfig WHERE idDeporte = 0")
        Assert.Equal(0S, salida.Generar(bd, "ALI", "COM=75"))
        Assert.Equal({"751:0", "752:0", "753:0"}, XDocument.Load(salida.OnLine("ALI_00075.Xml")).Root.Element("Equipos").Elements("Eq").
                     Select(Function(e) e.Attribute("ID").Value & ":" & e.Attributes().Count() - 1).OrderBy(Function(s) s))
        Assert.Equal(0S, salida.Generar(bd, "ALI", "COM=76"))
        Assert.Equal(2, XDocument.Load(salida.OnLine("ALI_00076.Xml")).Root.Element("GPs").Elements("GP").Count(Function(g) g.Attributes().Count() = 2))
    End Sub

End Class
