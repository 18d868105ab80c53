' Builds the XML preview file for one motor-racing competition. It writes a <Previas> document
' from the current competition's data (bdMySQL) and a historical database (bdHIS), checks that the
' file has the required nodes, and copies it to an online directory. PRF_MOTOR_Preparar opens the
' historical database, sets the jornada, runs PRF_MOTOR_Generar and closes bdHIS. Generar opens
' the module-level streamWriter and calls the section writers in document order; they in turn call
' helpers that return attribute strings. All routines share module-level SQL, sLinea, streamWriter
' and sFichero_XML, so each query is built in full right before it is opened, and each line is
' written before a nested call reuses sLinea.
Imports System.Xml
Imports ADODB
Imports System.IO

Module Modulos_Xml_PRF_MOTOR
    ''' <summary>
    ''' Entry point for the whole file. It returns the code produced by PRF_MOTOR_Generar: 0 on
    ''' success, or a negative value. sMensaje is passed by reference, and Generar fills it with
    ''' either a success text or the error text, so the caller receives the message through the same
    ''' variable.
    ''' </summary>
    Public Function PRF_MOTOR_Preparar(ByRef sMensaje As String) As Short

        Dim iError As Short

        '-- ACCESO BASE HISTORICA
        bdADO = New ADOconnection
        ' idDeporte 11 opens the HistoricoF1 database and 10 opens HistoricoMotos, both under
        ' \Drasara\Historicos\ on Datos_DLL.Unidad_Servidor. For any other value this method does
        ' not assign bdHIS, but Generar and the Close below still use it.
        Select Case Datos_Compe.idDeporte
            Case 11
                bdHIS = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, "\Drasara\Historicos\", "HistoricoF1", 5)
            Case 10
                bdHIS = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, "\Drasara\Historicos\", "HistoricoMotos", 5)
        End Select
        ' Only the helper object is released here. The connection it returned stays open in bdHIS
        ' and is used by every history query until the Close below.
        bdADO = Nothing

        ' This must run before Generar, because PRF_MOTOR_Seccion_Datos_Generales writes
        ' Datos_JOR.idJor into the JOR attribute, and that value is set here.
        Call PRF_MOTOR_Sacar_datos_Jornada()

        iError = PRF_MOTOR_Generar(sMensaje)

        ' bdHIS is closed only after Generar returns, since the calendar, player and team sections
        ' all query it while the file is being written.
        bdHIS.Close()

        PRF_MOTOR_Preparar = iError

    End Function
    ''' <summary>
    ''' Writes the XML to the storage directory, validates it, and copies it to the online
    ''' directory. Return codes: 0 when written and copied, -9999 when the node check reports
    ''' something, -2003 when the copy fails, and -3000 when any exception escapes the writing.
    ''' sMensaje carries the matching text in each case. The outer Try covers file creation and all
    ''' section writers, so a failing query in any section ends up as -3000.
    ''' </summary>
    Public Function PRF_MOTOR_Generar(ByRef sMensaje As String) As Short

        Dim iError As Short

        Dim sDirectorio As String

        iError = 0

        ' The name is the XML type, an underscore, and the competition number padded to five
        ' digits, plus .Xml. For example, TipoXml "PRF" with iCom 42 gives "PRF_00042.Xml".
        ' sFichero_XML is module-level and is read again by PRF_MOTOR_Seccion_Datos_Generales for
        ' the FN and FG attributes, so it must be set before that section runs.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"

        ' Each competition gets its own subfolder named by the same five-digit number, e.g.
        ' Directorio_Almacen & "00042\". The folder is not created here, so StreamWriter raises an
        ' exception if it is missing, and the Catch below turns that into -3000.
        sDirectorio = Datos_DLL.Directorio_Almacen + String.Format("{0:00000}", Datos_Param.iCom) & "\"

        Try

            ' Passing False for append overwrites any earlier file with the same name. The writer
            ' encodes everything it writes as UTF-8.
            streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)

            ' The declaration must be the first line of the file. Every element after it,
            ' including its tab indentation, comes purely from the order of the WriteLine calls
            ' that follow.
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")

            ' The sections are written in a fixed order: DG, Calendario, Jugadores, and then
            ' Equipos only for idDeporte 11. Moving a call moves its element in the document.
            streamWriter.WriteLine("<Previas>")

            ' --- SECCION DATOS GENERALES -----------------------------------------------
            Call PRF_MOTOR_Seccion_Datos_Generales()

            ' --- SECCION CALENDARIO (RESULTADOS) ----------------------------------------
            streamWriter.WriteLine(vbTab & "<Calendario>")

            Call PRF_MOTOR_Seccion_Calendario()

            streamWriter.WriteLine(vbTab & "</Calendario>")

            ' --- SECCION JUGADOR --------------------------------------------------------

            streamWriter.WriteLine(vbTab & "<Jugadores>")

            Call PRF_MOTOR_Seccion_Jugadores()

            streamWriter.WriteLine(vbTab & "</Jugadores>")

            ' --- SECCION EQUIPOS --------------------------------------------------------

            Select Case Datos_Compe.idDeporte
                ' Only idDeporte 11 gets a team section. For 10 the document goes straight from
                ' </Jugadores> to </Previas>.
                Case 11
                    streamWriter.WriteLine(vbTab & "<Equipos>")

                    Call PRF_MOTOR_Seccion_Equipos()

                    streamWriter.WriteLine(vbTab & "</Equipos>")
            End Select

            ' --- FIN DEL TAG PREVIAS -------------------------------------------------------------------
            streamWriter.WriteLine("</Previas>")

            ' The writer has to be flushed and closed before the check below, because
            ' Comprobar_Nodos_Xml reads the finished file back from its path on disk.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            ' --comprobar que el xml tienes todos los nodos necesarios
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
            ' A non-empty message skips the copy and keeps that message in sMensaje. The file then
            ' stays only in the storage directory, and the method returns -9999.
            If sMensaje <> "" Then
                iError = -9999
                GoTo Salida
            End If

            'Copia de Fichero XML a directorio online
            Try
                ' FileCopy writes the file under the same name into Unidad_OnLine &
                ' Directorio_OnLine. The inner Try gives copy failures their own code (-2003) and
                ' message, instead of the general -3000.
                FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
                ' Chr(13) twice puts a blank line between the text and the directory in the
                ' success message shown to the caller.
                sMensaje = "FICHEROS GENERADOS EN" + Chr(13) + Chr(13) + Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & _
                                            Datos_DLL.Directorio_OnLine & sFichero_XML
                iError = -2003
            End Try

        Catch ex As Exception
            ' streamWriter is still Nothing when the exception came from opening the file. When it
            ' is open, closing it here releases the file handle so the partial file can be
            ' overwritten on the next run.
            If Not streamWriter Is Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            iError = -3000
            ' ex.ToString includes the exception type and stack trace, not just its message, so
            ' sMensaje can be long.
            sMensaje = ex.ToString
        End Try

' The failed node check jumps here so that it skips the copy but still returns its own code.
Salida:
        PRF_MOTOR_Generar = iError

    End Function

    ' ****************************************
    ' ***** SECCION CALENDARIO ***************
    ' ****************************************
    Public Sub PRF_MOTOR_Seccion_Calendario()

        Dim rsCal As ADODB.Recordset          ' Calendario

        ' One CAL element is written per Calendario row of the competition, in Jornada order.
        SQL = "SELECT * FROM Calendario"
        SQL = SQL & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        SQL = SQL & " ORDER BY Jornada"

        rsCal = New ADODB.Recordset
        rsCal.Open(SQL, bdMySQL)
        Do While rsCal.EOF = False   ' Bucle principal del Calendario // Resultado por prueba, empezando por la primera del Calendario

            ' The ID is the jornada number. The circuit attributes come from
            ' PRF_MOTOR_Datos_Circuitos, which looks up the calendar row's idEstadio in bdHIS and
            ' passes Datos_Compe.Division as the category.
            sLinea = "<CAL ID=" & QU & Trim(rsCal.Fields("Jornada").Value) & QU
            ' -- sacar qué circuito es
            sLinea = sLinea & PRF_MOTOR_Datos_Circuitos(rsCal.Fields("idEstadio").Value, Datos_Compe.Division)
            sLinea = sLinea & ">"
            ' The opening tag is written before PRF_MOTOR_Seccion_Calendario_TEMP runs, because
            ' that routine builds its own lines in the same module-level sLinea and would
            ' overwrite this one.
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            ' -- TEMPORADAS ANTERIORES DE LA JORNADA
            PRF_MOTOR_Seccion_Calendario_TEMP(rsCal.Fields("idEstadio").Value, Datos_Compe.Division)

            ' -- FIN JORNADA
            streamWriter.WriteLine(vbTab & vbTab & "</CAL>")
            ' The recordset is opened on bdMySQL, while the nested circuit and history calls open
            ' separate recordsets on bdHIS. This keeps the outer cursor position intact.
            rsCal.MoveNext()
        Loop

        rsCal.Close()
        rsCal = Nothing

    End Sub

    ' ****************************************
    ' ***** SECCION JUGADOR (Campeonato) *****
    ' ****************************************
    Public Sub PRF_MOTOR_Seccion_Jugadores()

        Dim rsJug As ADODB.Recordset            ' Jugadores
        Dim bCcaa As Boolean

        '   Cargamos todos los jugadores del actual campeonato;
        '   y por Catgoría la recorremos

        SQL = "SELECT DISTINCT JUG.idJugador, ncJugador, TEM.idEquipo, nbEquipo, FechaNac, Altura, Peso, JUG.Pais "
        ' The two LEFT JOINs keep every JugadoresTemporadas row of the competition even when the
        ' player or team row is missing. DISTINCT collapses duplicates of the same player and team
        ' pair, but a player listed with two teams still yields two rows, and so two JUG elements.
        SQL = SQL & " FROM JugadoresTemporadas TEM"
        SQL = SQL & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = TEM.idJugador"
        SQL = SQL & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo  = TEM.idEquipo"
        SQL = SQL & " WHERE idCompe  = " & Trim(Datos_Compe.idCompe)
        ' This filter drops rows whose joined player id is zero or negative, and also rows with no
        ' Jugadores match, since a null id fails the comparison.
        SQL = SQL & "   AND JUG.idJugador > 0"
        SQL = SQL & " ORDER BY idJugador"

        rsJug = New ADODB.Recordset
        rsJug.Open(SQL, bdMySQL)
        ' Each player element is built in four steps: the opening JUG tag with attributes and
        ' career totals, a Temporada block with this competition's jornadas, a Historico block
        ' with earlier seasons, and the closing tag.
        Do While rsJug.EOF = False      'bucle setencias Prf Jugadores

            '- SECCION JUGADOR
            Call PRF_MOTOR_Seccion_Jugadores_JUG(rsJug)

            ' -- SECCION DE TEMPORADA ACTUAL
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Temporada>")

            ' The current-season rows come from bdMySQL via
            ' PRF_MOTOR_Seccion_Jugadores_Temporada_Actual, one JOR element per jornada the player
            ' raced.
            Call PRF_MOTOR_Seccion_Jugadores_Temporada_Actual(rsJug.Fields("idJugador").Value)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Temporada>")

            ' -- SECCION DE TEMPORADAS ANTERIORES
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Historico>")

            ' Earlier seasons come from ClasificacionJugadores in bdHIS, newest first, as TEM
            ' elements.
            Call PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(rsJug.Fields("idJugador").Value)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Historico>")

            ' -- FIN SECCION JUGADOR
            streamWriter.WriteLine(vbTab & vbTab & "</JUG>")

            rsJug.MoveNext()

        Loop

        rsJug.Close()
        rsJug = Nothing

        ' Players outside this competition are appended after the competition's own players, only
        ' for idDeporte 11 and only when bCcaa is True.
        Select Case Datos_Compe.idDeporte
            Case 11
                If bCcaa = True Then
                    Call PRF_MOTOR_Seccion_Jugadores_Resto()
                End If
        End Select

    End Sub

    ' ****************************************
    ' ***** SECCION EQUIPOS  *****
    ' ****************************************
    Public Sub PRF_MOTOR_Seccion_Equipos()

        Dim rsEqu As ADODB.Recordset            ' Equipos


        ' Each team row of the competition is joined to its country and its coach. The coach
        ' condition idTipoEntrenador = 1 sits in the ON clause, so a team without such a coach
        ' still appears, and IFNULL turns the missing name into an empty string.
        SQL = "SELECT EQU.*"
        SQL = SQL & ", IFNULL(PaisINT, '') as PaisCOI"
        SQL = SQL & ", IFNULL(nbEntrenador, '') as nbEntrenador"
        SQL = SQL & " FROM EquiposTemporadas TEM"
        SQL = SQL & " LEFT OUTER JOIN Equipos       EQU ON EQU.idEquipo  = TEM.idEquipo"
        SQL = SQL & " LEFT OUTER JOIN Paises       PAIS ON PAIS.Pais  = EQU.Pais"
        SQL = SQL & " LEFT OUTER JOIN Entrenadores  ENT ON ENT.idEntrenador  = EQU.idEntrenador"
        SQL = SQL & "                                  AND ENT.idTipoEntrenador = 1"
        SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' Teams are written in name order. Each one gets the same Temporada and Historico
        ' structure as the players, inside an EQU element.
        SQL = SQL & " ORDER BY nbEquipo"

        rsEqu = New ADODB.Recordset
        rsEqu.Open(SQL, bdMySQL)
        Do While rsEqu.EOF = False      'bucle setencias Prf Equipos

            '- SECCION EQUIPO
            Call PRF_MOTOR_Seccion_Equipos_EQU(rsEqu)

            ' -- SECCION DE TEMPORADA ACTUAL
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Temporada>")

            ' PRF_MOTOR_Seccion_Equipos_Temporada_Actual groups the team's per-driver rows by
            ' jornada, so each JOR line holds up to two driver positions.
            Call PRF_MOTOR_Seccion_Equipos_Temporada_Actual(rsEqu.Fields("idEquipo").Value)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Temporada>")

            ' -- SECCION DE TEMPORADAS ANTERIORES
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Historico>")

            Call PRF_MOTOR_Seccion_Equipos_Temporada_Anteriores(rsEqu.Fields("idEquipo").Value)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Historico>")

            ' -- FIN SECCION EQUIPO
            streamWriter.WriteLine(vbTab & vbTab & "</EQU>")

            rsEqu.MoveNext()

        Loop

        rsEqu.Close()
        rsEqu = Nothing

    End Sub
    ''' <summary>
    ''' Writes only the opening EQU tag. It includes team attributes, career totals from
    ''' PRF_MOTOR_Historico_Equipos_General, and a list of at most two drivers. The caller writes
    ''' the children and the closing &lt;/EQU&gt;.
    ''' </summary>
    Public Sub PRF_MOTOR_Seccion_Equipos_EQU(ByVal rsEqu As ADODB.Recordset)
        Dim rsJug As ADODB.Recordset
        Dim i As Short
        Dim sPilotos1 As String
        Dim sPilotos2 As String

        ' Pais, nbEquipo and the ids come straight from Equipos through a LEFT JOIN, so no IFNULL
        ' guards them. PaisCOI and nbEntrenador are already turned into '' by the query.
        sLinea = "<EQU ID=" & QU & Trim(rsEqu.Fields("idEquipo").Value) & QU
        sLinea = sLinea & " NOM=" & QU & ANSI_To_UTF8(Trim(rsEqu.Fields("nbEquipo").Value)) & QU
        ' aqui va el pais coi
        sLinea = sLinea & " PAI=" & QU & ANSI_To_UTF8(Trim(rsEqu.Fields("Pais").Value)) & QU
        sLinea = sLinea & " PACOI=" & QU & ANSI_To_UTF8(Trim(rsEqu.Fields("PaisCOI").Value)) & QU
        sLinea = sLinea & " ENT=" & QU & ANSI_To_UTF8(Trim(rsEqu.Fields("nbEntrenador").Value)) & QU
        ' ---- Estadisticas Historico Equipo
        sLinea = sLinea & PRF_MOTOR_Historico_Equipos_General(0, rsEqu.Fields("idEquipo").Value, 0)

        'Lista de Pilotos
        SQL = "SELECT TEM.idJugador, IFNULL(ncJugador,'') as ncJugador "
        ' The driver query is built only after PRF_MOTOR_Historico_Equipos_General has returned.
        ' That function rebuilds the shared SQL variable several times, so building this text
        ' earlier would lose it.
        SQL = SQL & " FROM JugadoresTemporadas TEM"
        SQL = SQL & " LEFT OUTER JOIN Jugadores  JUG ON JUG.idJugador  = TEM.idJugador"
        SQL = SQL & " WHERE TEM.idCompe = " & Trim(Datos_Compe.idCompe)
        SQL = SQL & "   AND TEM.idEquipo = " & Trim(rsEqu.Fields("idEquipo").Value)
        ' Only rows with idPuesto 1 are listed. They are sorted by Dorsal, so the two drivers
        ' shown are the two lowest dorsals.
        SQL = SQL & "   AND TEM.idPuesto = 1"
        SQL = SQL & " ORDER BY TEM.Dorsal"

        i = 0
        sPilotos1 = ""
        sPilotos2 = ""

        rsJug = New ADODB.Recordset
        rsJug.Open(SQL, bdMySQL)
        Do While rsJug.EOF = False
            i = i + 1
            ' Reading stops at the third row. i then equals 3, which matches no case in the Select
            ' below, and the two-driver strings are used as they stand.
            If i > 2 Then
                Exit Do
            End If
            ' The opening quote goes with the first id and name, and the closing quote goes with
            ' the second. One attribute therefore holds both values separated by ", ".
            If sPilotos1 = "" Then
                sPilotos1 = " JUGNID=" & QU & Trim(rsJug.Fields("idJugador").Value)
                sPilotos2 = " JUGNOM=" & QU & ANSI_To_UTF8(Trim(rsJug.Fields("ncJugador").Value))
            Else
                sPilotos1 = sPilotos1 & ", " & Trim(rsJug.Fields("idJugador").Value) & QU
                sPilotos2 = sPilotos2 & ", " & ANSI_To_UTF8(Trim(rsJug.Fields("ncJugador").Value)) & QU
            End If
            rsJug.MoveNext()
        Loop
        rsJug.Close()
        rsJug = Nothing

        ' The list is completed so that both attributes always have the same shape. Two drivers
        ' give JUGNID="12, 34". One driver (i = 1) gets an empty second slot, giving JUGNID="12,
        ' ". No drivers (i = 0) gives JUGNID=",".
        Select Case i
            Case 0
                sPilotos1 = " JUGNID=" & QU & "," & QU
                sPilotos2 = " JUGNOM=" & QU & "," & QU
            Case 1
                sPilotos1 = sPilotos1 & ", " & QU
                sPilotos2 = sPilotos2 & ", " & QU
        End Select
        sLinea = sLinea & sPilotos1 & sPilotos2

        sLinea = sLinea & ">"

        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    ''' <summary>
    ''' Writes the opening JUG tag from the current row of rsJug. Both PRF_MOTOR_Seccion_Jugadores
    ''' and PRF_MOTOR_Seccion_Jugadores_Resto call it, so both queries must return idJugador,
    ''' ncJugador, idEquipo, FechaNac, Altura, Peso and Pais.
    ''' </summary>
    Public Sub PRF_MOTOR_Seccion_Jugadores_JUG(ByVal rsJug As ADODB.Recordset)

        sLinea = "<JUG ID=" & QU & Trim(rsJug.Fields("idJugador").Value) & QU
        sLinea = sLinea & " NOM=" & QU & ANSI_To_UTF8(Trim(rsJug.Fields("ncJugador").Value)) & QU
        sLinea = sLinea & " CE=" & QU & Trim(rsJug.Fields("idEquipo").Value) & QU
        ' FechaNac, Altura and Peso are written as Trim renders them, with no date or number
        ' formatting of their own.
        sLinea = sLinea & " FEC=" & QU & Trim(rsJug.Fields("FechaNac").Value) & QU
        sLinea = sLinea & " ALT=" & QU & Trim(rsJug.Fields("Altura").Value) & QU
        sLinea = sLinea & " PES=" & QU & Trim(rsJug.Fields("Peso").Value) & QU
        sLinea = sLinea & " PAI=" & QU & ANSI_To_UTF8(Trim(rsJug.Fields("Pais").Value)) & QU
        ' The country name and its COI code both come from the same Pais value. The code is
        ' resolved by Get_PaisCOI, not taken from the query.
        sLinea = sLinea & " PACOI=" & QU & ANSI_To_UTF8(Get_PaisCOI(Trim(rsJug.Fields("Pais").Value))) & QU

        ' ---- Estadisticas Historico Jugador
        sLinea = sLinea & PRF_MOTOR_Historico_Jugadores_General(0, _
                                                            rsJug.Fields("idJugador").Value, _
                                                            0, "", 0)

        ' The career totals are passed as iTem = 0, iEqu = 0, an empty team name and iMod = 0.
        ' That selects the all-seasons mode of PRF_MOTOR_Historico_Jugadores_General.
        sLinea = sLinea & ">"

        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    ''' <summary>
    ''' Writes one JOR line per jornada in which the player has a row with idClf 1 and idPruebaUnico
    ''' 1 in the current competition, ordered by Jornada.
    ''' </summary>
    Public Sub PRF_MOTOR_Seccion_Jugadores_Temporada_Actual(ByVal iJug As Integer)

        Dim rsTem As ADODB.Recordset
        Dim sLinea1 As String

        ' ---- Datos de las Jornadas del Jugador
        SQL = "SELECT CLF.Jornada"
        ' The grid position (idPruebaUnico 5) and the general standing (idClf 99, idPruebaUnico
        ' 101) are joined by competition, jornada and player. Because of IFNULL, a jornada without
        ' either row still produces a line, with PAR or GRAL set to "".
        SQL = SQL & ", CLF.Puesto as PuestoCarrera"
        SQL = SQL & ", IFNULL(CLF5.Puesto, '') as PuestoParrilla"
        SQL = SQL & ", IFNULL(CLFG.Puesto, '') as PuestoGeneral"
        SQL = SQL & ", nbEquipo"
        SQL = SQL & " FROM ClasificacionPruebas CLF"
        SQL = SQL & " LEFT OUTER JOIN Equipos              EQU  ON EQU.idEquipo = CLF.idEquipo"

        SQL = SQL & " LEFT OUTER JOIN ClasificacionPruebas CLF5 ON CLF5.idCompe = CLF.idCompe" ' parrilla
        SQL = SQL & "                                          AND CLF5.idClf   = 1"
        SQL = SQL & "                                          AND CLF5.Jornada = CLF.Jornada"
        SQL = SQL & "                                          AND CLF5.idJugador = CLF.idJugador"
        SQL = SQL & "                                          AND CLF5.idPruebaUnico = 5"

        SQL = SQL & " LEFT OUTER JOIN ClasificacionPruebas CLFG ON CLFG.idCompe = CLF.idCompe" ' General
        SQL = SQL & "                                          AND CLFG.idClf   = 99"
        SQL = SQL & "                                          AND CLFG.Jornada = CLF.Jornada"
        SQL = SQL & "                                          AND CLFG.idJugador = CLF.idJugador"
        SQL = SQL & "                                          AND CLFG.idPruebaUnico = 101"
        SQL = SQL & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        SQL = SQL & "   AND CLF.idClf   = 1"
        SQL = SQL & "   AND CLF.idJugador = " & Trim(iJug)
        SQL = SQL & "   AND CLF.idPruebaUnico = 1"
        SQL = SQL & " ORDER BY Jornada"

        rsTem = New ADODB.Recordset
        rsTem.Open(SQL, bdMySQL)
        ' Only the base race row drives the loop, so a jornada that has a grid row but no race row
        ' writes nothing.
        Do While rsTem.EOF = False       ' Bucle Jornadas
            sLinea1 = "<JOR ID=" & QU & Trim(rsTem.Fields("Jornada").Value) & QU
            sLinea1 = sLinea1 & " PTO=" & QU & Trim(rsTem.Fields("PuestoCarrera").Value) & QU
            sLinea1 = sLinea1 & " EQU=" & QU & ANSI_To_UTF8(Trim(rsTem.Fields("nbEquipo").Value)) & QU
            sLinea1 = sLinea1 & " PAR=" & QU & Trim(rsTem.Fields("PuestoParrilla").Value) & QU
            sLinea1 = sLinea1 & " GRAL=" & QU & Trim(rsTem.Fields("PuestoGeneral").Value) & QU
            sLinea1 = sLinea1 & "></JOR>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea1)
            rsTem.MoveNext()
        Loop

        rsTem.Close()
        rsTem = Nothing

    End Sub

    ''' <summary>
    ''' Writes one TEM line per earlier season of the player, from ClasificacionJugadores in bdHIS.
    ''' Each line carries per-season totals computed with that season's team and modalidad.
    ''' </summary>
    Public Sub PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(ByVal iJug As Integer)

        Dim rsTem As ADODB.Recordset
        Dim sLinea1 As String
        Dim iMod As Short

        iMod = 0

        ' ---- Datos de las Temporadas anteriores
        SQL = "SELECT * FROM ClasificacionJugadores"
        ' Temporada < current season leaves out the season being previewed. Sorting by Temporada
        ' DESC and then Orden lists the newest season first, with several rows of the same season
        ' kept in their Orden sequence.
        SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
        SQL = SQL & "   AND Temporada < " & Trim(Datos_Compe.Temporada)
        SQL = SQL & " ORDER BY Temporada DESC, Orden"

        rsTem = New ADODB.Recordset
        rsTem.Open(SQL, bdHIS)
        Do While rsTem.EOF = False    ' Bucle Temporadas
            sLinea1 = "<TEM ID=" & QU & Trim(rsTem.Fields("Temporada").Value) & QU
            ' A stored Puesto above 80 is shown as "-" rather than as a number. For example, 85
            ' becomes PTO="-", while 80 is written as "80".
            If rsTem.Fields("Puesto").Value > 80 Then
                sLinea1 = sLinea1 & " PTO=" & QU & "-" & QU
            Else
                sLinea1 = sLinea1 & " PTO=" & QU & Trim(rsTem.Fields("Puesto").Value) & QU
            End If
            sLinea1 = sLinea1 & " EQU=" & QU & UCase(ANSI_To_UTF8(Trim(rsTem.Fields("Equipo").Value))) & QU
            ' Only idDeporte 10 passes the row's Modalidad to the stats function, where a non-zero
            ' value adds a Modalidad filter. idDeporte 11 passes 0, so no modalidad filter is
            ' applied.
            Select Case Datos_Compe.idDeporte
                Case 10
                    iMod = CShort(rsTem.Fields("Modalidad").Value)
                Case 11
                    iMod = 0
            End Select
            sLinea1 = sLinea1 & PRF_MOTOR_Historico_Jugadores_General(rsTem.Fields("Temporada").Value, _
                                                                  iJug, _
                                                                  rsTem.Fields("NidEquipo").Value, _
                                                                  rsTem.Fields("Equipo").Value, _
                                                                   iMod)
            ' The MOD attribute is written only for idDeporte 10, right after the stats
            ' attributes, so the attribute set differs between the two sports.
            Select Case Datos_Compe.idDeporte
                Case 10
                    sLinea1 = sLinea1 & " MOD=" & QU & Trim(rsTem.Fields("Modalidad").Value) & QU
            End Select

            ' IDEQU is written from NidEquipo even when it is 0. In that case the stats above were
            ' filtered by the team name instead.
            sLinea1 = sLinea1 & " IDEQU=" & QU & Trim(rsTem.Fields("NidEquipo").Value) & QU
            sLinea1 = sLinea1 & "></TEM>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea1)
            rsTem.MoveNext()
        Loop

        rsTem.Close()
        rsTem = Nothing

    End Sub
    ''' <summary>
    ''' Writes one JOR line per jornada for the team. It merges that jornada's rows for different
    ''' drivers into numbered PTOn and PARn attributes. The line for a jornada can only be written
    ''' once the next jornada starts, or after the loop ends.
    ''' </summary>
    Public Sub PRF_MOTOR_Seccion_Equipos_Temporada_Actual(ByVal iEqu As Integer)

        Dim rsTem As ADODB.Recordset
        Dim i As Short
        Dim iJor As Short
        Dim sLinea1 As String

        ' ---- Datos de la temporada actual por jornadas del equipo
        SQL = "SELECT CLF.Jornada"
        ' The general standing here is joined by team (idEquipo, idPruebaUnico 104) rather than by
        ' player. All driver rows of a jornada therefore carry the same GRAL, and it is read from
        ' the first of them.
        SQL = SQL & ", CLF.Puesto as PuestoCarrera"
        SQL = SQL & ", IFNULL(CLF5.Puesto, '') as PuestoParrilla"
        SQL = SQL & ", IFNULL(CLFG.Puesto, '') as PuestoGeneral"
        SQL = SQL & ", ncJugador"
        SQL = SQL & " FROM ClasificacionPruebas CLF"
        SQL = SQL & " LEFT OUTER JOIN Jugadores              JUG  ON JUG.idJugador = CLF.idJugador"

        SQL = SQL & " LEFT OUTER JOIN ClasificacionPruebas CLF5 ON CLF5.idCompe = CLF.idCompe" ' parrilla
        SQL = SQL & "                                          AND CLF5.idClf   = 1"
        SQL = SQL & "                                          AND CLF5.Jornada = CLF.Jornada"
        SQL = SQL & "                                          AND CLF5.idJugador = CLF.idJugador"
        SQL = SQL & "                                          AND CLF5.idPruebaUnico = 5"

        SQL = SQL & " LEFT OUTER JOIN ClasificacionPruebas CLFG ON CLFG.idCompe = CLF.idCompe" ' General
        SQL = SQL & "                                          AND CLFG.idClf   = 99"
        SQL = SQL & "                                          AND CLFG.Jornada = CLF.Jornada"
        SQL = SQL & "                                          AND CLFG.idEquipo = CLF.idEquipo"
        SQL = SQL & "                                          AND CLFG.idPruebaUnico = 104"
        SQL = SQL & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        SQL = SQL & "   AND CLF.idClf   = 1"
        SQL = SQL & "   AND CLF.idEquipo = " & Trim(iEqu)
        SQL = SQL & "   AND CLF.idPruebaUnico = 1"
        ' The sort by the first and second columns orders rows by Jornada and then PuestoCarrera.
        ' Within a jornada, suffix 1 goes to the row with the lower race position.
        SQL = SQL & " ORDER BY 1, 2"

        rsTem = New ADODB.Recordset
        rsTem.Open(SQL, bdMySQL)

        ' iJor = 0 means no jornada is open yet, so the first row starts a line without writing
        ' anything first.
        iJor = 0
        sLinea1 = ""

        Do While rsTem.EOF = False       ' Bucle Jornadas
            ' A change of jornada closes the pending line. Missing first or second driver slots
            ' are padded with empty PTO and PAR pairs, and the line is written before the new one
            ' is started.
            If iJor <> rsTem.Fields("Jornada").Value Then
                If iJor <> 0 Then
                    If InStr(sLinea1, "PTO1") = 0 Then
                        sLinea1 = sLinea1 & " PTO1=" & QU & QU & " PAR1=" & QU & QU
                    End If
                    If InStr(sLinea1, "PTO2") = 0 Then
                        sLinea1 = sLinea1 & " PTO2=" & QU & QU & " PAR2=" & QU & QU
                    End If
                    sLinea1 = sLinea1 & "></JOR>"
                    streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea1)
                End If
                sLinea1 = "<JOR ID=" & QU & Trim(rsTem.Fields("Jornada").Value) & QU
                sLinea1 = sLinea1 & " GRAL=" & QU & Trim(rsTem.Fields("PuestoGeneral").Value) & QU
                i = 0
            End If
            ' i restarts at 0 for each jornada, so the first row gets PTO1/PAR1 and the second
            ' gets PTO2/PAR2. A third row in the same jornada would add PTO3/PAR3.
            i = i + 1
            sLinea1 = sLinea1 & " PTO" & Trim(i) & "=" & QU & Trim(rsTem.Fields("PuestoCarrera").Value) & QU
            sLinea1 = sLinea1 & " PAR" & Trim(i) & "=" & QU & Trim(rsTem.Fields("PuestoParrilla").Value) & QU

            iJor = rsTem.Fields("Jornada").Value
            rsTem.MoveNext()
        Loop

        ' The last jornada is still pending when the loop ends, so it is padded and written here.
        ' An empty sLinea1 means the team had no rows, and nothing is written. For example,
        ' jornada 4 with one row at position 6 gives <JOR ID="4" GRAL="..." PTO1="6" PAR1="..."
        ' PTO2="" PAR2=""></JOR>.
        If Trim(sLinea1) <> "" Then
            If InStr(sLinea1, "PTO1") = 0 Then
                sLinea1 = sLinea1 & " PTO1=" & QU & QU & " PAR1=" & QU & QU
            End If
            If InStr(sLinea1, "PTO2") = 0 Then
                sLinea1 = sLinea1 & " PTO2=" & QU & QU & " PAR2=" & QU & QU
            End If
            sLinea1 = sLinea1 & "></JOR>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea1)
        End If

        rsTem.Close()
        rsTem = Nothing

    End Sub
    ''' <summary>
    ''' Writes one TEM line per earlier season of the team from ClasificacionEquipos in bdHIS,
    ''' newest first. iEqu is an Object and is converted to Long when passed to
    ''' PRF_MOTOR_Historico_Equipos_General.
    ''' </summary>
    Public Sub PRF_MOTOR_Seccion_Equipos_Temporada_Anteriores(ByVal iEqu As Object)

        Dim rsTem As ADODB.Recordset
        Dim sLinea1 As String
        Dim iMod As Short
        ' ---- Datos de las Temporadas anteriores
        SQL = "SELECT * FROM ClasificacionEquipos"
        SQL = SQL & " WHERE NidEquipo = " & Trim(iEqu)
        SQL = SQL & "   AND Temporada < " & Trim(Datos_Compe.Temporada)
        SQL = SQL & " ORDER BY Temporada DESC"

        rsTem = New ADODB.Recordset
        rsTem.Open(SQL, bdHIS)
        Do While rsTem.EOF = False
            sLinea1 = "<TEM ID=" & QU & Trim(rsTem.Fields("Temporada").Value) & QU
            ' The team's Puesto is written as stored, with no "-" replacement like the one used
            ' for players.
            sLinea1 = sLinea1 & " PTO=" & QU & Trim(rsTem.Fields("Puesto").Value) & QU
            ' As for players, only idDeporte 10 passes the row's Modalidad, which then filters the
            ' per-season wins and podiums.
            Select Case Datos_Compe.idDeporte
                Case 10
                    iMod = CShort(rsTem.Fields("Modalidad").Value)
                Case 11
                    iMod = 0
            End Select

            sLinea1 = sLinea1 & PRF_MOTOR_Historico_Equipos_General(rsTem.Fields("Temporada").Value, _
                                                                    iEqu, _
                                                                    iMod)
            ' The team's TEM lines carry only Temporada, Puesto and the stats attributes, with no
            ' team id or MOD attribute.
            sLinea1 = sLinea1 & "></TEM>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea1)
            rsTem.MoveNext()
        Loop

        rsTem.Close()
        rsTem = Nothing

    End Sub
    ''' <summary>
    ''' Adds JUG elements for players of the same sport and division who have no
    ''' ClasificacionPruebas row in this competition, excluding those with idEquipo 9999. Their
    ''' Temporada block is written empty so that every JUG has the same children. Their Historico
    ''' block is filled in the same way as for competition players.
    ''' </summary>
    Public Sub PRF_MOTOR_Seccion_Jugadores_Resto()

        Dim rsJug As ADODB.Recordset            ' Jugadores

        ' ---- Seccion JUGADOR
        SQL = "SELECT idJugador, ncJugador, EQU.idEquipo, EQU.nbEquipo, FechaNac, Altura, Peso, JUG.Pais "
        ' Here the team comes from Jugadores.idEquipo, not from JugadoresTemporadas, so the CE
        ' attribute shows the player's current team in the Jugadores table.
        SQL = SQL & " FROM Jugadores JUG"
        SQL = SQL & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo  = JUG.idEquipo"
        SQL = SQL & " WHERE JUG.idDeporte = " & Trim(CStr(Datos_Compe.idDeporte))
        SQL = SQL & "   AND JUG.idDemarcacion = " & Trim(CStr(Datos_Compe.Division))
        SQL = SQL & "   AND JUG.idEquipo <> 9999"
        SQL = SQL & "   AND idJugador NOT IN (SELECT idJugador FROM ClasificacionPruebas WHERE idCompe = " & Trim(Datos_Compe.idCompe) & ")"
        SQL = SQL & " ORDER BY idJugador"

        rsJug = New ADODB.Recordset
        rsJug.Open(SQL, bdMySQL)
        Do While rsJug.EOF = False      'bucle setencias Prf Jugadores
            '- SECCION JUGADOR
            Call PRF_MOTOR_Seccion_Jugadores_JUG(rsJug)

            ' -- SECCION DE TEMPORADA ACTUAL
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Temporada>")

            ' The Temporada element is opened and closed with nothing in between, because these
            ' players have no rows in the current competition.
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Temporada>")

            ' -- SECCION DE TEMPORADAS ANTERIORES
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Historico>")

            Call PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(rsJug.Fields("idJugador").Value)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Historico>")

            ' -- FIN SECCION JUGADOR
            streamWriter.WriteLine(vbTab & vbTab & "</JUG>")

            rsJug.MoveNext()

        Loop

        rsJug.Close()
        rsJug = Nothing

    End Sub
    ''' <summary>
    ''' Returns a string of stats attributes, each starting with a space. With iTem = 0 it gives
    ''' career totals: history before the current season plus the current competition from bdMySQL,
    ''' and an extra NCAM count. With iTem set, it gives that season only, filtered by team id (or
    ''' team name when iEqu is 0) and by iMod when non-zero. The attribute order is NCAM (career
    ''' only), NVIC, NPOD, NPOL, NPUN, NGP.
    ''' </summary>
    Public Function PRF_MOTOR_Historico_Jugadores_General(ByVal iTem As Long, _
                                                          ByVal iJug As Long, _
                                                          ByVal iEqu As Long, ByVal sEqu As String, ByVal iMod As Integer) As String
        Dim rsCla As ADODB.Recordset
        Dim sLinea1 As String
        Dim iContador As Long
        Dim iContador1 As Long

        sLinea1 = ""

        'Nº de Campeonatos ganados en la Compe Análoga
        If iTem = 0 Then
            ' NCAM counts every ClasificacionJugadores row of the player with Puesto 1, with no
            ' season limit, so it includes the current season if the historical database already
            ' holds it.
            SQL = "SELECT COUNT(*) FROM ClasificacionJugadores"
            SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
            SQL = SQL & "   AND Puesto = 1"

            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdHIS)
            ' COUNT(*) always returns a row. The EOF and DBNull branches still make the attribute
            ' "0" instead of failing.
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    sLinea1 = sLinea1 & " NCAM=" & QU & Trim(rsCla.Fields(0).Value) & QU
                Else
                    sLinea1 = sLinea1 & " NCAM=" & QU & "0" & QU
                End If
            Else
                sLinea1 = sLinea1 & " NCAM=" & QU & "0" & QU
            End If
            rsCla.Close()
            rsCla = Nothing
        End If

        ' Nº Victorias
        SQL = "SELECT COUNT(*) FROM Resultados"
        SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
        ' In season mode the team is matched by NidEquipo when known. Otherwise it is matched by
        ' the Equipo name, which is how PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores passes
        ' rows whose NidEquipo is 0.
        If iTem <> 0 Then
            SQL = SQL & " AND Temporada = " & Trim(iTem)
            If iEqu <> 0 Then
                SQL = SQL & " AND NidEquipo = " & Trim(iEqu)
            Else
                ' The name becomes a quoted literal. Any QU character inside it is doubled, so the
                ' name stays inside the literal.
                SQL = SQL & " AND Equipo = " & QU & Replace(Trim(sEqu), QU, QU & QU) & QU
            End If

            If iMod <> 0 Then
                SQL = SQL & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            ' In career mode history stops before the current season, and the current season's
            ' figure is added from ClasificacionPruebas below.
            SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        SQL = SQL & "   AND Puesto = 1"
        rsCla = New ADODB.Recordset
        rsCla.Open(SQL, bdHIS)
        ' The counter is reset before each historical query, so each attribute is computed on its
        ' own.
        iContador = 0
        If rsCla.EOF = False Then
            If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                iContador = rsCla.Fields(0).Value
            End If
        End If
        rsCla.Close()
        rsCla = Nothing
        ' Victorias Campeonato Analógo actual
        If iTem = 0 Then
            ' Current wins are race rows (idClf 1, idPruebaUnico 1) with Puesto 1 for this player
            ' in this competition. In season mode this block is skipped and iContador1 keeps its
            ' default of 0, so nothing is added.
            SQL = "SELECT COUNT(*) FROM ClasificacionPruebas"
            SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            SQL = SQL & "   AND idClf   = 1"
            SQL = SQL & "   AND idJugador = " & Trim(iJug)
            SQL = SQL & "   AND idPruebaUnico = 1"
            SQL = SQL & "   AND Puesto = 1"
            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdMySQL)
            iContador1 = 0
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    iContador1 = rsCla.Fields(0).Value
                End If
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        ' Career example: 3 historical wins plus 2 in the current competition give NVIC="5".
        iContador = iContador + iContador1

        sLinea1 = sLinea1 & " NVIC=" & QU & Trim(iContador) & QU

        ' Nº Podios
        SQL = "SELECT COUNT(*) FROM Resultados"
        SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
        If iTem <> 0 Then
            SQL = SQL & " AND Temporada = " & Trim(iTem)
            If iEqu <> 0 Then
                SQL = SQL & " AND NidEquipo = " & Trim(iEqu)
            Else
                SQL = SQL & " AND Equipo = " & QU & Replace(Trim(sEqu), QU, QU & QU) & QU
            End If

            If iMod <> 0 Then
                SQL = SQL & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        ' Podiums are rows with Puesto below 4, both in history and in the current competition
        ' below.
        SQL = SQL & "   AND Puesto < 4"
        rsCla = New ADODB.Recordset
        rsCla.Open(SQL, bdHIS)
        iContador = 0
        If rsCla.EOF = False Then
            If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                iContador = rsCla.Fields(0).Value
            End If
        End If
        rsCla.Close()
        rsCla = Nothing
        ' Podios Campeonato Analógo actual
        If iTem = 0 Then
            SQL = "SELECT COUNT(*) FROM ClasificacionPruebas"
            SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            SQL = SQL & "   AND idClf   = 1"
            SQL = SQL & "   AND idJugador = " & Trim(iJug)
            SQL = SQL & "   AND idPruebaUnico = 1"
            SQL = SQL & "   AND Puesto < 4"
            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdMySQL)
            iContador1 = 0
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    iContador1 = rsCla.Fields(0).Value
                End If
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        iContador = iContador + iContador1

        sLinea1 = sLinea1 & " NPOD=" & QU & Trim(iContador) & QU

        ' Nº Poles
        Select Case Datos_Compe.idDeporte
            ' For idDeporte 10, poles are read from the Poles column of ClasificacionJugadores.
            ' Season mode takes the first matching row's value, and career mode sums all earlier
            ' seasons.
            Case 10
                If iTem <> 0 Then
                    SQL = "SELECT Poles FROM ClasificacionJugadores"
                    SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
                    SQL = SQL & " AND Temporada = " & Trim(iTem)
                    If iEqu <> 0 Then
                        SQL = SQL & " AND NidEquipo = " & Trim(iEqu)
                    Else
                        SQL = SQL & " AND Equipo = " & QU & Replace(Trim(sEqu), QU, QU & QU) & QU
                    End If
                Else
                    SQL = "SELECT SUM(Poles) FROM ClasificacionJugadores"
                    SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
                    SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
                End If
            ' For idDeporte 11, poles are counted as Resultados rows with PtoParrilla 1. In season
            ' mode the filter is NidEquipo only, with no name fallback and no Modalidad filter.
            Case 11
                SQL = "SELECT COUNT(*) FROM Resultados"
                SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
                If iTem <> 0 Then
                    SQL = SQL & " AND Temporada = " & Trim(iTem)
                    SQL = SQL & " AND NidEquipo = " & Trim(iEqu)
                Else
                    SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
                End If
                SQL = SQL & "   AND PtoParrilla = 1"
        End Select

        rsCla = New ADODB.Recordset
        rsCla.Open(SQL, bdHIS)
        iContador = 0
        If rsCla.EOF = False Then
            If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                iContador = rsCla.Fields(0).Value
            End If
        End If
        rsCla.Close()
        rsCla = Nothing
        ' Poles Campeonato Analógo actual
        If iTem = 0 Then
            SQL = "SELECT COUNT(*) FROM ClasificacionPruebas"
            SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            SQL = SQL & "   AND idClf   = 1"
            SQL = SQL & "   AND idJugador = " & Trim(iJug)
            ' Current poles are grid rows (idPruebaUnico 5) with Puesto 1 in this competition.
            SQL = SQL & "   AND idPruebaUnico = 5"
            SQL = SQL & "   AND Puesto = 1"
            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdMySQL)
            iContador1 = 0
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    iContador1 = rsCla.Fields(0).Value
                End If
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        iContador = iContador + iContador1

        sLinea1 = sLinea1 & " NPOL=" & QU & Trim(iContador) & QU

        ' Puntos Acumulados
        SQL = "SELECT SUM(Puntos) FROM ClasificacionJugadores"
        ' Points are summed from ClasificacionJugadores with the same season, team and modalidad
        ' filters as the wins.
        SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
        If iTem <> 0 Then
            SQL = SQL & " AND Temporada = " & Trim(iTem)
            If iEqu <> 0 Then
                SQL = SQL & " AND NidEquipo = " & Trim(iEqu)
            Else
                SQL = SQL & " AND Equipo = " & QU & Replace(Trim(sEqu), QU, QU & QU) & QU
            End If

            If iMod <> 0 Then
                SQL = SQL & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If

        rsCla = New ADODB.Recordset
        rsCla.Open(SQL, bdHIS)
        iContador = 0
        If rsCla.EOF = False Then
            If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                iContador = rsCla.Fields(0).Value
            End If
        End If
        rsCla.Close()
        rsCla = Nothing
        ' Puntos Campeonato Analógo actual
        If iTem = 0 Then
            ' Only the first row is read, which with Jornada DESC is the latest jornada's general
            ' standing row for the player. The points already accumulated in this competition are
            ' taken from that row.
            SQL = "SELECT Puntos FROM ClasificacionPruebas"
            SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            SQL = SQL & "   AND idClf   = 99"
            SQL = SQL & "   AND idJugador = " & Trim(iJug)
            SQL = SQL & "   AND idPruebaUnico = 101"
            SQL = SQL & " ORDER BY Jornada DESC"
            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdMySQL)
            iContador1 = 0
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    iContador1 = rsCla.Fields(0).Value
                End If
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        iContador = iContador + iContador1

        ' The total is treated as tenths of a point. A multiple of 10 is written as a whole
        ' number, e.g. 1290 gives NPUN="129". Otherwise one decimal is written, e.g. 1295 gives
        ' "129.5", with the decimal separator taken from the current culture by Format.
        If iContador Mod 10 = 0 Then
            sLinea1 = sLinea1 & " NPUN=" & QU & Trim(iContador \ 10) & QU
        Else
            sLinea1 = sLinea1 & " NPUN=" & QU & Format(iContador / 10, "0.0") & QU
        End If

        ' Nº Carreras Iniciadas
        SQL = "SELECT COUNT(*) FROM Resultados"
        SQL = SQL & " WHERE NidJugador = " & Trim(iJug)
        ' Rows whose Puesto is 99999 are not counted as races started.
        SQL = SQL & "   AND Puesto <> 99999"
        If iTem <> 0 Then
            SQL = SQL & " AND Temporada = " & Trim(iTem)
            If iEqu <> 0 Then
                SQL = SQL & " AND NidEquipo = " & Trim(iEqu)
            Else
                SQL = SQL & " AND Equipo = " & QU & Replace(Trim(sEqu), QU, QU & QU) & QU
            End If

            If iMod <> 0 Then
                SQL = SQL & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        rsCla = New ADODB.Recordset
        rsCla.Open(SQL, bdHIS)
        iContador = 0
        If rsCla.EOF = False Then
            If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                iContador = rsCla.Fields(0).Value
            End If
        End If
        rsCla.Close()
        rsCla = Nothing
        ' Carreras Campeonato Analógo actual
        If iTem = 0 Then
            ' For the current competition, every race row of the player counts as a race started,
            ' regardless of position.
            SQL = "SELECT COUNT(*) FROM ClasificacionPruebas"
            SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            SQL = SQL & "   AND idClf   = 1"
            SQL = SQL & "   AND idJugador = " & Trim(iJug)
            SQL = SQL & "   AND idPruebaUnico = 1"
            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdMySQL)
            iContador1 = 0
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    iContador1 = rsCla.Fields(0).Value
                End If
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        iContador = iContador + iContador1
        ' Career example: 40 historical starts plus 6 race rows in this competition give NGP="46".
        sLinea1 = sLinea1 & " NGP=" & QU & Trim(iContador) & QU

        Return sLinea1

    End Function

    ''' <summary>
    ''' Team version of the stats string. iTem = 0 gives career totals with NCAM and NCAMPIL plus
    ''' the current competition's wins, podiums and poles. A non-zero iTem gives that season only,
    ''' and iMod filters only the wins and podiums. The counters are Short, so every count and sum
    ''' must stay within its range.
    ''' </summary>
    Public Function PRF_MOTOR_Historico_Equipos_General(ByVal iTem As Long, _
                                                          ByVal iEqu As Long, ByVal iMod As Integer) As String
        Dim rsCla As ADODB.Recordset
        Dim sLinea1 As String
        Dim iContador As Short
        Dim iContador1 As Short

        sLinea1 = ""

        'Nº de Campeonatos Completadas en la Compe Análoga
        If iTem = 0 Then
            ' NCAM counts the team's ClasificacionEquipos rows with Puesto 1 across all seasons in
            ' history.
            SQL = "SELECT COUNT(*) FROM ClasificacionEquipos"
            SQL = SQL & " WHERE NidEquipo = " & Trim(iEqu)
            SQL = SQL & "   AND Puesto = 1"

            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdHIS)
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    sLinea1 = sLinea1 & " NCAM=" & QU & Trim(rsCla.Fields(0).Value) & QU
                Else
                    sLinea1 = sLinea1 & " NCAM=" & QU & "0" & QU
                End If
            Else
                sLinea1 = sLinea1 & " NCAM=" & QU & "0" & QU
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        'Nº de Campeonatos Pilotos Completadas en la Compe Análoga
        If iTem = 0 Then
            ' NCAMPIL counts ClasificacionJugadores rows with Puesto 1 whose NidEquipo is this
            ' team, i.e. driver titles won with it.
            SQL = "SELECT COUNT(*) FROM ClasificacionJugadores"
            SQL = SQL & " WHERE NidEquipo = " & Trim(iEqu)
            SQL = SQL & "   AND Puesto = 1"

            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdHIS)
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    sLinea1 = sLinea1 & " NCAMPIL=" & QU & Trim(rsCla.Fields(0).Value) & QU
                Else
                    sLinea1 = sLinea1 & " NCAMPIL=" & QU & "0" & QU
                End If
            Else
                sLinea1 = sLinea1 & " NCAMPIL=" & QU & "0" & QU
            End If
            rsCla.Close()
            rsCla = Nothing
        End If

        ' Nº Victorias
        SQL = "SELECT COUNT(*) FROM Resultados"
        ' Team wins count every Resultados row of the team with Puesto 1. A race in which two of
        ' its drivers both have Puesto 1 rows would count twice.
        SQL = SQL & " WHERE NidEquipo = " & Trim(iEqu)
        If iTem <> 0 Then
            SQL = SQL & " AND Temporada = " & Trim(iTem)
            If iMod <> 0 Then
                SQL = SQL & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        SQL = SQL & "   AND Puesto = 1"
        rsCla = New ADODB.Recordset
        rsCla.Open(SQL, bdHIS)
        iContador = 0
        If rsCla.EOF = False Then
            If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                iContador = rsCla.Fields(0).Value
            End If
        End If
        rsCla.Close()
        rsCla = Nothing

        ' Victorias Campeonato Analógo actual
        If iTem = 0 Then
            SQL = "SELECT COUNT(*) FROM ClasificacionAut"
            SQL = SQL & " WHERE NidEquipo = " & Trim(iEqu)
            SQL = SQL & "   AND Prueba = -1"
            SQL = SQL & "   AND Puesto = 1"

            ' The current competition's wins by any driver of this team are read from bdMySQL and
            ' added to the historical count.
            SQL = "SELECT COUNT(*) FROM ClasificacionPruebas"
            SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            SQL = SQL & "   AND idClf   = 1"
            SQL = SQL & "   AND idEquipo = " & Trim(iEqu)
            SQL = SQL & "   AND idPruebaUnico = 1"
            SQL = SQL & "   AND Puesto = 1"
            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdMySQL)
            iContador1 = 0
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    iContador1 = rsCla.Fields(0).Value
                End If
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        ' As in the player version, iContador1 stays 0 in season mode, so only the historical
        ' count remains.
        iContador = iContador + iContador1

        sLinea1 = sLinea1 & " NVIC=" & QU & Trim(iContador) & QU

        ' Nº Podios
        SQL = "SELECT COUNT(*) FROM Resultados"
        SQL = SQL & " WHERE NidEquipo = " & Trim(iEqu)
        If iTem <> 0 Then
            SQL = SQL & " AND Temporada = " & Trim(iTem)
            If iMod <> 0 Then
                SQL = SQL & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        ' Podiums count all team rows with Puesto below 4, so two drivers on the same podium add
        ' 2.
        SQL = SQL & "   AND Puesto < 4"
        rsCla = New ADODB.Recordset
        rsCla.Open(SQL, bdHIS)
        iContador = 0
        If rsCla.EOF = False Then
            If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                iContador = rsCla.Fields(0).Value
            End If
        End If
        rsCla.Close()
        rsCla = Nothing
        ' Podios Campeonato Analógo actual
        If iTem = 0 Then
            SQL = "SELECT COUNT(*) FROM ClasificacionPruebas"
            SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            SQL = SQL & "   AND idClf   = 1"
            SQL = SQL & "   AND idEquipo = " & Trim(iEqu)
            SQL = SQL & "   AND idPruebaUnico = 1"
            SQL = SQL & "   AND Puesto < 4"
            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdMySQL)
            iContador1 = 0
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    iContador1 = rsCla.Fields(0).Value
                End If
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        iContador = iContador + iContador1

        sLinea1 = sLinea1 & " NPOD=" & QU & Trim(iContador) & QU

        ' Nº Poles
        SQL = "SELECT COUNT(*) FROM Resultados"
        ' Team poles are always counted from PtoParrilla 1 in Resultados for both sports. No
        ' Modalidad filter is applied, even in season mode.
        SQL = SQL & " WHERE NidEquipo = " & Trim(iEqu)
        If iTem <> 0 Then
            SQL = SQL & " AND Temporada = " & Trim(iTem)
        Else
            SQL = SQL & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        SQL = SQL & "   AND PtoParrilla = 1"

        rsCla = New ADODB.Recordset
        rsCla.Open(SQL, bdHIS)
        iContador = 0
        If rsCla.EOF = False Then
            If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                iContador = rsCla.Fields(0).Value
            End If
        End If
        rsCla.Close()
        rsCla = Nothing
        ' Poles Campeonato Analógo actual
        If iTem = 0 Then
            SQL = "SELECT COUNT(*) FROM ClasificacionAut"
            SQL = SQL & " WHERE NidEquipo = " & Trim(iEqu)
            SQL = SQL & "   AND Prueba = -5"
            SQL = SQL & "   AND Puesto = 1"

            ' Current poles of the team are grid rows (idPruebaUnico 5) with Puesto 1 in this
            ' competition.
            SQL = "SELECT COUNT(*) FROM ClasificacionPruebas"
            SQL = SQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            SQL = SQL & "   AND idClf   = 1"
            SQL = SQL & "   AND idEquipo = " & Trim(iEqu)
            SQL = SQL & "   AND idPruebaUnico = 5"
            SQL = SQL & "   AND Puesto = 1"
            rsCla = New ADODB.Recordset
            rsCla.Open(SQL, bdMySQL)
            iContador1 = 0
            If rsCla.EOF = False Then
                If Not (IsDBNull(rsCla.Fields(0).Value)) Then
                    iContador1 = rsCla.Fields(0).Value
                End If
            End If
            rsCla.Close()
            rsCla = Nothing
        End If
        iContador = iContador + iContador1

        sLinea1 = sLinea1 & " NPOL=" & QU & Trim(iContador) & QU

        PRF_MOTOR_Historico_Equipos_General = sLinea1

    End Function
    ' ****************************************
    ' ***** SECCION RESULTADOS ***************
    ' ****************************************
    Public Sub PRF_MOTOR_Seccion_Calendario_TEMP(ByVal iEstadio As Long, ByVal iCat As Integer)

        ' Writes one TEM line per earlier season won at this circuit's Grand Prix. Each line names
        ' the winner, that season's pole sitter, and the fast lap of that season. iGP keeps -1
        ' when GrandesPremios has no row for the circuit, and that -1 is then used as the NidGP
        ' filter.
        Dim iGP As Integer
        Dim rsEst As ADODB.Recordset
        Dim rsGP As ADODB.Recordset
        Dim rsTmp As ADODB.Recordset
        Dim i As Short

        '   Salir si es la carrera de calificación
        iGP = -1

        ' Only the first GrandesPremios row for the circuit is used, so the circuit is expected to
        ' map to one NidGP.
        SQL = "SELECT * FROM GrandesPremios"
        SQL = SQL & " WHERE NidEstadioGS = " & Trim(iEstadio)
        rsEst = New ADODB.Recordset
        rsEst.Open(SQL, bdHIS)
        If rsEst.EOF = False Then
            iGP = rsEst.Fields("NidGP").Value
        End If
        rsEst.Close()
        rsEst = Nothing

        ' Leaving here writes no TEM lines, and the caller still closes the CAL element, so that
        ' jornada's CAL is empty.
        If iGP = 1 Then
            Exit Sub
        End If
        '   Catrgorías
        SQL = "SELECT * FROM Resultados"
        SQL = SQL & " WHERE NidGP = " & Trim(iGP)
        SQL = SQL & "   AND Puesto = 1"
        SQL = SQL & "   AND Temporada < " & Trim(Datos_Compe.Temporada)
        Select Case Datos_Compe.idDeporte
            Case 10
                ' Only idDeporte 10 narrows the winners to the category passed as iCat, which
                ' matches Resultados.Modalidad. The same filter is added to the pole query below.
                SQL = SQL & "   AND Modalidad = " & Trim(iCat)
        End Select
        ' The newest season comes first. Each winning row of an earlier season produces one line.
        SQL = SQL & " ORDER BY Temporada DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(SQL, bdHIS)
        i = 0
        Do While rsTmp.EOF = False
            sLinea = "<TEM ID=" & QU & Trim(rsTmp.Fields("Temporada").Value) & QU
            sLinea = sLinea & " JUG=" & QU & ANSI_To_UTF8(Trim(rsTmp.Fields("Jugador").Value)) & QU
            sLinea = sLinea & " EQU=" & QU & ANSI_To_UTF8(UCase(Trim(rsTmp.Fields("Equipo").Value))) & QU
            ' Pais
            If Not IsDBNull(rsTmp.Fields("Pais").Value) Then
                sLinea = sLinea & " PAIS=" & QU & ANSI_To_UTF8(Trim(rsTmp.Fields("Pais").Value)) & QU
                sLinea = sLinea & " PACOI=" & QU & ANSI_To_UTF8(Get_PaisCOI(Trim(rsTmp.Fields("Pais").Value))) & QU
            Else
                sLinea = sLinea & " PAIS=" & QU & QU
                sLinea = sLinea & " PACOI=" & QU & QU
            End If

            sLinea = sLinea & " IDJUG=" & QU & Trim(rsTmp.Fields("NidJugador").Value) & QU
            sLinea = sLinea & " IDEQU=" & QU & Trim(rsTmp.Fields("NidEquipo").Value) & QU

            SQL = "SELECT * FROM Resultados"
            ' The pole sitter is the first Resultados row of the same GP and season with
            ' PtoParrilla 1.
            SQL = SQL & " WHERE NidGP = " & Trim(rsTmp.Fields("NidGp").Value)
            SQL = SQL & "   AND Temporada = " & Trim(rsTmp.Fields("temporada").Value)
            SQL = SQL & "   AND PtoParrilla = 1"
            Select Case Datos_Compe.idDeporte
                Case 10
                    SQL = SQL & "   AND Modalidad = " & Trim(iCat)
            End Select
            rsGP = New ADODB.Recordset
            rsGP.Open(SQL, bdHIS)
            ' When no pole row exists, the six pole attributes are still written empty, so every
            ' TEM line has the same attribute set.
            If rsGP.EOF Then
                sLinea = sLinea & " JUGP=" & QU & QU
                sLinea = sLinea & " EQUP=" & QU & QU
                sLinea = sLinea & " PAISP=" & QU & QU
                sLinea = sLinea & " PACOIP=" & QU & QU

                sLinea = sLinea & " IDJUGP=" & QU & QU
                sLinea = sLinea & " IDEQUP=" & QU & QU
            Else
                sLinea = sLinea & " JUGP=" & QU & ANSI_To_UTF8(Trim(rsGP.Fields("Jugador").Value)) & QU
                sLinea = sLinea & " EQUP=" & QU & ANSI_To_UTF8(UCase(Trim(rsGP.Fields("Equipo").Value))) & QU

                ' Pais
                If Not IsDBNull(rsGP.Fields("Pais").Value) Then
                    sLinea = sLinea & " PAISP=" & QU & ANSI_To_UTF8(Trim(rsGP.Fields("Pais").Value)) & QU
                    sLinea = sLinea & " PACOIP=" & QU & ANSI_To_UTF8(Get_PaisCOI(Trim(rsGP.Fields("Pais").Value))) & QU
                Else
                    sLinea = sLinea & " PAISP=" & QU & QU
                    sLinea = sLinea & " PACOIP=" & QU & QU
                End If

                sLinea = sLinea & " IDJUGP=" & QU & Trim(rsGP.Fields("NidJugador").Value) & QU
                sLinea = sLinea & " IDEQUP=" & QU & Trim(rsGP.Fields("NidEquipo").Value) & QU
            End If
            rsGP.Close()
            rsGP = Nothing

            ' The fast lap (Tipo 1) is looked up by circuit and season, and only its first row
            ' is used.
            SQL = "SELECT * FROM VueltaRapida"
            ' This lookup matches VueltaRapida by the circuit id iEstadio, not by NidGP, and by
            ' the season of the current winner row.
            SQL = SQL & " WHERE NidCircuito = " & Trim(iEstadio)
            SQL = SQL & "   AND Temporada = " & Trim(rsTmp.Fields("Temporada").Value)
            SQL = SQL & "   AND Tipo = 1"
            Select Case Datos_Compe.idDeporte
                Case 10
                    SQL = SQL & "   AND Modalidad = " & Trim(iCat)
            End Select
            rsGP = New ADODB.Recordset
            rsGP.Open(SQL, bdHIS)
            ' As with the pole, a missing fast lap still writes all seven attributes with empty
            ' values.
            If rsGP.EOF Then
                sLinea = sLinea & " JUGVR=" & QU & QU
                sLinea = sLinea & " EQUVR=" & QU & QU
                sLinea = sLinea & " PAISVR=" & QU & QU
                sLinea = sLinea & " PACOIVR=" & QU & QU
                sLinea = sLinea & " RECORDTPO=" & QU & QU
                sLinea = sLinea & " IDJUGVR=" & QU & QU
                sLinea = sLinea & " IDEQUVR=" & QU & QU
            Else
                sLinea = sLinea & " JUGVR=" & QU & ANSI_To_UTF8(Trim(rsGP.Fields("Jugador").Value)) & QU
                sLinea = sLinea & " EQUVR=" & QU & ANSI_To_UTF8(UCase(Trim(rsGP.Fields("Equipo").Value))) & QU
                sLinea = sLinea & " PAISVR=" & QU & ANSI_To_UTF8(UCase(Trim(rsGP.Fields("Pais").Value))) & QU
                sLinea = sLinea & " PACOIVR=" & QU & ANSI_To_UTF8(Get_PaisCOI(Trim(rsGP.Fields("Pais").Value))) & QU
                sLinea = sLinea & " RECORDTPO=" & QU & ANSI_To_UTF8(UCase(Trim(rsGP.Fields("Tiempo").Value))) & QU
                sLinea = sLinea & " IDJUGVR=" & QU & Trim(rsGP.Fields("NidJugador").Value) & QU
                sLinea = sLinea & " IDEQUVR=" & QU & Trim(rsGP.Fields("NidEquipo").Value) & QU
            End If
            rsGP.Close()
            rsGP = Nothing

            sLinea = sLinea & "></TEM>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

            i = i + 1
            ' Output per circuit is capped at 999 season lines, counted after each line is
            ' written.
            If i = 999 Then
                Exit Do
            End If
            rsTmp.MoveNext()

        Loop

        rsTmp.Close()
        rsTmp = Nothing

    End Sub
    ''' <summary>
    ''' Returns the circuit attributes for a CAL element, each with a leading space. The circuit
    ''' comes from the first Circuitos row matching Nid_Estadio, followed by the pole, top-speed and
    ''' fast-lap records from PRF_MOTOR_Datos_ExtraCircuitos. iCat picks which set of record columns
    ''' is read for idDeporte 10.
    ''' </summary>
    Public Function PRF_MOTOR_Datos_Circuitos(ByVal iEstadio As Long, ByVal iCat As Integer) As String

        Dim rsCir As ADODB.Recordset
        ' This local variable hides the module-level sLinea. The caller's partly built CAL tag in
        ' the module field is therefore left untouched while this string is assembled.
        Dim sLinea As String

        SQL = "SELECT * FROM Circuitos"
        SQL = SQL & " WHERE Nid_Estadio = " & Trim(iEstadio)

        rsCir = New ADODB.Recordset
        rsCir.Open(SQL, bdHIS)
        sLinea = ""
        ' When no circuit row exists, none of the CIU through PACOI attributes are written, and
        ' only the extra record attributes appended at the end remain.
        If rsCir.EOF = False Then
            sLinea = sLinea & " CIU=" & QU & ANSI_To_UTF8(Trim(rsCir.Fields("Ciudad").Value)) & QU
            sLinea = sLinea & " CAP=" & QU & Trim(rsCir.Fields("Capacidad").Value) & QU
            sLinea = sLinea & " CUR=" & QU & Trim(rsCir.Fields("Curvas").Value) & QU
            sLinea = sLinea & " CURD=" & QU & Trim(rsCir.Fields("CurvasDcha").Value) & QU
            sLinea = sLinea & " CURI=" & QU & Trim(rsCir.Fields("CurvasIzda").Value) & QU
            sLinea = sLinea & " DIR=" & QU & Trim(rsCir.Fields("Direccion").Value) & QU
            sLinea = sLinea & " LON=" & QU & Trim(rsCir.Fields("Longitud").Value) & QU
            ' Vueltas and VelocidadMax may be null and become empty attributes. The fields before
            ' them are passed to Trim without a null check.
            If IsDBNull(rsCir.Fields("Vueltas").Value) Then
                sLinea = sLinea & " VUE=" & QU & QU
            Else
                sLinea = sLinea & " VUE=" & QU & Trim(rsCir.Fields("Vueltas").Value) & QU
            End If

            If IsDBNull(rsCir.Fields("VelocidadMax").Value) Then
                sLinea = sLinea & " VEL=" & QU & QU
            Else
                sLinea = sLinea & " VEL=" & QU & Trim(rsCir.Fields("VelocidadMax").Value) & QU
            End If

            Select Case Datos_Compe.idDeporte
                ' idDeporte 11 reads the single set of record columns without a suffix.
                Case 11
                    If IsDBNull(rsCir.Fields("RecordAño").Value) Then
                        sLinea = sLinea & " RECORDTEM=" & QU & QU
                    Else
                        sLinea = sLinea & " RECORDTEM=" & QU & Trim(rsCir.Fields("RecordAño").Value) & QU
                    End If
                    If IsDBNull(rsCir.Fields("RecordPiloto").Value) Then
                        sLinea = sLinea & " RECORDPIL=" & QU & QU
                    Else
                        sLinea = sLinea & " RECORDPIL=" & QU & ANSI_To_UTF8(Trim(rsCir.Fields("RecordPiloto").Value)) & QU
                    End If
                    If IsDBNull(rsCir.Fields("RecordEquipo").Value) Then
                        sLinea = sLinea & " RECORDEQU=" & QU & QU
                    Else
                        sLinea = sLinea & " RECORDEQU=" & QU & ANSI_To_UTF8(Trim(rsCir.Fields("RecordEquipo").Value)) & QU
                    End If
                    If IsDBNull(rsCir.Fields("RecordTiempo").Value) Then
                        sLinea = sLinea & " RECORDTPO=" & QU & QU
                    Else
                        sLinea = sLinea & " RECORDTPO=" & QU & Trim(rsCir.Fields("RecordTiempo").Value) & QU
                    End If
                    If IsDBNull(rsCir.Fields("RecordNidJugador").Value) Then
                        sLinea = sLinea & " RECORDNIDPIL=" & QU & QU
                    Else
                        ' A record driver id of -1 is written as an empty attribute, the same as a
                        ' null.
                        If rsCir.Fields("RecordNidJugador").Value = -1 Then
                            sLinea = sLinea & " RECORDNIDPIL=" & QU & QU
                        Else
                            sLinea = sLinea & " RECORDNIDPIL=" & QU & Trim(rsCir.Fields("RecordNidJugador").Value) & QU
                        End If
                    End If
                    If IsDBNull(rsCir.Fields("RecordNidEquipo").Value) Then
                        sLinea = sLinea & " RECORDNIDEQU=" & QU & QU
                    Else
                        If rsCir.Fields("RecordNidEquipo").Value = -1 Then
                            sLinea = sLinea & " RECORDNIDEQU=" & QU & QU
                        Else
                            sLinea = sLinea & " RECORDNIDEQU=" & QU & Trim(rsCir.Fields("RecordNidEquipo").Value) & QU
                        End If
                    End If
                ' idDeporte 10 keeps one set of record columns per category, named with "_" and
                ' the category number. For example, iCat 3 reads RecordAño_3, RecordPiloto_3 and
                ' so on.
                Case 10
                    If IsDBNull(rsCir.Fields("RecordAño_" & Trim(iCat)).Value) Then
                        sLinea = sLinea & " RECORDTEM=" & QU & QU
                    Else
                        sLinea = sLinea & " RECORDTEM=" & QU & Trim(rsCir.Fields("RecordAño_" & Trim(iCat)).Value) & QU
                    End If
                    If IsDBNull(rsCir.Fields("RecordPiloto_" & Trim(iCat)).Value) Then
                        sLinea = sLinea & " RECORDPIL=" & QU & QU
                    Else
                        sLinea = sLinea & " RECORDPIL=" & QU & ANSI_To_UTF8(Trim(rsCir.Fields("RecordPiloto_" & Trim(iCat)).Value)) & QU
                    End If
                    If IsDBNull(rsCir.Fields("RecordEquipo_" & Trim(iCat)).Value) Then
                        sLinea = sLinea & " RECORDEQU=" & QU & QU
                    Else
                        sLinea = sLinea & " RECORDEQU=" & QU & ANSI_To_UTF8(Trim(rsCir.Fields("RecordEquipo_" & Trim(iCat)).Value)) & QU
                    End If
                    If IsDBNull(rsCir.Fields("RecordTiempo_" & Trim(iCat)).Value) Then
                        sLinea = sLinea & " RECORDTPO=" & QU & QU
                    Else
                        sLinea = sLinea & " RECORDTPO=" & QU & Trim(rsCir.Fields("RecordTiempo_" & Trim(iCat)).Value) & QU
                    End If
                    If IsDBNull(rsCir.Fields("RecordNidJugador_" & Trim(iCat)).Value) Then
                        sLinea = sLinea & " RECORDNIDPIL=" & QU & QU
                    Else
                        If rsCir.Fields("RecordNidJugador_" & Trim(iCat)).Value = -1 Then
                            sLinea = sLinea & " RECORDNIDPIL=" & QU & QU
                        Else
                            sLinea = sLinea & " RECORDNIDPIL=" & QU & Trim(rsCir.Fields("RecordNidJugador_" & Trim(iCat)).Value) & QU
                        End If
                    End If
                    If IsDBNull(rsCir.Fields("RecordNidEquipo_" & Trim(iCat)).Value) Then
                        sLinea = sLinea & " RECORDNIDEQU=" & QU & QU
                    Else
                        If rsCir.Fields("RecordNidEquipo_" & Trim(iCat)).Value = -1 Then
                            sLinea = sLinea & " RECORDNIDEQU=" & QU & QU
                        Else
                            sLinea = sLinea & " RECORDNIDEQU=" & QU & Trim(rsCir.Fields("RecordNidEquipo_" & Trim(iCat)).Value) & QU
                        End If
                    End If

            End Select

            ' -- Otros
            sLinea = sLinea & " NIDEST=" & QU & Trim(rsCir.Fields("Nid_Estadio").Value) & QU
            ' These identifying attributes come last, after the record attributes of either sport.
            sLinea = sLinea & " NOMEST=" & QU & ANSI_To_UTF8(Trim(rsCir.Fields("Estadio").Value)) & QU
            sLinea = sLinea & " PAIS=" & QU & ANSI_To_UTF8(Trim(rsCir.Fields("Pais").Value)) & QU
            sLinea = sLinea & " PACOI=" & QU & ANSI_To_UTF8(Get_PaisCOI(Trim(rsCir.Fields("Pais").Value))) & QU

        End If

        rsCir.Close()
        rsCir = Nothing

        ' The extra records are appended even when the circuit row was not found, so the POLE,
        ' VMAX and VRAPIDA attributes are always present.
        sLinea = sLinea & PRF_MOTOR_Datos_ExtraCircuitos(iEstadio, iCat)

        PRF_MOTOR_Datos_Circuitos = sLinea

    End Function
    ''' <summary>
    ''' Builds three groups of six attributes (POLE, VMAX and VRAPIDA). Each group comes from the
    ''' first VueltaRapida row for this circuit and category with Tipo 3, 4 and 1 respectively, and
    ''' is written empty when there is no row. Every field is checked for null on its own, so a
    ''' partly filled row still gives the full attribute set.
    ''' </summary>
    Public Function PRF_MOTOR_Datos_ExtraCircuitos(ByVal iEstadio As Long, ByVal iCat As Integer) As String

        Dim rsVue As ADODB.Recordset
        Dim sCmd As String
        Dim sTpo As String
        Dim iPos As Short

        '-- Posee Circuito y Vuelta rápida
        SQL = "SELECT * FROM VueltaRapida"
        SQL = SQL & " WHERE NidCircuito = " & Trim(iEstadio)
        ' Unlike the calendar history, this filter on Modalidad = iCat is applied for both sports
        ' and matches records from any season.
        SQL = SQL & " AND Modalidad = " & Trim(iCat)
        SQL = SQL & " AND Tipo = 3 "
        ' Only the first row after this sort is used, so the order of Tiempo decides which
        ' record is shown: the lowest time for the pole and the fast lap (Tipo 1), the highest
        ' for the top speed (Tipo 4).
        SQL = SQL & " ORDER BY Tiempo"

        rsVue = New ADODB.Recordset
        rsVue.Open(SQL, bdHIS)
        sCmd = ""
        ' Each field of the chosen row is checked for null separately, so one missing value leaves
        ' only its own attribute empty.
        If rsVue.EOF = False Then
            If IsDBNull(rsVue.Fields("Temporada").Value) Then
                sCmd = sCmd & " POLETEM=" & QU & QU
            Else
                sCmd = sCmd & " POLETEM=" & QU & Trim(rsVue.Fields("Temporada").Value) & QU
            End If

            If IsDBNull(rsVue.Fields("Jugador").Value) Then
                sCmd = sCmd & " POLEPIL=" & QU & QU
            Else
                sCmd = sCmd & " POLEPIL=" & QU & ANSI_To_UTF8(Trim(rsVue.Fields("Jugador").Value)) & QU
            End If

            If IsDBNull(rsVue.Fields("Equipo").Value) Then
                sCmd = sCmd & " POLEEQU=" & QU & QU
            Else
                sCmd = sCmd & " POLEEQU=" & QU & ANSI_To_UTF8(Trim(rsVue.Fields("Equipo").Value)) & QU
            End If

            If IsDBNull(rsVue.Fields("Tiempo").Value) Then
                sCmd = sCmd & " POLETPO=" & QU & QU
            Else
                sCmd = sCmd & " POLETPO=" & QU & Trim(rsVue.Fields("Tiempo").Value) & QU
            End If

            If IsDBNull(rsVue.Fields("NidJugador").Value) Then
                sCmd = sCmd & " POLENIDPIL=" & QU & QU
            Else
                sCmd = sCmd & " POLENIDPIL=" & QU & Trim(rsVue.Fields("NidJugador").Value) & QU
            End If

            If IsDBNull(rsVue.Fields("NidEquipo").Value) Then
                sCmd = sCmd & " POLENIDEQU=" & QU & QU
            Else
                sCmd = sCmd & " POLENIDEQU=" & QU & Trim(rsVue.Fields("NidEquipo").Value) & QU
            End If
        Else
            ' When no row exists, all six POLE attributes are still emitted empty, keeping a fixed
            ' attribute set on every CAL element.
            sCmd = sCmd & " POLETEM=" & QU & QU
            sCmd = sCmd & " POLEPIL=" & QU & QU
            sCmd = sCmd & " POLEEQU=" & QU & QU
            sCmd = sCmd & " POLETPO=" & QU & QU
            sCmd = sCmd & " POLENIDPIL=" & QU & QU
            sCmd = sCmd & " POLENIDEQU=" & QU & QU
        End If
        rsVue.Close()
        rsVue = Nothing

        SQL = "SELECT * FROM VueltaRapida"
        SQL = SQL & " WHERE NidCircuito = " & Trim(iEstadio)
        SQL = SQL & " AND Modalidad = " & Trim(iCat)
        SQL = SQL & " AND Tipo = 4 "
        ' The descending sort puts the largest Tiempo first for the top-speed record.
        SQL = SQL & " ORDER BY Tiempo DESC"
        rsVue = New ADODB.Recordset
        rsVue.Open(SQL, bdHIS)

        If rsVue.EOF = False Then
            If IsDBNull(rsVue.Fields("Temporada").Value) Then
                sCmd = sCmd & " VMAXTEM=" & QU & QU
            Else
                sCmd = sCmd & " VMAXTEM=" & QU & Trim(rsVue.Fields("Temporada").Value) & QU
            End If

            If IsDBNull(rsVue.Fields("Jugador").Value) Then
                sCmd = sCmd & " VMAXPIL=" & QU & QU
            Else
                sCmd = sCmd & " VMAXPIL=" & QU & ANSI_To_UTF8(Trim(rsVue.Fields("Jugador").Value)) & QU
            End If

            If IsDBNull(rsVue.Fields("Equipo").Value) Then
                sCmd = sCmd & " VMAXEQU=" & QU & QU
            Else
                sCmd = sCmd & " VMAXEQU=" & QU & ANSI_To_UTF8(Trim(rsVue.Fields("Equipo").Value)) & QU
            End If

            If IsDBNull(rsVue.Fields("Tiempo").Value) Then
                sCmd = sCmd & " VMAXTPO=" & QU & QU
            Else
                ' The stored value is reshaped when it contains a colon: the part before the first
                ' colon, then a comma, then the rest with every dot removed. For example, "312:45"
                ' becomes "312,45" and "1:2.5" becomes "1,25". A value with no colon is written as
                ' trimmed.
                sTpo = Trim(rsVue.Fields("Tiempo").Value)
                iPos = InStr(sTpo, ":")
                If iPos <> 0 Then
                    sTpo = Mid(sTpo, 1, iPos - 1) & "," & String.Format("{0:000}", Trim(Replace(Mid(sTpo, iPos + 1), ".", "")))
                End If
                sCmd = sCmd & " VMAXTPO=" & QU & sTpo & QU
            End If

            If IsDBNull(rsVue.Fields("NidJugador").Value) Then
                sCmd = sCmd & " VMAXNIDPIL=" & QU & QU
            Else
                sCmd = sCmd & " VMAXNIDPIL=" & QU & Trim(rsVue.Fields("NidJugador").Value) & QU
            End If

            If IsDBNull(rsVue.Fields("NidEquipo").Value) Then
                sCmd = sCmd & " VMAXNIDEQU=" & QU & QU
            Else
                sCmd = sCmd & " VMAXNIDEQU=" & QU & Trim(rsVue.Fields("NidEquipo").Value) & QU
            End If
        Else
            sCmd = sCmd & " VMAXTEM=" & QU & QU
            sCmd = sCmd & " VMAXPIL=" & QU & QU
            sCmd = sCmd & " VMAXEQU=" & QU & QU
            sCmd = sCmd & " VMAXTPO=" & QU & QU
            sCmd = sCmd & " VMAXNIDPIL=" & QU & QU
            sCmd = sCmd & " VMAXNIDEQU=" & QU & QU
        End If
        rsVue.Close()
        rsVue = Nothing

        SQL = "SELECT * FROM VueltaRapida"
        SQL = SQL & " WHERE NidCircuito = " & Trim(iEstadio)
        SQL = SQL & " AND Modalidad = " & Trim(iCat)
        ' This is the fastest Tipo 1 lap at the circuit for the category across all seasons,
        ' whereas the calendar TEM lines use a per-season lookup.
        SQL = SQL & " AND Tipo = 1 "
        SQL = SQL & " ORDER BY Tiempo"

        rsVue = New ADODB.Recordset
        rsVue.Open(SQL, bdHIS)
        If rsVue.EOF = False Then
            If IsDBNull(rsVue.Fields("Temporada").Value) Then
                sCmd = sCmd & " VRAPIDATEM=" & QU & QU
            Else
                sCmd = sCmd & " VRAPIDATEM=" & QU & Trim(rsVue.Fields("Temporada").Value) & QU
            End If

            If IsDBNull(rsVue.Fields("Jugador").Value) Then
                sCmd = sCmd & " VRAPIDAPIL=" & QU & QU
            Else
                sCmd = sCmd & " VRAPIDAPIL=" & QU & ANSI_To_UTF8(Trim(rsVue.Fields("Jugador").Value)) & QU
            End If

            If IsDBNull(rsVue.Fields("Equipo").Value) Then
                sCmd = sCmd & " VRAPIDAEQU=" & QU & QU
            Else
                sCmd = sCmd & " VRAPIDAEQU=" & QU & ANSI_To_UTF8(Trim(rsVue.Fields("Equipo").Value)) & QU
            End If

            If IsDBNull(rsVue.Fields("Tiempo").Value) Then
                sCmd = sCmd & " VRAPIDATPO=" & QU & QU
            Else
                sCmd = sCmd & " VRAPIDATPO=" & QU & Trim(rsVue.Fields("Tiempo").Value) & QU
            End If

            If IsDBNull(rsVue.Fields("NidJugador").Value) Then
                sCmd = sCmd & " VRAPIDANIDPIL=" & QU & QU
            Else
                sCmd = sCmd & " VRAPIDANIDPIL=" & QU & Trim(rsVue.Fields("NidJugador").Value) & QU
            End If

            If IsDBNull(rsVue.Fields("NidEquipo").Value) Then
                sCmd = sCmd & " VRAPIDANIDEQU=" & QU & QU
            Else
                sCmd = sCmd & " VRAPIDANIDEQU=" & QU & Trim(rsVue.Fields("NidEquipo").Value) & QU
            End If
        Else
            sCmd = sCmd & " VRAPIDATEM=" & QU & QU
            sCmd = sCmd & " VRAPIDAPIL=" & QU & QU
            sCmd = sCmd & " VRAPIDAEQU=" & QU & QU
            sCmd = sCmd & " VRAPIDATPO=" & QU & QU
            sCmd = sCmd & " VRAPIDANIDPIL=" & QU & QU
            sCmd = sCmd & " VRAPIDANIDEQU=" & QU & QU
        End If
        rsVue.Close()
        rsVue = Nothing

        ' The returned string has no closing ">". The caller ends the CAL tag after it.
        PRF_MOTOR_Datos_ExtraCircuitos = sCmd

    End Function

    ''' <summary>
    ''' Writes the single DG element at the top of the document: the competition id padded to four
    ''' digits (e.g. 37 gives "0037"), description, jornada, competition type, sport, file name, a
    ''' timestamp, unique id and season. TS is the local time as year, month, day, hour, minute and
    ''' second, each zero-padded, e.g. 20240305143007.
    ''' </summary>
    Public Sub PRF_MOTOR_Seccion_Datos_Generales()

        '   Muestra los datos relativos a la competición

        sLinea = "<DG ID=" & QU & String.Format("{0:0000}", Datos_Compe.idCompe) & QU
        sLinea = sLinea & " DES=" & QU & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & QU
        ' The jornada is padded to two digits, e.g. 7 gives "07". It comes from Datos_JOR.idJor,
        ' so PRF_MOTOR_Sacar_datos_Jornada must run first.
        sLinea = sLinea & " JOR=" & QU & String.Format("{0:00}", Datos_JOR.idJor) & QU
        sLinea = sLinea & " TCOM=" & QU & Trim(Datos_Compe.idTipoCompe) & QU
        sLinea = sLinea & " DEP=" & QU & Trim(Datos_Compe.idDeporte) & QU
        'añadido el 25 junio 2009
        sLinea = sLinea & " FN=" & QU & Trim(sFichero_XML) & QU
        ' FN and FG both carry the file name set in PRF_MOTOR_Generar, so this section must be
        ' written after that assignment.
        sLinea = sLinea & " FG=" & QU & Trim(sFichero_XML) & QU
        'fin de añadido 25 junio 2009
        sLinea = sLinea & " TS=" & QU & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) _
                                      & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) _
                                      & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) _
                                      & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) _
                                      & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) _
                                      & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) _
                                      & QU
        sLinea = sLinea & " IDUNICO=" & QU & Trim(Datos_Compe.idCompeUnico) & QU

        sLinea = sLinea & " TEMP=" & QU & Trim(Datos_Compe.Temporada) & QU

        ' The element is written empty and closed on the same line, at one tab of indentation
        ' inside <Previas>.
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub
    ''' <summary>
    ''' Copies the requested jornada from Datos_Param into Datos_JOR for the DG section. It always
    ''' returns 0, so its result carries no error information.
    ''' </summary>
    Public Function PRF_MOTOR_Sacar_datos_Jornada() As Short

        Datos_JOR.idJor = Datos_Param.idJor

        PRF_MOTOR_Sacar_datos_Jornada = 0

    End Function

End Module
