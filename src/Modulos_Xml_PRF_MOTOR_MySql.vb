' Builds a UTF-8 XML preview file for the current competition from MySQL data read through ADODB
' recordsets, then checks its nodes and copies it to the on-line folder. PRF_MOTOR_Preparar_MySql
' must run first: it chooses the history-table prefix from the sport, loads the round number, and
' only then calls the generator. The generator writes the root element and calls the section
' writers in a fixed order. Each section writer queries the database, builds every element as a
' single string and writes it through the shared streamWriter. Many of them call the statistics
' and circuit helpers, which append attributes to that string. Every helper reassigns the
' module-wide sql text, and several writers also reuse the shared sLinea, so a caller must finish
' with either one before it calls a helper.
Imports ADODB

Module Modulos_Xml_PRF_MOTOR_MySql
    ''' <summary>
    ''' Prefix placed in front of every His table name (ClasificacionJugadores,
    ''' ClasificacionEquipos, Resultados, Circuitos, VueltaRapida, GrandesPremios). Only
    ''' PRF_MOTOR_Preparar_MySql sets it, so the history queries depend on that call coming first.
    ''' </summary>
    Public PREFIX_TABLA_HIS As String
    Public Const PREFIX_TABLA_HIS_F1 As String = "His_F1_"
    Public Const PREFIX_TABLA_HIS_MT As String = "His_Mt_"

    ''' <summary>
    ''' Entry point. It returns the code from PRF_MOTOR_Generar (0 on success, negative on failure)
    ''' and leaves the user message in sMensaje. idDeporte 11 selects the His_F1_ tables and
    ''' idDeporte 10 the His_Mt_ tables. Any other value leaves PREFIX_TABLA_HIS as it was. Both the
    ''' prefix and the round must be set before generating, because every section reads them.
    ''' </summary>
    Public Function PRF_MOTOR_Preparar_MySql(ByRef sMensaje As String) As Short
        Select Case Datos_Compe.idDeporte
            Case 11
                PREFIX_TABLA_HIS = PREFIX_TABLA_HIS_F1
            Case 10
                PREFIX_TABLA_HIS = PREFIX_TABLA_HIS_MT
        End Select
        ' Copies the requested round into Datos_JOR, which the DG element later prints as JOR. The
        ' return value is not used.
        PRF_MOTOR_Sacar_datos_Jornada()
        PRF_MOTOR_Preparar_MySql = PRF_MOTOR_Generar(sMensaje)
    End Function

    ''' <summary>
    ''' Writes the whole file, then validates it and publishes it. Result codes: 0 when the file is
    ''' copied, -9999 when the node check returns a message, -2003 when the copy fails, and -3000
    ''' for any other exception (sMensaje then holds ex.ToString).
    ''' </summary>
    Private Function PRF_MOTOR_Generar(ByRef sMensaje As String) As Short
        Dim sDirectorioDestino As String

        PRF_MOTOR_Generar = 0

        ' The file name is TipoXml, an underscore, iCom padded to five digits, and the .Xml
        ' extension. For example, iCom 42 gives <TipoXml>_00042.Xml. The same padded number also
        ' names the storage sub-folder, Directorio_Almacen & "00042\".
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"

        sDirectorioDestino = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' The writer is opened before the Try, so an exception while creating the file reaches the
        ' caller instead of becoming -3000. Passing False overwrites any earlier file with the
        ' same name. This is the module-wide writer that every section writes to.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML, False, System.Text.Encoding.UTF8)

        Try
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<Previas>")

            ' DG must be the first child, and it prints sFichero_XML, so the file name has to be
            ' set above.
            PRF_MOTOR_Seccion_Datos_Generales()

            streamWriter.WriteLine(vbTab & "<Calendario>")
            PRF_MOTOR_Seccion_Calendario()
            streamWriter.WriteLine(vbTab & "</Calendario>")

            streamWriter.WriteLine(vbTab & "<Jugadores>")
            PRF_MOTOR_Seccion_Jugadores()
            streamWriter.WriteLine(vbTab & "</Jugadores>")

            ' Only idDeporte 11 gets an Equipos section; every other sport ends after Jugadores.
            Select Case Datos_Compe.idDeporte
                Case 11
                    streamWriter.WriteLine(vbTab & "<Equipos>")
                    PRF_MOTOR_Seccion_Equipos()
                    streamWriter.WriteLine(vbTab & "</Equipos>")
            End Select

            streamWriter.WriteLine("</Previas>")

            ' The writer is closed before the node check so the checker reads the complete file
            ' from disk. Setting it to Nothing tells the Catch block that it is already closed.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            ' Any non-empty message from Comprobar_Nodos_Xml counts as failure. In that case the
            ' file stays in storage and is never copied to the on-line folder.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML, _
                                           "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
            If sMensaje <> "" Then
                PRF_MOTOR_Generar = -9999
                Exit Function
            End If

            Try
                ' Only a file that passed the check is published, and the on-line copy keeps the
                ' same file name. On success sMensaje becomes the destination notice and the
                ' result stays 0.
                FileCopy(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML,
                         Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)

                sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr _
                           & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML _
                           & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                PRF_MOTOR_Generar = -2003
            End Try

        Catch ex As Exception
            ' Releases the file handle when the failure happened while writing. The partly written
            ' file is left in storage.
            If Not streamWriter Is Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            PRF_MOTOR_Generar = -3000
            sMensaje = ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Writes one CAL element per round of the competition, in Jornada order. Each opening tag
    ''' carries the circuit attributes for the round's idEstadio, with Datos_Compe.Division as the
    ''' category. Its children are that venue's winners from earlier seasons.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Calendario()
        Dim rs As Recordset

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & " ORDER BY Jornada"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        Do While Not rs.EOF
            sLinea = "<CAL ID=""" & Trim(rs.Fields("Jornada").Value) & """"

            sLinea = sLinea & PRF_MOTOR_Datos_Circuitos(rs.Fields("idEstadio").Value, _
                                                        Datos_Compe.Division)

            sLinea = sLinea & ">"

            ' The CAL line must be written before the call below, because that call reuses the
            ' shared sLinea and sql for its own rows and would overwrite the tag.
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            ' Writes nothing when the venue has no GrandesPremios row, which leaves an empty CAL
            ' element.
            PRF_MOTOR_Seccion_Calendario_TEMP(rs.Fields("idEstadio").Value, _
                                              Datos_Compe.Division)

            streamWriter.WriteLine(vbTab & vbTab & "</CAL>")

            rs.MoveNext()
        Loop

        rs.Close()
        rs = Nothing
    End Sub


    ''' <summary>
    ''' Writes one JUG element per row of the competition's season roster, ordered by idJugador;
    ''' rows with idJugador 0 or below are left out. DISTINCT also covers the team columns, so a
    ''' player listed with two teams produces two JUG elements. Each element holds the
    ''' current-season rounds in Temporada and earlier seasons in Historico.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores()
        Dim rs As Recordset
        Dim bSalidaPrevios As Boolean

        sql = "SELECT DISTINCT JUG.idJugador, ncJugador, TEM.idEquipo, nbEquipo, FechaNac, Altura, Peso, JUG.Pais "
        sql = sql & " FROM JugadoresTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = TEM.idJugador"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo  = TEM.idEquipo"
        sql = sql & " WHERE idCompe  = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND JUG.idJugador > 0"

        sql = sql & " ORDER BY idJugador"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        While Not rs.EOF
            ' Writes only the opening JUG tag with career totals. This loop writes the children
            ' and the closing tag.
            PRF_MOTOR_Seccion_Jugadores_JUG(rs)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Temporada>")
            PRF_MOTOR_Seccion_Jugadores_Temporada_Actual(rs.Fields("idJugador").Value)
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Temporada>")

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Historico>")
            PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(rs.Fields("idJugador").Value)
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Historico>")

            streamWriter.WriteLine(vbTab & vbTab & "</JUG>")

            rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing

        Select Case Datos_Compe.idDeporte
            Case 11
                If bSalidaPrevios Then
                    PRF_MOTOR_Seccion_Jugadores_Resto()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Writes one EQU element per team in the competition's season table, sorted by team name.
    ''' PaisCOI and nbEntrenador fall back to empty strings through IFNULL, and only the coach row
    ''' with idTipoEntrenador 1 is joined. The children follow the player layout: current rounds in
    ''' Temporada, then earlier seasons in Historico.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Equipos()
        Dim rs As Recordset

        sql = "SELECT EQU.*"
        sql = sql & ", IFNULL(PaisINT, '') as PaisCOI"
        sql = sql & ", IFNULL(nbEntrenador, '') as nbEntrenador"
        sql = sql & " FROM EquiposTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Equipos       EQU ON EQU.idEquipo  = TEM.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises       PAIS ON PAIS.Pais  = EQU.Pais"
        sql = sql & " LEFT OUTER JOIN Entrenadores  ENT ON ENT.idEntrenador  = EQU.idEntrenador"
        sql = sql & "                                  AND ENT.idTipoEntrenador = 1"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        sql = sql & " ORDER BY nbEquipo"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        While Not rs.EOF
            PRF_MOTOR_Seccion_Equipos_EQU(rs)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Temporada>")
            PRF_MOTOR_Seccion_Equipos_Temporada_Actual(rs.Fields("idEquipo").Value)
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Temporada>")

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Historico>")
            PRF_MOTOR_Seccion_Equipos_Temporada_Anteriores(rs.Fields("idEquipo").Value)
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Historico>")

            streamWriter.WriteLine(vbTab & vbTab & "</EQU>")

            rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Writes the opening EQU tag. It holds the team identity, the career totals from the team
    ''' helper (iTem 0), and the first two players with idPuesto 1, in Dorsal order, as the
    ''' comma-separated JUGNID and JUGNOM values.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Equipos_EQU(ByVal rsEqu As Recordset)
        Dim rs As Recordset
        Dim iC As Short
        Dim sCodigoJug, sNombreJug As String

        sLinea = "<EQU ID=""" & Trim(rsEqu.Fields("idEquipo").Value) & """"
        sLinea = sLinea & " NOM=""" & ANSI_To_UTF8(Trim(rsEqu.Fields("nbEquipo").Value)) & """"
        sLinea = sLinea & " PAI=""" & ANSI_To_UTF8(Trim(rsEqu.Fields("Pais").Value)) & """"
        sLinea = sLinea & " PACOI=""" & ANSI_To_UTF8(Trim(rsEqu.Fields("PaisCOI").Value)) & """"
        sLinea = sLinea & " ENT=""" & ANSI_To_UTF8(Trim(rsEqu.Fields("nbEntrenador").Value)) & """"

        sLinea = sLinea & PRF_MOTOR_Historico_Equipos_General(0, rsEqu.Fields("idEquipo").Value, 0)

        sql = "SELECT TEM.idJugador, IFNULL(ncJugador,'') as ncJugador "
        sql = sql & " FROM JugadoresTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Jugadores  JUG ON JUG.idJugador  = TEM.idJugador"
        sql = sql & " WHERE TEM.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND TEM.idEquipo = " & Trim(rsEqu.Fields("idEquipo").Value)
        sql = sql & "   AND TEM.idPuesto = 1"
        sql = sql & " ORDER BY TEM.Dorsal"

        sCodigoJug = ""
        sNombreJug = ""
        iC = 0

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        ' The attribute quote is left open after the first player and closed after the second. For
        ' example, players 7 and 12 give JUGNID="7, 12". A single player 7 is closed by the Select
        ' below as JUGNID="7, ", and with no players both attributes become ",".
        While Not rs.EOF
            iC = iC + 1
            ' iC reaches 3 on the third row and ends the loop, so at most two players are used.
            ' The Select below then sees 3 and adds nothing, since both quotes are already closed.
            If iC > 2 Then
                Exit While
            End If
            If sCodigoJug = "" Then
                sCodigoJug = " JUGNID=""" & Trim(rs.Fields("idJugador").Value)
                sNombreJug = " JUGNOM=""" & ANSI_To_UTF8(Trim(rs.Fields("ncJugador").Value))
            Else
                sCodigoJug = sCodigoJug & ", " & Trim(rs.Fields("idJugador").Value) & """"
                sNombreJug = sNombreJug & ", " & ANSI_To_UTF8(Trim(rs.Fields("ncJugador").Value)) & """"
            End If
            rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing

        ' Closes the attributes when fewer than two players were found, so the tag stays well
        ' formed.
        Select Case iC
            Case 0
                sCodigoJug = " JUGNID="",""" : sNombreJug = " JUGNOM="","""
            Case 1
                sCodigoJug = sCodigoJug & ", """ : sNombreJug = sNombreJug & ", """
        End Select

        sLinea = sLinea & sCodigoJug & sNombreJug

        sLinea = sLinea & ">"

        streamWriter.WriteLine(vbTab & vbTab & sLinea)
    End Sub

    ''' <summary>
    ''' Builds the opening JUG tag from the recordset's current row; the caller writes the children
    ''' and &lt;/JUG&gt;. Both the roster loop and PRF_MOTOR_Seccion_Jugadores_Resto call it, so
    ''' each row must carry idJugador, ncJugador, idEquipo, FechaNac, Altura, Peso and Pais.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores_JUG(ByVal rsJug As Recordset)

        sLinea = "<JUG ID=""" & Trim(rsJug.Fields("idJugador").Value) & """"
        sLinea = sLinea & " NOM=""" & ANSI_To_UTF8(Trim(rsJug.Fields("ncJugador").Value)) & """"
        sLinea = sLinea & " CE=""" & Trim(rsJug.Fields("idEquipo").Value) & """"
        sLinea = sLinea & " FEC=""" & Trim(rsJug.Fields("FechaNac").Value) & """"
        sLinea = sLinea & " ALT=""" & Trim(rsJug.Fields("Altura").Value) & """"
        sLinea = sLinea & " PES=""" & Trim(rsJug.Fields("Peso").Value) & """"
        sLinea = sLinea & " PAI=""" & ANSI_To_UTF8(Trim(rsJug.Fields("Pais").Value)) & """"
        ' PACOI is the Get_PaisCOI lookup of the same trimmed Pais text.
        sLinea = sLinea & " PACOI=""" & ANSI_To_UTF8(Get_PaisCOI(Trim(rsJug.Fields("Pais").Value))) & """"

        ' iTem 0 asks for career totals: all earlier His seasons plus the current competition. The
        ' empty name and zero Modalidad are not used in that mode.
        sLinea = sLinea & PRF_MOTOR_Historico_Jugadores_General(0, rsJug.Fields("idJugador").Value, 0, "", 0)

        sLinea = sLinea & ">"

        streamWriter.WriteLine(vbTab & vbTab & sLinea)
    End Sub

    ''' <summary>
    ''' Writes one JOR element per round in which the player has an idClf 1, idPruebaUnico 1 row.
    ''' PTO is that row's Puesto. PAR comes from the same round's idPruebaUnico 5 row, and GRAL from
    ''' the idClf 99, idPruebaUnico 101 row. IFNULL turns a missing joined row into an empty
    ''' attribute. The local sLinea leaves the module-wide one untouched.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores_Temporada_Actual(ByVal iJug As Integer)
        Dim sLinea As String, rs As Recordset

        sql = "SELECT CLF.Jornada"
        sql = sql & ", CLF.Puesto as PuestoCarrera"
        sql = sql & ", IFNULL(CLF5.Puesto, '') as PuestoParrilla"
        sql = sql & ", IFNULL(CLFG.Puesto, '') as PuestoGeneral"
        sql = sql & ", nbEquipo"
        sql = sql & " FROM ClasificacionPruebas CLF"
        sql = sql & " LEFT OUTER JOIN Equipos              EQU  ON EQU.idEquipo = CLF.idEquipo"
        sql = sql & " LEFT OUTER JOIN ClasificacionPruebas CLF5 ON CLF5.idCompe = CLF.idCompe"
        sql = sql & "                                          AND CLF5.idClf   = 1"
        sql = sql & "                                          AND CLF5.Jornada = CLF.Jornada"
        sql = sql & "                                          AND CLF5.idJugador = CLF.idJugador"
        sql = sql & "                                          AND CLF5.idPruebaUnico = 5"
        sql = sql & " LEFT OUTER JOIN ClasificacionPruebas CLFG ON CLFG.idCompe = CLF.idCompe"
        sql = sql & "                                          AND CLFG.idClf   = 99"
        sql = sql & "                                          AND CLFG.Jornada = CLF.Jornada"
        sql = sql & "                                          AND CLFG.idJugador = CLF.idJugador"
        sql = sql & "                                          AND CLFG.idPruebaUnico = 101"
        sql = sql & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CLF.idClf   = 1"
        sql = sql & "   AND CLF.idJugador = " & Trim(iJug)
        sql = sql & "   AND CLF.idPruebaUnico = 1"
        sql = sql & " ORDER BY Jornada"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        Do While Not rs.EOF
            sLinea = "<JOR ID=""" & Trim(rs.Fields("Jornada").Value) & """"
            sLinea = sLinea & " PTO=""" & Trim(rs.Fields("PuestoCarrera").Value) & """"
            sLinea = sLinea & " EQU=""" & ANSI_To_UTF8(Trim(rs.Fields("nbEquipo").Value)) & """"
            sLinea = sLinea & " PAR=""" & Trim(rs.Fields("PuestoParrilla").Value) & """"
            sLinea = sLinea & " GRAL=""" & Trim(rs.Fields("PuestoGeneral").Value) & """"
            sLinea = sLinea & "></JOR>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)

            rs.MoveNext()
        Loop

        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Writes one TEM element per earlier season in the His player classification, newest first and
    ''' by Orden within a season. Each element also gets that season's totals for the team on the
    ''' row.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(ByVal iJug As Integer)
        Dim iMod As Short, rs As Recordset
        Dim sLinea As String

        sql = "SELECT * FROM  " & PREFIX_TABLA_HIS & "ClasificacionJugadores"
        sql = sql & " WHERE NidJugador = " & Trim(iJug)
        sql = sql & "   AND Temporada < " & Trim(Datos_Compe.Temporada)
        sql = sql & " ORDER BY Temporada DESC, Orden"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        Do While Not rs.EOF
            sLinea = "<TEM ID=""" & Trim(rs.Fields("Temporada").Value) & """"

            ' Positions above 80 print as a dash. For example, Puesto 81 gives PTO="-", while 80
            ' prints as 80.
            If rs.Fields("Puesto").Value > 80 Then
                sLinea = sLinea & " PTO=""-"""
            Else
                sLinea = sLinea & " PTO=""" & Trim(rs.Fields("Puesto").Value) & """"
            End If
            sLinea = sLinea & " EQU=""" & UCase(ANSI_To_UTF8(Trim(rs.Fields("Equipo").Value))) & """"

            ' For idDeporte 10 the season's Modalidad filters the per-season totals and is also
            ' printed as MOD. idDeporte 11 passes 0, which the helper treats as no Modalidad
            ' filter.
            Select Case Datos_Compe.idDeporte
                Case 10
                    iMod = rs.Fields("Modalidad").Value
                Case 11
                    iMod = 0
            End Select

            ' Both NidEquipo and the team name are passed; the helper matches on the name only
            ' when NidEquipo is 0.
            sLinea = sLinea & PRF_MOTOR_Historico_Jugadores_General(rs.Fields("Temporada").Value, _
                                                            iJug, _
                                                            rs.Fields("NidEquipo").Value, _
                                                            rs.Fields("Equipo").Value, iMod)

            Select Case Datos_Compe.idDeporte
                Case 10
                    sLinea = sLinea & " MOD=""" & Trim(rs.Fields("Modalidad").Value) & """"
            End Select

            sLinea = sLinea & " IDEQU=""" & Trim(rs.Fields("NidEquipo").Value) & """"
            sLinea = sLinea & "></TEM>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)

            rs.MoveNext()
        Loop

        rs.Close()
        rs = Nothing

    End Sub

    ''' <summary>
    ''' Writes one JOR element per round of the competition for the team. Rows come ordered by
    ''' Jornada and then by race position, and consecutive rows of one round are merged into
    ''' numbered attributes PTO1/PAR1, PTO2/PAR2 and so on. GRAL comes from the first row of the
    ''' round, which is the team's idPruebaUnico 104 row under idClf 99.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Equipos_Temporada_Actual(ByVal iEqu As Integer)
        Dim rs As Recordset
        Dim sLinea As String, iJor As Short, ipto As Short

        sql = "SELECT CLF.Jornada"
        sql = sql & ", CLF.Puesto as PuestoCarrera"
        sql = sql & ", IFNULL(CLF5.Puesto, '') as PuestoParrilla"
        sql = sql & ", IFNULL(CLFG.Puesto, '') as PuestoGeneral"
        sql = sql & ", ncJugador"
        sql = sql & " FROM ClasificacionPruebas CLF"
        sql = sql & " LEFT OUTER JOIN Jugadores              JUG  ON JUG.idJugador = CLF.idJugador"
        sql = sql & " LEFT OUTER JOIN ClasificacionPruebas CLF5 ON CLF5.idCompe = CLF.idCompe"
        sql = sql & "                                          AND CLF5.idClf   = 1"
        sql = sql & "                                          AND CLF5.Jornada = CLF.Jornada"
        sql = sql & "                                          AND CLF5.idJugador = CLF.idJugador"
        sql = sql & "                                          AND CLF5.idPruebaUnico = 5"
        sql = sql & " LEFT OUTER JOIN ClasificacionPruebas CLFG ON CLFG.idCompe = CLF.idCompe"
        sql = sql & "                                          AND CLFG.idClf   = 99"
        sql = sql & "                                          AND CLFG.Jornada = CLF.Jornada"
        sql = sql & "                                          AND CLFG.idEquipo = CLF.idEquipo"
        sql = sql & "                                          AND CLFG.idPruebaUnico = 104"
        sql = sql & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CLF.idClf   = 1"
        sql = sql & "   AND CLF.idEquipo = " & Trim(iEqu)
        sql = sql & "   AND CLF.idPruebaUnico = 1"
        sql = sql & " ORDER BY 1, 2"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iJor = 0
        sLinea = ""

        Do While Not rs.EOF

            ' A change of Jornada closes the previous element. iJor 0 means nothing is pending
            ' yet, which holds only before the first row.
            If iJor <> rs.Fields("Jornada").Value Then
                If iJor <> 0 Then
                    ' Pads the first two slots so every JOR has at least PTO1/PAR1 and PTO2/PAR2.
                    ' For example, round 3 with one entry finishing 5th gives PTO1="5" PAR1="…"
                    ' PTO2="" PAR2="".
                    If InStr(sLinea, "PTO1") = 0 Then sLinea = sLinea & " PTO1="""" PAR1="""""
                    If InStr(sLinea, "PTO2") = 0 Then sLinea = sLinea & " PTO2="""" PAR2="""""
                    sLinea = sLinea & "></JOR>"
                    streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)
                End If
                sLinea = "<JOR ID=""" & Trim(rs.Fields("Jornada").Value) & """"
                sLinea = sLinea & " GRAL=""" & Trim(rs.Fields("PuestoGeneral").Value) & """"
                ipto = 0
            End If
            ipto = ipto + 1

            sLinea = sLinea & " PTO" & Trim(CStr(ipto)) & "=""" & Trim(rs.Fields("PuestoCarrera").Value) & """"
            sLinea = sLinea & " PAR" & Trim(CStr(ipto)) & "=""" & Trim(rs.Fields("PuestoParrilla").Value) & """"
            iJor = rs.Fields("Jornada").Value

            rs.MoveNext()
        Loop
        ' Flushes the last round, which no change of Jornada closes. An empty sLinea means the
        ' team had no rows, and nothing is written.
        If Trim(sLinea) <> "" Then
            If InStr(sLinea, "PTO1") = 0 Then sLinea = sLinea & " PTO1="""" PAR1="""""
            If InStr(sLinea, "PTO2") = 0 Then sLinea = sLinea & " PTO2="""" PAR2="""""
            sLinea = sLinea & "></JOR>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)
        End If


        rs.Close()
        rs = Nothing

    End Sub

    ''' <summary>
    ''' Writes one TEM element per earlier season of the team in the His team classification, newest
    ''' first. Each element also gets that season's totals from the team helper.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Equipos_Temporada_Anteriores(ByVal iEqu As Object)
        Dim iMod As Short, rs As Recordset
        Dim sLinea As String

        sql = "SELECT * FROM  " & PREFIX_TABLA_HIS & "ClasificacionEquipos"
        sql = sql & " WHERE NidEquipo = " & Trim(iEqu)
        sql = sql & "   AND Temporada < " & Trim(Datos_Compe.Temporada)
        sql = sql & " ORDER BY Temporada DESC"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        Do While Not rs.EOF
            sLinea = "<TEM ID=""" & Trim(rs.Fields("Temporada").Value) & """"
            sLinea = sLinea & " PTO=""" & Trim(rs.Fields("Puesto").Value) & """"

            ' idDeporte 10 filters the totals by the season's Modalidad; idDeporte 11 uses 0,
            ' which means no filter.
            Select Case Datos_Compe.idDeporte
                Case 10
                    iMod = rs.Fields("Modalidad").Value
                Case 11
                    iMod = 0
            End Select

            sLinea = sLinea & PRF_MOTOR_Historico_Equipos_General(rs.Fields("Temporada").Value, _
                                                                  iEqu, iMod)

            sLinea = sLinea & "></TEM>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)

            rs.MoveNext()
        Loop

        rs.Close()
        rs = Nothing

    End Sub

    ''' <summary>
    ''' Writes JUG elements for players who meet all of these conditions: they belong to the sport,
    ''' their idDemarcacion equals the competition Division, their idEquipo is not 9999, and they
    ''' have no ClasificacionPruebas row in this competition. The team comes from Jugadores.idEquipo
    ''' rather than from a season roster. Their Temporada element is empty, and only Historico is
    ''' filled.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores_Resto()
        Dim rs As Recordset

        sql = "SELECT idJugador, ncJugador, EQU.idEquipo, EQU.nbEquipo, FechaNac, Altura, Peso, JUG.Pais "
        sql = sql & " FROM Jugadores JUG"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " WHERE JUG.idDeporte = " & Trim(Datos_Compe.idDeporte)
        sql = sql & "   AND JUG.idDemarcacion = " & Trim(Datos_Compe.Division)
        sql = sql & "   AND JUG.idEquipo <> 9999"
        sql = sql & "   AND idJugador NOT IN (SELECT idJugador FROM ClasificacionPruebas WHERE idCompe = " & Trim(Datos_Compe.idCompe) & ")"

        sql = sql & " ORDER BY idJugador"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        While Not rs.EOF
            PRF_MOTOR_Seccion_Jugadores_JUG(rs)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Temporada>")
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Temporada>")
            streamWriter.WriteLine(vbTab & vbTab & vbTab & "<Historico>")

            PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(rs.Fields("idJugador").Value)

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Historico>")
            streamWriter.WriteLine(vbTab & vbTab & "</JUG>")

            rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing

    End Sub


    ''' <summary>
    ''' Returns attribute text with a player's totals. iTem 0 means career totals: His rows from
    ''' seasons before the current one plus the current competition's ClasificacionPruebas rows,
    ''' with NCAM added. A non-zero iTem restricts the His rows to that season, to NidEquipo iEqu
    ''' (or to the team name sEqu when iEqu is 0), and to Modalidad iMod when it is non-zero. In
    ''' that mode no current-competition rows are added, because iFinal keeps its default of 0.
    ''' </summary>
    Private Function PRF_MOTOR_Historico_Jugadores_General(ByVal iTem As Long, ByVal iJug As Long, ByVal iEqu As Long,
                                                           ByVal sEqu As String, ByVal iMod As Integer) As String
        Dim rs As Recordset, iC As Int64, iFinal As Int64, s As String = ""

        ' NCAM counts the Puesto 1 rows in the His player classification across every season, with
        ' no season bound. A missing or null count prints as 0.
        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "ClasificacionJugadores"
            sql = sql & " WHERE NidJugador = " & Trim(iJug)
            sql = sql & "   AND Puesto = 1"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then
                    s = s & " NCAM=""" & Trim(rs.Fields(0).Value) & """"
                Else
                    s = s & " NCAM=""0"""
                End If
            Else
                s = s & " NCAM=""0"""
            End If

            rs.Close()
            rs = Nothing
        End If

        ' NVIC counts race results with Puesto 1 in the His result table.
        sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "Resultados"
        sql = sql & " WHERE NidJugador = " & Trim(iJug)
        If iTem <> 0 Then
            sql = sql & " AND Temporada = " & Trim(iTem)
            If iEqu <> 0 Then
                sql = sql & " AND NidEquipo = " & Trim(iEqu)
            Else
                sql = sql & " AND Equipo = """ & Texto_Sql(Trim(sEqu)) & """"
            End If
            If iMod <> 0 Then
                sql = sql & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        sql = sql & "   AND Puesto = 1"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iC = 0
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields(0).Value) Then iC = rs.Fields(0).Value
        End If
        rs.Close()
        rs = Nothing

        If iTem = 0 Then
            ' Adds this competition's idPruebaUnico 1 first places. For example, 12 earlier wins
            ' and 2 this season give NVIC="14".
            sql = "SELECT COUNT(*) FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf   = 1"
            sql = sql & "   AND idJugador = " & Trim(iJug)
            sql = sql & "   AND idPruebaUnico = 1"
            sql = sql & "   AND Puesto = 1"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            iFinal = 0
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then iFinal = rs.Fields(0).Value
            End If
            rs.Close()
            rs = Nothing
        End If

        iC = iC + iFinal
        s = s & " NVIC=""" & Trim(iC) & """"


        sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "Resultados"
        sql = sql & " WHERE NidJugador = " & Trim(iJug)
        If iTem <> 0 Then
            sql = sql & " AND Temporada = " & Trim(iTem)

            If iEqu <> 0 Then
                sql = sql & " AND NidEquipo = " & Trim(iEqu)
            Else
                sql = sql & " AND Equipo = """ & Texto_Sql(Trim(sEqu)) & """"
            End If
            If iMod <> 0 Then
                sql = sql & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        ' NPOD counts finishes with Puesto below 4, built the same way as NVIC from His results
        ' plus this competition.
        sql = sql & "   AND Puesto < 4"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iC = 0
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields(0).Value) Then iC = rs.Fields(0).Value
        End If
        rs.Close()
        rs = Nothing

        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf   = 1"
            sql = sql & "   AND idJugador = " & Trim(iJug)
            sql = sql & "   AND idPruebaUnico = 1"
            sql = sql & "   AND Puesto < 4"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            iFinal = 0
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then iFinal = rs.Fields(0).Value
            End If
            rs.Close()
            rs = Nothing
        End If

        iC = iC + iFinal
        s = s & " NPOD=""" & Trim(iC) & """"

        ' NPOL depends on the sport. For idDeporte 10, a single season reads the Poles column of
        ' the first matching classification row, and a career sums Poles over earlier seasons. For
        ' idDeporte 11 it counts Resultados rows with PtoParrilla 1, and a single season filters
        ' on NidEquipo only, with no name fallback and no Modalidad filter.
        Select Case Datos_Compe.idDeporte
            Case 10
                If iTem <> 0 Then
                    sql = "SELECT Poles FROM " & PREFIX_TABLA_HIS & "ClasificacionJugadores"
                    sql = sql & " WHERE NidJugador = " & Trim(iJug)
                    sql = sql & " AND Temporada = " & Trim(iTem)
                    If iEqu <> 0 Then
                        sql = sql & " AND NidEquipo = " & Trim(iEqu)
                    Else
                        sql = sql & " AND Equipo = """ & Texto_Sql(Trim(sEqu)) & """"
                    End If
                Else
                    sql = "SELECT SUM(Poles) FROM " & PREFIX_TABLA_HIS & "ClasificacionJugadores"
                    sql = sql & " WHERE NidJugador = " & Trim(iJug)
                    sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
                End If

            Case 11
                sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "Resultados"
                sql = sql & " WHERE NidJugador = " & Trim(iJug)
                If iTem <> 0 Then
                    sql = sql & " AND Temporada = " & Trim(iTem)
                    sql = sql & " AND NidEquipo = " & Trim(iEqu)
                Else
                    sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
                End If
                sql = sql & "   AND PtoParrilla = 1"
        End Select

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iC = 0
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields(0).Value) Then iC = rs.Fields(0).Value
        End If
        rs.Close()
        rs = Nothing

        ' Adds this competition's idPruebaUnico 5 rows with Puesto 1 to the NPOL count.
        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf   = 1"
            sql = sql & "   AND idJugador = " & Trim(iJug)
            sql = sql & "   AND idPruebaUnico = 5"
            sql = sql & "   AND Puesto = 1"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            iFinal = 0
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then iFinal = rs.Fields(0).Value
            End If
            rs.Close()
            rs = Nothing
        End If

        iC = iC + iFinal
        s = s & " NPOL=""" & Trim(iC) & """"

        ' NPUN starts from the summed His Puntos, with the same season, team and Modalidad filters
        ' as NVIC.
        sql = "SELECT SUM(Puntos) FROM " & PREFIX_TABLA_HIS & "ClasificacionJugadores"
        sql = sql & " WHERE NidJugador = " & Trim(iJug)
        If iTem <> 0 Then
            sql = sql & " AND Temporada = " & Trim(iTem)

            If iEqu <> 0 Then
                sql = sql & " AND NidEquipo = " & Trim(iEqu)
            Else
                sql = sql & " AND Equipo = """ & Texto_Sql(Trim(sEqu)) & """"
            End If
            If iMod <> 0 Then
                sql = sql & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iC = 0
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields(0).Value) Then iC = rs.Fields(0).Value
        End If
        rs.Close()
        rs = Nothing

        If iTem = 0 Then
            ' Takes the Puntos of the highest Jornada for idClf 99, idPruebaUnico 101 rather than
            ' summing rows, so that single value is added once.
            sql = "SELECT Puntos FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf   = 99"
            sql = sql & "   AND idJugador = " & Trim(iJug)
            sql = sql & "   AND idPruebaUnico = 101"
            sql = sql & " ORDER BY Jornada DESC"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            iFinal = 0
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then iFinal = rs.Fields(0).Value
            End If
            rs.Close()
            rs = Nothing
        End If

        iC = iC + iFinal
        ' Prints the total divided by 10, with no decimals when it divides evenly and one decimal
        ' otherwise. For example, 250 gives 25 and 253 gives 25.3, written with the current
        ' culture's decimal separator.
        If iC Mod 10 = 0 Then
            s = s & " NPUN=""" & Trim(CStr(iC \ 10)) & """"
        Else
            s = s & " NPUN=""" & Format((iC / 10), "0.0") & """"
        End If

        ' NGP counts the His result rows except those with Puesto 99999, plus every idPruebaUnico
        ' 1 row of the current competition, whatever the position.
        sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "Resultados"
        sql = sql & " WHERE NidJugador = " & Trim(iJug)
        sql = sql & "   AND Puesto <> 99999"
        If iTem <> 0 Then
            sql = sql & " AND Temporada = " & Trim(iTem)
            If iEqu <> 0 Then
                sql = sql & " AND NidEquipo = " & Trim(iEqu)
            Else
                sql = sql & " AND Equipo = """ & Texto_Sql(Trim(sEqu)) & """"
            End If
            If iMod <> 0 Then
                sql = sql & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iC = 0
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields(0).Value) Then iC = rs.Fields(0).Value
        End If
        rs.Close()
        rs = Nothing

        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf   = 1"
            sql = sql & "   AND idJugador = " & Trim(iJug)
            sql = sql & "   AND idPruebaUnico = 1"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            iFinal = 0
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then iFinal = rs.Fields(0).Value
            End If
            rs.Close()
            rs = Nothing
        End If

        iC = iC + iFinal
        s = s & " NGP=""" & Trim(iC) & """"

        PRF_MOTOR_Historico_Jugadores_General = s
    End Function

    ''' <summary>
    ''' Team version of the totals, returned as attribute text. iTem 0 gives career values,
    ''' including NCAM and NCAMPIL, built from earlier His seasons plus the current competition. A
    ''' non-zero iTem limits His rows to that season and, for NVIC and NPOD, to Modalidad iMod when
    ''' it is non-zero. The counts are held in Short, and iFinal stays 0 when iTem is non-zero.
    ''' </summary>
    Private Function PRF_MOTOR_Historico_Equipos_General(ByVal iTem As Long, ByVal iEqu As Long, ByVal iMod As Integer) As String
        Dim rs As Recordset, iC As Short, iFinal As Short
        Dim s As String = ""

        ' NCAM counts the Puesto 1 rows of the His team classification for this NidEquipo across
        ' all seasons. A missing or null count prints as 0.
        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "ClasificacionEquipos"
            sql = sql & " WHERE NidEquipo = " & Trim(iEqu)
            sql = sql & "   AND Puesto = 1"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then
                    s = s & " NCAM=""" & Trim(rs.Fields(0).Value) & """"
                Else
                    s = s & " NCAM=""0"""
                End If
            Else
                s = s & " NCAM=""0"""
            End If

            rs.Close()
            rs = Nothing

        End If

        ' NCAMPIL counts the Puesto 1 rows of the His player classification recorded under this
        ' team.
        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "ClasificacionJugadores"
            sql = sql & " WHERE NidEquipo = " & Trim(iEqu)
            sql = sql & "   AND Puesto = 1"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then
                    s = s & " NCAMPIL=""" & Trim(rs.Fields(0).Value) & """"
                Else
                    s = s & " NCAMPIL=""0"""
                End If
            Else
                s = s & " NCAMPIL=""0"""
            End If

            rs.Close()
            rs = Nothing
        End If

        sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "Resultados"
        sql = sql & " WHERE NidEquipo = " & Trim(iEqu)
        If iTem <> 0 Then
            sql = sql & " AND Temporada = " & Trim(iTem)
            If iMod <> 0 Then
                sql = sql & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        sql = sql & "   AND Puesto = 1"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iC = 0
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields(0).Value) Then iC = rs.Fields(0).Value
        End If
        rs.Close()
        rs = Nothing

        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM ClasificacionAut"
            sql = sql & " WHERE NidEquipo = " & Trim(iEqu)
            sql = sql & "   AND Prueba = -1"
            sql = sql & "   AND Puesto = 1"

            ' Adds this competition's idPruebaUnico 1 first places by any of the team's entries,
            ' matched on idEquipo.
            sql = "SELECT COUNT(*) FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf   = 1"
            sql = sql & "   AND idEquipo = " & Trim(iEqu)
            sql = sql & "   AND idPruebaUnico = 1"
            sql = sql & "   AND Puesto = 1"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            iFinal = 0
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then iFinal = rs.Fields(0).Value
            End If
            rs.Close()
            rs = Nothing
        End If

        iC = iC + iFinal
        s = s & " NVIC=""" & Trim(CStr(iC)) & """"

        ' NPOD counts team results with Puesto below 4, plus this competition's podium rows below.
        sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "Resultados"
        sql = sql & " WHERE NidEquipo = " & Trim(iEqu)
        If iTem <> 0 Then
            sql = sql & " AND Temporada = " & Trim(iTem)
            If iMod <> 0 Then
                sql = sql & " AND Modalidad = " & Trim(iMod)
            End If
        Else
            sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        sql = sql & "   AND Puesto < 4"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iC = 0
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields(0).Value) Then iC = rs.Fields(0).Value
        End If
        rs.Close()
        rs = Nothing

        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf   = 1"
            sql = sql & "   AND idEquipo = " & Trim(iEqu)
            sql = sql & "   AND idPruebaUnico = 1"
            sql = sql & "   AND Puesto < 4"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            iFinal = 0
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then iFinal = rs.Fields(0).Value
            End If
            rs.Close()
            rs = Nothing
        End If

        iC = iC + iFinal
        s = s & " NPOD=""" & Trim(CStr(iC)) & """"


        ' NPOL counts His rows with PtoParrilla 1. Unlike NVIC and NPOD, no Modalidad filter
        ' applies even for a single season.
        sql = "SELECT COUNT(*) FROM " & PREFIX_TABLA_HIS & "Resultados"
        sql = sql & " WHERE NidEquipo = " & Trim(iEqu)
        If iTem <> 0 Then
            sql = sql & " AND Temporada = " & Trim(iTem)
        Else
            sql = sql & " AND Temporada < " & Trim(Datos_Compe.Temporada)
        End If
        sql = sql & "   AND PtoParrilla = 1"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        iC = 0
        If Not rs.EOF Then
            If Not IsDBNull(rs.Fields(0).Value) Then iC = rs.Fields(0).Value
        End If
        rs.Close()
        rs = Nothing

        If iTem = 0 Then
            sql = "SELECT COUNT(*) FROM ClasificacionAut"
            sql = sql & " WHERE NidEquipo = " & Trim(iEqu)
            sql = sql & "   AND Prueba = -5"
            sql = sql & "   AND Puesto = 1"

            ' Adds this competition's idPruebaUnico 5 rows with Puesto 1 for the team.
            sql = "SELECT COUNT(*) FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf   = 1"
            sql = sql & "   AND idEquipo = " & Trim(iEqu)
            sql = sql & "   AND idPruebaUnico = 5"
            sql = sql & "   AND Puesto = 1"

            rs = New Recordset
            rs.Open(sql, bdMySQL)

            iFinal = 0
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields(0).Value) Then iFinal = rs.Fields(0).Value
            End If
            rs.Close()
            rs = Nothing
        End If

        iC = iC + iFinal
        s = s & " NPOL=""" & Trim(CStr(iC)) & """"

        PRF_MOTOR_Historico_Equipos_General = s
    End Function

    ''' <summary>
    ''' Writes past-winner TEM rows under a CAL element. The venue is mapped to the NidGP of the
    ''' first GrandesPremios row with that NidEstadioGS, and if no such row exists the method writes
    ''' nothing. For each earlier season's winner of that NidGP, newest first, it adds the pole
    ''' holder (P-suffixed attributes) and the fast-lap holder (VR-suffixed attributes) for the same
    ''' season.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Calendario_TEMP(ByVal iEstadio As Long, ByVal iCat As Integer)
        Dim rs As Recordset, rs_B As Recordset, rs_C As Recordset
        Dim iC As Short
        Dim iNidGp As Integer

        iNidGp = -1
        sql = "SELECT * FROM " & PREFIX_TABLA_HIS & "GrandesPremios"
        sql = sql & " WHERE NidEstadioGS = " & Trim(iEstadio)

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        If Not rs.EOF Then
            iNidGp = rs.Fields("NidGP").Value
        End If
        rs.Close()
        rs = Nothing

        If iNidGp = -1 Then Exit Sub

        sql = "SELECT * FROM " & PREFIX_TABLA_HIS & "Resultados"
        sql = sql & " WHERE NidGP = " & Trim(iNidGp)
        sql = sql & "   AND Puesto = 1"
        sql = sql & "   AND Temporada < " & Trim(Datos_Compe.Temporada)
        ' For idDeporte 10 only the category passed in iCat counts, matched on Modalidad;
        ' idDeporte 11 takes every row.
        Select Case Datos_Compe.idDeporte
            Case 10
                sql = sql & "   AND Modalidad = " & Trim(iCat)
        End Select

        sql = sql & " ORDER BY Temporada DESC"

        rs_B = New Recordset
        rs_B.Open(sql, bdMySQL)

        iC = 0

        Do While Not rs_B.EOF
            sLinea = "<TEM ID=""" & Trim(rs_B.Fields("Temporada").Value) & """"

            sLinea = sLinea & " JUG=""" & ANSI_To_UTF8(Trim(rs_B.Fields("Jugador").Value)) & """"
            sLinea = sLinea & " EQU=""" & ANSI_To_UTF8(UCase(Trim(rs_B.Fields("Equipo").Value))) & """"

            ' A null Pais empties both PAIS and PACOI, so Get_PaisCOI is not called in that case.
            If Not IsDBNull(rs_B.Fields("Pais").Value) Then
                sLinea = sLinea & " PAIS=""" & ANSI_To_UTF8(Trim(rs_B.Fields("Pais").Value)) & """"
                sLinea = sLinea & " PACOI=""" & ANSI_To_UTF8(Get_PaisCOI(Trim(rs_B.Fields("Pais").Value))) & """"
            Else
                sLinea = sLinea & " PAIS="""""
                sLinea = sLinea & " PACOI="""""
            End If

            sLinea = sLinea & " IDJUG=""" & Trim(rs_B.Fields("NidJugador").Value) & """"
            sLinea = sLinea & " IDEQU=""" & Trim(rs_B.Fields("NidEquipo").Value) & """"


            ' The pole row has the same NidGP and season with PtoParrilla 1, and only its first
            ' row is read.
            sql = "SELECT * FROM " & PREFIX_TABLA_HIS & "Resultados"
            sql = sql & " WHERE NidGP = " & Trim(rs_B.Fields("NidGp").Value)
            sql = sql & "   AND Temporada = " & Trim(rs_B.Fields("temporada").Value)
            sql = sql & "   AND PtoParrilla = 1"
            Select Case Datos_Compe.idDeporte
                Case 10
                    sql = sql & "   AND Modalidad = " & Trim(iCat)
            End Select

            rs_C = New Recordset
            rs_C.Open(sql, bdMySQL)

            ' Writing empty attributes when no row is found keeps the same attribute set on every
            ' TEM element.
            If rs_C.EOF Then
                sLinea = sLinea & " JUGP="""""
                sLinea = sLinea & " EQUP="""""
                sLinea = sLinea & " PAISP="""""
                sLinea = sLinea & " PACOIP="""""
                sLinea = sLinea & " IDJUGP="""""
                sLinea = sLinea & " IDEQUP="""""
            Else
                sLinea = sLinea & " JUGP=""" & ANSI_To_UTF8(Trim(rs_C.Fields("Jugador").Value)) & """"
                sLinea = sLinea & " EQUP=""" & ANSI_To_UTF8(UCase(Trim(rs_C.Fields("Equipo").Value))) & """"
                If Not IsDBNull(rs_C.Fields("Pais").Value) Then
                    sLinea = sLinea & " PAISP=""" & ANSI_To_UTF8(Trim(rs_C.Fields("Pais").Value)) & """"
                    sLinea = sLinea & " PACOIP=""" & ANSI_To_UTF8(Get_PaisCOI(Trim(rs_C.Fields("Pais").Value))) & """"
                Else
                    sLinea = sLinea & " PAISP="""""
                    sLinea = sLinea & " PACOIP="""""
                End If

                sLinea = sLinea & " IDJUGP=""" & Trim(rs_C.Fields("NidJugador").Value) & """"
                sLinea = sLinea & " IDEQUP=""" & Trim(rs_C.Fields("NidEquipo").Value) & """"
            End If

            rs_C.Close()
            rs_C = Nothing

            ' The fast lap is matched on the circuit id (iEstadio), the season and Tipo 1, not on
            ' NidGP.
            sql = "SELECT * FROM " & PREFIX_TABLA_HIS & "VueltaRapida"
            sql = sql & " WHERE NidCircuito = " & Trim(iEstadio)
            sql = sql & "   AND Temporada = " & Trim(rs_B.Fields("Temporada").Value)
            sql = sql & "   AND Tipo = 1"
            Select Case Datos_Compe.idDeporte
                Case 10
                    sql = sql & "   AND Modalidad = " & Trim(iCat)
            End Select

            rs_C = New Recordset
            rs_C.Open(sql, bdMySQL)

            If rs_C.EOF Then
                sLinea = sLinea & " JUGVR="""""
                sLinea = sLinea & " EQUVR="""""
                sLinea = sLinea & " PAISVR="""""
                sLinea = sLinea & " PACOIVR="""""
                sLinea = sLinea & " RECORDTPO="""""
                sLinea = sLinea & " IDJUGVR="""""
                sLinea = sLinea & " IDEQUVR="""""
            Else
                sLinea = sLinea & " JUGVR=""" & ANSI_To_UTF8(Trim(rs_C.Fields("Jugador").Value)) & """"
                sLinea = sLinea & " EQUVR=""" & ANSI_To_UTF8(UCase(Trim(rs_C.Fields("Equipo").Value))) & """"
                sLinea = sLinea & " PAISVR=""" & ANSI_To_UTF8(UCase(Trim(rs_C.Fields("Pais").Value))) & """"
                sLinea = sLinea & " PACOIVR=""" & ANSI_To_UTF8(Get_PaisCOI(Trim(rs_C.Fields("Pais").Value))) & """"

                sLinea = sLinea & " RECORDTPO=""" & ANSI_To_UTF8(UCase(Trim(rs_C.Fields("Tiempo").Value))) & """"

                sLinea = sLinea & " IDJUGVR=""" & Trim(rs_C.Fields("NidJugador").Value) & """"
                sLinea = sLinea & " IDEQUVR=""" & Trim(rs_C.Fields("NidEquipo").Value) & """"
            End If

            rs_C.Close()
            rs_C = Nothing

            sLinea = sLinea & "></TEM>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

            iC = iC + 1
            ' Stops after 999 rows; the count is checked before MoveNext.
            If iC = 999 Then Exit Do

            rs_B.MoveNext()

        Loop

        rs_B.Close()
        rs_B = Nothing

    End Sub

    ''' <summary>
    ''' Returns the circuit attributes for a CAL tag from the first His Circuitos row with this
    ''' Nid_Estadio. The ExtraCircuitos records are always appended after them. With no circuit row,
    ''' only the extra attributes are returned.
    ''' </summary>
    Private Function PRF_MOTOR_Datos_Circuitos(ByVal iEstadio As Long, ByVal iCat As Integer) As String
        Dim rs As Recordset, s As String

        sql = "SELECT * FROM " & PREFIX_TABLA_HIS & "Circuitos"
        sql = sql & " WHERE Nid_Estadio = " & Trim(iEstadio)

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        s = ""

        If Not rs.EOF Then
            s = s & " CIU=""" & ANSI_To_UTF8(Trim(rs.Fields("Ciudad").Value)) & """"
            s = s & " CAP=""" & Trim(rs.Fields("Capacidad").Value) & """"
            s = s & " CUR=""" & Trim(rs.Fields("Curvas").Value) & """"
            s = s & " CURD=""" & Trim(rs.Fields("CurvasDcha").Value) & """"
            s = s & " CURI=""" & Trim(rs.Fields("CurvasIzda").Value) & """"
            s = s & " DIR=""" & Trim(rs.Fields("Direccion").Value) & """"
            s = s & " LON=""" & Trim(rs.Fields("Longitud").Value) & """"

            ' A null Vueltas or VelocidadMax prints as an empty attribute.
            If IsDBNull(rs.Fields("Vueltas").Value) Then
                s = s & " VUE="""""
            Else
                s = s & " VUE=""" & Trim(rs.Fields("Vueltas").Value) & """"
            End If
            If IsDBNull(rs.Fields("VelocidadMax").Value) Then
                s = s & " VEL="""""
            Else
                s = s & " VEL=""" & Trim(rs.Fields("VelocidadMax").Value) & """"
            End If

            Select Case Datos_Compe.idDeporte
                Case 11
                    ' idDeporte 11 keeps one set of record columns per circuit.
                    If IsDBNull(rs.Fields("RecordAño").Value) Then
                        s = s & " RECORDTEM="""""
                    Else
                        s = s & " RECORDTEM=""" & Trim(rs.Fields("RecordAño").Value) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordPiloto").Value) Then
                        s = s & " RECORDPIL="""""
                    Else
                        s = s & " RECORDPIL=""" & ANSI_To_UTF8(Trim(rs.Fields("RecordPiloto").Value)) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordEquipo").Value) Then
                        s = s & " RECORDEQU="""""
                    Else
                        s = s & " RECORDEQU=""" & ANSI_To_UTF8(Trim(rs.Fields("RecordEquipo").Value)) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordTiempo").Value) Then
                        s = s & " RECORDTPO="""""
                    Else
                        s = s & " RECORDTPO=""" & Trim(rs.Fields("RecordTiempo").Value) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordNidJugador").Value) Then
                        s = s & " RECORDNIDPIL="""""
                    ElseIf rs.Fields("RecordNidJugador").Value = -1 Then
                        s = s & " RECORDNIDPIL="""""
                    Else
                        s = s & " RECORDNIDPIL=""" & Trim(rs.Fields("RecordNidJugador").Value) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordNidEquipo").Value) Then
                        s = s & " RECORDNIDEQU="""""
                    ElseIf rs.Fields("RecordNidEquipo").Value = -1 Then
                        s = s & " RECORDNIDEQU="""""
                    Else
                        s = s & " RECORDNIDEQU=""" & Trim(rs.Fields("RecordNidEquipo").Value) & """"
                    End If

                ' idDeporte 10 keeps record columns per category, named with a suffix. For
                ' example, iCat 2 reads RecordAño_2, RecordPiloto_2 and so on.
                Case 10
                    If IsDBNull(rs.Fields("RecordAño_" & Trim(iCat)).Value) Then
                        s = s & " RECORDTEM="""""
                    Else
                        s = s & " RECORDTEM=""" & Trim(rs.Fields("RecordAño_" & Trim(iCat)).Value) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordPiloto_" & Trim(iCat)).Value) Then
                        s = s & " RECORDPIL="""""
                    Else
                        s = s & " RECORDPIL=""" & ANSI_To_UTF8(Trim(rs.Fields("RecordPiloto_" & Trim(iCat)).Value)) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordEquipo_" & Trim(iCat)).Value) Then
                        s = s & " RECORDEQU="""""
                    Else
                        s = s & " RECORDEQU=""" & ANSI_To_UTF8(Trim(rs.Fields("RecordEquipo_" & Trim(iCat)).Value)) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordTiempo_" & Trim(iCat)).Value) Then
                        s = s & " RECORDTPO="""""
                    Else
                        s = s & " RECORDTPO=""" & Trim(rs.Fields("RecordTiempo_" & Trim(iCat)).Value) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordNidJugador_" & Trim(iCat)).Value) Then
                        s = s & " RECORDNIDPIL="""""
                    ElseIf rs.Fields("RecordNidJugador_" & Trim(iCat)).Value = -1 Then
                        s = s & " RECORDNIDPIL="""""
                    Else
                        s = s & " RECORDNIDPIL=""" & Trim(rs.Fields("RecordNidJugador_" & Trim(iCat)).Value) & """"
                    End If
                    If IsDBNull(rs.Fields("RecordNidEquipo_" & Trim(iCat)).Value) Then
                        s = s & " RECORDNIDEQU="""""
                    ElseIf rs.Fields("RecordNidEquipo_" & Trim(iCat)).Value = -1 Then
                        s = s & " RECORDNIDEQU="""""
                    Else
                        s = s & " RECORDNIDEQU=""" & Trim(rs.Fields("RecordNidEquipo_" & Trim(iCat)).Value) & """"
                    End If

            End Select

            s = s & " NIDEST=""" & Trim(rs.Fields("Nid_Estadio").Value) & """"
            s = s & " NOMEST=""" & ANSI_To_UTF8(Trim(rs.Fields("Estadio").Value)) & """"
            s = s & " PAIS=""" & ANSI_To_UTF8(Trim(rs.Fields("Pais").Value)) & """"
            s = s & " PACOI=""" & ANSI_To_UTF8(Get_PaisCOI(Trim(rs.Fields("Pais").Value))) & """"

        End If

        rs.Close()
        rs = Nothing

        ' Appended whether or not the circuit row exists.
        s = s & PRF_MOTOR_Datos_ExtraCircuitos(iEstadio, iCat)
        PRF_MOTOR_Datos_Circuitos = s
    End Function

    ''' <summary>
    ''' Appends three lap records for the circuit and category from VueltaRapida. Tipo 3 uses the
    ''' POLE prefix, Tipo 4 the VMAX prefix and Tipo 1 the VRAPIDA prefix. Each takes only the first
    ''' row: the lowest Tiempo for the pole and the fast lap, the highest for the top speed. Unlike
    ''' Calendario_TEMP, Modalidad = iCat is applied for both sports.
    ''' </summary>
    Private Function PRF_MOTOR_Datos_ExtraCircuitos(ByVal iEstadio As Long, ByVal iCat As Integer) As String
        Dim s As String, rs As Recordset, iPos As Short

        sql = "SELECT * FROM " & PREFIX_TABLA_HIS & "VueltaRapida"
        sql = sql & " WHERE NidCircuito = " & Trim(iEstadio)
        sql = sql & " AND Modalidad = " & Trim(iCat)
        sql = sql & " AND Tipo = 3 "
        sql = sql & " ORDER BY Tiempo"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        s = ""

        If Not rs.EOF Then
            If IsDBNull(rs.Fields("Temporada").Value) Then
                s = s & " POLETEM="""""
            Else
                s = s & " POLETEM=""" & Trim(rs.Fields("Temporada").Value) & """"
            End If
            If IsDBNull(rs.Fields("Jugador").Value) Then
                s = s & " POLEPIL="""""
            Else
                s = s & " POLEPIL=""" & ANSI_To_UTF8(Trim(rs.Fields("Jugador").Value)) & """"
            End If
            If IsDBNull(rs.Fields("Equipo").Value) Then
                s = s & " POLEEQU="""""
            Else
                s = s & " POLEEQU=""" & ANSI_To_UTF8(Trim(rs.Fields("Equipo").Value)) & """"
            End If
            If IsDBNull(rs.Fields("Tiempo").Value) Then
                s = s & " POLETPO="""""
            Else
                s = s & " POLETPO=""" & Trim(rs.Fields("Tiempo").Value) & """"
            End If
            If IsDBNull(rs.Fields("NidJugador").Value) Then
                s = s & " POLENIDPIL="""""
            Else
                s = s & " POLENIDPIL=""" & Trim(rs.Fields("NidJugador").Value) & """"
            End If
            If IsDBNull(rs.Fields("NidEquipo").Value) Then
                s = s & " POLENIDEQU="""""
            Else
                s = s & " POLENIDEQU=""" & Trim(rs.Fields("NidEquipo").Value) & """"
            End If
        Else
            s = s & " POLETEM="""""
            s = s & " POLEPIL="""""
            s = s & " POLEEQU="""""
            s = s & " POLETPO="""""
            s = s & " POLENIDPIL="""""
            s = s & " POLENIDEQU="""""
        End If

        rs.Close()
        rs = Nothing

        sql = "SELECT * FROM " & PREFIX_TABLA_HIS & "VueltaRapida"
        sql = sql & " WHERE NidCircuito = " & Trim(iEstadio)
        sql = sql & " AND Modalidad = " & Trim(iCat)
        sql = sql & " AND Tipo = 4 "
        sql = sql & " ORDER BY Tiempo DESC"

        rs = New Recordset
        rs.Open(sql, bdMySQL)

        If Not rs.EOF Then
            If IsDBNull(rs.Fields("Temporada").Value) Then
                s = s & " VMAXETEM="""""
            Else
                s = s & " VMAXTEM=""" & Trim(rs.Fields("Temporada").Value) & """"
            End If
            If IsDBNull(rs.Fields("Jugador").Value) Then
                s = s & " VMAXPIL="""""
            Else
                s = s & " VMAXPIL=""" & ANSI_To_UTF8(Trim(rs.Fields("Jugador").Value)) & """"
            End If
            If IsDBNull(rs.Fields("Equipo").Value) Then
                s = s & " VMAXEQU="""""
            Else
                s = s & " VMAXEQU=""" & ANSI_To_UTF8(Trim(rs.Fields("Equipo").Value)) & """"
            End If
            If IsDBNull(rs.Fields("Tiempo").Value) Then
                s = s & " VMAXTPO="""""
            Else
                Dim sT As String = Trim(rs.Fields("Tiempo").Value)
                iPos = InStr(sT, ":")
                If iPos Then
                    ' When Tiempo contains a colon, the part before it is kept, a comma is added,
                    ' and the dots are removed from the part after it. For example, 312:4.5
                    ' becomes 312,45. A value without a colon is printed as read.
                    sT = Mid(sT, 1, iPos - 1) & "," & String.Format("{0:000}", Trim(Replace(Mid(sT, iPos + 1), ".", "")))
                End If
                s = s & " VMAXTPO=""" & sT & """"
            End If
            If IsDBNull(rs.Fields("NidJugador").Value) Then
                s = s & " VMAXNIDPIL="""""
            Else
                s = s & " VMAXIDPIL=""" & Trim(rs.Fields("NidJugador").Value) & """"
            End If
            If IsDBNull(rs.Fields("NidEquipo").Value) Then
                s = s & " VMAXNIDEQU="""""
            Else
                s = s & " VMAXNIDEQU=""" & Trim(rs.Fields("NidEquipo").Value) & """"
            End If
        Else
            s = s & " VMAXTEM="""""
            s = s & " VMAXPIL="""""
            s = s & " VMAXEQU="""""
            s = s & " VMATPO="""""
            s = s & " VMAXNIDPIL="""""
            s = s & " VMAXNIDEQU="""""
        End If

        rs.Close()
        rs = Nothing

        sql = "SELECT * FROM " & PREFIX_TABLA_HIS & "VueltaRapida"
        sql = sql & " WHERE NidCircuito = " & Trim(iEstadio)
        sql = sql & " AND Modalidad = " & Trim(iCat)
        sql = sql & " AND Tipo = 1 "
        sql = sql & " ORDER BY Tiempo"


        rs = New Recordset
        rs.Open(sql, bdMySQL)

        If Not rs.EOF Then
            If IsDBNull(rs.Fields("Temporada").Value) Then
                s = s & " VRAPIDATEM="""""
            Else
                s = s & " VRAPIDATEM=""" & Trim(rs.Fields("Temporada").Value) & """"
            End If
            If IsDBNull(rs.Fields("Jugador").Value) Then
                s = s & " VRAPIDAPIL="""""
            Else
                s = s & " VRAPIDAPIL=""" & ANSI_To_UTF8(Trim(rs.Fields("Jugador").Value)) & """"
            End If
            If IsDBNull(rs.Fields("Equipo").Value) Then
                s = s & " VRAPIDAEQU="""""
            Else
                s = s & " VRAPIDAEQU=""" & ANSI_To_UTF8(Trim(rs.Fields("Equipo").Value)) & """"
            End If
            If IsDBNull(rs.Fields("Tiempo").Value) Then
                s = s & " VRAPIDATPO="""""
            Else
                s = s & " VRAPIDATPO=""" & Trim(rs.Fields("Tiempo").Value) & """"
            End If
            If IsDBNull(rs.Fields("NidJugador").Value) Then
                s = s & " VRAPIDANIDPIL="""""
            Else
                s = s & " VRAPIDAIDPIL=""" & Trim(rs.Fields("NidJugador").Value) & """"
            End If
            If IsDBNull(rs.Fields("NidEquipo").Value) Then
                s = s & " VRAPIDANIDEQU="""""
            Else
                s = s & " VRAPIDANIDEQU=""" & Trim(rs.Fields("NidEquipo").Value) & """"
            End If
        Else
            s = s & " VRAPIDATEM="""""
            s = s & " VRAPIDAPIL="""""
            s = s & " VRAPIDAEQU="""""
            s = s & " VRAPIDATPO="""""
            s = s & " VRAPIDANIDPIL="""""
            s = s & " VRAPIDANIDEQU="""""
        End If

        rs.Close()
        rs = Nothing

        PRF_MOTOR_Datos_ExtraCircuitos = s
    End Function


    ''' <summary>
    ''' Writes the DG element. It holds the competition id padded to 4 digits, the round padded to
    ''' 2, the file name twice (FN and FG), and a TS stamp in yyyyMMddHHmmss form from local time.
    ''' For example, idCompe 7 and round 3 give ID="0007" JOR="03".
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Datos_Generales()

        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " JOR=""" & String.Format("{0:00}", Datos_JOR.idJor) & """"
        sLinea = sLinea & " TCOM=""" & Trim(Datos_Compe.idTipoCompe) & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " TS=""" & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
        sLinea = sLinea & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
        sLinea = sLinea & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        sLinea = sLinea & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
        sLinea = sLinea & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
        sLinea = sLinea & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
        sLinea = sLinea & """"
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"

        sLinea = sLinea & "></DG>"

        streamWriter.WriteLine(vbTab & sLinea)
    End Sub


    ''' <summary>
    ''' Copies the requested round from Datos_Param into Datos_JOR, which the DG writer reads. It
    ''' always returns 0.
    ''' </summary>
    Private Function PRF_MOTOR_Sacar_datos_Jornada() As Short
        PRF_MOTOR_Sacar_datos_Jornada = 0

        Datos_JOR.idJor = Datos_Param.idJor

    End Function

    ''' <summary>
    ''' Escapes a value so it can sit inside a double-quoted MySQL string literal, by doubling
    ''' backslashes and then double quotes. For example, a"b\c becomes a""b\\c. It is used wherever
    ''' a team name is matched as text.
    ''' </summary>
    Private Function Texto_Sql(ByVal sTexto As String) As String
        Texto_Sql = Replace(Replace(sTexto, "\", "\\"), """", """""")
    End Function


End Module
