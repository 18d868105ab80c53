''' <summary>
''' Tests for the TCM and TC1 products of Salida.Generar, which write XML lists of competitions with
''' their phases. The constructor resets nine tables and seeds one fixed catalogue before each test.
''' TCM is expected to write its main file on line plus TCMF and TCMT files only in the
''' competition-7 store. TC1 narrows the list to the active competitions served to one master
''' client's clients. The documents are read back through the Ids helper, which returns the ID
''' attributes in document order.
''' </summary>
Public Class TcmTests
    Implements IClassFixture(Of BaseDatos)

    Private ReadOnly bd As ADODB.Connection
    Private ReadOnly salida As New Salida

    ' Two sports, a language, two phase names; competitions 7 (league, sport 1), 8 (phases,
    ' sport 2) active and 9 inactive; client master 3 with clients 31 and 32 served 8.
    Public Sub New(ByVal base As BaseDatos)
        ' xUnit runs this before each test on the shared fixture connection, so deleting first
        ' keeps the phase 3 row added by one test out of the other.
        bd = base.Conexion
        For Each sTabla In {"Conceptos", "Paises", "Competiciones", "CompeticionesFases", "ClientesMaster", "Clientes", "Servicios", "CompeticionesUID", "CompeticionesUID_Detalle"}
            bd.Execute("DELETE FROM " & sTabla)
        Next
        bd.Execute("INSERT INTO Conceptos (idTipo, idConcepto, nbConcepto, abrConcepto, nbConceptoING) VALUES " &
                   "(4, 1, 'Fútbol', 'FUT', 'Football'), (4, 2, 'Baloncesto', 'BAL', 'Basketball'), (9, 1, 'Español', '', ''), " &
                   "(22, 1, 'Liga Regular', '', ''), (22, 2, 'Play Off', '', '')")
        bd.Execute("INSERT INTO Paises (idPais, Pais, PaisINT) VALUES (1, 'ING', 'ENG')")
        ' Competition 9 shares unique id 70 with competition 7 but has idEstado 1.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, Temporada, idTipoCompe, NJornadas, idCompeUnico, idEstado, Pais, FechaInicio) VALUES " &
                   "(7, 1, 'Liga & Copa', 2025, 1, 38, 70, 0, 'ESP', '20250815'), (8, 2, 'Basket', 2025, 2, 0, 80, 0, 'ING', NULL), " &
                   "(9, 1, 'Liga Antigua', 2024, 1, 38, 70, 1, 'ESP', NULL)")
        bd.Execute("INSERT INTO CompeticionesFases (idCompe, CodFase, NJornadas, NGrupos) VALUES (8, 1, 30, 1), (8, 2, 5, 0)")
        bd.Execute("INSERT INTO ClientesMaster (idClienteMaster, nbClienteMaster) VALUES (3, 'Diario Norte')")
        ' Client 40 belongs to master 4, which has no ClientesMaster row; its service for
        ' competition 7 does not show up in master 3's list.
        bd.Execute("INSERT INTO Clientes (idCliente, idClienteMaster) VALUES (31, 3), (32, 3), (40, 4)")
        bd.Execute("INSERT INTO Servicios (idCliente, idCompe) VALUES (31, 8), (32, 8), (31, 9), (40, 7)")
        bd.Execute("INSERT INTO CompeticionesUID (idCompeUnico, idDeporte) VALUES (70, 1), (80, 2)")
        bd.Execute("INSERT INTO CompeticionesUID_Detalle (idCompe, idCompeUnico, nbCompe, idTipoCompe) VALUES (7, 70, 'Liga & Copa', 1), (9, 70, 'Liga Antigua', 1), (8, 80, 'Basket', 2), (99, 70, 'Perdida', 1)")
    End Sub

    Private Shared Function Ids(ByVal doc As XDocument) As String()
        ' Throws if a Competicion element lacks ID, because Attribute then returns Nothing.
        Return doc.Root.Element("ListaCompeticiones").Elements("Competicion").Select(Function(c) c.Attribute("ID").Value).ToArray()
    End Function

    <Fact>
    Public Sub TCM_lista_las_activas_con_sus_fases_y_deja_TCMF_y_TCMT_en_almacen()
        ' Phase 3 has no name in Conceptos.
        bd.Execute("INSERT INTO CompeticionesFases (idCompe, CodFase, NJornadas, NGrupos) VALUES (8, 3, 2, 0)")
        Assert.Equal(0S, salida.Generar(bd, "TCM", "COM=7"))

        Dim doc = XDocument.Load(salida.OnLine("TCM_00007.Xml"))
        ' IDUNICO is competition 7's idCompeUnico.
        Assert.Equal("70", doc.Root.Element("DG").Attribute("IDUNICO").Value)
        Assert.Equal({"1", "2"}, doc.Root.Element("Deportes").Elements("Deporte").Select(Function(d) d.Attribute("ID").Value))
        Assert.Equal("Español", doc.Root.Element("Idiomas").Element("IDM").Attribute("DES").Value)
        ' Competition 9 is left out because its idEstado is 1.
        Assert.Equal({"7", "8"}, Ids(doc))

        Dim comps = doc.Root.Element("ListaCompeticiones").Elements("Competicion").ToList()
        ' A league (type 1) gets one phase 0 from its own NJornadas; others list their phases, last first.
        Assert.Equal("Liga & Copa", comps(0).Attribute("DES").Value)
        Assert.Equal("20250815", comps(0).Attribute("FINICIO").Value)
        ' Competition 7's Pais ESP has no Paises row and comes out as ZZZ, while competition 8's
        ' ING maps to PaisINT ENG below.
        Assert.Equal("ZZZ", comps(0).Attribute("PACOI").Value)
        Assert.Equal({"0|38"}, comps(0).Elements("FASE").Select(Function(f) f.Attribute("ID").Value & "|" & f.Attribute("NJOR").Value))
        Assert.Equal("", comps(1).Attribute("FINICIO").Value)
        Assert.Equal("ENG", comps(1).Attribute("PACOI").Value)
        ' Phase 3 is listed with an empty NFASE, while phases 2 and 1 take their names from
        ' Conceptos type 22.
        Assert.Equal({"3|", "2|Play Off", "1|Liga Regular"}, comps(1).Elements("FASE").Select(Function(f) f.Attribute("ID").Value & "|" & f.Attribute("NFASE").Value))

        ' TCMF keeps sports 1 and 101, TCMT all; a detail row with no competition has state 7.
        Dim tcmf = XDocument.Load(salida.Almacen(7, "TCMF_00007.Xml"))
        ' Detail row 99 has no Competiciones row but is still listed.
        Assert.Equal({"7", "9", "99"}, Ids(tcmf))
        Assert.Equal({"0", "1", "7"}, tcmf.Root.Element("ListaCompeticiones").Elements("Competicion").Select(Function(c) c.Attribute("EST").Value))
        ' TCMT adds competition 8, whose unique id 80 is sport 2, after the sport-1 entries.
        Assert.Equal({"7", "9", "99", "8"}, Ids(XDocument.Load(salida.Almacen(7, "TCMT_00007.Xml"))))
        Assert.False(File.Exists(salida.OnLine("TCMF_00007.Xml")))
        Assert.False(File.Exists(salida.OnLine("TCMT_00007.Xml")))
    End Sub

    <Fact>
    Public Sub TC1_lista_solo_las_competiciones_activas_del_cliente()
        Assert.Equal(0S, salida.Generar(bd, "TC1", "COM=7&CLI=3"))

        Dim doc = XDocument.Load(salida.OnLine("TC1_00007_00003.Xml"))
        Assert.Equal("Diario Norte", doc.Root.Element("DG").Attribute("CLI").Value)
        Assert.Equal("3", doc.Root.Element("DG").Attribute("IDCLI").Value)
        ' Clients 31 and 32 both serve competition 8, yet it appears once; 9 is served by 31 but
        ' is inactive, and 7 belongs to client 40 of another master.
        Assert.Equal({"8"}, Ids(doc))
        ' Competition 8 shows only phases 1 and 2, because the phase 3 row exists only within the
        ' other test.
        Assert.Equal(2, doc.Root.Element("ListaCompeticiones").Element("Competicion").Elements("FASE").Count())
        Assert.True(File.Exists(salida.Almacen(7, "TC1_00007_00003.Xml")))
        ' TC1 writes its own file to the store but no TCMF.
        Assert.False(File.Exists(salida.Almacen(7, "TCMF_00007.Xml")))

        ' A master client with no clients lists no competition.
        Assert.Equal(0S, salida.Generar(bd, "TC1", "COM=7&CLI=5"))
        Assert.Empty(Ids(XDocument.Load(salida.OnLine("TC1_00007_00005.Xml"))))
    End Sub

End Class
