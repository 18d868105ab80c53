' Builds a results XML file for one round of a competition and publishes it. CRR_Generar first
' calls CRR_Sacar_datos_Jornada, which settles the phase, round and date in Datos_JOR from
' Datos_Param and the Calendario table. It then writes a DG element and one RE element per listed
' match through the shared streamWriter; football matches get GOL/TAR children and other sports
' get RCTOS children. Every helper builds its SQL in the shared sql variable and its element text
' in sLinea, so the calls must run one after another. The finished file is node-checked and copied
' from the storage folder to the online folder, and the outcome is returned as a Short code with a
' message in the ByRef sMensaje.
Imports System.IO
Imports ADODB

Module Modulos_Xml_CRR

    ''' <summary>
    ''' Entry point that returns CRR_Generar's code unchanged and passes its message back through
    ''' sMensaje.
    ''' </summary>
    Public Function CRR_Preparar(ByRef sMensaje As String) As Short

        CRR_Preparar = CRR_Generar(sMensaje)

    End Function

    ''' <summary>
    ''' Returns 0 on success with sMensaje naming the publishing folder, or one of these codes:
    ''' -2010 when no round is found, -2006 when the round date has no match to write, -9999
    ''' when the node check fails, -2003 when a copy fails,
    ''' and -3000 for any other exception, with its full text.
    ''' </summary>
    Public Function CRR_Generar(ByRef sMensaje As String) As Short

        ' Holds the status of each step in turn: first the round lookup, then the match listing.
        Dim iRetorno As Short

        Dim sDirectorio As String

        Dim iNroFechas As Short

        ' A success code of 0 is preset, so any path that ends without setting an error code
        ' returns 0.
        CRR_Generar = 0

        ' This must run before anything else, because the file name, the DG attributes and every
        ' match query below read the Datos_JOR values it fills.
        iRetorno = CRR_Sacar_datos_Jornada()
        If iRetorno < 0 Then
            sMensaje = "NO EXISTEN PARTIDOS PARA LA COMPETICION = " & Datos_Param.iCom.ToString & " FEC=" & Datos_Param.sFecCrr & " FAS=" & Datos_Param.idFas.ToString & " JOR=" & Datos_Param.idJor.ToString
            CRR_Generar = -2010
            Exit Function
        End If

        '---------------------------------------------------------------------------------------------------------------------------
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        ' The name is TipoXml, then the 5-digit competition, the 2-digit phase and the 2-digit
        ' round, joined by underscores. For example, competition 42 in phase 1, round 3 gives
        ' TipoXml_00042_01_03.Xml. The phase and round come from Datos_JOR, which the lookup may
        ' have replaced, and not from the parameters.
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idFas)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idJor)
        sFichero_XML = sFichero_XML & ".Xml"
        '..........................................................................................................................
        sFichero_XML_FG = "CR1_" & String.Format("{0:00000}", Datos_Param.iCom)
        ' This second name depends only on the competition, so each copy made under it overwrites
        ' the previous one for that competition. For example, competition 42 gives CR1_00042.Xml.
        sFichero_XML_FG = sFichero_XML_FG & ".Xml"
        '---------------------------------------------------------------------------------------------------------------------------


        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' The writer is created before the Try, so an exception while opening the storage path
        ' reaches the caller and does not become -3000. The False argument truncates any earlier
        ' file with the same name.
        streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)

        Try

            ' Chr(34) supplies each double quote of the XML declaration.
            streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & _
                                   Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")

            streamWriter.WriteLine("<CRR>")

            '-------------------------------------------------------------------------------
            CRR_Seccion_Datos_Generales()
            '-------------------------------------------------------------------------------

            iNroFechas = CRR_Sacar_Numero_Fechas_Distintas()

            ' This is called before Datos_JOR.idTipoFas is read for the match listing below.
            Get_Sacar_Tipo_de_Fase(Datos_JOR.idFas)

            ' RES is opened and closed here around the match listing, so the file still gets
            ' closing tags when the listing stops early with -2006.
            streamWriter.WriteLine(Chr(9) & "<RES>")

            sMensaje = ""
            ' sMensaje is cleared first, so afterwards it holds only the listing's error text, if
            ' there is any.
            iRetorno = CRR_Seccion_Partidos(iNroFechas, Datos_JOR.idTipoFas, sMensaje)

            streamWriter.WriteLine(Chr(9) & "</RES>")


            streamWriter.WriteLine("</CRR>")

            ' The writer is flushed and closed before the node check and the copies, because both
            ' of those read the file from disk.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            ' -2006 keeps the match listing's message; the file stays in storage.
            If iRetorno < 0 Then
                CRR_Generar = iRetorno
                Exit Function
            End If

            ' The check gets a comma-separated list of opening tags that must be present. Any
            ' non-empty reply counts as a failure, and that reply becomes the message returned
            ' with -9999.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
            If Not sMensaje = "" Then
                CRR_Generar = -9999
                Exit Function
            End If


            Try

                ' The file is copied to the online folder under its own name. True lets the copy
                ' overwrite a file left by an earlier run.
                File.Copy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML, True)
                ' vbCr line breaks split the success message, and the message names only the
                ' online folder.
                sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine

            Catch ex As System.Exception

                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                CRR_Generar = -2003
                Exit Function

            End Try

            ' The second copy under the CR1 name happens only when a non-zero round was passed in.
            ' This matches the FG attribute written in CRR_Seccion_Datos_Generales, which uses the
            ' CR1 name only in that same case.
            If Not Datos_Param.idJor = 0 Then
                Try

                    File.Copy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG, True)

                Catch ex As System.Exception

                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG
                    CRR_Generar = -2003
                    Exit Function

                End Try
            End If

        Catch ex As System.Exception

            ' The writer may already be Nothing if the exception came after the normal close, so
            ' the check avoids closing it twice.
            If streamWriter IsNot Nothing Then
                streamWriter.Flush()
                streamWriter.Close()
                streamWriter = Nothing
            End If

            CRR_Generar = -3000
            sMensaje = "Error CRR_Generar: " & ex.ToString()

        End Try

    End Function

    Public Sub CRR_Seccion_Datos_Generales()

        '...............................................................................................

        sLinea = "<DG ID=" & Chr(34) & String.Format("{0:0000}", Datos_Compe.idCompe) & Chr(34)
        ' Each attribute value is wrapped in Chr(34) quotes. Free text such as the competition
        ' name goes through ANSI_To_UTF8 so that it matches the UTF-8 writer.
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " JO=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idJor) & Chr(34)
        ' For a phase of zero or below, FA is written as an empty attribute instead of 00.
        If Datos_JOR.idFas > 0 Then
            sLinea = sLinea & " FA=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idFas) & Chr(34)
        Else
            sLinea = sLinea & " FA=" & Chr(34) & Chr(34)
        End If
        ' The round date is converted from the AMD layout to D-M-A, the format names being those
        ' passed to Formatear_Fechas.
        sLinea = sLinea & " FE=" & Chr(34) & Formatear_Fechas(Datos_JOR.sFec, "AMD", "D-M-A") & Chr(34)


        '.................................................................................
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(CStr(Datos_Compe.idDeporte)) & Chr(34)
        ' FN needs sFichero_XML to be set already, so CRR_Generar must build the file names before
        ' it calls this method.
        sLinea = sLinea & " TIP=" & Chr(34) & Trim(CStr(Datos_Compe.idTipoCompe)) & Chr(34)
        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)

        ' FG names the published file that holds this content. With no round parameter it is the
        ' same file as FN; otherwise it is the per-competition CR1 copy.
        If Datos_Param.idJor = 0 Then
            sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        Else
            sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML_FG) & Chr(34)
        End If

        ' The attribute text returned by this helper is appended as it is, so it must begin with
        ' its own leading space.
        sLinea = sLinea & Get_Atributos_NFAS_NJOR_NGRU()

        sLinea = sLinea & " TEQU=" & Chr(34) & Trim(CStr(Datos_Compe.idTipoEquipo)) & Chr(34)
        sLinea = sLinea & " DIV=" & Chr(34) & Trim(CStr(Datos_Compe.Division)) & Chr(34)
        ' TS is a 14-digit local timestamp in year, month, day, hour, minute, second order, each
        ' part zero-padded. LocalTime is read once per part, so a second boundary can pass between
        ' two reads.
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & Chr(34)
        sLinea = sLinea & " WIDSEASON=" & Chr(34) & Trim(CStr(Datos_Compe.idSeasonOpta)) & Chr(34)

        sLinea = sLinea & " WIDCOMP=" & Chr(34) & Trim(CStr(Datos_Compe.idCompeOpta)) & Chr(34)

        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(CStr(Datos_Compe.idCompeUnico)) & Chr(34)

        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(CStr(Datos_Compe.Temporada)) & Chr(34)

        '................................
        sLinea = sLinea & "></DG>"

        streamWriter.WriteLine(Chr(9) & sLinea)


    End Sub

    ''' <summary>
    ''' Writes one RE element per listed match, plus its children. The caller must already have
    ''' written the opening RES tag.
    ''' </summary>
    Public Function CRR_Seccion_Partidos(ByVal iNroFechas As Short, ByVal iTipoFase As Short, ByRef sMensaje As String) As Short

        ' The count keeps running across both date passes, so RE IDs are numbered 1, 2, 3 and so
        ' on through the whole file.
        Dim iCntPartidos As Short

        Dim sGrupo As String

        Dim rsTmp As Recordset

        Dim iMarcadorLocal, iMarcadorVisitante As Short
        Dim iContadorGoles, iContadorTarjetas As Short
        Dim tBusEqu, tBusEqu2 As tEqu

        Dim iContadorFechas As Short
        Dim bPartidoJugado As Boolean

        CRR_Seccion_Partidos = 0

        sMensaje = ""

        iCntPartidos = 0

        ' iNroFechas is 0 or 1. Pass 0 lists the matches on the round's date, and pass 1, when it
        ' runs, lists the round's matches on any other date. This way the matches on the round's
        ' own date always come first.
        For iContadorFechas = 0 To iNroFechas

            '---------------------------------------------------------
            sql = "SELECT CAL.* "
            ' A stadium id of 0 gives an empty stadium name. A missing Estadios row also gives an
            ' empty name through IFNULL, so the later Trim never receives Null.
            sql = sql & ", CASE CAL.idEstadio "
            sql = sql & "    WHEN 0 THEN ''"
            sql = sql & "    ELSE   IFNULL(EST.nbEstadio,'') "
            sql = sql & "  END as nbEstadio"
            ' When no TV row joins (only class 1, category 1 rows qualify), the value becomes
            ' ",,". After the outer commas are cut off at CTVS this gives an empty list.
            sql = sql & ", IFNULL(idsTelevisiones,',,') AS idsTelevisiones"
            sql = sql & " FROM Calendario CAL"
            sql = sql & " LEFT OUTER JOIN Estadios     EST ON EST.idEstadio = CAL.idEstadio"
            sql = sql & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
            sql = sql & "                                      AND TV.idClase = 1"
            sql = sql & "                                      AND TV.idCategoria = 1"
            sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))

            Select Case Datos_Compe.idTipoCompe

                Case 1, 4

                    ' Competition types 1 and 4 filter by round only, and types 2, 6 and 11 also
                    ' filter by phase. Any other type is filtered by competition alone.
                    sql = sql & " AND Jornada    = " & Trim(CStr(Datos_JOR.idJor))

                Case 2, 6, 11

                    sql = sql & " AND CodFase = " & Trim(CStr(Datos_JOR.idFas))
                    sql = sql & " AND Jornada = " & Trim(CStr(Datos_JOR.idJor))

            End Select

            ' The date filter is the only difference between the two passes. It has to match
            ' CRR_Sacar_Numero_Fechas_Distintas so that pass 1 runs only when it has rows.
            Select Case iContadorFechas
                Case 0
                    sql = sql & " AND Fecha =  '" & Texto_SQL(Trim(Datos_JOR.sFec)) & "'"
                Case Else
                    sql = sql & " AND Fecha <> '" & Texto_SQL(Trim(Datos_JOR.sFec)) & "'"
            End Select

            ' Rows with status 100 are left out here, just as they are in the date count and in
            ' the exact round lookup.
            sql = sql & " AND idEstado <> 100"

            sql = sql & " ORDER BY Fecha, Hora"

            rsTmp = New Recordset

            rsTmp.Open(sql, bdMySQL)

            ' If either pass finds no rows, the listing stops with -2006. Any RE elements written
            ' in an earlier pass remain in the file, and the message carries the failing SQL.
            If rsTmp.EOF Then
                sMensaje = String.Format("{0:00000}", Datos_Compe.idCompe) & "-CRR-Error. No existe en calendario " & Trim(sql)
                CRR_Seccion_Partidos = -2006
                rsTmp.Close()
                Exit For
            End If

            ' Each row becomes one RE element. Its attributes are appended to sLinea in a fixed
            ' order, and the line is written once it is complete.
            While Not rsTmp.EOF

                ' The counters must be reset for each match, because
                ' CRR_Sacar_Numero_Goles_Tarjetas adds to them without clearing them.
                iContadorGoles = 0
                iContadorTarjetas = 0

                ' A match counts as played when its status is non-zero, or when its status is 0
                ' but the score is not 0-0. Only played matches are queried for goals and cards.
                If Not rsTmp.Fields("idEstado").Value = 0 Then
                    bPartidoJugado = True
                Else
                    If Not ((rsTmp.Fields("ResLoc").Value = 0) And (rsTmp.Fields("ResVis").Value = 0)) Then
                        bPartidoJugado = True
                    Else
                        bPartidoJugado = False
                    End If
                End If

                If bPartidoJugado Then
                    CRR_Sacar_Numero_Goles_Tarjetas(rsTmp.Fields("idCal").Value, iContadorGoles, iContadorTarjetas)
                End If

                iCntPartidos = iCntPartidos + 1

                sGrupo = ""
                sLinea = "<RE ID = " & Chr(34) & Trim(CStr(iCntPartidos)) & Chr(34)
                ' A Null Grupo becomes an empty GR. An empty group also enables the CON2 block
                ' below.
                If Not IsDBNull(rsTmp.Fields("Grupo").Value) Then
                    sGrupo = Trim(rsTmp.Fields("Grupo").Value)
                End If
                sLinea = sLinea & " GR=" & Chr(34) & Trim(sGrupo) & Chr(34)

                sLinea = sLinea & " CL=" & Chr(34) & String.Format("{0:0000}", rsTmp.Fields("idLoc").Value) & Chr(34)
                sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbLoc").Value)) & Chr(34)
                sLinea = sLinea & " CV=" & Chr(34) & String.Format("{0:0000}", rsTmp.Fields("idVis").Value) & Chr(34)
                sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbVis").Value)) & Chr(34)
                sLinea = sLinea & " GL=" & Chr(34) & Trim(rsTmp.Fields("ResLoc").Value) & Chr(34)
                sLinea = sLinea & " GV=" & Chr(34) & Trim(rsTmp.Fields("ResVis").Value) & Chr(34)

                sLinea = sLinea & " FP=" & Chr(34) & Formatear_Fechas(rsTmp.Fields("Fecha").Value, "AMD", "D-M-A") & Chr(34)

                If IsDBNull(rsTmp.Fields("Hora").Value) Then
                    sLinea = sLinea & " HI=" & Chr(34) & " " & Chr(34)
                Else
                    ' Hora is read as HHMM text. For example, "2030" is written as 20:30, and a
                    ' Null Hora is written as a single space.
                    sLinea = sLinea & " HI=" & Chr(34) & Mid(Trim(rsTmp.Fields("Hora").Value), 1, 2) & ":" & Mid(Trim(rsTmp.Fields("Hora").Value), 3, 2) & Chr(34)
                End If

                sLinea = sLinea & " ES=" & Chr(34) & Trim(rsTmp.Fields("idEstado").Value) & Chr(34)

                '.....................................................................................................
                Select Case Datos_Compe.idDeporte
                    ' Only sports 1 and 101 carry goal and card counts and penalty scores on the
                    ' RE line.
                    Case 1, 101     '   FUTBOL
                        sLinea = sLinea & " NG=" & Chr(34) & Trim(CStr(iContadorGoles)) & Chr(34)
                        sLinea = sLinea & " NT=" & Chr(34) & Trim(CStr(iContadorTarjetas)) & Chr(34)
                        sLinea = sLinea & " PL=" & Chr(34) & Trim(rsTmp.Fields("PenLoc").Value) & Chr(34)
                        sLinea = sLinea & " PV=" & Chr(34) & Trim(rsTmp.Fields("PenVis").Value) & Chr(34)
                End Select
                '.....................................................................................................

                sLinea = sLinea & " EST=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEstadio").Value)) & Chr(34)

                ' IDPAR is the match's idCal, which is also the key used by every Carrusel lookup
                ' in this module.
                sLinea = sLinea & " IDPAR=" & Chr(34) & Trim(rsTmp.Fields("idCal").Value) & Chr(34)

                Select Case Datos_Compe.idDeporte

                    ' For these sport codes, CORL and CORV are written empty and no team lookup is
                    ' made.
                    Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                        '....................................................................................................................................
                        sLinea = sLinea & " CORL=" & Chr(34) & Chr(34)
                        sLinea = sLinea & " CORV=" & Chr(34) & Chr(34)
                        '....................................................................................................................................

                    Case Else
                        '....................................................................................................................................
                        tBusEqu = Get_Datos_Equipos(rsTmp.Fields("idLoc").Value)
                        ' The abrEquipo of each side's team record fills CORL and CORV.
                        tBusEqu2 = Get_Datos_Equipos(rsTmp.Fields("idVis").Value)

                        sLinea = sLinea & " CORL=" & Chr(34) & ANSI_To_UTF8(tBusEqu.abrEquipo) & Chr(34)
                        sLinea = sLinea & " CORV=" & Chr(34) & ANSI_To_UTF8(tBusEqu2.abrEquipo) & Chr(34)
                        '....................................................................................................................................

                End Select

                ' GSDirecto 0 to 3 set the GD and GDN flags. Values 1 to 3 always get a CP code,
                ' while 0 gets one only when GsFicha is positive. Any other value writes none of
                ' GD, GDN or CP.
                Select Case rsTmp.Fields("GSDirecto").Value

                    Case 0

                        sLinea = sLinea & " GD=" & Chr(34) & "0" & Chr(34)
                        sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)

                        If rsTmp.Fields("GsFicha").Value > 0 Then

                            sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, rsTmp) & Chr(34)

                        Else

                            sLinea = sLinea & " CP=" & Chr(34) & Chr(34)

                        End If

                    Case 1

                        sLinea = sLinea & " GD=" & Chr(34) & "1" & Chr(34)
                        sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
                        sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, rsTmp) & Chr(34)

                    Case 2

                        sLinea = sLinea & " GD=" & Chr(34) & "0" & Chr(34)
                        sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
                        sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, rsTmp) & Chr(34)

                    Case 3

                        sLinea = sLinea & " GD=" & Chr(34) & "1" & Chr(34)
                        sLinea = sLinea & " GDN=" & Chr(34) & "1" & Chr(34)
                        sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, rsTmp) & Chr(34)

                End Select

                ' The CON2 and CODG attributes, and the first-leg score, are written only for
                ' competition type 2 when the match has no group.
                Select Case Datos_Compe.idTipoCompe

                    Case 2

                        If Trim(sGrupo) = "" Then
                            sLinea = sLinea & " CON2=" & Chr(34)
                            ' Clf "L" names the home side and gives its id, and "V" does the same
                            ' for the away side. Any other non-Null text is written as it is, with
                            ' an empty CODG.
                            Select Case Trim(rsTmp.Fields("Clf").Value)
                                Case "L"
                                    sLinea = sLinea & ANSI_To_UTF8(Trim(rsTmp.Fields("nbLoc").Value))
                                    sLinea = sLinea & Chr(34)

                                    sLinea = sLinea & " CODG=" & Chr(34)
                                    sLinea = sLinea & Trim(rsTmp.Fields("idLoc").Value)
                                    sLinea = sLinea & Chr(34)

                                Case "V"
                                    sLinea = sLinea & ANSI_To_UTF8(Trim(rsTmp.Fields("nbVis").Value))
                                    sLinea = sLinea & Chr(34)

                                    sLinea = sLinea & " CODG=" & Chr(34)
                                    sLinea = sLinea & Trim(rsTmp.Fields("idVis").Value)
                                    sLinea = sLinea & Chr(34)

                                Case Else
                                    If Not IsDBNull(rsTmp.Fields("Clf").Value) Then
                                        sLinea = sLinea & ANSI_To_UTF8(Trim(rsTmp.Fields("Clf").Value))
                                    End If
                                    sLinea = sLinea & Chr(34)

                                    sLinea = sLinea & " CODG=" & Chr(34)
                                    sLinea = sLinea & Chr(34)

                            End Select

                            ' For phase type 2, from round 2 onward, the reversed fixture's score
                            ' from round 1 is added as IGL and IGV, seen from this match's home
                            ' side.
                            If (Datos_JOR.idJor > 1) And iTipoFase = 2 Then

                                iMarcadorLocal = 0
                                iMarcadorVisitante = 0

                                Call Get_Resultado_Partido_Ida(rsTmp.Fields("idLoc").Value, rsTmp.Fields("idVis").Value, iMarcadorLocal, iMarcadorVisitante)

                                sLinea = sLinea & " IGL=" & Chr(34) & Trim(CStr(iMarcadorLocal)) & Chr(34)
                                sLinea = sLinea & " IGV=" & Chr(34) & Trim(CStr(iMarcadorVisitante)) & Chr(34)

                            End If


                        End If

                End Select

                ' A Null GSFicha gives GF 0; otherwise GsFicha is written, unless a VB error is
                ' pending in Err.
                If Not IsDBNull(rsTmp.Fields("GSFicha").Value) Then
                    If Not Err.Number = 0 Then
                        sLinea = sLinea & " GF=" & Chr(34) & "0" & Chr(34)
                    Else
                        sLinea = sLinea & " GF=" & Chr(34) & Trim(rsTmp.Fields("GsFicha").Value) & Chr(34)
                    End If
                Else
                    sLinea = sLinea & " GF=" & Chr(34) & "0" & Chr(34)
                End If

                ' The end time is looked up only for status 7 matches; every other status gets an
                ' empty HF.
                If rsTmp.Fields("idEstado").Value = 7 Then
                    sLinea = sLinea & " HF=" & Chr(34) & CRR_Sacar_Hora_Fin_Partido(rsTmp.Fields("idCal").Value) & Chr(34)
                Else
                    sLinea = sLinea & " HF=" & Chr(34) & Chr(34)
                End If

                ' A country is written with its COI code from Get_PaisCOI. A Null country leaves
                ' both PAISL and PACOIL empty, and the same holds for the away side below.
                If Not IsDBNull(rsTmp.Fields("PaisLoc").Value) Then
                    sLinea = sLinea & " PAISL=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisLoc").Value)) & Chr(34)
                    sLinea = sLinea & " PACOIL=" & Chr(34) & ANSI_To_UTF8(Get_PaisCOI(Trim(rsTmp.Fields("PaisLoc").Value))) & Chr(34)
                Else
                    sLinea = sLinea & " PAISL=" & Chr(34) & Chr(34)
                    sLinea = sLinea & " PACOIL=" & Chr(34) & Chr(34)
                End If
                If Not IsDBNull(rsTmp.Fields("PaisVis").Value) Then
                    sLinea = sLinea & " PAISV=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisVis").Value)) & Chr(34)
                    sLinea = sLinea & " PACOIV=" & Chr(34) & ANSI_To_UTF8(Get_PaisCOI(Trim(rsTmp.Fields("PaisVis").Value))) & Chr(34)
                Else
                    sLinea = sLinea & " PAISV=" & Chr(34) & Chr(34)
                    sLinea = sLinea & " PACOIV=" & Chr(34) & Chr(34)
                End If

                If Not IsDBNull(rsTmp.Fields("idEstadio").Value) Then
                    sLinea = sLinea & " NES=" & Chr(34) & Trim(rsTmp.Fields("idEstadio").Value) & Chr(34)
                Else
                    sLinea = sLinea & " NES=" & Chr(34) & Chr(34)
                End If


                ' Only sports 1 and 101 get a referee. The first entry of Datos_Arbitros, filled
                ' by Get_Arbitros_Partido, is used.
                Select Case Datos_Compe.idDeporte

                    Case 1, 101
                        '......................................................................................................................
                        Call Get_Arbitros_Partido(rsTmp.Fields("idCal").Value)
                        sLinea = sLinea & " ARB=" & Chr(34) & ANSI_To_UTF8(Datos_Arbitros(0).nbArbitro) & Chr(34)
                        sLinea = sLinea & " NAR=" & Chr(34) & Trim(CStr(Datos_Arbitros(0).idArbitro)) & Chr(34)
                        '......................................................................................................................

                End Select


                Select Case Datos_Compe.idDeporte

                    Case 1, 101
                        '..................................................................................................................
                        If Not rsTmp.Fields("idEstado").Value = 0 Then
                            ' Football minutes are worked out from Carrusel events and timing rows
                            ' for any match with a non-zero status. Other sports write the stored
                            ' Minuto column instead.
                            sLinea = sLinea & " MIN=" & Chr(34) & Trim(CRR_Sacar_Minuto_Partido(rsTmp.Fields("idCal").Value, rsTmp.Fields("idEstado").Value)) & Chr(34)
                        Else
                            sLinea = sLinea & " MIN=" & Chr(34) & Chr(34)
                        End If
                        '..................................................................................................................

                    Case Else

                        If Not IsDBNull(rsTmp.Fields("Minuto").Value) Then
                            sLinea = sLinea & " MIN=" & Chr(34) & Trim(CStr(rsTmp.Fields("Minuto").Value)) & Chr(34)
                        Else
                            sLinea = sLinea & " MIN=" & Chr(34) & Chr(34)
                        End If

                End Select

                ' Null UTC fields are written as empty attributes, while a Null idCalOpta is
                ' written as -1.
                If Not IsDBNull(rsTmp.Fields("FechaUTC").Value) Then
                    sLinea = sLinea & " TUTC=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("FechaUTC").Value)) & Chr(34)
                Else
                    sLinea = sLinea & " TUTC=" & Chr(34) & Chr(34)
                End If
                If Not IsDBNull(rsTmp.Fields("DesUTC").Value) Then
                    sLinea = sLinea & " DTL=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("DesUTC").Value)) & Chr(34)
                Else
                    sLinea = sLinea & " DTL=" & Chr(34) & Chr(34)
                End If

                If Not IsDBNull(rsTmp.Fields("idCalOpta").Value) Then
                    sLinea = sLinea & " WIDPAR=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("idCalOpta").Value)) & Chr(34)
                Else
                    sLinea = sLinea & " WIDPAR=" & Chr(34) & "-1" & Chr(34)
                End If

                ' The first and last characters are cut off. For example, ",5,7," becomes 5,7 and
                ' the ",," default becomes empty.
                sLinea = sLinea & " CTVS=" & Chr(34) & Mid(Trim(rsTmp.Fields("idsTelevisiones").Value), 2, (Len(rsTmp.Fields("idsTelevisiones").Value)) - 2) & Chr(34)

                sLinea = sLinea & ">"

                ' The RE line must be written before the child sections, because
                ' CRR_Seccion_Partes_Cuartos reuses sLinea and would overwrite an unwritten line.
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                Select Case Datos_Compe.idDeporte

                    Case 1, 101
                        '..................................................................................................................
                        ' solo futbol
                        '----------------
                        If Not iContadorGoles = 0 Then
                            ' GOL children are queried only when the goal count is non-zero, and
                            ' TAR children only when the card count is non-zero.
                            Call CRR_Seccion_Goles_Tarjetas("G", rsTmp.Fields("idCal").Value, rsTmp.Fields("idLoc").Value, rsTmp.Fields("idVis").Value)
                        End If

                        If Not iContadorTarjetas = 0 Then
                            Call CRR_Seccion_Goles_Tarjetas("T", rsTmp.Fields("idCal").Value, rsTmp.Fields("idLoc").Value, rsTmp.Fields("idVis").Value)
                        End If
                        '..................................................................................................................

                    Case Else
                        '..................................................................................................................
                        CRR_Seccion_Partes_Cuartos(rsTmp)

                End Select
                '----------------------------------------------------------------------------------------------------------


                streamWriter.WriteLine(Chr(9) & Chr(9) & "</RE>")

                ' The recordset stays open while the helpers above run their own queries. Only the
                ' shared sql text is reused by them, and this recordset was already opened from
                ' it.
                rsTmp.MoveNext()

            End While

            ' The pass's recordset is closed before the next date pass opens a new one. The
            ' early-exit path above closes it itself.
            rsTmp.Close()
            rsTmp = Nothing

        Next


    End Function

    ''' <summary>
    ''' Writes GOL children when sTipo is "G", or TAR children when sTipo is "T", for one match,
    ''' nested inside its RE element.
    ''' </summary>
    Public Sub CRR_Seccion_Goles_Tarjetas(ByVal sTipo As String, ByVal idCal As Integer, ByVal idLoc As Integer, ByVal idVis As Integer)

        Dim sLiTmp As String
        Dim bValidado As Boolean

        Dim iCntGolTar As Short
        Dim iMinutoComplementario As Short
        Dim iMarcadorL, iMarcadorV As Short

        ' The event filter uses Datos_Param.iCom, while the match listing uses
        ' Datos_Compe.idCompe, so the two are expected to hold the same competition.
        sql = "SELECT * FROM Carrusel CRR"
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Param.iCom))

        sql = sql & "   AND idCal   = " & Trim(CStr(idCal))

        sql = sql & " AND idEstado = 0"

        ' Only action codes below 5 are read. Goals and cards are filtered again below, per
        ' requested kind.
        sql = sql & " AND idAccion < 5"

        ' The Parte, Minuto order makes the running score below grow in match order.
        sql = sql & " ORDER BY Parte, Minuto"

        Dim Rs_Tmp_GT As Recordset
        Rs_Tmp_GT = New Recordset

        Rs_Tmp_GT.Open(sql, bdMySQL)

        ' The ID counter and the running score start from zero for each call.
        iCntGolTar = 0
        iMarcadorL = 0
        iMarcadorV = 0

        While Not Rs_Tmp_GT.EOF

            '...................................................................................
            sLiTmp = ""

            Select Case Rs_Tmp_GT.Fields("idAccion").Value

                ' The score is advanced by every goal row, including while cards are being
                ' written, so each TAR carries the score at its moment. A goal whose idEquipo
                ' matches neither side is not counted.
                Case eAcciones.enGol, eAcciones.enGolPenalti, 3

                    Select Case Rs_Tmp_GT.Fields("idEquipo").Value

                        Case idLoc
                            iMarcadorL = iMarcadorL + 1
                        Case idVis
                            iMarcadorV = iMarcadorV + 1

                    End Select

            End Select
            '...................................................................................

            bValidado = False

            ' Goal actions pass only for "G", and action 2 passes only for "T". Any other sTipo
            ' writes nothing.
            Select Case sTipo
                Case "G"
                    Select Case Rs_Tmp_GT.Fields("idAccion").Value
                        Case eAcciones.enGol, eAcciones.enGolPenalti, 3
                            bValidado = True
                    End Select
                Case "T"
                    Select Case Rs_Tmp_GT.Fields("idAccion").Value
                        Case 2
                            bValidado = True
                    End Select
            End Select

            If bValidado Then

                iCntGolTar = iCntGolTar + 1

                Select Case sTipo
                    Case "G"
                        sLiTmp = "<GOL ID=" & Chr(34) & Trim(CStr(iCntGolTar)) & Chr(34)
                    Case "T"
                        sLiTmp = "<TAR ID=" & Chr(34) & Trim(CStr(iCntGolTar)) & Chr(34)
                End Select

                ' ML and MV already include the current row's goal, so a first home goal is
                ' written with ML 1 and MV 0.
                sLiTmp = sLiTmp & " ML=" & Chr(34) & Trim(CStr(iMarcadorL)) & Chr(34)
                sLiTmp = sLiTmp & " MV=" & Chr(34) & Trim(CStr(iMarcadorV)) & Chr(34)
                sLiTmp = sLiTmp & " PA=" & Chr(34) & Trim(Rs_Tmp_GT.Fields("Parte").Value) & Chr(34)

                ' The minute within a period becomes a match minute, capped at the period's end:
                ' part 1 is capped at 45, part 2 adds 45 and is capped at 90, and part 3 adds 90
                ' and is capped at 105 once past 15. Later parts add 105 with no cap. For example,
                ' part 2 minute 30 gives 75, and part 2 minute 47 gives 90.
                Select Case Rs_Tmp_GT.Fields("Parte").Value
                    Case 1
                        If Rs_Tmp_GT.Fields("Minuto").Value > 45 Then
                            iMinutoComplementario = 45
                        Else
                            iMinutoComplementario = Rs_Tmp_GT.Fields("Minuto").Value
                        End If
                    Case 2
                        If Rs_Tmp_GT.Fields("Minuto").Value > 45 Then
                            iMinutoComplementario = 90
                        Else
                            iMinutoComplementario = Rs_Tmp_GT.Fields("Minuto").Value + 45
                        End If
                    Case 3
                        If Rs_Tmp_GT.Fields("Minuto").Value > 15 Then
                            iMinutoComplementario = 105
                        Else
                            iMinutoComplementario = Rs_Tmp_GT.Fields("Minuto").Value + 90
                        End If
                    Case Else
                        iMinutoComplementario = Rs_Tmp_GT.Fields("Minuto").Value + 105
                End Select


                sLiTmp = sLiTmp & " MI=" & Chr(34) & Trim(CStr(iMinutoComplementario)) & Chr(34)
                sLiTmp = sLiTmp & " JU=" & Chr(34) & ANSI_To_UTF8(Trim(Rs_Tmp_GT.Fields("nbJugador").Value)) & Chr(34)

                ' TI is 2 for action 3, 1 for a penalty goal, and 0 otherwise, which includes
                ' cards.
                Select Case Rs_Tmp_GT.Fields("idAccion").Value
                    Case 3
                        sLiTmp = sLiTmp & " TI=" & Chr(34) & "2" & Chr(34)
                    Case eAcciones.enGolPenalti
                        sLiTmp = sLiTmp & " TI=" & Chr(34) & "1" & Chr(34)
                    Case Else
                        sLiTmp = sLiTmp & " TI=" & Chr(34) & "0" & Chr(34)
                End Select
                ' The team id is padded to 4 digits and the player id to 5.
                sLiTmp = sLiTmp & " CE=" & Chr(34) & String.Format("{0:0000}", Rs_Tmp_GT.Fields("idEquipo").Value) & Chr(34)
                sLiTmp = sLiTmp & " CJ=" & Chr(34) & String.Format("{0:00000}", Rs_Tmp_GT.Fields("idJugador").Value) & Chr(34)

                ' Both a Null and a zero shirt number give an empty DJ.
                If IsDBNull(Rs_Tmp_GT.Fields("Dorsal").Value) Then
                    sLiTmp = sLiTmp & " DJ=" & Chr(34) & Chr(34)
                Else
                    If Rs_Tmp_GT.Fields("Dorsal").Value = 0 Then
                        sLiTmp = sLiTmp & " DJ=" & Chr(34) & Chr(34)
                    Else
                        sLiTmp = sLiTmp & " DJ=" & Chr(34) & Trim(CStr(Rs_Tmp_GT.Fields("Dorsal").Value)) & Chr(34)
                    End If
                End If

                sLiTmp = sLiTmp & ">"

                Select Case sTipo
                    Case "G"
                        sLiTmp = sLiTmp & "</GOL>"
                    Case "T"
                        sLiTmp = sLiTmp & "</TAR>"
                End Select

                streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLiTmp)

            End If

            Rs_Tmp_GT.MoveNext()

        End While

        ' The recordset is closed only when the loop ends normally. An exception goes back through
        ' CRR_Seccion_Partidos to CRR_Generar's handler.
        Rs_Tmp_GT.Close()

    End Sub

    ''' <summary>
    ''' Writes period scores for sports other than football, always as an RCTOS block, which can be
    ''' empty. The rsTmp passed in must still be positioned on the match's row.
    ''' </summary>
    Public Sub CRR_Seccion_Partes_Cuartos(ByVal rsTmp As Recordset)

        Dim iContador As Integer

        sLinea = "<RCTOS>"
        streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)
        '................................
        For iContador = 1 To 9
            ' Periods run from ResL1/ResV1 up to ResL9/ResV9. The first Null home value ends the
            ' list, while blank or 0-0 periods are skipped but do not end it.
            If IsDBNull(rsTmp.Fields("ResL" & Trim(CStr(iContador))).Value) Then Exit For
            If Trim(rsTmp.Fields("ResL" & Trim(CStr(iContador))).Value) = "" Then Continue For
            If (rsTmp.Fields("ResL" & Trim(CStr(iContador))).Value = 0) And _
               (rsTmp.Fields("ResV" & Trim(CStr(iContador))).Value = 0) Then
                Continue For
            End If

            ' The ID is the period number, so skipped periods leave gaps. For example, scores only
            ' in periods 1 and 3 give IDs 1 and 3.
            sLinea = "<RC ID=" & Chr(34) & Trim(CStr(iContador)) & Chr(34)
            sLinea = sLinea & " MLC=" & Chr(34) & Trim(rsTmp.Fields("ResL" & Trim(CStr(iContador))).Value) & Chr(34)
            sLinea = sLinea & " MLV=" & Chr(34) & Trim(rsTmp.Fields("ResV" & Trim(CStr(iContador))).Value) & Chr(34)
            sLinea = sLinea & "></RC>"

            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea)
        Next
        '................................
        sLinea = "</RCTOS>"
        streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)
        '................................


    End Sub


    ''' <summary>
    ''' Finds the round 1 match in the same phase with the two teams swapped, and returns its score
    ''' seen from the current home side.
    ''' </summary>
    Public Sub Get_Resultado_Partido_Ida(ByVal idLoc As Integer, ByVal idVis As Integer, ByRef iGolesLoc As Short, ByRef iGolesVis As Short)
        '...................................................................................................
        sql = "SELECT ResLoc, ResVis FROM Calendario "
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
        sql = sql & "   AND CodFase = " & Trim(CStr(Datos_JOR.idFas))
        sql = sql & "   AND Jornada = 1 "
        ' The teams are swapped on purpose. For example, for A at home to B, the row with B at
        ' home to A is found, and if it ended 2-1 then iGolesLoc is 1 and iGolesVis is 2.
        sql = sql & "   AND idLoc   = " & Trim(CStr(idVis))
        sql = sql & "   AND idVis   = " & Trim(CStr(idLoc))

        Dim rsIda As Recordset

        rsIda = New Recordset
        rsIda.Open(sql, bdMySQL)

        ' When no first-leg row is found, both outputs are set to 0.
        If Not rsIda.EOF Then
            iGolesLoc = rsIda.Fields("ResVis").Value
            iGolesVis = rsIda.Fields("ResLoc").Value
        Else
            iGolesVis = 0
            iGolesLoc = 0
        End If
        rsIda.Close()

    End Sub

    ''' <summary>
    ''' Counts a match's goals and cards by adding to the ByRef counters, which the caller must
    ''' reset to zero first.
    ''' </summary>
    Public Sub CRR_Sacar_Numero_Goles_Tarjetas(ByVal idCal As Integer, ByRef iNroGol As Short, ByRef iNroTar As Short)

        Dim rsContadores As Recordset

        sql = "SELECT * FROM Carrusel "
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Param.iCom))
        sql = sql & "   AND idCal   = " & Trim(CStr(idCal))

        ' Goals are the rows with enGol, enGolPenalti or action 3, and cards are the rows with
        ' action 2. This is the same split that CRR_Seccion_Goles_Tarjetas uses.
        sql = sql & "   AND idAccion IN(" & Trim(CStr(eAcciones.enGol)) & ",3," & Trim(CStr(eAcciones.enGolPenalti)) & ",2)"

        sql = sql & "   AND idEstado = 0"

        rsContadores = New Recordset

        rsContadores.Open(sql, bdMySQL)

        ' Action 2 counts as a card, and every other action left by the filter counts as a goal.
        While Not rsContadores.EOF
            Select Case rsContadores.Fields("idAccion").Value
                Case 2
                    iNroTar = iNroTar + 1
                Case Else
                    iNroGol = iNroGol + 1
            End Select
            rsContadores.MoveNext()
        End While

        rsContadores.Close()
        rsContadores = Nothing

    End Sub

    ''' <summary>
    ''' Returns the HoraReal of the match's action 1007 row as HH:MM, or an empty string when there
    ''' is no such row.
    ''' </summary>
    Public Function CRR_Sacar_Hora_Fin_Partido(ByVal idCal As Integer) As String

        Dim rsTmp As Recordset

        sql = "SELECT HoraReal FROM Carrusel "
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Param.iCom))
        sql = sql & "   AND idCal   = " & Trim(CStr(idCal))
        sql = sql & "   AND idAccion = 1007"

        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        ' HoraReal is read as HHMM text. For example, "2145" becomes 21:45. Only the first row
        ' found is used.
        If Not rsTmp.EOF Then
            CRR_Sacar_Hora_Fin_Partido = Mid(Trim(rsTmp.Fields("HoraReal").Value), 1, 2) & ":" & Mid(Trim(rsTmp.Fields("HoraReal").Value), 3, 2)
        Else
            CRR_Sacar_Hora_Fin_Partido = ""
        End If

        rsTmp.Close()
        rsTmp = Nothing

    End Function

    ''' <summary>
    ''' Returns the football minute as text. The minute is estimated from elapsed clock time, is
    ''' never less than one past the latest logged event, and is shown as 45+n or 90+n for statuses
    ''' 2 and 7.
    ''' </summary>
    Public Function CRR_Sacar_Minuto_Partido(ByVal idCal As Integer, ByVal iEstadoCal As Short) As String

        ' desarrollar asi:
        ' Cada incio de Nodo, Minuto, Seg, Hora real
        ' Cada fin de nodo, HoraReal, saco Hora ,Mnuto del pc, para ver la diferencia en minutos y calcular el total
        ' Acumulo diferencia


        Dim iDif, iMinDesdeIniPar, iMinDesdeIniNodo As Short
        ' The clock values are in hours and minutes taken from HHMM text. iMinDesdeIniPar actually
        ' receives the hour digits.
        Dim iMinIniNodo, iMinIniPc, iHorasIniPc As Short
        Dim sHoraIniNodo As String
        Dim sHoraFinNodo As String

        Dim rsTmp As Recordset

        Dim iMinutoPartido As Short
        Dim sMinutoPartido As String

        ' The first query takes the latest event below action 500 and turns it into a match
        ' minute, using the same period mapping as the GOL/TAR minutes.
        sql = "SELECT * FROM Carrusel "
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Param.iCom))
        sql = sql & "   AND idCal   = " & Trim(CStr(idCal))
        sql = sql & "   AND idEstado = 0"
        sql = sql & "   AND idAccion < 500"
        sql = sql & " ORDER BY Parte DESC, Minuto DESC "

        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        ' With no events at all, the event minute is 0.
        If rsTmp.EOF Then
            iMinutoPartido = 0
        Else
            Select Case rsTmp.Fields("Parte").Value
                Case 1
                    If rsTmp.Fields("Minuto").Value > 45 Then
                        iMinutoPartido = 45
                    Else
                        iMinutoPartido = rsTmp.Fields("Minuto").Value
                    End If
                Case 2
                    If rsTmp.Fields("Minuto").Value > 45 Then
                        iMinutoPartido = 90
                    Else
                        iMinutoPartido = rsTmp.Fields("Minuto").Value + 45
                    End If
                Case 3
                    If rsTmp.Fields("Minuto").Value > 15 Then
                        iMinutoPartido = 105
                    Else
                        iMinutoPartido = rsTmp.Fields("Minuto").Value + 90
                    End If
                Case Else
                    iMinutoPartido = rsTmp.Fields("Minuto").Value + 105
            End Select
        End If

        rsTmp.Close()
        rsTmp = Nothing
        '....................................................................................
        sql = "SELECT * FROM Carrusel "
        ' The second query reads the timing rows above 1000 in action order. Later rows overwrite
        ' earlier ones, so the last start row and the last end row decide the result.
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Param.iCom))
        sql = sql & "   AND idCal   = " & Trim(CStr(idCal))
        sql = sql & "   AND idEstado = 0"
        sql = sql & "   AND idAccion > 1000 "
        sql = sql & " ORDER BY idAccion "

        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        sHoraFinNodo = ""
        ' Start rows 1001 and 1003 record their HoraReal as the start and the PC clock as a
        ' provisional end. Rows 1002 and 1007 replace that end with their own HoraReal.
        While Not rsTmp.EOF
            Select Case rsTmp.Fields("idAccion").Value
                Case 1001
                    iMinDesdeIniPar = Mid(rsTmp.Fields("HoraReal").Value, 1, 2)
                    iMinIniNodo = Mid(rsTmp.Fields("HoraReal").Value, 3, 2)
                    iHorasIniPc = Hour(TimeOfDay)
                    iMinIniPc = Minute(TimeOfDay)
                    sHoraIniNodo = rsTmp.Fields("HoraReal").Value
                    ' Row 1001 sets a base of minute 0, and row 1003 sets a base of minute 46.
                    iMinDesdeIniNodo = 0
                Case 1003
                    iMinDesdeIniPar = Mid(rsTmp.Fields("HoraReal").Value, 1, 2)
                    iMinIniNodo = Mid(rsTmp.Fields("HoraReal").Value, 3, 2)
                    iHorasIniPc = Hour(TimeOfDay)
                    iMinIniPc = Minute(TimeOfDay)
                    iMinDesdeIniNodo = 46
                Case 1002
                    iHorasIniPc = Mid(rsTmp.Fields("HoraReal").Value, 1, 2)
                    iMinIniPc = Mid(rsTmp.Fields("HoraReal").Value, 3, 2)
                    sHoraFinNodo = rsTmp.Fields("HoraReal").Value
                Case 1007
                    iHorasIniPc = Mid(rsTmp.Fields("HoraReal").Value, 1, 2)
                    iMinIniPc = Mid(rsTmp.Fields("HoraReal").Value, 3, 2)
                    sHoraFinNodo = rsTmp.Fields("HoraReal").Value
            End Select
            rsTmp.MoveNext()
        End While

        rsTmp.Close()
        rsTmp = Nothing

        ' Elapsed minutes are the end minus the start, both counted in minutes since midnight. For
        ' example, a 1003 start at "2105" with the PC at 21:30 gives 25, so the minute is 46 + 25
        ' = 71.
        iDif = (iHorasIniPc * 60 + iMinIniPc) - (iMinDesdeIniPar * 60 + iMinIniNodo)
        iMinDesdeIniNodo = iMinDesdeIniNodo + iDif

        ' The minute is kept strictly above the latest event. For example, an estimate of 71 with
        ' an event at 75 gives 76.
        If iMinutoPartido > iMinDesdeIniNodo Then
            iMinDesdeIniNodo = iMinutoPartido + 1
        End If
        ' This plain number is returned unless status 2 or 7 below reformats it.
        sMinutoPartido = Trim(CStr(iMinDesdeIniNodo))

        '.................................................................................................................

        ' implemetando optimizacion de carrusel version 2
        Select Case iEstadoCal
            ' For status 2, the minute is clamped to 45 through 48, then kept past the latest
            ' event again. For example, 47 gives "45+2", and exactly 45 stays "45".
            Case 2
                If iMinDesdeIniNodo < 45 Then iMinDesdeIniNodo = 45
                If iMinDesdeIniNodo > 48 Then iMinDesdeIniNodo = 48

                If iMinutoPartido > iMinDesdeIniNodo Then
                    iMinDesdeIniNodo = iMinutoPartido + 1
                End If

                If iMinDesdeIniNodo > 45 Then
                    sMinutoPartido = "45+" & Trim(CStr(iMinDesdeIniNodo - 45))
                End If
            ' For status 7, the minute is clamped to 90 through 96, then kept past the latest
            ' event. For example, 93 gives "90+3".
            Case 7
                If iMinDesdeIniNodo < 90 Then iMinDesdeIniNodo = 90
                If iMinDesdeIniNodo > 96 Then iMinDesdeIniNodo = 96

                If iMinutoPartido > iMinDesdeIniNodo Then
                    iMinDesdeIniNodo = iMinutoPartido + 1
                End If

                If iMinDesdeIniNodo > 90 Then
                    sMinutoPartido = "90+" & Trim(CStr(iMinDesdeIniNodo - 90))
                End If

        End Select

        '..................................................................................................................

        CRR_Sacar_Minuto_Partido = sMinutoPartido

    End Function

    ''' <summary>
    ''' Returns 1 when the round has any non-status-100 match on a date other than the round's own
    ''' date, and 0 otherwise. It is a flag, not a count, and it sets the number of extra passes in
    ''' CRR_Seccion_Partidos.
    ''' </summary>
    Public Function CRR_Sacar_Numero_Fechas_Distintas() As Short

        Dim rsTmp As Recordset
        Dim iContadorFechas As Short

        ' The filters must stay the same as the listing query's second pass. Otherwise that pass
        ' could run with no rows and stop with -2006.
        sql = "SELECT Count(*) FROM Calendario "
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))



        Select Case Datos_Compe.idTipoCompe

            Case 1, 4

                sql = sql & " AND Jornada    = " & Trim(CStr(Datos_JOR.idJor))

            Case 2, 6, 11

                sql = sql & " AND CodFase = " & Trim(CStr(Datos_JOR.idFas))
                sql = sql & " AND Jornada = " & Trim(CStr(Datos_JOR.idJor))

        End Select


        sql = sql & " AND Fecha <> '" & Texto_SQL(Trim(Datos_JOR.sFec)) & "'"

        sql = sql & " AND idEstado <> 100"


        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        iContadorFechas = 0

        ' A missing row, a Null count or a zero count all give 0.
        If Not rsTmp.EOF Then
            If Not IsDBNull(rsTmp.Fields(0).Value) Then
                If rsTmp.Fields(0).Value > 0 Then
                    iContadorFechas = 1
                End If
            End If
        End If

        rsTmp.Close()
        rsTmp = Nothing

        CRR_Sacar_Numero_Fechas_Distintas = iContadorFechas

    End Function

    ''' <summary>
    ''' Sets Datos_JOR by trying a series of lookups in order and stopping at the first that finds a
    ''' match. It returns 0 on a match and -2010 otherwise, and the later lookups can replace the
    ''' phase, round and date.
    ''' </summary>
    Public Function CRR_Sacar_datos_Jornada() As Short

        Dim bEncontrado As Boolean
        Dim iRetorno As Short

        iRetorno = -2010

        ' The parameters are copied first, so the exact lookup and the later checks for zero and
        ' empty values all see the values that were passed in.
        Datos_JOR.idJor = Datos_Param.idJor
        Datos_JOR.idFas = Datos_Param.idFas
        Datos_JOR.sFec = Datos_Param.sFecCrr


        ' Step one is an exact phase, round and date match, excluding status 100. Here Datos_JOR
        ' stays as it was passed in.
        bEncontrado = CRR_Comprobar_Partidos_Con_Parametros_Todos(Datos_JOR.idFas, Datos_JOR.idJor, Datos_JOR.sFec)
        If bEncontrado Then
            iRetorno = 0
            GoTo FinDefinitivo
        End If
        '.....................................................................

        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 And Not Trim(Datos_JOR.sFec) = "" Then
            ' When only a date was given, the first match on that date supplies the phase, round
            ' and date.
            bEncontrado = CRR_Comprobar_Partidos_Con_Parametros_Fecha(Datos_JOR.sFec)
            If bEncontrado Then
                iRetorno = 0
                GoTo FinDefinitivo
            End If
        End If
        '.....................................................................

        If Trim(Datos_JOR.sFec) = "" Then

            ' When no date was given, the lookup depends on the competition type. Types 1 and 4
            ' need a round. Types 2, 6 and 11 need a phase, and a round of 0 means the latest
            ' match in that phase.
            Select Case Datos_Compe.idTipoCompe

                Case 1, 4

                    ' The phase is still part of the query here, so for types 1 and 4 the passed
                    ' phase must match CodFase as well.
                    If Datos_JOR.idJor > 0 Then
                        bEncontrado = CRR_Comprobar_Partidos_Sin_Parametros_Fecha(Datos_JOR.idFas, Datos_JOR.idJor)
                        If bEncontrado Then
                            iRetorno = 0
                            GoTo FinDefinitivo
                        End If
                    End If

                Case 2, 6, 11

                    If Datos_JOR.idFas > 0 Then
                        Select Case Datos_JOR.idJor
                            Case 0
                                bEncontrado = CRR_Comprobar_Partidos_Con_Parametros_Fase(Datos_JOR.idFas)
                                If bEncontrado Then
                                    iRetorno = 0
                                    GoTo FinDefinitivo
                                End If
                            Case Else
                                bEncontrado = CRR_Comprobar_Partidos_Sin_Parametros_Fecha(Datos_JOR.idFas, Datos_JOR.idJor)
                                If bEncontrado Then
                                    iRetorno = 0
                                    GoTo FinDefinitivo
                                End If
                        End Select
                    End If

            End Select


        End If

        ' With no parameters at all, the match with the latest date among statuses 1 to 7 in the
        ' competition is used.
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 And Trim(Datos_JOR.sFec) = "" Then

            '.....................................................................
            bEncontrado = CRR_Comprobar_Partidos_Sin_Parametros() ' obliga idFas
            If bEncontrado Then
                iRetorno = 0
                GoTo FinDefinitivo
            End If
            '.....................................................................
        End If

' Every lookup that succeeds jumps here with 0, while a run with no match falls through with
' -2010.
FinDefinitivo:

        CRR_Sacar_datos_Jornada = iRetorno

    End Function

    ''' <summary>
    ''' Returns True when at least one non-status-100 match has exactly this phase, round and date.
    ''' Datos_JOR is not changed.
    ''' </summary>
    Public Function CRR_Comprobar_Partidos_Con_Parametros_Todos(ByVal iFas As Short, ByVal iJor As Short, ByVal sFec As String) As Boolean

        Dim rsTmp As Recordset

        sql = "SELECT * FROM Calendario "
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
        sql = sql & "   AND CodFase = " & Trim(CStr(iFas))
        sql = sql & "   AND Jornada = " & Trim(CStr(iJor))
        sql = sql & "   AND Fecha = '" & Texto_SQL(Trim(sFec)) & "'"
        sql = sql & "   AND idEstado <> 100"

        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then

            CRR_Comprobar_Partidos_Con_Parametros_Todos = True

        Else

            CRR_Comprobar_Partidos_Con_Parametros_Todos = False

        End If

        rsTmp.Close()
        rsTmp = Nothing

    End Function

    ''' <summary>
    ''' Fills Datos_JOR from a match with status 1 to 7 in this phase and round. The query has no
    ''' ORDER BY, so the match used is whichever row the database returns first.
    ''' </summary>
    Public Function CRR_Comprobar_Partidos_Sin_Parametros_Fecha(ByVal iFas As Short, ByVal iJor As Short) As Boolean

        Dim rsTmp As Recordset

        sql = "SELECT * FROM Calendario "
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
        sql = sql & "   AND CodFase = " & Trim(CStr(iFas))
        sql = sql & "   AND Jornada = " & Trim(CStr(iJor))
        sql = sql & "   AND idEstado BETWEEN 1 AND 7"

        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then

            Datos_JOR.idFas = rsTmp.Fields("CodFase").Value
            Datos_JOR.idJor = rsTmp.Fields("Jornada").Value
            ' The Fecha value is stored as it comes back, and later queries compare the date
            ' string against it.
            Datos_JOR.sFec = rsTmp.Fields("Fecha").Value

            CRR_Comprobar_Partidos_Sin_Parametros_Fecha = True

        Else

            CRR_Comprobar_Partidos_Sin_Parametros_Fecha = False

        End If

        rsTmp.Close()
        rsTmp = Nothing

    End Function

    ''' <summary>
    ''' Fills Datos_JOR from the first match found on this date, with any status, since this query
    ''' has no status filter.
    ''' </summary>
    Public Function CRR_Comprobar_Partidos_Con_Parametros_Fecha(ByVal sFec As String) As Boolean
        '........................................................................

        Dim rsTmp As Recordset

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
        sql = sql & "   AND Fecha = '" & Texto_SQL(sFec) & "'"

        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then

            Datos_JOR.idFas = rsTmp.Fields("CodFase").Value
            Datos_JOR.idJor = rsTmp.Fields("Jornada").Value
            Datos_JOR.sFec = rsTmp.Fields("Fecha").Value

            CRR_Comprobar_Partidos_Con_Parametros_Fecha = True

        Else

            CRR_Comprobar_Partidos_Con_Parametros_Fecha = False

        End If

        rsTmp.Close()
        rsTmp = Nothing

    End Function

    ''' <summary>
    ''' Fills Datos_JOR from the match with the latest date among those in this phase with status 1
    ''' to 7.
    ''' </summary>
    Public Function CRR_Comprobar_Partidos_Con_Parametros_Fase(ByVal iFas As Short) As Boolean
        '........................................................................

        Dim rsTmp As Recordset

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
        sql = sql & "   AND codFase = " & Trim(CStr(iFas))
        sql = sql & "   AND idEstado BETWEEN 1 AND 7"
        ' Descending date order makes the first row the latest match.
        sql = sql & " ORDER BY Fecha DESC"

        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then

            Datos_JOR.idFas = rsTmp.Fields("CodFase").Value
            Datos_JOR.idJor = rsTmp.Fields("Jornada").Value
            Datos_JOR.sFec = rsTmp.Fields("Fecha").Value

            CRR_Comprobar_Partidos_Con_Parametros_Fase = True

        Else

            CRR_Comprobar_Partidos_Con_Parametros_Fase = False

        End If

        rsTmp.Close()
        rsTmp = Nothing

    End Function

    ''' <summary>
    ''' Fills Datos_JOR from the match with the latest date among those with status 1 to 7 in the
    ''' whole competition.
    ''' </summary>
    Public Function CRR_Comprobar_Partidos_Sin_Parametros() As Boolean

        Dim rsTmp As Recordset

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
        sql = sql & "   AND idEstado BETWEEN 1 AND 7"
        sql = sql & " ORDER BY Fecha DESC"

        rsTmp = New Recordset

        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then

            Datos_JOR.idFas = rsTmp.Fields("CodFase").Value
            Datos_JOR.idJor = rsTmp.Fields("Jornada").Value
            Datos_JOR.sFec = rsTmp.Fields("Fecha").Value

            CRR_Comprobar_Partidos_Sin_Parametros = True

        Else

            CRR_Comprobar_Partidos_Sin_Parametros = False

        End If

        rsTmp.Close()
        rsTmp = Nothing

    End Function

    ''' <summary>
    ''' Sets Datos_JOR by another set of rules. It returns 0, 3 or 1 when a PuestoFinal 3 or 1 row
    ''' is found, or -2006 when the competition has no calendar rows.
    ''' </summary>
    Public Function CRR_Sacar_datos_Jornada_bkp() As Short

        Dim dsTmp As Recordset

        CRR_Sacar_datos_Jornada_bkp = 0

        ' ...... hay o hemos puesto datos en datos_param únicamente (iFas=iJor = 0)
        Datos_JOR.idJor = Datos_Param.idJor
        ' As in CRR_Sacar_datos_Jornada, the parameters are copied first. Both the round and the
        ' phase being 0 selects the parameterless branch.
        Datos_JOR.idFas = Datos_Param.idFas
        Datos_JOR.sFec = Datos_Param.sFecCrr

        ' sin parámetros
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 Then

            ' 1. lo miro por la fecha
            If Not Trim(Datos_JOR.sFec) = "" Then

                ' A date that finds no row is cleared, which sends the code on to the type-based
                ' lookups below.
                sql = "SELECT * FROM Calendario"
                sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
                sql = sql & "   AND Fecha = '" & Texto_SQL(Datos_JOR.sFec) & "'"

                dsTmp = New Recordset

                dsTmp.Open(sql, bdMySQL)

                If Not dsTmp.EOF Then
                    ' The phase is taken from the row only when its round is 0; otherwise only the
                    ' round is taken.
                    If dsTmp.Fields("Jornada").Value = 0 Then
                        Datos_JOR.idFas = dsTmp.Fields("CodFase").Value
                        Datos_JOR.idJor = dsTmp.Fields("Jornada").Value
                    Else
                        Datos_JOR.idJor = dsTmp.Fields("Jornada").Value
                    End If
                Else
                    Datos_JOR.sFec = ""
                End If

                dsTmp.Close()

            End If

            ' Types 1 and 4 use the latest status 7 date and that date's round. Types 2, 6 and 11
            ' use the lowest status 7 phase, then its highest round and date.
            If Trim(Datos_JOR.sFec) = "" Then

                Select Case Datos_Compe.idTipoCompe

                    Case 1, 4

                        sql = "SELECT MAX(Fecha) FROM Calendario"
                        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
                        sql = sql & "   AND idEstado = 7"

                        dsTmp = New Recordset

                        dsTmp.Open(sql, bdMySQL)

                        If Not dsTmp.EOF Then
                            If Not IsDBNull(dsTmp.Fields(0).Value) Then
                                Datos_JOR.sFec = dsTmp.Fields(0).Value
                            End If
                        End If

                        dsTmp.Close()

                        '...........
                        sql = "SELECT * FROM Calendario"
                        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
                        sql = sql & "   AND Fecha = '" & Texto_SQL(Datos_JOR.sFec) & "'"


                        dsTmp = New Recordset

                        dsTmp.Open(sql, bdMySQL)

                        If Not dsTmp.EOF Then
                            Datos_JOR.idJor = dsTmp.Fields("Jornada").Value
                        End If

                        dsTmp.Close()

                    Case 2, 6, 11

                        ' The phase stays 0 when no status 7 row exists, and that also skips the
                        ' round query below.
                        sql = "SELECT MIN(CodFase) FROM Calendario"
                        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
                        sql = sql & "   AND idEstado = 7"

                        dsTmp = New Recordset

                        dsTmp.Open(sql, bdMySQL)

                        If Not dsTmp.EOF Then
                            If Not IsDBNull(dsTmp.Fields(0).Value) Then
                                Datos_JOR.idFas = dsTmp.Fields(0).Value
                            End If
                        End If

                        dsTmp.Close()


                        If Datos_JOR.idFas > 0 Then


                            ' MAX(Jornada) and MAX(Fecha) are worked out separately, so the round
                            ' and date may come from different rows.
                            sql = "SELECT MAX(Jornada), MAX(Fecha) FROM Calendario"
                            sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
                            sql = sql & "   AND idEstado = 7"
                            sql = sql & "   AND CodFase = " & Trim(CStr(Datos_JOR.idFas))

                            dsTmp = New Recordset

                            dsTmp.Open(sql, bdMySQL)

                            If Not dsTmp.EOF Then
                                If Not IsDBNull(dsTmp.Fields(0).Value) Then
                                    Datos_JOR.idJor = dsTmp.Fields(0).Value
                                    Datos_JOR.sFec = dsTmp.Fields(1).Value
                                End If
                            End If

                            dsTmp.Close()

                        End If

                End Select

            End If

        ElseIf Datos_JOR.idFas = 1 Then

            ' For phase 1, a PuestoFinal 3 row on the given round and date returns 3. Failing
            ' that, a PuestoFinal 1 row returns 1.
            sql = "SELECT * FROM Calendario"
            sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
            sql = sql & "   AND  CodFase = " & Trim(CStr(Datos_JOR.idFas))
            sql = sql & "   AND  Jornada = " & Trim(CStr(Datos_JOR.idJor))
            sql = sql & "   AND  Fecha = '" & Texto_SQL(Datos_JOR.sFec) & "'"
            sql = sql & "   AND  PuestoFinal = 3"

            dsTmp = New Recordset

            dsTmp.Open(sql, bdMySQL)

            If Not dsTmp.EOF Then
                CRR_Sacar_datos_Jornada_bkp = 3
            Else
                dsTmp.Close()

                sql = "SELECT * FROM Calendario"
                sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
                sql = sql & "   AND  CodFase = " & Trim(CStr(Datos_JOR.idFas))
                sql = sql & "   AND  Jornada = " & Trim(CStr(Datos_JOR.idJor))
                sql = sql & "   AND  Fecha = '" & Texto_SQL(Datos_JOR.sFec) & "'"
                sql = sql & "   AND  PuestoFinal = 1"

                dsTmp = New Recordset

                dsTmp.Open(sql, bdMySQL)

                If Not dsTmp.EOF Then
                    CRR_Sacar_datos_Jornada_bkp = 1
                End If


            End If

            dsTmp.Close()

        End If


        ' When the phase and round are both still 0, the earliest match in the competition
        ' supplies all three values. A competition with no rows returns -2006.
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 Then

            sql = "SELECT * FROM Calendario"
            sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
            sql = sql & " ORDER BY Fecha"

            dsTmp = New Recordset

            dsTmp.Open(sql, bdMySQL)

            If Not dsTmp.EOF Then
                Datos_JOR.sFec = dsTmp.Fields("Fecha").Value
                Datos_JOR.idFas = dsTmp.Fields("CodFase").Value
                Datos_JOR.idJor = dsTmp.Fields("Jornada").Value
            Else
                CRR_Sacar_datos_Jornada_bkp = -2006
                dsTmp.Close()
                Exit Function
            End If

            dsTmp.Close()

        End If

    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted SQL literal by doubling each backslash and then each single
    ''' quote. For example, O'Neil becomes O''Neil and a\b becomes a\\b.
    ''' </summary>
    Private Function Texto_SQL(ByVal sTexto As String) As String

        Texto_SQL = Replace(Replace(sTexto, "\", "\\"), "'", "''")

    End Function


End Module
