''' <summary>
''' Covers Salida.Generar's argument checks, the TTV, CAL and U01 requests, and one call to
''' NORSATRA.ADOconnection.OpenDatabase. Each test calls Generar, sometimes with a storage folder as
''' a fourth argument, and compares the short code and Mensaje before loading the produced XML from
''' Almacen or OnLine. The constructor clears Televisiones so that only the running test's rows are
''' listed.
''' </summary>
Public Class GenerarTests
    Implements IClassFixture(Of BaseDatos)

    Private ReadOnly bd As ADODB.Connection
    Private ReadOnly salida As New Salida

    Public Sub New(ByVal base As BaseDatos)
        bd = base.Conexion
        bd.Execute("DELETE FROM Televisiones")
    End Sub

    <Fact>
    Public Sub Rechaza_los_parametros_que_faltan_y_las_siglas_desconocidas()
        ' A request without COM fails with -2000 and names the missing parameter in brackets.
        Assert.Equal(-2000S, salida.Generar(bd, "TTV", "JOR=1"))
        Assert.Contains("(COM)", salida.Mensaje)

        ' A blank storage folder is rejected with -4000.
        Assert.Equal(-4000S, salida.Generar(bd, "TTV", "COM=7", " "))
        Assert.StartsWith("DIRECTORIO DE ALMACENAMIENTO INCORRECTO", salida.Mensaje)

        ' An unknown acronym gives -2001, with the message ending in the acronym upper-cased.
        Assert.Equal(-2001S, salida.Generar(bd, "xyz", "COM=7"))
        Assert.EndsWith("XYZ", salida.Mensaje)

        ' A storage folder that can't be made (a file has its name).
        Directory.CreateDirectory(salida.Raiz)
        ' A plain file named Fichero under Raiz makes the folder \Fichero\ impossible to create,
        ' so -4000 comes with a different message.
        File.WriteAllText(Path.Combine(salida.Raiz, "Fichero"), "")
        Assert.Equal(-4000S, salida.Generar(bd, "TTV", "COM=7", "\Fichero\"))
        Assert.StartsWith("ERROR AL CREAR DIRECTORIO", salida.Mensaje)
    End Sub

    <Fact>
    Public Sub TTV_lista_las_televisiones_de_clase_1_y_las_copia_en_linea()
        ' The rows are inserted out of order and include class 2, to check the sort by idTV and
        ' the filter on idClase 1.
        bd.Execute("INSERT INTO Televisiones (idTV, nbTV, abrTV, idTipo, idsTelevisiones, idClase) VALUES " &
                   "(2, 'Canal Dos', 'C2', 2, ',3,7,', 1), (1, 'Canal & Uno', 'C1', 1, NULL, 1), (3, 'Radio', 'R', 1, NULL, 2)")

        Assert.Equal(0S, salida.Generar(bd, "TTV", "COM=7"))

        Dim sFichero As String = salida.Almacen(7, "TTV_00007.Xml")
        Dim teles = XDocument.Load(sFichero).Root.Element("Teles").Elements("TELE").ToList()
        Assert.Equal({"1", "2"}, teles.Select(Function(t) t.Attribute("ID").Value))
        Assert.Equal("Canal & Uno", teles(0).Attribute("NB").Value)
        Assert.Equal("", teles(0).Attribute("CTVS").Value)
        ' CTVS is idsTelevisiones without its surrounding commas; NULL gives an empty string.
        Assert.Equal("3,7", teles(1).Attribute("CTVS").Value)
        Assert.Equal(File.ReadAllText(sFichero), File.ReadAllText(salida.OnLine("TTV_00007.Xml")))
    End Sub

    <Fact>
    Public Sub CAL_da_fechas_de_ocho_cifras_con_un_formato_de_fecha_d_M_yyyy()
        ' DSIG, two days before the next round, is 8/10/2026 in the catalan short date.
        bd.Execute("INSERT INTO Competiciones (idCompe, idDeporte, nbCompe, idTipoCompe, NJornadas) VALUES (43, 1, 'Liga', 1, 2)")
        bd.Execute("INSERT INTO Calendario (idCompe, idCal, Jornada, Fecha, Hora, idEstado, idLoc, idVis, nbLoc, nbVis) VALUES " &
                   "(43, 1, 1, '20261001', '1800', 7, 1, 2, 'Rojos', 'Azules'), (43, 2, 2, '20261010', '1800', 0, 2, 1, 'Azules', 'Rojos')")
        ' The culture is switched only around Generar and restored in Finally, so a failing assert
        ' cannot leave ca-ES on the thread for later tests.
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ca-ES")
        Try
            Assert.Equal(0S, salida.Generar(bd, "CAL", "COM=43"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
        ' DSIG must stay yyyyMMdd under that culture: 20261010 less two days is 20261008. The CAL
        ' request writes a CNC_ file.
        Assert.Equal("20261008", XDocument.Load(salida.Almacen(43, "CNC_00043.Xml")).Root.Element("DG").Attribute("DSIG").Value)
    End Sub

    <Fact>
    Public Sub U01_escribe_URL_e_ITEM_y_lo_copia_en_linea()
        ' URL and ITEM are copied straight from the parameters into DG.
        Assert.Equal(0S, salida.Generar(bd, "U01", "COM=7&URL=3&ITEM=12"))

        Dim dg = XDocument.Load(salida.OnLine("U01_00007.Xml")).Root.Element("DG")
        Assert.Equal("3", dg.Attribute("URL").Value)
        Assert.Equal("12", dg.Attribute("ITEM").Value)
        Assert.True(File.Exists(salida.Almacen(7, "U01_00007.Xml")))
    End Sub

    <Fact>
    Public Sub OpenDatabase_tipo_5_abre_el_fichero_Access()
        ' OpenDatabase gets the root, this folder and the name Prueba, and the test relies on it
        ' adding .mdb for type 5. The file with a Torneos table is written there first through
        ' SQLite.
        Dim sCarpeta As String = Path.Combine(salida.Raiz, "Drasara", "BasesDatos")
        Directory.CreateDirectory(sCarpeta)
        Using sqlite As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(sCarpeta, "Prueba.mdb"))
            sqlite.Open()
            Using cmd = sqlite.CreateCommand()
                cmd.CommandText = "CREATE TABLE Torneos (idTorneo INTEGER PRIMARY KEY, nbTorneo TEXT); INSERT INTO Torneos VALUES (5, 'Abierto')"
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The row written through SQLite must come back through an ADODB recordset; the recordset
        ' and connection are closed by hand since neither is in a Using block.
        Dim bdAccess As ADODB.Connection = New NORSATRA.ADOconnection().OpenDatabase(salida.Raiz, "\Drasara\BasesDatos\", "Prueba", 5)
        Dim rs As New ADODB.Recordset
        rs.Open("SELECT nbTorneo FROM Torneos WHERE idTorneo = 5", bdAccess)
        Assert.Equal("Abierto", rs.Fields("nbTorneo").Value)
        rs.Close()
        bdAccess.Close()
    End Sub

End Class
