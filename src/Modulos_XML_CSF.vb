''' <summary>
''' Builds a standings XML document for one competition and matchday, stores it in a per-competition
''' folder, then copies it to the online folder and to generic names. CSF_Preparar calls
''' CSF_Generar. CSF_Generar first resolves matchday, phase, phase type and date into Datos_JOR
''' through CSF_Sacar_datos_Jornada, then opens the shared streamWriter and lets the section writers
''' append lines to it. It writes the DG header, then either per-event sections with participant
''' rows (sports 11, 10, 111, 211, 9, 109) or grouped team rows for the rest. All writers share
''' sLinea, sql and the open writer, so they may run only while CSF_Generar holds it open.
''' </summary>
Module Modulos_Xml_CSF
    ''' <summary>
    ''' Set by CSF_Generar only for sports 12, 112 and 212, from CAL_Comprobar_Si_Dobles.
    ''' CSF_Seccion_Clasificacion_Detalle reads it only for those same sports, so a value left over
    ''' from an earlier run with another sport is never consulted.
    ''' </summary>
    Dim bDobles As Boolean
    ''' <summary>
    ''' Thin entry point: the return code and sMensaje come straight from CSF_Generar, which gives 0
    ''' on success and a negative code otherwise.
    ''' </summary>
    Function CSF_Preparar(ByRef sMensaje As String) As Short
        '---------------------------------------------------------------------------------------
        '- CSF_Preparar
        '---------------------------------------------------------------------------------------
        CSF_Preparar = CSF_Generar(sMensaje)

    End Function

    '==========================================================
    '==  SECCION GENERAR XML --> CALENDARIO == CLASIFICACIONES
    '==========================================================
    Function CSF_Generar(ByRef sMensaje As String) As Short
        '------------------------------------------------------------------------------------
        '- CSF_Generar
        '------------------------------------------------------------------------------------
        '-- VARIABLES
        Dim sPathArchivoGenerico As String

        ' Holds the result of the matchday lookup. It is tested only after the phase-type check,
        ' so a -2009 takes precedence over a negative lookup result.
        Dim iRet As Short

        ' 0 means success. Each failure path below assigns its code before leaving: -2009 for the
        ' phase type, the lookup's own negative value, -8888 for writing, -9999 for the node check
        ' and -2003 for any copy.
        CSF_Generar = 0

        ' Must run first: it fills Datos_JOR (matchday, phase, date and phase type), which the
        ' phase check, the file name and every section writer read.
        iRet = CSF_Sacar_datos_Jornada()

        '-- Para otros deportes
        Select Case Datos_Compe.idDeporte
            ' Event-based sports skip the phase-type check entirely and never call Cargar_Fases.
            Case 11, 10, 111, 211, 9, 109
            Case Else

                Select Case Datos_JOR.idTipoFas
                    ' Only phase types 0 and 3 are accepted. CSF_Sacar_datos_Jornada resets
                    ' idTipoFas to 0 and calls Get_Sacar_Tipo_de_Fase only on its last path, when
                    ' the phase is above 0. When it exits early or keeps phase 0, type 0 remains
                    ' and passes this check.
                    Case 0, 3

                        Cargar_Fases()

                    Case Else
                        ' Returns before the file name is built or any file is opened, and without
                        ' touching sMensaje, so the caller gets only the code.
                        CSF_Generar = -2009
                        Exit Function

                End Select

        End Select

        Select Case iRet

            ' Reports the competition id from Datos_Param and passes the lookup's code back; no
            ' file is written.
            Case Is < 0
                sMensaje = "NO EXISTE CALENDARIO EN LA COMPETICIÓN CON ID=" & Datos_Param.iCom.ToString
                CSF_Generar = iRet
            Case Else

                '-- Nombre Fichero XML del calendario por Competición
                sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
                ' File name example for competition 42: TipoXml & "_00042". Competition type 4 at
                ' matchday 7 then adds "_0007"; types 2 and 11 in phase 3 add "_03"; all other
                ' types add "_05" for matchday 5, or "_01" when the matchday is 0. Finally ".Xml"
                ' is appended. Ids longer than the pad width keep all their digits.
                Select Case Datos_Compe.idTipoCompe
                    Case 4
                        sFichero_XML = sFichero_XML & "_" & String.Format("{0:0000}", Datos_JOR.idJor)
                    Case 2, 11 '-- Copa --> Segun Fase
                        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idFas)
                    Case Else
                        If Datos_JOR.idJor = 0 Then
                            sFichero_XML = sFichero_XML & "_01"
                        Else
                            sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idJor)
                        End If
                End Select
                sFichero_XML = sFichero_XML & ".Xml"

                '-- Nombre Fichero XML Generico
                sFichero_XML_FG = "CGF_" & String.Format("{0:00000}", Datos_Param.iCom)
                ' The generic name depends only on the competition (e.g. CGF_00042.Xml), so every
                ' run writes its generic copies to the same names, whichever matchday it covers.
                sFichero_XML_FG = sFichero_XML_FG & ".Xml"

                ' Relative folder ending in a backslash, e.g. Directorio_Almacen & "00042\". Every
                ' later stored path is Unidad_Almacen & this folder & a file name, so the folder
                ' must already exist when the writer is created.
                sPathArchivoGenerico = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

                ' Created before the Try, so an exception while opening the file, such as a
                ' missing folder, propagates to the caller instead of becoming -8888. False
                ' overwrites any earlier file of the same name, and Encoding.UTF8 matches the
                ' encoding declared in the first line.
                streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML, False, System.Text.Encoding.UTF8)

                Try

                    '--------------------------------------------------------------------------
                    '-- CABECERA XML + NODO ORIGEN
                    '--------------------------------------------------------------------------
                    streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
                    ' The root element opened here is closed after the sections; the node check
                    ' below looks for this exact opening tag.
                    streamWriter.WriteLine("<Clasificaciones>")

                    '--------------------------------------------------------------------------
                    '-- SECCION DG --> Datos Generales
                    '--------------------------------------------------------------------------
                    CSF_Seccion_Datos_Generales()

                    '--------------------------------------------------------------------------
                    '-- SECCION CLASIFICACIONES
                    '--------------------------------------------------------------------------
                    Select Case Datos_Compe.idDeporte
                        Case 11, 10, 111, 211, 9, 109
                            ' Writes two JOR sections in this order: first the matchday's events
                            ' (ID is the matchday), then the general standings keyed by 999999.
                            ' CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada takes that value
                            ' as its switch for general events.
                            CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(0)
                            CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(999999)

                        Case 12, 112, 212

                            ' Must be set before either table writer runs, because
                            ' CSF_Seccion_Clasificacion_Detalle reads bDobles on every row to
                            ' choose how NOM is built.
                            bDobles = CAL_Comprobar_Si_Dobles()

                            If bDobles = False Then
                                ' Singles: the 12/112/212 branch of CSF_Seccion_Clasificacion
                                ' joins the player table on idEquipo.
                                CSF_Seccion_Clasificacion()
                            Else
                                CSF_Seccion_Clasificacion_Dobles()
                            End If

                        Case Else

                            ' All remaining sports write grouped team rows through the same
                            ' writer, using the team query.
                            CSF_Seccion_Clasificacion()

                    End Select

                    '--------------------------------------------------------------------------
                    '-- ULTIMA LINEA DEL XML
                    '--------------------------------------------------------------------------
                    streamWriter.WriteLine("</Clasificaciones>")

                    '-- CIERRE FICHERO
                    streamWriter.Flush()
                    ' Closed and released before the node check and the copies, which open the
                    ' file by path and need its complete contents on disk.
                    streamWriter.Close()
                    streamWriter = Nothing

                Catch ex As Exception
                    ' The partial file stays in storage, but the node check and all copies are
                    ' skipped. Close flushes and closes the file even when that flush fails (e.g.
                    ' disk full), and such a failure must not stop the -8888.
                    Try
                        streamWriter.Close()
                    Catch ex2 As Exception
                    End Try
                    streamWriter = Nothing

                    ' ex.ToString carries the exception type and stack trace as well as the
                    ' message, so this text can be long.
                    sMensaje = "Error: CSF_Generar " & ex.ToString

                    CSF_Generar = -8888
                    Exit Function

                End Try

                '-- Control Antes de la copia
                Select Case Datos_Compe.idDeporte
                    Case 11, 10, 111, 211, 9, 109
                        ' The node lists differ by layout: event sports must contain JOR and
                        ' Puesto elements, table sports CLF and Equipo elements. Any non-empty
                        ' result from Comprobar_Nodos_Xml is taken as the error text.
                        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML, "<Clasificaciones>,<DG,<JOR,<CLF,<Puesto")
                    Case Else
                        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML, "<Clasificaciones>,<DG,<CLF,<Equipo")
                End Select

                ' A failed check returns -9999 with that text; the stored file stays in place and
                ' nothing is copied.
                If sMensaje <> "" Then
                    CSF_Generar = -9999
                    Exit Function
                End If

                '--------------------------------------------------------------------------
                '-- COPIAR FICHERO
                '--------------------------------------------------------------------------
                Try

                    '--------------------------------------------------------------------------
                    '-- Se copia al directorio Online
                    '--------------------------------------------------------------------------
                    System.IO.File.Copy(Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML, True)

                    ' Success text set after the online copy. Later steps replace it only when a
                    ' copy fails, so on full success this is what the caller receives, together
                    ' with code 0.
                    sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine

                Catch ex As Exception

                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    sMensaje = sMensaje & vbCrLf & "(" & ex.Message & ")"

                    ' All copy failures share -2003; only sMensaje tells which destination failed,
                    ' and copies already made are left in place.
                    CSF_Generar = -2003
                    Exit Function

                End Try

                ' Second copy: the stored file duplicated under the generic CGF name inside the
                ' same competition folder. Every copy passes True, so an existing file at the
                ' destination is replaced.
                Try
                    '--------------------------------------------------------------------------
                    '-- Se copia al directorio Generico pero con el nombre aSi_XXXXX.Xml
                    '--------------------------------------------------------------------------
                    System.IO.File.Copy(Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML, Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML_FG, True)

                Catch ex As Exception

                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML & " AL GENÉRICO " & Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML_FG
                    sMensaje = sMensaje & vbCrLf & "(" & ex.Message & ")"

                    CSF_Generar = -2003
                    Exit Function

                End Try

                ' Third copy: the generic name in the online folder, so the online folder ends up
                ' with both the specific and the generic file.
                Try

                    '--------------------------------------------------------------------------
                    '-- Se copia al directorio Online al GENERICO pero con el nombre aSi_XXXXX.Xml
                    '--------------------------------------------------------------------------

                    System.IO.File.Copy(Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG, True)

                Catch ex As Exception

                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG
                    sMensaje = sMensaje & vbCrLf & "(" & ex.Message & ")"

                    CSF_Generar = -2003
                    Exit Function

                End Try

                ' Only for phases above 0: one more stored copy whose name gets the matchday
                ' appended. For example, X_00042_03.Xml at matchday 5 becomes X_00042_03_05.Xml.
                ' Replace acts on the exact text ".Xml".
                If Datos_JOR.idFas > 0 Then

                    Try
                        '--------------------------------------------------------------------------
                        '-- Se copia al directorio Generico al de FASE con el nombre aSi_XXXXX.Xml
                        '--------------------------------------------------------------------------
                        System.IO.File.Copy(Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML, Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & Replace(sFichero_XML, ".Xml", "_" & String.Format("{0:00}", Datos_JOR.idJor) & ".Xml"), True)

                    Catch ex As Exception

                        sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_Almacen & sPathArchivoGenerico & sFichero_XML_FG

                        CSF_Generar = -2003
                        Exit Function

                    End Try


                End If

        End Select

    End Function
    '-------------------------------------------------------------------------------------------------------------------------
    '-- Clasificaciones de Deportes ClasificacionPrueba
    '-------------------------------------------------------------------------------------------------------------------------
    Sub CSF_Seccion_Clasificacion()
        ' Writes one CLF element per group, with an Equipo child for each ranked row of the
        ' current phase and matchday. A change of group closes the previous CLF and opens a new
        ' one, so the ORDER BY is what keeps each group's rows under a single element.
        Dim rsTmp As ADODB.Recordset
        Dim sCODGRP As String

        '---------------------------------------------------------------------------------------
        '-- PASO 1 -- Sacar el Ranking Actual
        '---------------------------------------------------------------------------------------
        Select Case Datos_Compe.idDeporte
            ' For sports 12, 112 and 212 the ranked entity is a player: idEquipo is matched
            ' against Jugadores.idJugador, the name comes from nbJugador and abrEquipo is forced
            ' empty.
            Case 12, 112, 212

                sql = "SELECT CLF.* "
                sql = sql & ", IFNULL(nbJugador,'') as nbEquipo"
                sql = sql & ",'' as abrEquipo"

                '---- PAIS DEL EQUIPO + CODPAIS
                sql = sql & ", IFNULL(PAI.Pais,'') as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"

                '---- PUESTO / PAIS ANTERIOR
                sql = sql & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

                sql = sql & " FROM Clasificacion CLF"

                '---- Clasificacion Puesto Anterior
                sql = sql & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
                ' The previous position comes from the same competition and phase at matchday
                ' minus one. At matchday 5 the join reads matchday 4, and an entry absent there
                ' gets PuestoAnterior -1 through IFNULL.
                sql = sql & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
                sql = sql & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
                sql = sql & "                                     AND CLFANT.idEquipo = CLF.idEquipo"

                '---- Jugadores  --> PAIS
                sql = sql & " LEFT OUTER JOIN Jugadores     EQU    ON EQU.idJugador   = CLF.idEquipo"
                sql = sql & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"


            Case Else

                sql = "SELECT CLF.* "
                sql = sql & ", IFNULL(nbEquipo,'') as nbEquipo"
                sql = sql & ", IFNULL(abrEquipo,'') as abrEquipo"

                '---- PAIS DEL EQUIPO + CODPAIS
                sql = sql & ", IFNULL(PAI.Pais,'') as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"

                '---- PUESTO / PAIS ANTERIOR
                sql = sql & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

                sql = sql & " FROM Clasificacion CLF"

                '---- Clasificacion Puesto Anterior
                sql = sql & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
                sql = sql & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
                sql = sql & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
                sql = sql & "                                     AND CLFANT.idEquipo = CLF.idEquipo"

                sql = sql & " LEFT OUTER JOIN Equipos       EQU    ON EQU.idEquipo = CLF.idEquipo"
                sql = sql & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"

        End Select

        ' Only rows of the current competition, phase and matchday are ranked; the numeric ids are
        ' concatenated into the SQL text.
        sql = sql & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CLF.codFase = " & Trim(Datos_JOR.idFas)
        sql = sql & "   AND CLF.Jornada = " & Trim(Datos_JOR.idJor)
        ' Grouping by Grupo first is required by the group-change loop below; Puesto then orders
        ' rows inside each group.
        sql = sql & " ORDER BY Grupo, Puesto"

        rsTmp = New ADODB.Recordset
        ' Opened on the shared bdMySQL connection with ADO's default cursor and read once from
        ' front to back.
        rsTmp.Open(sql, bdMySQL)

        '---- Control de Grupos
        sCODGRP = "zzz"

        ' The sentinel zzz in sCODGRP marks that no group has been opened yet, so the first row
        ' opens a CLF without closing one.
        While Not rsTmp.EOF

            ' Codes are compared trimmed, so "A" and "A " count as the same group.
            If Trim(sCODGRP) <> Trim(rsTmp.Fields("Grupo").Value) Then

                '---- FIN GRUPO
                If Trim(sCODGRP) <> "zzz" Then
                    '---- FIN GRUPO
                    sLinea = "</CLF>"
                    streamWriter.WriteLine(vbTab & sLinea)
                End If

                '---- INICIO GRUPO
                Select Case Trim(rsTmp.Fields("Grupo").Value)
                    ' An empty or "0" group writes GRP as a single space and never gets an NCF
                    ' attribute.
                    Case "", "0" : sLinea = "<CLF GRP=" & Chr(34) & " " & Chr(34) & ">"
                    Case Else
                        sLinea = "<CLF GRP=" & Chr(34) & Trim(rsTmp.Fields("Grupo").Value) & Chr(34)

                        ' NCF is written only for named groups and only when iNroCLF is positive.
                        ' CSF_Sacar_datos_Jornada resets it to 0, so it appears only if something
                        ' sets it after that reset.
                        If Datos_JOR.iNroCLF > 0 Then
                            sLinea = sLinea & " NCF=" & Chr(34) & Trim(Datos_JOR.iNroCLF) & Chr(34)
                        End If

                        sLinea = sLinea & ">"

                End Select

                streamWriter.WriteLine(vbTab & sLinea)

            End If

            CSF_Seccion_Clasificacion_Detalle(rsTmp)

            ' Stored untrimmed; the comparison above trims both sides.
            sCODGRP = rsTmp.Fields("Grupo").Value
            rsTmp.MoveNext()
        End While

        '---- FIN GRUPO
        sLinea = "</CLF>"
        ' Closes the last open group after the loop.
        streamWriter.WriteLine(vbTab & sLinea)

        rsTmp.Close()
        rsTmp = Nothing

    End Sub

    ''' <summary>
    ''' Doubles variant: it uses the same player-based query and group loop as the 12/112/212 branch
    ''' of CSF_Seccion_Clasificacion. The output differs only because
    ''' CSF_Seccion_Clasificacion_Detalle sees bDobles True and builds NOM from both players packed
    ''' into idEquipo.
    ''' </summary>
    Sub CSF_Seccion_Clasificacion_Dobles()
        '---------------------------------------------------------------------------------------
        '-- Clasificaciones de Deportes ClasificacionPrueba
        '-- Sacar el Ranking Actual.
        '---------------------------------------------------------------------------------------
        Dim rsTmp As ADODB.Recordset
        Dim sCODGRP As String

        sql = "SELECT CLF.* "
        sql = sql & ", IFNULL(nbJugador,'') as nbEquipo"
        sql = sql & ",'' as abrEquipo"

        '---- PAIS DEL EQUIPO + CODPAIS
        sql = sql & ", IFNULL(PAI.Pais,'') as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"

        '---- PUESTO / PAIS ANTERIOR
        sql = sql & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

        sql = sql & " FROM Clasificacion CLF"

        '---- Clasificacion Puesto Anterior
        sql = sql & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
        sql = sql & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
        sql = sql & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
        sql = sql & "                                     AND CLFANT.idEquipo = CLF.idEquipo"

        '---- Jugadores  --> PAIS
        sql = sql & " LEFT OUTER JOIN Jugadores     EQU    ON EQU.idJugador   = CLF.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"

        sql = sql & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CLF.codFase = " & Trim(Datos_JOR.idFas)
        sql = sql & "   AND CLF.Jornada = " & Trim(Datos_JOR.idJor)
        sql = sql & " ORDER BY Grupo, Puesto"


        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        '---- Control de Grupos
        sCODGRP = "zzz"

        ' Same group handling as the singles writer: rows ordered by group, the zzz sentinel,
        ' trimmed comparison and a final close after the loop.
        While Not rsTmp.EOF

            If Trim(sCODGRP) <> Trim(rsTmp.Fields("Grupo").Value) Then

                '---- FIN GRUPO
                If Trim(sCODGRP) <> "zzz" Then
                    '---- FIN GRUPO
                    sLinea = "</CLF>"
                    streamWriter.WriteLine(vbTab & sLinea)
                End If

                '---- INICIO GRUPO
                Select Case Trim(rsTmp.Fields("Grupo").Value)
                    Case "", "0"
                        sLinea = "<CLF GRP=" & Chr(34) & " " & Chr(34) & ">"
                    Case Else
                        sLinea = "<CLF GRP=" & Chr(34) & Trim(rsTmp.Fields("Grupo").Value) & Chr(34)

                        If Datos_JOR.iNroCLF > 0 Then
                            sLinea = sLinea & " NCF=" & Chr(34) & Trim(Datos_JOR.iNroCLF) & Chr(34)
                        End If

                        sLinea = sLinea & ">"

                End Select
                streamWriter.WriteLine(vbTab & sLinea)

            End If


            CSF_Seccion_Clasificacion_Detalle(rsTmp)

            sCODGRP = rsTmp.Fields("Grupo").Value
            rsTmp.MoveNext()
        End While

        '---- FIN GRUPO
        sLinea = "</CLF>"
        streamWriter.WriteLine(vbTab & sLinea)

        rsTmp.Close()
        rsTmp = Nothing
    End Sub

    ''' <summary>
    ''' True when the competition has at least one calendar row with idLoc2 above 0, in any phase or
    ''' matchday; only the existence of such a row matters, not how many there are.
    ''' </summary>
    Function CAL_Comprobar_Si_Dobles() As Boolean
        '---------------------------------------------------------------------------------------
        '-- Function que busca si existen partidos exclusivos de dobles muy facil
        '---------------------------------------------------------------------------------------
        Dim rsTmp As ADODB.Recordset

        '---- Recordset Control 
        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        '---- Filtro Dobles
        sql = sql & "   AND idLoc2 > 0"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then
            CAL_Comprobar_Si_Dobles = True
        Else
            CAL_Comprobar_Si_Dobles = False
        End If

        rsTmp.Close()
        rsTmp = Nothing
    End Function
    ''' <summary>
    ''' Builds one Equipo element from the current standings row without moving the recordset, so
    ''' the caller keeps control of MoveNext. The sport decides how NOM and COR are filled.
    ''' Competition type 4 adds scaled points, GB and the streak attributes.
    ''' </summary>
    Sub CSF_Seccion_Clasificacion_Detalle(ByVal rsTmp As ADODB.Recordset)
        Dim sGB As String

        sLinea = "<Equipo PTO=" & Chr(34) & Trim(rsTmp.Fields("Puesto").Value) & Chr(34)

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212
                If bDobles = False Then

                    ' Singles: NOM is the joined name column, passed through ANSI_To_UTF8.
                    sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & Chr(34)
                    ' COD is padded to at least four digits: 7 gives 0007, while 12345 stays
                    ' 12345.
                    sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", rsTmp.Fields("idEquipo").Value) & Chr(34)

                ElseIf bDobles = True Then

                    ' Doubles: NOM is built from the two player ids packed into idEquipo, giving
                    ' the form first name # second name.
                    sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(CSF_Sacar_Nombre_Jugadores_Dobles(rsTmp.Fields("idEquipo").Value)) & Chr(34)
                    sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", rsTmp.Fields("idEquipo").Value) & Chr(34)

                End If
            Case Else
                sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & Chr(34)
                sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", rsTmp.Fields("idEquipo").Value) & Chr(34)

        End Select


        Select Case Datos_Compe.idTipoCompe
            Case 4
                Select Case Datos_Compe.idTipoClasificacion
                    Case 4
                        ' With competition type 4 and classification type 4, NPuntos is divided by
                        ' 1000 and shown with three decimals: 625 gives 0.625, and the decimal
                        ' separator follows the current culture.
                        sLinea = sLinea & " PUN=" & Chr(34) & String.Format("{0:0.000}", rsTmp.Fields("NPuntos").Value / 1000) & Chr(34)
                    Case Else
                        sLinea = sLinea & " PUN=" & Chr(34) & Trim(rsTmp.Fields("NPuntos").Value) & Chr(34)
                End Select
            Case Else
                ' Every other case writes NPuntos as stored.
                sLinea = sLinea & " PUN=" & Chr(34) & Trim(rsTmp.Fields("NPuntos").Value) & Chr(34)
        End Select

        ' The next eighteen attributes copy counters verbatim in three blocks of six: the overall
        ' fields, then the Casa fields, then the Fuera fields.
        sLinea = sLinea & " PJ=" & Chr(34) & Trim(rsTmp.Fields("NPartidosJugados").Value) & Chr(34)
        sLinea = sLinea & " PG=" & Chr(34) & Trim(rsTmp.Fields("NPartidosGanados").Value) & Chr(34)
        sLinea = sLinea & " PE=" & Chr(34) & Trim(rsTmp.Fields("NPartidosEmpatados").Value) & Chr(34)
        sLinea = sLinea & " PP=" & Chr(34) & Trim(rsTmp.Fields("NPartidosPerdidos").Value) & Chr(34)
        sLinea = sLinea & " GF=" & Chr(34) & Trim(rsTmp.Fields("NGolesAFavor").Value) & Chr(34)
        sLinea = sLinea & " GC=" & Chr(34) & Trim(rsTmp.Fields("NGolesEnContra").Value) & Chr(34)

        sLinea = sLinea & " PJC=" & Chr(34) & Trim(rsTmp.Fields("NPartidosJugadosCasa").Value) & Chr(34)
        sLinea = sLinea & " PGC=" & Chr(34) & Trim(rsTmp.Fields("NPartidosGanadosCasa").Value) & Chr(34)
        sLinea = sLinea & " PEC=" & Chr(34) & Trim(rsTmp.Fields("NPartidosEmpatadosCasa").Value) & Chr(34)
        sLinea = sLinea & " PPC=" & Chr(34) & Trim(rsTmp.Fields("NPartidosPerdidosCasa").Value) & Chr(34)
        sLinea = sLinea & " GFC=" & Chr(34) & Trim(rsTmp.Fields("NGolesAFavorCasa").Value) & Chr(34)
        sLinea = sLinea & " GCC=" & Chr(34) & Trim(rsTmp.Fields("NGolesEnContraCasa").Value) & Chr(34)

        sLinea = sLinea & " PJF=" & Chr(34) & Trim(rsTmp.Fields("NPartidosJugadosFuera").Value) & Chr(34)
        sLinea = sLinea & " PGF=" & Chr(34) & Trim(rsTmp.Fields("NPartidosGanadosFuera").Value) & Chr(34)
        sLinea = sLinea & " PEF=" & Chr(34) & Trim(rsTmp.Fields("NPartidosEmpatadosFuera").Value) & Chr(34)
        sLinea = sLinea & " PPF=" & Chr(34) & Trim(rsTmp.Fields("NPartidosPerdidosFuera").Value) & Chr(34)
        sLinea = sLinea & " GFF=" & Chr(34) & Trim(rsTmp.Fields("NGolesAFavorFuera").Value) & Chr(34)
        sLinea = sLinea & " GCF=" & Chr(34) & Trim(rsTmp.Fields("NGolesEnContraFuera").Value) & Chr(34)

        sLinea = sLinea & " PTOC=" & Chr(34) & Trim(rsTmp.Fields("PuestoC").Value) & Chr(34)

        Select Case Datos_Compe.idTipoCompe
            Case 4
                ' GB is stored in hundredths and shown with one decimal, then a zero decimal is
                ' removed whichever separator the culture uses. 350 gives 3.5; 300 gives 3.0 and
                ' then 3; 1000 gives 10.0 and then 10.
                sGB = String.Format("{0:0.0}", (rsTmp.Fields("GB").Value / 100))
                sGB = Replace(sGB, ",0", "")
                sGB = Replace(sGB, ".0", "")

                sLinea = sLinea & " GB=" & Chr(34) & sGB & Chr(34)
        End Select

        sLinea = sLinea & " PI=" & Chr(34) & Trim(rsTmp.Fields("idEstado").Value) & Chr(34)

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 13, 113, 19, 119, 219, 72, 172, 272
                ' The listed sports write an empty COR; all other sports use abrEquipo, which the
                ' 12/112/212 queries already blank.
                sLinea = sLinea & " COR=" & Chr(34) & "" & Chr(34)
            Case Else
                sLinea = sLinea & " COR=" & Chr(34) & Trim(rsTmp.Fields("abrEquipo").Value) & Chr(34)
        End Select

        sLinea = sLinea & " PAIS=" & Chr(34) & Trim(rsTmp.Fields("Pais").Value) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(rsTmp.Fields("PaisCOI").Value) & Chr(34)

        ' VA is left out entirely at matchdays 0 and 1. From matchday 2 on, PuestoAnterior -1
        ' writes 0; otherwise VA is previous minus current, so 5 then 2 gives 3 and 2 then 5 gives
        ' -3.
        Select Case rsTmp.Fields("Jornada").Value
            Case 0, 1
            Case Else

                Select Case rsTmp.Fields("PuestoAnterior").Value
                    Case -1
                        sLinea = sLinea & " VA=" & Chr(34) & "0" & Chr(34)
                    Case Else
                        sLinea = sLinea & " VA=" & Chr(34) & Trim(rsTmp.Fields("PuestoAnterior").Value - rsTmp.Fields("Puesto").Value) & Chr(34)
                End Select

        End Select


        sLinea = sLinea & " PUNC=" & Chr(34) & Trim(rsTmp.Fields("NPuntosCasa").Value) & Chr(34)
        sLinea = sLinea & " PUNF=" & Chr(34) & Trim(rsTmp.Fields("NPuntosFuera").Value) & Chr(34)

        Select Case Datos_Compe.idTipoCompe
            Case 4
                ' Competition type 4 adds ConJ, ConG and ConP. It also adds two values computed
                ' over the entry's latest 10 finished matches: the current streak and the win-loss
                ' record.
                sLinea = sLinea & " PJCONF=" & Chr(34) & Trim(rsTmp.Fields("ConJ").Value) & Chr(34)
                sLinea = sLinea & " PGCONF=" & Chr(34) & Trim(rsTmp.Fields("ConG").Value) & Chr(34)
                sLinea = sLinea & " PPCONF=" & Chr(34) & Trim(rsTmp.Fields("ConP").Value) & Chr(34)
                sLinea = sLinea & " RACHA=" & Chr(34) & Trim(CSF_Sacar_Racha(10, rsTmp.Fields("idEquipo").Value)) & Chr(34)
                sLinea = sLinea & " ULT10=" & Chr(34) & Trim(CSF_Sacar_Ultimos_Partidos(10, rsTmp.Fields("idEquipo").Value)) & Chr(34)
        End Select


        ' Written as an element with an explicit closing tag, indented two tabs so it sits under
        ' its CLF.
        sLinea = sLinea & "></Equipo>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)
    End Sub


    ''' <summary>
    ''' Returns the names of the two players packed into a doubles idEquipo, each looked up in
    ''' Jugadores for the competition's sport and joined with " # ".
    ''' </summary>
    Function CSF_Sacar_Nombre_Jugadores_Dobles(ByVal iEqu As Integer) As String
        Dim rsTmp As ADODB.Recordset

        Dim sCodJug As String
        ' Only indices 1 and 2 are used.
        Dim iCodJug(2) As Integer
        Dim iJug As Short

        Dim sRetJug As String

        '---- Sacar Código Jugador 1 y 2 completos
        sCodJug = String.Format("{0:0000000000}", iEqu)

        ' idEquipo is padded to ten digits and split into two five-digit halves, and each half is
        ' added to idDeporte times 1,000,000. With sport 12 and 123400567 the text is 0123400567,
        ' which gives 12001234 and 12000567.
        iCodJug(1) = (Datos_Compe.idDeporte * 1000000) + CInt(Mid(sCodJug, 1, 5))
        iCodJug(2) = (Datos_Compe.idDeporte * 1000000) + CInt(Mid(sCodJug, 6, 5))

        sRetJug = ""

        For iJug = 1 To 2

            '-- Sacar nombres de los jugadores

            sql = "SELECT * FROM Jugadores"
            sql = sql & " WHERE idDeporte = " & Trim(Datos_Compe.idDeporte)
            sql = sql & "   AND idJugador = " & Trim(iCodJug(iJug))

            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdMySQL)

            ' The separator is added only when the text so far is non-blank. A missing player
            ' contributes a single space, so a missing first player yields a space followed by the
            ' second name, with no separator.
            If Trim(sRetJug) <> "" Then sRetJug = sRetJug & " # "

            If Not rsTmp.EOF Then
                sRetJug = sRetJug & Trim(rsTmp.Fields("nbJugador").Value)
            Else
                sRetJug = sRetJug & " "
            End If

            rsTmp.Close()
            rsTmp = Nothing

        Next

        Return sRetJug

    End Function

    ''' <summary>
    ''' Writes the single DG element with competition-level data. It reads sFichero_XML and
    ''' sFichero_XML_FG, so CSF_Generar must build both names before calling it. Event sports and
    ''' table sports get different attribute sets, and both end with TS, IDUNICO and TEMP.
    ''' </summary>
    Sub CSF_Seccion_Datos_Generales()
        '-----------------------------------------------------------------------------------------------------------
        '-- Añadir datos de la Competicion XML
        '-----------------------------------------------------------------------------------------------------------
        sLinea = "<DG ID=" & Chr(34) & Trim(Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)

        Select Case Datos_Compe.idDeporte

            Case 9, 109, 11, 10, 111, 211

                ' Event sports write the date and an unpadded matchday (0 becomes 1). Then come
                ' the fixed general key 999999, which matches the ID of the second JOR section,
                ' and whatever attributes Get_Atributos_PETA_PGRAL returns.
                sLinea = sLinea & " Fch=" & Chr(34) & Datos_JOR.sFec & Chr(34)

                If Datos_JOR.idJor = 0 Then
                    sLinea = sLinea & " JOR=" & Chr(34) & "1" & Chr(34)
                Else
                    sLinea = sLinea & " JOR=" & Chr(34) & Trim(Datos_JOR.idJor) & Chr(34)
                End If

                sLinea = sLinea & " CLFGRAL=" & Chr(34) & "999999" & Chr(34)

                sLinea = sLinea & " TCOM=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)
                sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)

                sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
                sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML_FG) & Chr(34)

                sLinea = sLinea & Get_Atributos_PETA_PGRAL()


            Case Else

                Select Case Datos_JOR.idFas


                    Case 0
                        ' Phase 0 writes empty FASE and FA with CODF 00. Any other phase takes its
                        ' title from Array_Titulos_Fases at the phase index, and writes both codes
                        ' as the phase padded to two digits.
                        sLinea = sLinea & " FASE=" & Chr(34) & "" & Chr(34)
                        sLinea = sLinea & " CODF=" & Chr(34) & "00" & Chr(34)
                        sLinea = sLinea & " FA=" & Chr(34) & "" & Chr(34)

                    Case Else

                        sLinea = sLinea & " FASE=" & Chr(34) & ANSI_To_UTF8(Trim(Array_Titulos_Fases(Datos_JOR.idFas))) & Chr(34)
                        sLinea = sLinea & " CODF=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idFas) & Chr(34)
                        sLinea = sLinea & " FA=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idFas) & Chr(34)

                End Select

                If Datos_JOR.idJor = 0 Then
                    ' Table sports pad the matchday to two digits and write 01 when it is 0, the
                    ' same rule the file name uses for its suffix.
                    sLinea = sLinea & " JOR=" & Chr(34) & "01" & Chr(34)
                Else
                    sLinea = sLinea & " JOR=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idJor) & Chr(34)
                End If

                sLinea = sLinea & " ELI=" & Chr(34) & "" & Chr(34)
                sLinea = sLinea & " TCOM=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)
                sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)

                sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
                sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML_FG) & Chr(34)

                sLinea = sLinea & " FE=" & Chr(34) & Trim(Datos_JOR.sFec) & Chr(34)

                sLinea = sLinea & " TEQU=" & Chr(34) & Trim(Datos_Compe.idTipoEquipo) & Chr(34)
                sLinea = sLinea & " DIV=" & Chr(34) & Trim(Datos_Compe.Division) & Chr(34)

                sLinea = sLinea & " TFAS=" & Chr(34) & Trim(Datos_JOR.idTipoFas) & Chr(34)

        End Select

        ' TS is local time as 14 digits with no separators: a four-digit year, then two-digit
        ' month, day, hour, minute and second.
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & _
                                              String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & _
                                              String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & _
                                              String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & _
                                              String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
                                              String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & Chr(34)

        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)

        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Writes one JOR element holding a CLF per event, with that event's Puesto rows under it.
    ''' idTipoClf 999999 selects general events (codes strictly between 100 and 300) at the matchday
    ''' returned by CSF_Sacar_Jornada_General. Any other value selects matchday events (codes below
    ''' 100) at the current matchday. Event 30 is excluded either way.
    ''' </summary>
    Sub CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(ByVal idTipoClf As Integer)
        Dim rsTmp As ADODB.Recordset

        '-- Recordset Cabecera
        sql = "SELECT Jornada "
        sql = sql & ", nbLoc"
        sql = sql & " FROM Calendario CAL"
        sql = sql & " WHERE CAL.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CAL.Jornada = " & Trim(Datos_JOR.idJor)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then
            ' The calendar's nbLoc for the current matchday becomes the JOR description; with no
            ' calendar row, sEtapa keeps whatever it held before.
            Datos_JOR.sEtapa = rsTmp.Fields("nbLoc").Value
        End If

        rsTmp.Close()
        rsTmp = Nothing

        '---------------------------------------------------------------------------------------
        '-- PASO 1 -- Sacar el Ranking de Pruebas
        '---------------------------------------------------------------------------------------
        sql = "SELECT CAL.Jornada as Jornada "

        sql = sql & ", nbLoc"
        sql = sql & ", ABS(idPruebaUnico) as idPruebaUnico"
        sql = sql & ", nbPrueba"
        sql = sql & ", idPrueba"
        sql = sql & " FROM Calendario CAL"

        '-- CalendarioPruebas
        sql = sql & " LEFT OUTER JOIN CalendarioPruebas PRU ON PRU.idCompe = CAL.idCompe"
        sql = sql & "                                      AND PRU.Jornada = CAL.Jornada"
        sql = sql & "                                      AND ABS(PRU.idPruebaUnico) NOT IN (30)"

        '-- FILTROS
        sql = sql & " WHERE CAL.idCompe = " & Trim(Datos_Compe.idCompe)

        Select Case idTipoClf
            Case 999999
                ' For the general section, with matchday 5 and general results last stored at
                ' matchday 3, the events of matchday 3 are listed.
                sql = sql & "   AND CAL.Jornada = " & Trim(CSF_Sacar_Jornada_General(Datos_JOR.idJor))
                sql = sql & "   AND ABS(idPruebaUnico) > 100 "
                sql = sql & "   AND ABS(idPruebaUnico) < 300 "
            Case Else
                sql = sql & "   AND CAL.Jornada = " & Trim(Datos_JOR.idJor)
                sql = sql & "   AND ABS(idPruebaUnico) < 100 "
        End Select

        ' Events are written in PRU.Orden order.
        sql = sql & " ORDER BY PRU.Orden"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        Select Case idTipoClf
            Case 999999
                ' The general section's JOR ID is the literal 999999; the matchday section uses
                ' the matchday number.
                sLinea = "<JOR ID=" & Chr(34) & Trim(idTipoClf) & Chr(34)
            Case Else
                sLinea = "<JOR ID=" & Chr(34) & Trim(Datos_JOR.idJor) & Chr(34)
        End Select

        sLinea = sLinea & "  DESC=" & Chr(34) & ANSI_To_UTF8(Datos_JOR.sEtapa) & Chr(34)

        sLinea = sLinea & ">"
        ' The JOR opening line is written before any event is read, so when no event matches, the
        ' output holds an empty JOR element.
        streamWriter.WriteLine(vbTab & sLinea)

        While Not rsTmp.EOF

            CSF_Seccion_CLF_Clasificaciones_Otros_Deportes(idTipoClf, rsTmp)

            ' For each event, the CLF opening line, its Puesto rows and the closing tag are
            ' written in that order. The event passes its idPrueba and the absolute value of
            ' idPruebaUnico.
            CSF_Seccion_PUESTO_Clasificaciones_Otros_Deportes(rsTmp.Fields("idPrueba").Value, rsTmp.Fields("idPruebaUnico").Value)

            '-- Cierre Seccion CLF
            streamWriter.WriteLine(vbTab & vbTab & "</CLF>")

            rsTmp.MoveNext()

        End While

        '-- Cierra Seccion JOR
        streamWriter.WriteLine(vbTab & "</JOR>")

        rsTmp.Close()
        rsTmp = Nothing

    End Sub
    ''' <summary>
    ''' Returns the latest matchday not after iJornada that has general results (idClf 99, event
    ''' 101), or iJornada itself when there are none. With such rows at matchdays 3 and 6, input 5
    ''' gives 3, input 7 gives 6 and input 2 gives 2.
    ''' </summary>
    Function CSF_Sacar_Jornada_General(ByVal iJornada As Short) As Short

        Dim iRet As Short
        Dim rsTmp As ADODB.Recordset

        iRet = iJornada

        '---- Recordset Cabecera
        sql = "SELECT MAX(Jornada) FROM ClasificacionPruebas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idClf = 99"
        sql = sql & "   AND idPruebaUnico = 101"

        sql = sql & "   AND Jornada <= " & Trim(iJornada)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then
            ' MAX returns one row holding NULL when nothing matches, so the NULL test, not EOF, is
            ' what detects missing data.
            If Not IsDBNull(rsTmp.Fields(0).Value) Then
                iRet = rsTmp.Fields(0).Value
            End If
        End If
        CSF_Sacar_Jornada_General = iRet

        rsTmp.Close()
        rsTmp = Nothing

    End Function
    ''' <summary>
    ''' Writes the opening CLF line of one event. The general section (999999) derives its ID, and
    ''' usually PrbID, from the event code minus 100. The matchday section uses the matchday as ID
    ''' and the stage name as ParDES. CLFPRB carries a class letter only for sports 11 and 111.
    ''' </summary>
    Sub CSF_Seccion_CLF_Clasificaciones_Otros_Deportes(ByVal idTipoClf As Integer, ByVal rsTmp As ADODB.Recordset)

        Select Case idTipoClf
            Case 999999

                Select Case Datos_Compe.idDeporte
                    Case 211, 9, 109

                        ' Example with code 103: sports 211, 9 and 109 write ID 3, the rest write
                        ' 03.
                        sLinea = "<CLF ID=" & Chr(34) & Trim(rsTmp.Fields("idPruebaUnico").Value - 100) & Chr(34)

                    Case Else

                        sLinea = "<CLF ID=" & Chr(34) & String.Format("{0:00}", rsTmp.Fields("idPruebaUnico").Value - 100) & Chr(34)

                End Select

                sLinea = sLinea & " ParDES=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbPrueba").Value)) & Chr(34)

                Select Case Datos_Compe.idDeporte
                    Case 9, 109
                        '---- provisional porque los 800 parece ser que no van y no sirve ANTIGUOS 1500 saco
                        sLinea = sLinea & " PrbID=" & Chr(34) & Trim(rsTmp.Fields("idPruebaUnico").Value - 100) & Chr(34)
                    Case Else

                        ' Outside sports 9 and 109, division 16 keeps the full code as PrbID
                        ' (103), and every other division subtracts 100 (3).
                        Select Case Datos_Compe.Division
                            Case 16
                                sLinea = sLinea & " PrbID=" & Chr(34) & Trim(rsTmp.Fields("idPruebaUnico").Value) & Chr(34)

                            Case Else
                                sLinea = sLinea & " PrbID=" & Chr(34) & Trim(rsTmp.Fields("idPruebaUnico").Value - 100) & Chr(34)

                        End Select

                End Select

            Case Else

                ' Matchday section: ID is the matchday and ParDES is the calendar's nbLoc for this
                ' event row.
                sLinea = "<CLF ID=" & Chr(34) & Trim(Datos_JOR.idJor) & Chr(34)

                sLinea = sLinea & " ParDES=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbLoc").Value)) & Chr(34)

                Select Case Datos_Compe.idDeporte
                    Case 9, 109
                        sLinea = sLinea & " PrbID=" & Chr(34) & Trim(rsTmp.Fields("idPruebaUnico").Value) & Chr(34)
                    Case Else

                        ' Padded to two digits except for sports 9 and 109, so 5 becomes 05.
                        sLinea = sLinea & " PrbID=" & Chr(34) & String.Format("{0:00}", rsTmp.Fields("idPruebaUnico").Value) & Chr(34)

                End Select


        End Select


        sLinea = sLinea & " PrbDES=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbPrueba").Value)) & Chr(34)
        sLinea = sLinea & " CLFIND=" & Chr(34) & "S" & Chr(34)

        ' Sport 11 class letters by code: 80 to 99 gives T, 191 and 192 give M, 181 to 185 give D,
        ' 193 to 195 give T, and any other code gives empty. Matchday codes are below 100 and
        ' general codes above 100, so the 80-99 case can match only in the matchday section and
        ' the other cases only in the general one.
        Select Case Datos_Compe.idDeporte
            Case 11

                Select Case rsTmp.Fields("idPruebaUnico").Value
                    Case 80 To 99
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "T" & Chr(34)
                    Case 191, 192
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "M" & Chr(34)
                    Case 181 To 185
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "D" & Chr(34)
                    Case 193 To 195 '--- RAMPA
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "T" & Chr(34)
                    Case Else
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "" & Chr(34)
                End Select

            Case 111

                ' Sport 111: codes 40 to 70 in the matchday section get G followed by the
                ' matchday, e.g. G5 at matchday 5; every other case writes an empty CLFPRB.
                Select Case rsTmp.Fields("idPruebaUnico").Value
                    Case 40 To 70
                        Select Case idTipoClf
                            Case 999999
                                sLinea = sLinea & " CLFPRB=" & Chr(34) & "" & Chr(34)
                            Case Else
                                sLinea = sLinea & " CLFPRB=" & Chr(34) & "G" & Trim(Datos_JOR.idJor) & Chr(34)
                        End Select

                    Case Else
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "" & Chr(34)
                End Select

            Case Else
                    sLinea = sLinea & " CLFPRB=" & Chr(34) & "" & Chr(34)

        End Select

        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)


    End Sub
    ''' <summary>
    ''' Writes one Puesto line per classified participant of one event, from ClasificacionPruebas
    ''' rows with idClf 1 or 99, joined to player, team, country and bib. The matchday filter
    ''' depends on the event code. Gaps are measured against the position-1 row, which ORDER BY
    ''' Puesto delivers first.
    ''' </summary>
    Sub CSF_Seccion_PUESTO_Clasificaciones_Otros_Deportes(ByVal idPrueba As Integer, ByVal idPruebaUnico As Short)
        Dim rsTmp As ADODB.Recordset

        '-- Añadidos 28/02/2012
        Dim sCON2 As String
        Dim sCON3 As String 'Pais
        Dim sCON4 As String
        Dim sCON7 As String
        Dim sCON8 As String
        Dim sPACOI As String

        '-- Variables IAAF
        Dim iEquValor As Short

        Dim sCONT As String
        Dim sCONP As String


        Dim tTIEMPO As TimeSpan
        Dim tTIEMPO_BASE As TimeSpan
        Dim tTIEMPO_STR As TimeSpan

        Dim iTIEMPO_STR_HOR As Short
        Dim iTIEMPO_STR_MIN As Short
        Dim iTIEMPO_STR_SEG As Short
        Dim iTIEMPO_STR_CES As Short

        Dim iTIEMPO_HOR As Short
        Dim iTIEMPO_MIN As Short
        Dim iTIEMPO_SEG As Short
        Dim iTIEMPO_CES As Short

        sCON2 = ""
        sCON3 = "" : sPACOI = ""
        sCON7 = ""

        '-- Lista de Resultados                                                                               
        sql = "SELECT Puesto "

        '-- Jugador
        sql = sql & ", CLF.idJugador"
        sql = sql & ", IFNULL(ncJugador,'') as ncJugador"

        sql = sql & ", IFNULL(JUG.Pais,'') as PaisJug"

        '-- Pais del Equipo
        sql = sql & ", IFNULL(EQU.Pais,'') as PaisEqu"

        '-- Equipo
        sql = sql & ", CLF.idEquipo"
        sql = sql & ", IFNULL(nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(abrEquipo,'') as abrEquipo"
        ' Participants without a JugadoresTemporadas row for this competition get bib 0.
        sql = sql & ", IFNULL(TEM.Dorsal,0) as Dorsal"

        '-- Tiempos
        sql = sql & ", Tiempo_hor"
        sql = sql & ", Tiempo_min"
        sql = sql & ", Tiempo_seg"
        sql = sql & ", Tiempo_dec"

        '-- Puntos
        sql = sql & ", Puntos"
        sql = sql & ", PuntosVR"

        '-- Vueltas
        sql = sql & ", Vueltas"

        '-- Abandonos
        sql = sql & ", EtapaAbandono"
        sql = sql & ", Abandono"
        sql = sql & ", Descalificado"

        '-- 23/05/2006
        '-- Codigo del PAIS XX
        sql = sql & ", IFNULL(PAISJ.PaisINT,'') as PaisCoiJug"

        '-- Codigo del PAIS XX
        sql = sql & ", IFNULL(PAISE.PaisINT,'') as PaisCoiEqu"

        '-- 31/10/2007 Reflejar los puestos campeon fem., juven., etc ...
        sql = sql & ", IFNULL(PuestosTmp,'') as PuestosTmp"

        sql = sql & " FROM ClasificacionPruebas CLF"

        '--- PAIS DEL JUGADOR
        sql = sql & " LEFT OUTER JOIN Jugadores JUG   ON JUG.idJugador = CLF.idJugador"

        '--- PAIS DEL EQUIPO
        sql = sql & " LEFT OUTER JOIN Equipos   EQU   ON EQU.idEquipo  = CLF.idEquipo"

        '--- TABLA DE PAISES
        sql = sql & " LEFT OUTER JOIN Paises    PAISJ ON PAISJ.Pais    = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAISE ON PAISE.Pais    = EQU.Pais"

        '-- NUMERO DORSAL DEL JUGADOR
        sql = sql & " LEFT OUTER JOIN JugadoresTemporadas TEM   ON TEM.idJugador = CLF.idJugador"
        sql = sql & "                                          AND TEM.idCompe   = CLF.idCompe"

        '-- Filtro Competicion + Fase + Jornada + Puesto
        sql = sql & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)

        sql = sql & "   AND idClf   IN(1, 99)"

        ' Event 106 takes every matchday up to the current one, with no idPrueba filter. Events
        ' 101 and 104 take the general matchday from CSF_Sacar_Jornada_General, and all other
        ' events take the current matchday; both of these groups also filter on idPrueba.
        Select Case idPruebaUnico
            Case 106
                sql = sql & "   AND CLF.Jornada <= " & Trim(Datos_JOR.idJor)
            Case 101, 104

                '-- Sacar jornada de carreras
                sql = sql & "   AND CLF.Jornada = " & Trim(CSF_Sacar_Jornada_General(Datos_JOR.idJor))
                sql = sql & "   AND CLF.idPrueba = " & Trim(idPrueba)
            Case Else
                sql = sql & "   AND CLF.Jornada = " & Trim(Datos_JOR.idJor)
                sql = sql & "   AND CLF.idPrueba = " & Trim(idPrueba)

        End Select

        sql = sql & "   AND CLF.idPruebaUnico = " & Trim(idPruebaUnico)

        Select Case idPruebaUnico
            Case 106
                sql = sql & " ORDER BY EtapaAbandono"
            Case Else
                sql = sql & " ORDER BY Puesto"
        End Select

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        While Not rsTmp.EOF


            '----------------------------------------------------------------------------------
            '-- Seccion XML -- Tab -- Puesto Participantes
            '----------------------------------------------------------------------------------
            sLinea = "<Puesto ID=" & Chr(34)
            Select Case idPruebaUnico
                Case 106

                    ' Event 106 writes ID as a single space instead of a position, matching its
                    ' EtapaAbandono ordering.
                    sLinea = sLinea & " "

                Case Else

                    '-- 02/07/2011 -- NUEVO
                    sLinea = sLinea & Trim(rsTmp.Fields("Puesto").Value)

            End Select

            sLinea = sLinea & Chr(34)
            sLinea = sLinea & " CJ=" & Chr(34) & Trim(rsTmp.Fields("idJugador").Value) & Chr(34)

            Select Case idPruebaUnico
                ' Codes 80 to 95 put PuestosTmp in NJ instead of the player's name.
                Case 80 To 95
                    sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("PuestosTmp").Value)) & Chr(34)
                Case Else
                    sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("ncJugador").Value)) & Chr(34)
            End Select

            sLinea = sLinea & " CE=" & Chr(34) & Trim(rsTmp.Fields("idEquipo").Value) & Chr(34)

            Select Case Datos_Compe.idDeporte
                ' Sports 9 and 109 show the team's short name, except events 4 and 104, which show
                ' the full name.
                Case 9, 109
                    Select Case idPruebaUnico
                        Case 4, 104
                            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & Chr(34)

                        Case Else
                            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("abrEquipo").Value)) & Chr(34)
                    End Select

                    sLinea = sLinea & " DO=" & Chr(34) & Trim(rsTmp.Fields("Dorsal").Value) & Chr(34)

                Case Else
                    sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & Chr(34)
                    sLinea = sLinea & " DO=" & Chr(34) & Trim(rsTmp.Fields("Dorsal").Value) & Chr(34)
            End Select

            sLinea = sLinea & " CON1=" & Chr(34) & "" & Chr(34)

            ' The position-1 row keeps the winner's time in the iTIEMPO_STR variables and writes
            ' its absolute time as CON7; each later row writes its gap to that time. These locals
            ' start at 0, so if no position-1 row has been read yet, the gap equals the row's own
            ' time.
            Select Case rsTmp.Fields("Puesto").Value
                Case 1

                    iTIEMPO_STR_HOR = rsTmp.Fields("Tiempo_hor").Value
                    iTIEMPO_STR_MIN = rsTmp.Fields("Tiempo_min").Value
                    iTIEMPO_STR_SEG = rsTmp.Fields("Tiempo_seg").Value
                    iTIEMPO_STR_CES = rsTmp.Fields("Tiempo_dec").Value

                    Select Case Datos_Compe.idDeporte
                        Case 111
                            'Multiplicamos por 100 los decimos de segando como en atletismo
                            iTIEMPO_STR_CES = iTIEMPO_STR_CES * 100
                    End Select

                    Select Case Datos_Compe.idDeporte
                        Case 9, 109, 211
                            ' Absolute winner time: whole seconds for 9, 109 and 211, three-digit
                            ' milliseconds for 11 and 10, and a single tenth digit for 111.
                            sCON7 = String.Format("{0:00}:{1:00}:{2:00}", rsTmp.Fields("Tiempo_hor").Value, rsTmp.Fields("Tiempo_min").Value, rsTmp.Fields("Tiempo_seg").Value)

                        Case 11, 10
                            sCON7 = String.Format("{0:00}:{1:00}:{2:00}.{3:000}", rsTmp.Fields("Tiempo_hor").Value, rsTmp.Fields("Tiempo_min").Value, rsTmp.Fields("Tiempo_seg").Value, rsTmp.Fields("Tiempo_dec").Value)

                        Case 111
                            sCON7 = String.Format("{0:00}:{1:00}:{2:00}.{3:0}", rsTmp.Fields("Tiempo_hor").Value, rsTmp.Fields("Tiempo_min").Value, rsTmp.Fields("Tiempo_seg").Value, rsTmp.Fields("Tiempo_dec").Value)

                    End Select

                Case Else

                    iTIEMPO_HOR = rsTmp.Fields("Tiempo_hor").Value
                    iTIEMPO_MIN = rsTmp.Fields("Tiempo_min").Value
                    iTIEMPO_SEG = rsTmp.Fields("Tiempo_seg").Value
                    iTIEMPO_CES = rsTmp.Fields("Tiempo_dec").Value

                    Select Case Datos_Compe.idDeporte
                        Case 111
                            'Multiplicamos por 100 los decimos de segando como en atletismo
                            iTIEMPO_CES = iTIEMPO_CES * 100
                    End Select

                    ' The fifth TimeSpan argument is milliseconds, so Tiempo_dec is used as
                    ' milliseconds, already scaled for 111. Example for sport 11: winner
                    ' 0:10:05.250 and this row 0:10:07.100 give a gap of 1.850 s, written
                    ' +00:00:01.850.
                    tTIEMPO_BASE = New TimeSpan(0, iTIEMPO_STR_HOR, iTIEMPO_STR_MIN, iTIEMPO_STR_SEG, iTIEMPO_STR_CES)
                    tTIEMPO_STR = New TimeSpan(0, iTIEMPO_HOR, iTIEMPO_MIN, iTIEMPO_SEG, iTIEMPO_CES)
                    tTIEMPO = tTIEMPO_STR.Subtract(tTIEMPO_BASE)

                    Select Case Datos_Compe.idDeporte
                        Case 9, 109, 211

                            ' Whole days are folded into the hour field, so a gap of 25 hours
                            ' prints as 25 rather than 01.
                            sCON7 = "+" & String.Format("{0:00}:{1:00}:{2:00}", tTIEMPO.Days * 24 + tTIEMPO.Hours, tTIEMPO.Minutes, tTIEMPO.Seconds)

                        Case 11, 10
                            sCON7 = "+" & String.Format("{0:00}:{1:00}:{2:00}.{3:000}", tTIEMPO.Days * 24 + tTIEMPO.Hours, tTIEMPO.Minutes, tTIEMPO.Seconds, tTIEMPO.Milliseconds)

                        Case 111
                            ' Milliseconds divided by 100 give the tenth digit: a 1.7 s gap is
                            ' written +00:00:01.7.
                            sCON7 = "+" & String.Format("{0:00}:{1:00}:{2:00}.{3:0}", tTIEMPO.Days * 24 + tTIEMPO.Hours, tTIEMPO.Minutes, tTIEMPO.Seconds, tTIEMPO.Milliseconds / 100)
                    End Select

                    ' A negative gap, meaning a time below the stored winner time, leaves a minus
                    ' sign in the text, and CON7 is then written empty.
                    If InStr(sCON7, "-") > 0 Then sCON7 = ""


            End Select

            ' CON2 holds the row's own result, which is points, abandoned stage, laps or time
            ' depending on sport and event.
            sCON2 = ""

            Select Case Datos_Compe.idDeporte
                Case 9, 109, 211

                    Select Case idPruebaUnico

                        Case 2, 3, 102, 103, 107
                            ' Integer division drops the last digit of the stored points: 157
                            ' gives 15. These events write no gap.
                            sCON2 = sCON2 & Trim(rsTmp.Fields("Puntos").Value \ 10)
                            sCON7 = ""
                        Case 106
                            sCON2 = sCON2 & Trim(rsTmp.Fields("EtapaAbandono").Value)
                            sCON7 = ""

                        Case Else

                            sCON2 = String.Format("{0:00}:{1:00}:{2:00}", rsTmp.Fields("Tiempo_hor").Value, rsTmp.Fields("Tiempo_min").Value, rsTmp.Fields("Tiempo_seg").Value)

                    End Select

                Case 11, 10
                    Select Case idPruebaUnico
                        Case 101, 104

                            ' Points are stored in tenths, and the decimal appears only when it is
                            ' non-zero: 157 gives 15.7, 150 gives 15.
                            sCON2 = sCON2 & Trim(rsTmp.Fields("Puntos").Value \ 10)

                            If rsTmp.Fields("Puntos").Value Mod 10 <> 0 Then
                                sCON2 = sCON2 & "." & Trim(rsTmp.Fields("Puntos").Value Mod 10)
                            End If

                            sCON7 = ""

                        Case 180 To 199

                            sCON2 = sCON2 & Trim(rsTmp.Fields("Puntos").Value \ 10)

                            If rsTmp.Fields("Puntos").Value Mod 10 <> 0 Then
                                sCON2 = sCON2 & "." & Trim(rsTmp.Fields("Puntos").Value Mod 10)
                            End If

                            sCON7 = ""

                        Case Else

                            ' Zero laps behind shows the full time. Otherwise the lap deficit
                            ' replaces both CON2 and CON7, e.g. +1 vuelta or +3 vueltas.
                            Select Case rsTmp.Fields("Vueltas").Value
                                Case 0

                                    sCON2 = String.Format("{0:00}:{1:00}:{2:00}.{3:000}", rsTmp.Fields("Tiempo_hor").Value, rsTmp.Fields("Tiempo_min").Value, rsTmp.Fields("Tiempo_seg").Value, rsTmp.Fields("Tiempo_dec").Value)

                                Case 1

                                    sCON2 = "+" & Trim(rsTmp.Fields("Vueltas").Value) & " vuelta"
                                    sCON7 = sCON2

                                Case Else

                                    sCON2 = "+" & Trim(rsTmp.Fields("Vueltas").Value) & " vueltas"
                                    sCON7 = sCON2
                            End Select

                    End Select

                Case 111

                    Select Case idPruebaUnico

                        Case 101, 104

                            sCON2 = sCON2 & Trim(rsTmp.Fields("Puntos").Value \ 10)

                            If rsTmp.Fields("Puntos").Value Mod 10 <> 0 Then
                                sCON2 = sCON2 & "." & Trim(rsTmp.Fields("Puntos").Value Mod 10)
                            End If

                            sCON7 = ""

                        Case Else
                            ' Sport 111 times show a single tenth digit, taken directly from
                            ' Tiempo_dec.
                            sCON2 = String.Format("{0:00}:{1:00}:{2:00}.{3:0}", rsTmp.Fields("Tiempo_hor").Value, rsTmp.Fields("Tiempo_min").Value, rsTmp.Fields("Tiempo_seg").Value, rsTmp.Fields("Tiempo_dec").Value)
                    End Select

            End Select

            '-----------------------------------------------------------------------------------------------
            '-- PAIS
            '-----------------------------------------------------------------------------------------------
            sCON3 = ""
            sPACOI = ""

            ' Events 4 and 104 use the team's country in sports 9, 109 and 211 and leave CON3 and
            ' PACOI empty in other sports. Every other event uses the player's country.
            Select Case idPruebaUnico
                Case 4, 104
                    Select Case Datos_Compe.idDeporte
                        Case 9, 109, 211
                            sCON3 = rsTmp.Fields("PaisEqu").Value
                            sPACOI = rsTmp.Fields("PaisCoiEqu").Value
                    End Select
                Case Else
                    sCON3 = rsTmp.Fields("PaisJug").Value
                    sPACOI = rsTmp.Fields("PaisCoiJug").Value
            End Select

            sLinea = sLinea & " CON2=" & Chr(34) & sCON2 & Chr(34)
            sLinea = sLinea & " CON3=" & Chr(34) & sCON3 & Chr(34)
            sLinea = sLinea & " PACOI=" & Chr(34) & sPACOI & Chr(34)
            sLinea = sLinea & " CON7=" & Chr(34) & sCON7 & Chr(34)

            '-----------------------------------------------------------------------------------------------
            '-- VALORES IAAF
            '-----------------------------------------------------------------------------------------------
            sCON4 = ""
            sCON8 = ""

            Select Case idPruebaUnico
                Case 101, 104

                    ' Events 101 and 104 put the value from CSF_Sacar_Numero_Carreras_Ganadas in
                    ' CON4, keyed by player and team.
                    sCON4 = CSF_Sacar_Numero_Carreras_Ganadas(rsTmp.Fields("idJugador").Value, rsTmp.Fields("idEquipo").Value)

                Case 5
                    Select Case Datos_Compe.idDeporte
                        Case 11, 10, 111

                            ' sCON2 is reused as scratch here. The CON2 attribute was already
                            ' appended above, so this points text reaches the output only as CON8.
                            ' Zero or negative points give an empty CON8.
                            sCON2 = ""
                            If rsTmp.Fields("Puntos").Value > 0 Then
                                sCON2 = sCON2 & Trim(rsTmp.Fields("Puntos").Value \ 10)
                                If rsTmp.Fields("Puntos").Value Mod 10 <> 0 Then
                                    sCON2 = sCON2 & "." & Trim(rsTmp.Fields("Puntos").Value Mod 10)
                                End If

                            End If
                            sCON8 = Trim(sCON2)

                    End Select

                Case 1, 20, 21
                    '-- 12/04/2008 Cambio porque en el Google no se ve el segundo XML
                    Select Case Datos_Compe.idDeporte
                        '---- Corto 11 y Largo 10
                        Case 11, 10, 111
                            ' Points and PuntosVR are summed in tenths and shown with one decimal
                            ' when needed: 123 plus 45 gives 168, written 16.8.
                            iEquValor = rsTmp.Fields("Puntos").Value + rsTmp.Fields("PuntosVR").Value
                            sCON2 = Trim(iEquValor \ 10)
                            If iEquValor Mod 10 <> 0 Then
                                sCON2 = sCON2 & "." & Trim(iEquValor Mod 10)
                            End If
                            sCON8 = Trim(sCON2)
                    End Select
            End Select

            sLinea = sLinea & " CON4=" & Chr(34) & sCON4 & Chr(34)
            sLinea = sLinea & " CON8=" & Chr(34) & sCON8 & Chr(34)
            sLinea = sLinea & " CON9=" & Chr(34) & "" & Chr(34)

            ' Abandono 0 or 1 is copied to CON10 with CON11 0. Value 2 gives CON10 0 and CON11 1,
            ' and value 3 gives CON10 0 and CON11 2. Any other value writes neither attribute.
            Select Case rsTmp.Fields("Abandono").Value
                Case 0, 1 '-- Abandono Galo, Libre
                    sLinea = sLinea & " CON10=" & Chr(34) & Trim(rsTmp.Fields("Abandono").Value) & Chr(34)
                    sLinea = sLinea & " CON11=" & Chr(34) & "0" & Chr(34)
                Case 2 '-- Abandono Lesion
                    sLinea = sLinea & " CON10=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CON11=" & Chr(34) & "1" & Chr(34)
                Case 3 '-- Abandono Descalificado
                    sLinea = sLinea & " CON10=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CON11=" & Chr(34) & "2" & Chr(34)
            End Select


            '-----------------------------------------------------------------------------------------------------------------------------------
            '-- 21/05/2003 Combinadas, Atletismo
            '-----------------------------------------------------------------------------------------------------------------------------------
            sCONT = ""
            sCONP = ""
            Select Case Datos_Compe.idDeporte
                ' CONT and CONP are filled only for events 101 and 104 in sports 11, 10 and 111,
                ' by the summing helpers; in every other case both are written empty.
                Case 11, 10, 111
                    Select Case idPruebaUnico
                        Case 101, 104 ' Caminata

                            sCONT = CSF_Sacar_Puntos_Carreras_SUM(rsTmp.Fields("idJugador").Value, rsTmp.Fields("idEquipo").Value)
                            sCONP = CSF_Sacar_Puestos_General_SUM(rsTmp.Fields("idJugador").Value, rsTmp.Fields("idEquipo").Value, idPruebaUnico)

                    End Select
            End Select

            sLinea = sLinea & " CONT=" & Chr(34) & sCONT & Chr(34)
            sLinea = sLinea & " CONP=" & Chr(34) & sCONP & Chr(34)

            sLinea = sLinea & "></Puesto>"
            ' Three tabs, so each Puesto line sits under its event's CLF.
            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)


            rsTmp.MoveNext()

        End While


        rsTmp.Close()
        rsTmp = Nothing

    End Sub

    ''' <summary>
    ''' Resolves matchday, phase, date and phase type into Datos_JOR before the file is built.
    ''' Values passed in Datos_Param are used as given when they suffice for the competition type.
    ''' Otherwise the latest matchday with standings is looked up, and for phase-based types also
    ''' the lowest phase.
    ''' </summary>
    Function CSF_Sacar_datos_Jornada() As Short
        '----------------------------------------------------------------------------------------------------------------
        '-- CSF_Sacar_datos_Jornada
        '----------------------------------------------------------------------------------------------------------------
        Dim rsTmp As ADODB.Recordset

        CSF_Sacar_datos_Jornada = 0

        Datos_JOR.idJor = Datos_Param.idJor
        Datos_JOR.idFas = Datos_Param.idFas

        '---- Fecha de hoy por defecto
        With Datos_JOR
            ' Today's date as DD-MM-YYYY is the fallback that stays when no calendar row is found.
            .sFec = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & "-" & _
                    String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & "-" & _
                    String.Format("{0:00}", My.Computer.Clock.LocalTime.Year)
        End With

        If Datos_JOR.idJor > 0 Then
            ' The date is looked up with the matchday and phase exactly as passed in.
            Datos_JOR.sFec = CSF_Sacar_Fecha_Jornada()
        End If

        ' Both are reset on every call so values from a previous run cannot carry over.
        Datos_JOR.iNroCLF = 0
        Datos_JOR.idTipoFas = 0

        '---- Si ya vienen los datos no hay que buscarlos
        Select Case Datos_Compe.idTipoCompe
            ' Types 1, 4 and 7 need only a matchday; types 2, 6 and 11 need both matchday and
            ' phase. When these are supplied, the function returns here with the date already read
            ' and the phase type left at 0.
            Case 1, 4, 7
                If Datos_JOR.idJor > 0 Then Exit Function
            Case 2, 6, 11
                If Datos_JOR.idJor > 0 And Datos_JOR.idFas > 0 Then Exit Function
        End Select

        Select Case Datos_Compe.idTipoCompe
            Case 7

                ' Type 7: the latest matchday with idClf 1 results becomes the matchday.
                sql = "SELECT MAX(Jornada) FROM ClasificacionPruebas"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND idClf   = 1"

                rsTmp = New ADODB.Recordset
                rsTmp.Open(sql, bdMySQL)

                If Not rsTmp.EOF Then
                    If Not IsDBNull(rsTmp.Fields(0).Value) Then
                        Datos_JOR.idJor = rsTmp.Fields(0).Value
                    End If
                End If

                rsTmp.Close()
                rsTmp = Nothing

                ' When still 0, sports 9, 109 and 211 fall back to the latest matchday with
                ' general results (idClf 99). In every case the matchday ends at 1 when nothing is
                ' found.
                If Datos_JOR.idJor = 0 Then

                    Select Case Datos_Compe.idDeporte
                        Case 9, 109, 211

                            sql = "SELECT MAX(Jornada) FROM ClasificacionPruebas"
                            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                            sql = sql & "   AND idClf   = 99"

                            rsTmp = New ADODB.Recordset
                            rsTmp.Open(sql, bdMySQL)

                            If Not rsTmp.EOF Then
                                If Not IsDBNull(rsTmp.Fields(0).Value) Then
                                    Datos_JOR.idJor = rsTmp.Fields(0).Value
                                End If
                            End If

                            rsTmp.Close()
                            rsTmp = Nothing

                            If Datos_JOR.idJor = 0 Then Datos_JOR.idJor = 1

                        Case Else
                            Datos_JOR.idJor = 1
                    End Select

                End If

            Case Else

                ' Without a phase, the lowest phase code that has standings is used, and the
                ' latest matchday is then taken within that phase. When either query finds
                ' nothing, the corresponding value from Datos_Param stays.
                If Datos_JOR.idFas = 0 Then

                    sql = "SELECT MIN(CodFase) FROM Clasificacion"
                    sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

                    rsTmp = New ADODB.Recordset
                    rsTmp.Open(sql, bdMySQL)

                    If Not rsTmp.EOF Then
                        If Not IsDBNull(rsTmp.Fields(0).Value) Then
                            Datos_JOR.idFas = rsTmp.Fields(0).Value
                        End If
                    End If

                    rsTmp.Close()
                    rsTmp = Nothing

                End If

                sql = "SELECT MAX(Jornada) FROM Clasificacion"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND codFase = " & Trim(Datos_JOR.idFas)

                rsTmp = New ADODB.Recordset
                rsTmp.Open(sql, bdMySQL)

                If Not rsTmp.EOF Then
                    If Not IsDBNull(rsTmp.Fields(0).Value) Then
                        Datos_JOR.idJor = rsTmp.Fields(0).Value
                    End If
                End If

                rsTmp.Close()
                rsTmp = Nothing

        End Select

        ' The date is read again because the matchday or phase may have changed above.
        Datos_JOR.sFec = CSF_Sacar_Fecha_Jornada()

        If Datos_JOR.idFas > 0 Then
            ' Only phases above 0 look up their type; phase 0 keeps type 0.
            Get_Sacar_Tipo_de_Fase(Datos_JOR.idFas)
        End If

    End Function

    ''' <summary>
    ''' Returns the date of the newest calendar row for the current competition, phase and matchday,
    ''' converted from AMD to D-M-A by Formatear_Fechas. With no row it returns Datos_JOR.sFec
    ''' unchanged.
    ''' </summary>
    Function CSF_Sacar_Fecha_Jornada() As String
        '----------------------------------------------------------------------------------------------------------------
        '-- CSF_Sacar_Fecha_Jornada
        '----------------------------------------------------------------------------------------------------------------
        Dim rsTmp As ADODB.Recordset

        CSF_Sacar_Fecha_Jornada = Datos_JOR.sFec

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND codFase = " & Trim(Datos_JOR.idFas)
        sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
        sql = sql & " ORDER BY Fecha DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then
            CSF_Sacar_Fecha_Jornada = Formatear_Fechas(rsTmp.Fields("Fecha").Value, "AMD", "D-M-A")
        End If

        rsTmp.Close()
        rsTmp = Nothing

    End Function

    '==========================================================
    '==  SECCION GENERAR XML --> CALENDARIO == RANKING
    '==========================================================

    Function CSF_Sacar_Racha(ByVal iNroPar As Short, ByVal iEqu As Integer) As String
        '----------------------------------------------------------------------------------------------------------------
        '-- CSF_Sacar_Racha -- Pasar idRanking idRankinEquipo
        '----------------------------------------------------------------------------------------------------------------
        Dim rsTmp As ADODB.Recordset
        ' Counts the current run of wins or losses for entry iEqu over its finished matches
        ' (idEstado 7) in the whole competition up to the matchday date, newest first. The run
        ' ends at the first result of the other kind or after iNroPar matches; a draw neither
        ' counts nor ends it. Losses come back negative: W, W, D, L gives 2, and L, L, W gives -2.
        Dim iCon As Short
        Dim iVictorias As Short
        Dim iDerrotas As Short

        '-- Recordset
        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND ( idLoc = " & Trim(iEqu) & " OR idVis =" & Trim(iEqu) & ")"
        sql = sql & "   AND idEstado = 7"

        '---- Hasta Fecha de hoy
        sql = sql & "   AND Fecha <= " & Chr(34) & Formatear_Fechas(Datos_JOR.sFec, "D-M-A", "AMD") & Chr(34)
        ' The matchday date is converted back to AMD and compared as quoted text, so matches dated
        ' after the matchday are left out.
        sql = sql & " ORDER BY Fecha DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        iCon = 0

        iVictorias = 0
        iDerrotas = 0
        While Not rsTmp.EOF

            iCon = iCon + 1 '-- Incrementar el contador
            ' The counter is checked after it is incremented, so at most iNroPar matches are
            ' examined; with none decided the result is 0.
            If iCon > iNroPar Then Exit While

            '-- Local
            If iEqu = rsTmp.Fields("idLoc").Value Then

                '-- Gana Local
                If rsTmp.Fields("ResLoc").Value > rsTmp.Fields("ResVis").Value Then
                    ' The entry's side decides which score comparison counts as a win: as home
                    ' side a higher ResLoc wins, as visitor a higher ResVis wins.
                    If iDerrotas > 0 Then Exit While
                    iVictorias = iVictorias + 1
                End If

                '-- Gana Visitante
                If rsTmp.Fields("ResLoc").Value < rsTmp.Fields("ResVis").Value Then
                    If iVictorias > 0 Then Exit While
                    iDerrotas = iDerrotas + 1
                End If

            Else

                '-- Gana Local
                If rsTmp.Fields("ResLoc").Value > rsTmp.Fields("ResVis").Value Then
                    If iVictorias > 0 Then Exit While
                    iDerrotas = iDerrotas + 1
                End If

                '-- Gana Visitante
                If rsTmp.Fields("ResLoc").Value < rsTmp.Fields("ResVis").Value Then
                    If iDerrotas > 0 Then Exit While
                    iVictorias = iVictorias + 1
                End If

            End If

            rsTmp.MoveNext()
        End While
        If iDerrotas > 0 Then
            CSF_Sacar_Racha = Trim(iDerrotas * -1)
        Else
            CSF_Sacar_Racha = Trim(iVictorias)
        End If

        rsTmp.Close()
        rsTmp = Nothing

    End Function
    ''' <summary>
    ''' Win-loss record over the entry's latest iNroPar finished matches in the current phase, up to
    ''' the current matchday and its date, written as wins-losses. Draws count as neither, so 10
    ''' matches with 2 draws give two numbers that add up to 8, e.g. 5-3.
    ''' </summary>
    Function CSF_Sacar_Ultimos_Partidos(ByVal iNroPar As Short, ByVal iEqu As Integer) As String
        '----------------------------------------------------------------------------------------------------------------
        '-- CSF_Sacar_Ultimos_Partidos -- Pasar idRanking idRankinEquipo
        '----------------------------------------------------------------------------------------------------------------
        Dim rsTmp As ADODB.Recordset
        Dim iCon As Short
        Dim iVictorias As Short
        Dim iDerrotas As Short

        '-- Recordset
        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND ( idLoc = " & Trim(iEqu) & " OR idVis =" & Trim(iEqu) & ")"
        sql = sql & "   AND idEstado = 7"
        sql = sql & "   AND codFase = " & Trim(Datos_JOR.idFas)
        sql = sql & "   AND Jornada <= " & Trim(Datos_JOR.idJor)

        '---- Hasta Fecha de hoy
        sql = sql & "   AND Fecha <= " & Chr(34) & Formatear_Fechas(Datos_JOR.sFec, "D-M-A", "AMD") & Chr(34)

        sql = sql & " ORDER BY Fecha DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        iCon = 0

        iVictorias = 0
        iDerrotas = 0
        While Not rsTmp.EOF

            iCon = iCon + 1 '-- Incrementar el contador
            If iCon > iNroPar Then Exit While

            '-- Local
            If iEqu = rsTmp.Fields("idLoc").Value Then

                '-- Gana Local
                If rsTmp.Fields("ResLoc").Value > rsTmp.Fields("ResVis").Value Then
                    iVictorias = iVictorias + 1
                End If

                '-- Gana Visitante
                If rsTmp.Fields("ResLoc").Value < rsTmp.Fields("ResVis").Value Then
                    iDerrotas = iDerrotas + 1
                End If

            Else

                '-- Gana Local
                If rsTmp.Fields("ResLoc").Value > rsTmp.Fields("ResVis").Value Then
                    iDerrotas = iDerrotas + 1
                End If

                '-- Gana Visitante
                If rsTmp.Fields("ResLoc").Value < rsTmp.Fields("ResVis").Value Then
                    iVictorias = iVictorias + 1
                End If


            End If

            rsTmp.MoveNext()
        End While

        ' Zero decided matches give 0-0.
        CSF_Sacar_Ultimos_Partidos = Trim(iVictorias) & "-" & Trim(iDerrotas)

        rsTmp.Close()
        rsTmp = Nothing

    End Function

End Module
