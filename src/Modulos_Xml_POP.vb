' Builds one match's pre-match XML file, checks it, and copies it to an online folder under up to
' three names. POP_Preparar loads the match and calls POP_Generar. POP_Generar names and opens the
' shared module-level streamWriter, then calls the section writers in document order: general
' data, each team with its players nested inside, and an empty film list. Each section builds an
' element in the shared sLinea string and writes it as one tab-indented line, so the writers work
' only while the stream is open. Most count attributes are written as fixed zeros, and System.Math
' is imported only for Max in the TV list trimming.
Imports System.Math

Module Modulos_Xml_POP
    ''' <summary>
    ''' Loads the match named by Datos_Param.iCom and idCal before generating. The result is
    ''' POP_Generar's code, with sMensaje set when a check or copy fails; exceptions from writing
    ''' pass through.
    ''' </summary>
    Public Function POP_Preparar(ByRef sMensaje As String) As Short

        POP_Preparar = 0

        ' SACAR DATOS DEL PARTIDO DE LA PRIMERA ORDEN
        '--------------------------------------------
        Sacar_Datos_Partido(Datos_Param.iCom, Datos_Param.idCal)

        ' GENERAR EL FICHERO XML
        '-----------------------
        POP_Preparar = POP_Generar(sMensaje)

    End Function
    ''' <summary>
    ''' Returns 0 on success, -9999 when the node check reports a problem, and -2003 when a copy
    ''' fails; the first failing step stops the rest. The writer is opened outside the Try, so a
    ''' failure to create the file throws straight to the caller.
    ''' </summary>
    Public Function POP_Generar(ByRef sMensaje As String) As Short

        Dim bTodo As Boolean
        Dim sSubDirectorio As String

        POP_Generar = 0

        ' PREPARAR EL NOMBRE DEL FICHERO
        '------------------------------- 
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_PAR.idFas)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_PAR.idJor)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_PAR.idLoc)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_PAR.idVis)
        sFichero_XML = sFichero_XML & ".Xml"

        ' ABRIR STREAM
        '-------------
        sSubDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)

        Try
        ' The declaration states UTF-8 to match the encoding the writer was opened with.
        streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
        streamWriter.WriteLine("<Partido>")

        ' SECCION DATOS GENERALES
        '------------------------
        POP_Seccion_Datos_Generales()

        ' SECCION EQUIPO LOCAL Y EQUIPO VISITANTE
        '----------------------------------------
        POP_Seccion_Equipos("EquipoLocal", Datos_PAR.idLoc, Datos_PAR.nbLoc)
        POP_Seccion_Equipos("EquipoVisitante", Datos_PAR.idVis, Datos_PAR.nbVis)

        ' The film list is always written as an empty element.
        streamWriter.WriteLine(Chr(9) & "<Peliculas>")
        streamWriter.WriteLine(Chr(9) & "</Peliculas>")

        'CERRAR EL DOCUMENTO
        '--------------------
        streamWriter.WriteLine("</Partido>")
        Catch ex As Exception
            ' A failed section leaves the file closed, not held open, and passes the error on.
            streamWriter.Close()
            streamWriter = Nothing
            Throw
        End Try

        ' The file must be flushed and closed here, because the node check below reads it back
        ' from disk.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        ' COMPROBAR EL XML GENERADO - CONTIENE AL MENOS UNO DE LOS NODOS QUE SE INDICAN
        '------------------------------------------------------------------------------

        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & _
                                       sSubDirectorio & _
                                       sFichero_XML, _
                                       "<Partido>,<DG,<EquipoLocal,<EquipoLocal,<EquipoVisitante")
        ' A non-empty message means the check failed. The file stays in storage and none of the
        ' online copies are made.
        If sMensaje <> "" Then
            POP_Generar = -9999
            Exit Function
        End If

        ' COPIAR EL FICHERO XML HACIA LAS CARPETAS ONLINE
        '----------------------------------------------
        bTodo = True
        ' bTodo controls only the two copies in the "O" block. Example: iDTO 5 with iGSDirecto 2
        ' clears it, leaving only the PO3_ copy, while any iDTO of 99 or more always keeps all
        ' three copies.
        If Datos_Param.iDTO < 99 Then
            If Datos_PAR.iGSDirecto = 2 Then    ' TELEVISION CELEBRACION
                bTodo = False          ' Solo en la carpeta compo
            End If
        End If

        If bTodo = True Then
            ' COPIAR EL FICHERO EN EL DIRECTORIO "O"
            '--------------------------------------
            Try
                ' The plain copy keeps the storage file name. A failure here returns -2003 before
                ' the PO2_ and PO3_ copies are tried.
                FileCopy(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sSubDirectorio & _
                           sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & _
                           Datos_DLL.Directorio_OnLine & sFichero_XML
                POP_Generar = -2003
                Exit Function
            End Try


            ' COPIAR EL FICHERO EN EL DIRECTORIO "O"
            '--------------------------------------
            Try
                ' Replace changes every "POP_" in the name, so "POP_00012_01_05_00034_00567.Xml"
                ' becomes "PO2_00012_01_05_00034_00567.Xml" in the same online folder.
                FileCopy(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & Replace(sFichero_XML, "POP_", "PO2_"))
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sSubDirectorio & _
                           sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & _
                           Datos_DLL.Directorio_OnLine & sFichero_XML
                POP_Generar = -2003
                Exit Function
            End Try
        End If

        ' COPIAR EL FICHERO EN EL DIRECTORIO "P"
        '--------------------------------------
        Try
            ' The PO3_ copy is tried whether bTodo is set or not, but only if no earlier copy
            ' failed.
            FileCopy(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & Replace(sFichero_XML, "POP_", "PO3_"))
        Catch ex As Exception
            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sSubDirectorio & _
                       sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & _
                       Datos_DLL.Directorio_OnLine & sFichero_XML
            POP_Generar = -2003
            Exit Function
        End Try

    End Function
    ''' <summary>
    ''' Writes the single DG element from competition, match, team, coach and referee data. The
    ''' clock is read once at the start so that every part of TS comes from the same moment.
    ''' </summary>
    Public Sub POP_Seccion_Datos_Generales()
        ' FUNCION: POP_Seccion_Datos_Generales
        ' OBJETO: Seccion Datos Generales
        ' FECHA. ACTUALIZADA 05/02/2009

        Dim tEquL As tEqu
        Dim tEquV As tEqu
        Dim dAhora As Date = My.Computer.Clock.LocalTime

        ' CARGAR DATOS: JUGADORES LOCAL, JUGADORES VIS, ARBITROS
        '-------------------------------------------------------
        tEquL = Get_Datos_Equipos(Datos_PAR.idLoc)
        tEquV = Get_Datos_Equipos(Datos_PAR.idVis)


        ' CARGAR LOS ARBITROS
        '--------------------
        Call Get_Arbitros_Partido(Datos_Param.idCal)

        ' MONTAR LA LINEA A GRABAR
        '-------------------------
        sLinea = "<DG "

        ' DES and Desc carry the same name, and ID and CC the same five-digit id. Team ids use
        ' four digits here, so idLoc 34 is "0034" in CL but "00034" in the file name.
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " Desc=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " ID=" & Chr(34) & String.Format("{0:00000}", Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " CC=" & Chr(34) & String.Format("{0:00000}", Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Datos_PAR.nbLoc) & Chr(34)
        sLinea = sLinea & " CL=" & Chr(34) & String.Format("{0:0000}", Datos_PAR.idLoc) & Chr(34)
        sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Datos_PAR.nbVis) & Chr(34)
        sLinea = sLinea & " CV=" & Chr(34) & String.Format("{0:0000}", Datos_PAR.idVis) & Chr(34)

        sLinea = sLinea & " EnL=" & Chr(34) & ANSI_To_UTF8(tEquL.nbEntrenador) & Chr(34)
        sLinea = sLinea & " EnV=" & Chr(34) & ANSI_To_UTF8(tEquV.nbEntrenador) & Chr(34)

        ' Trim turns the round number into text with no padding, so 5 becomes "5" here but "05" in
        ' the file name.
        sLinea = sLinea & " Jn=" & Chr(34) & Trim(Datos_PAR.idJor) & Chr(34)

        ' Phase 0 gives an empty Fa; any other value is padded to two digits, so 3 becomes "03".
        Select Case Datos_PAR.idFas
            Case 0
                sLinea = sLinea & " Fa="""""
            Case Else
                sLinea = sLinea & " Fa=" & Chr(34) & String.Format("{0:00}", Datos_PAR.idFas) & Chr(34)
        End Select


        ' An empty group writes a single space rather than an empty value.
        Select Case Trim(Datos_PAR.Grupo)
            Case ""
                sLinea = sLinea & " Gr=" & Chr(34) & " " & Chr(34)
            Case Else
                sLinea = sLinea & " Gr=" & Chr(34) & Trim(Datos_PAR.Grupo) & Chr(34)
        End Select

        ' A blank date gives an empty Fch; otherwise Formatear_Fechas converts the stored AMD form
        ' to the A/M/D pattern.
        Select Case Trim(Datos_PAR.sFec)
            Case ""
                sLinea = sLinea & " Fch="""""
            Case Else
                sLinea = sLinea & " Fch=" & Chr(34) & Formatear_Fechas(Datos_PAR.sFec, "AMD", "A/M/D") & Chr(34)
        End Select

        Select Case Trim(Datos_PAR.sHor)
            Case ""
                sLinea = sLinea & " HO="""""
            Case Else
                ' Splits the first four characters as hours and minutes, so "2030" becomes
                ' "20:30". A shorter value gives what Mid finds, so "9" becomes "9:".
                sLinea = sLinea & " HO=" & Chr(34) & Mid(Datos_PAR.sHor, 1, 2) & ":" & Mid(Datos_PAR.sHor, 3, 2) & Chr(34)
        End Select

        sLinea = sLinea & " Est=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_PAR.nbEstadio)) & Chr(34)
        ' NEsp, POc and the score and time fields that follow are fixed placeholders, not read
        ' from the match.
        sLinea = sLinea & " NEsp=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " POc="""""

        sLinea = sLinea & " Arb=" & Chr(34) & ANSI_To_UTF8(Datos_Arbitros(0).nbArbitro) & Chr(34)

        sLinea = sLinea & " EP=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " GL=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " GV=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " Prt=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " MP=" & Chr(34) & "00" & Chr(34)
        sLinea = sLinea & " SP=" & Chr(34) & "00" & Chr(34)
        sLinea = sLinea & " TPL=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " TPV=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " TJP=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " TPLSJP=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " TPVSJP=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " TT=" & Chr(34) & "0" & Chr(34)
        sLinea = sLinea & " Tp=" & Chr(34) & " " & Chr(34)
        sLinea = sLinea & " TAt=" & Chr(34) & " " & Chr(34)

        sLinea = sLinea & " CAPA=" & Chr(34) & Trim(Datos_PAR.sCapaEstadio) & Chr(34)

        sLinea = sLinea & " NES=" & Chr(34) & Trim(Datos_PAR.idEstadio) & Chr(34)

        sLinea = sLinea & " NIV=" & Chr(34) & "1" & Chr(34)

        ' FN and FG both carry the file name chosen in POP_Generar.
        sLinea = sLinea & " FN=" & Chr(34) & sFichero_XML & Chr(34)

        sLinea = sLinea & " FG=" & Chr(34) & sFichero_XML & Chr(34)

        sLinea = sLinea & " CArb=" & Chr(34) & Trim(Datos_Arbitros(0).idArbitro) & Chr(34)
        sLinea = sLinea & " CEnL=" & Chr(34) & Trim(tEquL.idEntrenador) & Chr(34)
        sLinea = sLinea & " CEnV=" & Chr(34) & Trim(tEquV.idEntrenador) & Chr(34)

        sLinea = sLinea & " CORL=" & Chr(34) & Trim(tEquL.abrEquipo) & Chr(34)
        sLinea = sLinea & " CORV=" & Chr(34) & Trim(tEquV.abrEquipo) & Chr(34)
        sLinea = sLinea & " HRI=" & Chr(34) & "" & Chr(34)
        sLinea = sLinea & " IDPAR=" & Chr(34) & Trim(Datos_Param.idCal) & Chr(34)
        sLinea = sLinea & " NSQ=" & Chr(34) & "0" & Chr(34)

        sLinea = sLinea & " TCOM=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)

        ' Fourteen digits, year to second, from one reading of the local clock.
        sLinea = sLinea & " TS=" & Chr(34) & _
                 String.Format("{0:0000}", dAhora.Year) & _
                 String.Format("{0:00}", dAhora.Month) & _
                 String.Format("{0:00}", dAhora.Day) & _
                 String.Format("{0:00}", dAhora.Hour) & _
                 String.Format("{0:00}", dAhora.Minute) & _
                 String.Format("{0:00}", dAhora.Second) & Chr(34)


        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)


        ' Only iGSDirecto 3 gives GDN "1". The value 2 does not change this attribute, though it
        ' does limit the copies in POP_Generar.
        Select Case Datos_PAR.iGSDirecto
            Case 3      ' DIRECTO
                sLinea = sLinea & " GDN=" & Chr(34) & "1" & Chr(34)
            Case Else
                sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
        End Select

        sLinea = sLinea & " PACOIL=" & Chr(34) & Trim(tEquL.PaisCOI) & Chr(34)
        sLinea = sLinea & " PACOIV=" & Chr(34) & Trim(tEquV.PaisCOI) & Chr(34)
        ' Drops the first and last character of the trimmed TV list, so ",5,7," becomes "5,7". A
        ' list shorter than two characters gives an empty CTVS.
        sLinea = sLinea & " CTVS=" & Chr(34) & Mid(Trim(Datos_PAR.sListaTV), 2, Max(Len(Trim(Datos_PAR.sListaTV)) - 2, 0)) & Chr(34)

        sLinea = sLinea & " TEQU=" & Chr(34) & Trim(Datos_Compe.idTipoEquipo) & Chr(34)
        sLinea = sLinea & " WIDPAR=" & Chr(34) & Trim(Datos_PAR.idCalOpta) & Chr(34)

        ' The element ends with an explicit end tag and no children.
        sLinea = sLinea & "></DG>"

        streamWriter.WriteLine(Chr(9) & sLinea)

    End Sub
    ''' <summary>
    ''' Writes the opening tag with team attributes and zeroed counters, then the player lines, then
    ''' the closing tag, so the players nest inside the element named by sSeccion.
    ''' </summary>
    Public Sub POP_Seccion_Equipos(ByVal sSeccion As String, ByVal iEqu As Integer, ByVal sEqu As String)
        ' FUNCION: POP_Seccion_Equipos
        ' OBJETO: Seccion Equipo Local y Visitante
        ' FECHA. ACTUALIZADA 06/02/2009

        Dim sCampo As Object
        Dim s As Short


        ' Forty-two counter names, each written in this order as a "0" attribute; adding a name
        ' here adds an attribute to every team element.
        sCampo = New Object() {"NP", "NJ", "NC", "NGM", "NGE", "NR", "NRC", "NRF", "NRM",
             "NRP", "NROR", "NA", "NAG", "NIP", "NPD", "NCA", "NJA",
             "NFC", "NFR", "NBR", "NBP", "NPF", "NPC", "NTA", "NTR",
             "NFJF", "NFJC", "NCC", "NCF", "NGLP", "NPS", "NPOK", "NDS",
             "NIR", "NROK", "NRG", "NGOK", "PCP", "PCC", "NCI", "NCD", "NCX"}

        ' CARGAR EL EQUIPO DE LA TEMPORADA
        '----------------------------------
        Get_Datos_Equipos_Temporadas(Datos_Compe.idCompe, iEqu)

        ' CARGAR LA EQUIPACION
        '---------------------
        Get_Datos_Equipaciones(iEqu, Datos_Equipo_idEquipacion)

        ' MONTAR LA LINEA A GRABAR
        '-------------------------
        sLinea = "<" & sSeccion & " "
        sLinea = sLinea & " Nb=" & Chr(34) & ANSI_To_UTF8(Trim(sEqu)) & Chr(34)
        sLinea = sLinea & " CE=" & Chr(34) & String.Format("{0:0000}", iEqu) & Chr(34)
        ' The season and kit loads above run first, so ST, UF, AC and the three kit colours
        ' reflect the team passed in iEqu.
        sLinea = sLinea & " ST=" & Chr(34) & Trim(Datos_Equipo_idSistema) & Chr(34)

        ' Only slots 1 to 3 of array_Equipacion are written.
        sLinea = sLinea & " EC1=" & Chr(34) & array_Equipacion(1) & Chr(34)
        sLinea = sLinea & " EC2=" & Chr(34) & array_Equipacion(2) & Chr(34)
        sLinea = sLinea & " EC3=" & Chr(34) & array_Equipacion(3) & Chr(34)

        sLinea = sLinea & " UF=" & Chr(34) & Trim(Datos_Equipo_idEquipacion) & Chr(34)   ' Uniformidad

        sLinea = sLinea & " AC=" & Chr(34) & Trim(Datos_Equipo_Convocatoria) & Chr(34)

        ' UBound is 41 for the list above, so the loop covers all forty-two names.
        For s = 0 To UBound(sCampo)

            sLinea = sLinea & " " & sCampo(s) & "=" & Chr(34) & "0" & Chr(34)

        Next s

        ' The tag is left open with ">" because the player lines and the closing tag follow.
        sLinea = sLinea & ">"

        streamWriter.WriteLine(Chr(9) & sLinea)

        ' GRABAR JUGADORES
        '-----------------
        POP_Seccion_Jugadores(iEqu)

        sLinea = "</" & sSeccion & ">"
        streamWriter.WriteLine(Chr(9) & sLinea)

    End Sub
    ''' <summary>
    ''' Reads the season players of the competition and team and writes one double-indented Jugador
    ''' line per row. The recordset is closed in Finally even if writing fails partway.
    ''' </summary>
    Public Sub POP_Seccion_Jugadores(ByVal iEqu As Integer)
        ' FUNCION: POP_Seccion_Jugadores
        ' OBJETO: Seccion Jugadores
        ' FECHA ACTUALIZADO 06/02/2009

        Dim rsConv As ADODB.Recordset
        Dim sCampo As Object, sDemar As String
        Dim s As Short, sPst As String

        ' Thirty-three player counters, a different set from the team list, each written as "0".
        sCampo = New Object() {"TJ", "NGM", "NGE", "NR",
                  "NRF", "NRM", "NRP", "NROR", "NA", "NAG", "NIP", "NPD",
                  "NCA", "NJA", "NFC", "NFR", "NBR", "NBP", "NTA", "NTR",
                  "NFJC", "NPS", "NPOK", "NDS", "NIR", "NROK", "NRG", "NGOK",
                  "PCP", "PCC", "NCI", "NCD", "NCX"}


        ' GRABAR LOS JUGADORES TITULARES
        '-------------------------------
        sql = "SELECT TEM.idJugador as idJugador"
        sql = sql & ", nbJugador"
        ' IFNULL makes a missing shirt number an empty Dorsal instead of a null.
        sql = sql & ", IFNULL(TEM.Dorsal,'') as Dorsal"
        sql = sql & ", idPuesto"
        sql = sql & ", idDemarcacion"
        sql = sql & ", idPosicion"
        sql = sql & " FROM JugadoresTemporadas TEM"
        ' The outer join keeps season rows even when the player table has no matching entry.
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = TEM.idJugador"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND TEM.idEquipo = " & Trim(iEqu)
        ' Only puestos 1 and 10 are read, and sorting by idPuesto puts every 1 before every 10.
        sql = sql & "   AND idPuesto IN (1,10)"
        sql = sql & " ORDER BY idPuesto, idPosicion, idDemarcacion, nbJugador"
        rsConv = New ADODB.Recordset
        ' The query runs on the shared bdMySQL connection. If the open throws, it happens outside
        ' the Try, so Finally does not run.
        rsConv.Open(sql, bdMySQL)


        Try
        ' One player line per row until end of file; an empty result writes no players, and the
        ' team element stays valid.
        Do While rsConv.EOF = False

            ' Dorsal
            '-------
            sLinea = "<Jugador Dorsal=" & Chr(34) & Trim(rsConv.Fields("Dorsal").Value) & Chr(34)

            ' NID
            sLinea = sLinea & " NID=" & Chr(34) & String.Format("{0:00000}", rsConv.Fields("idJugador").Value) & Chr(34)

            ' Nb
            sLinea = sLinea & " Nb=" & Chr(34) & ANSI_To_UTF8(Trim(rsConv.Fields("nbJugador").Value)) & Chr(34)

            ' Pst
            Select Case rsConv.Fields("idPuesto").Value
                ' Puesto 1 is written as "T" and 10 as "R"; anything else gives an empty Pst.
                Case 1
                    sPst = "T"
                Case 10
                    sPst = "R"
                Case Else
                    sPst = ""
            End Select

            ' Dem
            Select Case rsConv.Fields("idDemarcacion").Value
                ' Demarcations 1 to 4 map to "P", "D", "C" and "A"; any other value gives an empty
                ' Dem.
                Case 1
                    sDemar = "P"
                Case 2
                    sDemar = "D"
                Case 3
                    sDemar = "C"
                Case 4
                    sDemar = "A"
                Case Else
                    sDemar = ""
            End Select

            sLinea = sLinea & " Pst=" & Chr(34) & Trim(sPst) & Chr(34)      ' Puesto
            sLinea = sLinea & " Dem=" & Chr(34) & Trim(sDemar) & Chr(34)    ' Demarcacion

            ' PS is the raw position id, without padding.
            sLinea = sLinea & " PS=" & Chr(34) & Trim(rsConv.Fields("idPosicion").Value) & Chr(34)

            For s = 0 To UBound(sCampo)
                sLinea = sLinea & " " & sCampo(s) & "=" & Chr(34) & "0" & Chr(34)
            Next s
            ' Each player element is closed at once, since it has no children.
            sLinea = sLinea & "></Jugador>"
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

            ' Advancing comes last, after every field of the current row has been read.
            rsConv.MoveNext()
        Loop
        Finally
            ' Closing here also runs when a row fails to format or write, and the exception then
            ' goes on to the caller.
            rsConv.Close()
        End Try
        rsConv = Nothing

    End Sub

End Module
