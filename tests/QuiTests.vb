''' <summary>
''' Checks the pools outputs QUJ and QUC and the ACTUALIZA_QUI update run through Salida.Generar.
''' The constructor empties the pools tables before each test and adds pools competition 900 and
''' league competition 1. Jornada then adds one round with fifteen matches, and Signos and
''' EstadoJornada read back what the update wrote. The output tests load the XML from Almacen or
''' OnLine, while the update test checks the returned count and the stored rows.
''' </summary>
Public Class QuiTests
    Implements IClassFixture(Of BaseDatos)

    Private ReadOnly bd As ADODB.Connection
    Private ReadOnly salida As New Salida

    ''' <summary>
    ''' Competition 900 has idTipoCompe 10, which QUC with COM=0 must find, and the ampersand and
    ''' accent in a team name must survive the XML.
    ''' </summary>
    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        For Each t In {"Competiciones", "Calendario", "Quiniela_Jornadas", "Quiniela_Cantidades", "Quiniela_Calendario", "Quiniela_Equipos"}
            bd.Execute("DELETE FROM " & t)
        Next
        bd.Execute("INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idTipoCompe, idEstado) VALUES (900, 'Quiniela', 2024, 10, 0), (1, 'Liga', 2024, 1, 0)")
        bd.Execute("INSERT INTO Quiniela_Equipos (idEquipo, nbEquipo) VALUES (101, 'Local & Cía'), (201, 'Visitante')")
    End Sub

    ' A pools round of fifteen matches: match i is Calendario (1, iJor * 100 + i), teams 101 and 201.
    Private Sub Jornada(ByVal iJor As Integer, ByVal sFecha As String, ByVal idEstado As Integer, ByVal sSignoP As String)
        ' The amounts are the same for every round; later they are read back as A0 12345,50 and P7
        ' 300,00.
        bd.Execute("INSERT INTO Quiniela_Jornadas (idCompeQuiniela, JornadaQuiniela, Fecha, ApuestasActivas, Recaudacion, Premios, Bote, idEstado) " &
                   "VALUES (900, " & iJor & ", '" & sFecha & "', 1500, 12345.50, 6000.25, 300, " & idEstado & ")")
        ' Each match uses the round number as its league matchday and gets the given SignoP, with
        ' Signo empty.
        bd.Execute("INSERT INTO Quiniela_Calendario (idCompeQuiniela, JornadaQuiniela, Orden, idCompe, idCal, CodFase, Jornada, idLoc, idVis, Signo, SignoP) VALUES " &
                   String.Join(",", Enumerable.Range(1, 15).Select(Function(i) String.Format("(900, {0}, {1}, 1, {2}, 1, {0}, 101, 201, '', '{3}')", iJor, i, iJor * 100 + i, sSignoP))))
    End Sub

    Private Function Signos(ByVal iJor As Integer) As List(Of String)
        Dim rs As New ADODB.Recordset, l As New List(Of String)
        ' The query filters on the round only, which is enough while 900 is the only pools
        ' competition.
        rs.Open("SELECT * FROM Quiniela_Calendario WHERE JornadaQuiniela = " & iJor & " ORDER BY Orden", bd)
        Do While Not rs.EOF
            ' Each row becomes ResLoc|Signo|SignoP|idEstado, in Orden.
            l.Add(rs.Fields("ResLoc").Value & "|" & rs.Fields("Signo").Value & "|" & rs.Fields("SignoP").Value & "|" & rs.Fields("idEstado").Value)
            rs.MoveNext()
        Loop
        rs.Close()
        Return l
    End Function

    Private Function EstadoJornada(ByVal iJor As Integer) As Integer
        Dim rs As New ADODB.Recordset
        ' It reads the first row, and each test has one row per round.
        rs.Open("SELECT idEstado FROM Quiniela_Jornadas WHERE JornadaQuiniela = " & iJor, bd)
        EstadoJornada = rs.Fields("idEstado").Value
        rs.Close()
    End Function

    <Fact>
    Public Sub QUJ_escribe_la_jornada_con_sus_premios_y_quince_partidos_y_la_copia_como_QU1()
        Jornada(5, "20240310", 1, "1")
        bd.Execute("INSERT INTO Quiniela_Cantidades (idCompeQuiniela, JornadaQuiniela, idAciertos, Acertantes, Cantidad) VALUES " &
                   "(900, 5, 15, 1, 50000.75), (900, 5, 14, 3, 1200.50), (900, 5, 10, 900, 1.00)")

        ' FG names the QU1 copy, and dates go from yyyyMMdd to dd-MM-yyyy.
        Assert.Equal(0S, salida.Generar(bd, "QUJ", "COM=900&JOR=5"))

        Dim sFichero As String = salida.Almacen(900, "QUJ_00900_05.Xml")
        Dim raiz = XDocument.Load(sFichero).Root
        Assert.Equal("JornadaQuiniela", raiz.Name.LocalName)
        Dim dg = raiz.Element("DG")
        Assert.Equal({"0900", "5", "10-03-2024", "QU1_00900.Xml", "2024"}, {"ID", "JOR", "FEC", "FG", "TEMP"}.Select(Function(a) dg.Attribute(a).Value))
        Dim jor = raiz.Element("Jor")
        ' Money has two decimals and a comma.
        Assert.Equal({"5", "10-03-2024", "1500", "12345,50", "6000,25", "300,00"}, {"ID", "FEC", "AAC", "A0", "P0", "P7"}.Select(Function(a) jor.Attribute(a).Value))
        ' 14 hits is the first prize (A1), 10 hits the fifth (A5), 15 hits the sixth (A6).
        Assert.Equal({"3", "1200,50", "0", "0", "900", "1,00", "1", "50000,75"}, {"A1", "P1", "A2", "P2", "A5", "P5", "A6", "P6"}.Select(Function(a) jor.Attribute(a).Value))
        Dim pars = jor.Elements("Par").ToList()
        ' All fifteen matches appear in Orden.
        Assert.Equal(Enumerable.Range(1, 15).Select(Function(i) i.ToString()), pars.Select(Function(p) p.Attribute("ID").Value))
        Assert.Equal({"Local & Cía", "Visitante", "101", "1", "1", "5", "1"}, {"EL", "EV", "CEL", "CO", "CF", "JO", "SGP"}.Select(Function(a) pars(0).Attribute(a).Value))
        ' The OnLine QU1 file has the same text as the stored QUJ file.
        Assert.Equal(File.ReadAllText(sFichero), File.ReadAllText(salida.OnLine("QU1_00900.Xml")))
        Assert.True(File.Exists(salida.OnLine("QUJ_00900_05.Xml")))
    End Sub

    <Fact>
    Public Sub QUC_sin_COM_busca_la_quiniela_y_escribe_todas_sus_jornadas()
        Jornada(6, "20240317", 1, "")
        Jornada(5, "20240310", 7, "X")

        ' COM=0 makes Generar find the pools competition itself.
        Assert.Equal(0S, salida.Generar(bd, "QUC", "COM=0"))

        Dim raiz = XDocument.Load(salida.OnLine("QUC_00900.Xml")).Root
        Assert.Equal("Quiniela", raiz.Name.LocalName)
        ' ULT: the last round begun (idEstado not 0); ULC: the last round with a sign.
        Assert.Equal({"6", "5"}, {"ULT", "ULC"}.Select(Function(a) raiz.Element("DG").Attribute(a).Value))
        Dim jors = raiz.Elements("Jor").ToList()
        ' Rounds come out ascending, even though round 6 was inserted first.
        Assert.Equal({"5", "6"}, jors.Select(Function(j) j.Attribute("ID").Value))
        Assert.All(jors, Sub(j) Assert.Equal(15, j.Elements("Par").Count()))
        Assert.Equal("X", jors(0).Element("Par").Attribute("SGP").Value)
        Assert.True(File.Exists(salida.Almacen(900, "QUC_00900.Xml")))
    End Sub

    <Fact>
    Public Sub ACTUALIZA_QUI_pone_resultados_y_signos_cuenta_los_pendientes_y_cierra_la_jornada()
        Jornada(5, "20240310", 0, "")
        ' Finished 2-0, 1-1, 0-3; slot 4 under way 1-0; slot 5 not begun; slot 15 finished 4-1.
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, idEstado, ResLoc, ResVis) VALUES " &
                   "(1, 501, 7, 2, 0), (1, 502, 7, 1, 1), (1, 503, 7, 0, 3), (1, 504, 1, 1, 0), (1, 505, 0, 0, 0), (1, 515, 7, 4, 1)")
        ' Slots 6 to 14 have no Calendario row and are marked NoActualizar, so they must keep
        ' SignoP '1' and no result.
        bd.Execute("UPDATE Quiniela_Calendario SET NoActualizar = 1, idEstado = 7, SignoP = '1' WHERE Orden BETWEEN 6 AND 14")

        ' The returned 2 matches the two slots that have not finished, 4 and 5.
        Assert.Equal(2S, salida.Generar(bd, "ACTUALIZA_QUI", "COM=900&JOR=5"))

        Dim l = Signos(5)
        ' Finished slots write the result's sign into both Signo and SignoP. Slot 4, still in
        ' play, keeps its SignoP with Signo empty, and slot 5 and the NoActualizar slot 6 show
        ' ResLoc -1.
        Assert.Equal({"2|1|1|7", "1|X|X|7", "0|2|2|7", "1||1|1", "-1|||0", "-1||1|7"}, l.Take(6))
        ' Slot 15, which finished 4-1, is signed M-1.
        Assert.Equal("4|M-1|M-1|7", l(14))
        ' With matches still pending, the round moves from 0 to 1.
        Assert.Equal(1, EstadoJornada(5))

        bd.Execute("UPDATE Calendario SET idEstado = 7, ResLoc = 2, ResVis = 3 WHERE idCal IN (504, 505)")
        ' Without JOR it takes the first round with a match not finished.
        Assert.Equal(0S, salida.Generar(bd, "ACTUALIZA_QUI", "COM=900"))

        ' Both 2-3 results now give sign 2, so nothing is pending and the call returns 0.
        Assert.Equal({"2|2|2|7", "2|2|2|7"}, Signos(5).Skip(3).Take(2))
        ' With every slot finished, the round closes at 7.
        Assert.Equal(7, EstadoJornada(5))
    End Sub

End Class
