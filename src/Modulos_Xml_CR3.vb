' Builds a UTF-8 XML file of live tennis match results and publishes it by copying it to the
' online server folder. CR3_Preparar opens the tournament database into bdTorneos, runs
' CR3_Generar and then closes it. CR3_Generar sets the working dates and opens the shared
' streamWriter, then writes the root, the general-data line and a results block filled by
' CR3_Seccion_Partidos. That method runs three match queries and passes each row to
' CR3_Seccion_RES, which builds its element in the shared sLinea with help from the tournament and
' country lookups. After the file is closed, its tags are checked and it is copied; the result is
' 0 or a negative code, with text in sMensaje.
Imports System.IO
Module Modulos_Xml_CR3
    ''' <summary>
    ''' Entry point. The return value and sMensaje come straight from CR3_Generar. CR3_Seccion_RES
    ''' reads tournament names through bdTorneos, so this method must open that connection before
    ''' any row is written.
    ''' </summary>
    Public Function CR3_Preparar(ByRef sMensaje As String) As Short
        Dim iRes As Short

        'Abrir bases de datos
        bdADO = New ADOconnection
        ' Opens the GsDeportistas database on the server drive under the BasesDatos folder and
        ' keeps the connection in bdTorneos. The helper object is released straight away because
        ' only the returned connection is used after this.
        bdTorneos = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, "\Drasara\BasesDatos\", "GsDeportistas", 5)
        bdADO = Nothing

        ' The Finally closes bdTorneos even when CR3_Generar throws. An exception from creating
        ' the file, which happens outside CR3_Generar's own Try, therefore still propagates, but
        ' only after the close.
        Try
            iRes = CR3_Generar(sMensaje)
        Finally
            'Cerrar base de datos
            bdTorneos.Close()
        End Try

        CR3_Preparar = iRes
    End Function
    ''' <summary>
    ''' Writes, validates and copies the file. The return value is 0 on success, -9999 when the tag
    ''' check fails, -2003 when a copy fails and -3000 for any other exception inside the writing
    ''' block. sMensaje carries the success text, the checker's message, the copy error or the
    ''' exception text.
    ''' </summary>
    Public Function CR3_Generar(ByRef sMensaje As String) As Short
        Dim iCodError As Short, iRes As Short
        Dim sDir As String

        iCodError = 0

        ' sFec is the working day as an eight-character year-month-day string ("AMD"). The match
        ' filters and the FE attribute both depend on it.
        Datos_JOR.sFec = Datos_Param.sFecCrr

        If Datos_Param.sFecCrr = "" Then
            ' With no date parameter, today's local date is used: the year is padded to four
            ' digits and the month and day to two each.
            Datos_JOR.sFec = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        End If
        ' Yesterday in the same AMD form. It is used only by the third match filter, which also
        ' picks up finished matches from the previous day.
        Datos_JOR.sFecAyer = Fechas_Sumar_Dias(Datos_JOR.sFec, -1, "AMD", "AMD")

        If iRes < 0 Then
            sMensaje = "NO EXISTE CALENDARIO EN LA COMPETICIÓN CON ID=" & Datos_Param.iCom.ToString
            iCodError = iRes
        Else
            'Componer el nombre del fichero XML con los ficheros recibidos
            sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
            sFichero_XML = sFichero_XML & ".Xml"
            ' The copy made with JOR takes the name that FG carries.
            sFichero_XML_FG = sFichero_XML

            ' Storage folder for this competition: Directorio_Almacen, then the same five-digit
            ' id, then a trailing backslash. The full path also puts Unidad_Almacen in front of
            ' it.
            sDir = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

            ' The False argument overwrites any earlier file for the same competition. The writer
            ' is kept in the module-level streamWriter because the section methods write through
            ' it directly.
            streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen & sDir & sFichero_XML, False, System.Text.Encoding.UTF8)
            Try
                ' Chr(34) is a double quote. The line produces the standard XML
                ' declaration with UTF-8 and standalone="yes".
                streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
                streamWriter.WriteLine("<CRR>")
                ' Order matters: the DG line comes before the RES wrapper, and every RE entry must
                ' be written between the opening and closing RES tags.
                CR3_Seccion_Datos_Generales()
                streamWriter.WriteLine(vbTab & "<RES>")
                ' sMensaje is cleared before the match section runs, so that nothing left over
                ' from earlier reaches the later checks.
                sMensaje = ""
                iRes = CR3_Seccion_Partidos(sMensaje)
                streamWriter.WriteLine(vbTab & "</RES>")
                streamWriter.WriteLine("</CRR>")

                ' The file must be flushed and closed before the tag check, because the checker
                ' reads the finished file from disk. Setting streamWriter to Nothing stops the
                ' Catch block from closing it a second time.
                streamWriter.Flush()
                streamWriter.Close()
                streamWriter = Nothing

                'Comprobar que el fichero Xml es válido comprobando los nodos abiertos/cerrados
                sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDir & sFichero_XML, "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
                If sMensaje <> "" Then
                    iCodError = -9999
                    GoTo Salida
                End If

                'Copiar el fichero XML generado en la estructura del servidor OnLine
                Try
                    ' Publishes the file under the same name in the online folder. The success
                    ' message set just after is kept only if no later step replaces it.
                    FileCopy(Datos_DLL.Unidad_Almacen & sDir & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)

                    sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDir & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    iCodError = -2003
                    GoTo Salida
                End Try

                ' A second copy under the FG name is made only when a matchday id was passed in.
                If Datos_Param.idJor <> 0 Then
                    'Copiar el fichero XML sin formato para la generación de resúmenes del CST Light
                    Try
                        FileCopy(Datos_DLL.Unidad_Almacen & sDir & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG)

                    Catch ex As Exception
                        sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDir & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG
                        iCodError = -2003
                        GoTo Salida
                    End Try
                End If
            Catch ex As Exception
                ' Any other exception from writing or checking ends up here. The writer is closed
                ' only if it is still open, because the normal path has already closed it and set
                ' it to Nothing.
                iCodError = -3000
                sMensaje = ex.ToString
                If streamWriter IsNot Nothing Then
                    streamWriter.Close()
                    streamWriter = Nothing
                End If
            End Try
        End If

Salida:
        CR3_Generar = iCodError
    End Function
    ''' <summary>
    ''' Writes the single DG element with the competition id, a fixed description, the working day
    ''' in D-M-A form, the file name, and a timestamp taken from the clock as it is written.
    ''' </summary>
    Public Sub CR3_Seccion_Datos_Generales()
        Dim sFecha As String
        sFecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        ' The competition id is padded to four digits, so 42 becomes "0042".
        sLinea = "<DG ID=" & Chr(34) & String.Format("{0:0000}", Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8("Resultados de Tenis en directo") & Chr(34)
        sLinea = sLinea & " FE=" & Chr(34) & Formatear_Fechas(Datos_JOR.sFec, "AMD", "D-M-A") & Chr(34)

        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        ' FG repeats the same file name as FN, which matches the copy name assigned in
        ' CR3_Generar.
        sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        ' The timestamp is 14 digits: four for the year, then two each for month, day, hour,
        ' minute and second.
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & _
                 String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & _
                 String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & _
                 String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & _
                 String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
                 String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & _
                 Chr(34)

        sLinea = sLinea & " WIDSEASON=" & Chr(34) & Trim(Datos_Compe.idSeasonOpta) & Chr(34)
        sLinea = sLinea & " WIDCOMP=" & Chr(34) & Trim(Datos_Compe.idCompeOpta) & Chr(34)
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)
    End Sub
    ''' <summary>
    ''' Runs the same match query three times with different state filters and writes one RE entry
    ''' per row. The blocks appear in the file in this order: states 1 or 8 first, then state 0
    ''' matches scheduled for today, then state 7 matches from today or yesterday, newest first. The
    ''' returned code stays 0.
    ''' </summary>
    Public Function CR3_Seccion_Partidos(ByRef sMensaje As String) As Short
        Dim rsTmp As ADODB.Recordset
        Dim iCodError As Short, i As Short
        Dim asFiltroPartidos(3) As String, asOrderPartidos(3) As String

        iCodError = 0
        asFiltroPartidos(1) = " WHERE CAL.idEstado IN(1,8)"
        ' Fecha is compared with AMD strings, so the stored dates must be in that same
        ' eight-character form. The values are escaped because they sit inside double-quoted
        ' literals.
        asFiltroPartidos(2) = " WHERE CAL.idEstado = 0 AND Fecha = " & Chr(34) & EscaparSQL(Datos_JOR.sFec) & Chr(34) 'Hoy hasta medianoche
        asFiltroPartidos(3) = " WHERE CAL.idEstado = 7 AND Fecha IN(" & Chr(34) & EscaparSQL(Datos_JOR.sFec) & Chr(34) & "," & Chr(34) & EscaparSQL(Datos_JOR.sFecAyer) & Chr(34) & ")"

        asOrderPartidos(1) = " ORDER BY FechaUTC"
        asOrderPartidos(2) = " ORDER BY FechaUTC"
        ' Only the third block is sorted newest first. The first two run in ascending start time.
        asOrderPartidos(3) = " ORDER BY FechaUTC DESC"

        For i = 1 To 3
            'Construir consulta para obtener todos los partidos
            sql = "SELECT CAL.* "
            sql = sql & ", COM.idCompe"
            sql = sql & ", nbCompe"
            sql = sql & ", idDeporte"
            sql = sql & ", Temporada"
            sql = sql & ", idTipoCompe"
            sql = sql & " FROM Calendario CAL"
            ' Because idTipoCompe comes from the joined table, its filter in the WHERE clause
            ' drops any calendar row that has no matching competition.
            sql = sql & " LEFT OUTER JOIN Competiciones COM ON COM.idCompe = CAL.idCompe"
            sql = sql & asFiltroPartidos(i)
            ' Filters shared by all three passes: competition type 2 or 11, both sides with a
            ' positive id, division 1, and sport 12 or 112.
            sql = sql & " AND idTipoCompe IN (2,11)"
            sql = sql & " AND idLoc > 0"
            sql = sql & " AND idVis > 0"
            sql = sql & " AND Division = 1"
            sql = sql & " AND idDeporte IN(12,112)"
            sql = sql & asOrderPartidos(i)

            rsTmp = New ADODB.Recordset
            'Abrir conexion
            rsTmp.Open(sql, bdMySQL)

            Try
                ' Each row is written as soon as it is read. The Finally closes the recordset even
                ' if writing a row throws, so the next pass can reuse the variable.
                While Not rsTmp.EOF
                    CR3_Seccion_RES(rsTmp)
                    rsTmp.MoveNext()
                End While
            Finally
                rsTmp.Close()
            End Try
            rsTmp = Nothing
        Next i

        CR3_Seccion_Partidos = iCodError
    End Function
    ''' <summary>
    ''' Builds one RE element from the current row in sLinea and writes it, followed by its SETS
    ''' child. It reads only from the recordset and never moves it; the caller owns the cursor. The
    ''' return value stays 0.
    ''' </summary>
    Public Function CR3_Seccion_RES(ByVal rsTmp As ADODB.Recordset) As Short
        Dim iCodError As Short
        Dim sGrupoNB As String, sTorneoNB As String, sMotivoNS As String, sGrupoNBB As String, sTorneoNBB As String
        Dim sPaisEspL As String, sPaisEspV As String, sPaisPorL As String, sPaisPorV As String, sPaisCoiL As String, sPaisCoiV As String

        Dim sFaseNB As String, sFaseNBB As String, sCodFase As String
        Dim j As Integer

        sGrupoNB = ""
        sTorneoNB = ""
        sMotivoNS = ""
        sFaseNB = ""
        sFaseNBB = ""
        sGrupoNBB = ""
        sTorneoNBB = ""
        sCodFase = ""
        sPaisEspL = ""
        sPaisEspV = ""
        sPaisPorL = ""
        sPaisPorV = ""
        sPaisCoiL = ""
        sPaisCoiV = ""

        iCodError = 0

        sLinea = "<RE "
        sLinea = sLinea & " ID=" & Chr(34) & Trim(rsTmp.Fields("idCompe").Value) & Chr(34)

        ' Fills the two tournament name strings only when a row is found; otherwise they keep the
        ' empty values set above, which triggers the fallbacks below.
        Call GetTornero_gsDeportistas(rsTmp.Fields("idCompe").Value, rsTmp.Fields("Temporada").Value, rsTmp.Fields("idDeporte").Value, sTorneoNB, sTorneoNBB)

        If Trim(sTorneoNB) <> "" Then
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(sTorneoNB)) & Chr(34)
        Else
            ' Without a tournament name, DES falls back to the competition name from the calendar
            ' query.
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbCompe").Value)) & Chr(34)
        End If

        If Trim(sTorneoNBB) <> "" Then
            sLinea = sLinea & " DESP=" & Chr(34) & ANSI_To_UTF8(Trim(sTorneoNBB)) & Chr(34)
        Else
            ' Without the alternate name, DESP comes from the alias lookup with selector 4.
            sLinea = sLinea & " DESP=" & Chr(34) & ANSI_To_UTF8(ALI_Get_Alias_Competicion(4, rsTmp.Fields("idCompe").Value, rsTmp.Fields("nbCompe").Value)) & Chr(34)
        End If

        ' Sport 12 gives SEX 1 and 112 gives SEX 2. For any other sport no SEX attribute is
        ' written.
        Select Case rsTmp.Fields("idDeporte").Value
            Case 12 'Tenis Masculino
                sLinea = sLinea & " SEX=" & Chr(34) & "1" & Chr(34)
            Case 112 'Tenis Femenino
                sLinea = sLinea & " SEX=" & Chr(34) & "2" & Chr(34)
            Case 212 'Tenis Equipos
                sLinea = sLinea & " SEX=" & Chr(34) & "3" & Chr(34)
        End Select

        ' A second home participant id above zero marks a team entry. A missing or non-positive
        ' one means an individual entry.
        If rsTmp.Fields("idLoc2").Value <= 0 Then
            sLinea = sLinea & " CAT=" & Chr(34) & "1" & Chr(34) '1=Ind;2=Equ
        Else
            sLinea = sLinea & " CAT=" & Chr(34) & "2" & Chr(34) '1=Ind;2=Equ
        End If

        sLinea = sLinea & " GR=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("Grupo").Value)) & Chr(34)
        sLinea = sLinea & " FA=" & Chr(34) & Trim(rsTmp.Fields("CodFase").Value) & Chr(34)
        sLinea = sLinea & " JO=" & Chr(34) & Trim(rsTmp.Fields("Jornada").Value) & Chr(34)
        ' When there is no home team id, the player ids and names are used. Otherwise the team ids
        ' are used and both names are joined, so "A" and "B" become "A # B".
        If rsTmp.Fields("idEquipoLoc").Value = 0 Then
            sLinea = sLinea & " CL=" & Chr(34) & Trim(rsTmp.Fields("idLoc").Value) & Chr(34)
            sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbLoc").Value)) & Chr(34)

            sLinea = sLinea & " CV=" & Chr(34) & Trim(rsTmp.Fields("idVis").Value) & Chr(34)
            sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbVis").Value)) & Chr(34)
        Else
            sLinea = sLinea & " CL=" & Chr(34) & Trim(rsTmp.Fields("idEquipoLoc").Value) & Chr(34)
            sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbLoc").Value) & " # " & Trim(rsTmp.Fields("nbLoc2").Value)) & Chr(34)

            sLinea = sLinea & " CV=" & Chr(34) & Trim(rsTmp.Fields("idEquipoVis").Value) & Chr(34)
            sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbVis").Value) & " # " & Trim(rsTmp.Fields("nbVis2").Value)) & Chr(34)
        End If

        sLinea = sLinea & " ML=" & Chr(34) & Trim(rsTmp.Fields("ResLoc").Value) & Chr(34)
        sLinea = sLinea & " MV=" & Chr(34) & Trim(rsTmp.Fields("ResVis").Value) & Chr(34)

        sLinea = sLinea & " ES=" & Chr(34) & Trim(rsTmp.Fields("idEstado").Value) & Chr(34)
        sLinea = sLinea & " IDPAR=" & Chr(34) & Trim(rsTmp.Fields("idCal").Value) & Chr(34)
        sLinea = sLinea & " SV=" & Chr(34) & Trim(rsTmp.Fields("Servicio").Value) & Chr(34)
        ' Clf holds the winner side: L gives GN 1 and V gives GN 2. Any other value writes an
        ' empty GN.
        Select Case rsTmp.Fields("Clf").Value
            Case "L"
                sLinea = sLinea & " GN=" & Chr(34) & "1" & Chr(34) '1=Local;2=Visitante
            Case "V"
                sLinea = sLinea & " GN=" & Chr(34) & "2" & Chr(34) '1=Local;2=Visitante
            Case Else
                sLinea = sLinea & " GN=" & Chr(34) & Chr(34) '1=Local;2=Visitante
        End Select

        ' For a positive Abandono, AB names the side opposite the winner: a home win (L) writes 2
        ' and an away win (V) writes 1. If the winner is not set, or Abandono is negative, no AB
        ' attribute is written.
        Select Case rsTmp.Fields("Abandono").Value
            Case 0
                'No retirado ni abandonado
                sLinea = sLinea & " AB=" & Chr(34) & Chr(34)

            Case Is > 0
                Select Case rsTmp.Fields("Clf").Value
                    Case "L"
                        sLinea = sLinea & " AB=" & Chr(34) & "2" & Chr(34)
                    Case "V"
                        sLinea = sLinea & " AB=" & Chr(34) & "1" & Chr(34)
                End Select
        End Select

        ' A set count of 0 on a type 11 competition is written as 5. For other types, 0 is written
        ' unchanged.
        If rsTmp.Fields("NSets").Value = 0 Then
            Select Case rsTmp.Fields("idTipoCompe").Value
                Case 11S
                    sLinea = sLinea & " NS=" & Chr(34) & "5" & Chr(34)

                Case Else
                    sLinea = sLinea & " NS=" & Chr(34) & Trim(rsTmp.Fields("NSets").Value) & Chr(34)
            End Select
        Else
            sLinea = sLinea & " NS=" & Chr(34) & Trim(rsTmp.Fields("NSets").Value) & Chr(34)

        End If

        ' GSDirecto 1 or 2 writes GDN 0 and 3 writes GDN 1; both also get a match code from
        ' GetCodigoPartido. A null or any other value gives GD 0, GDN 0 and an empty CP.
        If Not IsDBNull(rsTmp.Fields("GSDirecto").Value) Then
            Select Case rsTmp.Fields("GSDirecto").Value
                Case 1, 2
                    sLinea = sLinea & " GD=" & Chr(34) & Trim(rsTmp.Fields("GSDirecto").Value) & Chr(34)
                    sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(rsTmp.Fields("idCompe").Value, rsTmp.Fields("idDeporte").Value, rsTmp) & Chr(34)
                Case 3
                    sLinea = sLinea & " GD=" & Chr(34) & Trim(rsTmp.Fields("GSDirecto").Value) & Chr(34)
                    sLinea = sLinea & " GDN=" & Chr(34) & "1" & Chr(34)
                    sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(rsTmp.Fields("idCompe").Value, rsTmp.Fields("idDeporte").Value, rsTmp) & Chr(34)
                Case Else
                    sLinea = sLinea & " GD=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CP=" & Chr(34) & "" & Chr(34)
            End Select
        Else
            sLinea = sLinea & " GD=" & Chr(34) & "0" & Chr(34)
            sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
            sLinea = sLinea & " CP=" & Chr(34) & "" & Chr(34)
        End If

        ' Start and end times are copied as stored. A null produces an empty attribute, so HI and
        ' HF are always present.
        If Not IsDBNull(rsTmp.Fields("FechaUTC").Value) Then
            sLinea = sLinea & " HI=" & Chr(34) & Trim(rsTmp.Fields("FechaUTC").Value) & Chr(34)
        Else
            sLinea = sLinea & " HI=" & Chr(34) & Chr(34)
        End If

        If Not IsDBNull(rsTmp.Fields("FechaFinUTC").Value) Then
            sLinea = sLinea & " HF=" & Chr(34) & Trim(rsTmp.Fields("FechaFinUTC").Value) & Chr(34)
        Else
            sLinea = sLinea & " HF=" & Chr(34) & Chr(34)
        End If

        ' Looks up both country codes at once. The six outputs come back empty when a code is
        ' unknown or its column is null.
        Call GetPaisGeneral(rsTmp.Fields("PaisLoc").Value, rsTmp.Fields("PaisVis").Value, sPaisEspL, sPaisEspV, sPaisPorL, sPaisPorV, sPaisCoiL, sPaisCoiV)

        sLinea = sLinea & " PL=" & Chr(34) & ANSI_To_UTF8(sPaisEspL) & Chr(34)
        sLinea = sLinea & " PV=" & Chr(34) & ANSI_To_UTF8(sPaisEspV) & Chr(34)
        sLinea = sLinea & " PACOIL=" & Chr(34) & ANSI_To_UTF8(sPaisCoiL) & Chr(34)
        sLinea = sLinea & " PACOIV=" & Chr(34) & ANSI_To_UTF8(sPaisCoiV) & Chr(34)
        sLinea = sLinea & " PPL=" & Chr(34) & ANSI_To_UTF8(sPaisPorL) & Chr(34)
        sLinea = sLinea & " PPV=" & Chr(34) & ANSI_To_UTF8(sPaisPorV) & Chr(34)

        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

        'SETS
        sLinea = "<SETS>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)

        ' Reads up to five set columns and stops at the first set that is null, blank or 0-0. For
        ' example, 6-4 and 7-6 with tie-break 7-5 followed by an empty third set give two SET
        ' entries, and the second one has MLTB 7 and MVTB 5.
        For j = 1 To 5
            If IsDBNull(rsTmp.Fields("RESL" & Trim(j)).Value) Then Exit For
            If IsDBNull(rsTmp.Fields("RESV" & Trim(j)).Value) Then Exit For
            If Trim(rsTmp.Fields("RESL" & Trim(j)).Value) = "" Or Trim(rsTmp.Fields("RESV" & Trim(j)).Value) = "" Then Exit For
            If (rsTmp.Fields("RESL" & Trim(j)).Value = "0" And rsTmp.Fields("RESV" & Trim(j)).Value = 0) Then Exit For

            sLinea = "<SET "
            sLinea = sLinea & " ID=" & Chr(34) & Trim(j) & Chr(34)
            sLinea = sLinea & " ML=" & Chr(34) & Trim(rsTmp.Fields("RESL" & Trim(j)).Value) & Chr(34)
            sLinea = sLinea & " MV=" & Chr(34) & Trim(rsTmp.Fields("RESV" & Trim(j)).Value) & Chr(34)


            ' The tie-break scores are optional: a null writes an empty attribute instead of
            ' skipping it.
            If IsDBNull(rsTmp.Fields("RtbL" & Trim(j)).Value) Then
                sLinea = sLinea & " MLTB=" & Chr(34) & Chr(34)
            Else
                sLinea = sLinea & " MLTB=" & Chr(34) & Trim(rsTmp.Fields("RtbL" & Trim(j)).Value) & Chr(34)
            End If
            If IsDBNull(rsTmp.Fields("RtbV" & Trim(j)).Value) Then
                sLinea = sLinea & " MVTB=" & Chr(34) & Chr(34)
            Else
                sLinea = sLinea & " MVTB=" & Chr(34) & Trim(rsTmp.Fields("RtbV" & Trim(j)).Value) & Chr(34)
            End If

            sLinea = sLinea & "></SET>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)

        Next j

        sLinea = "</SETS>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

        sLinea = "</RE>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

        CR3_Seccion_RES = iCodError
    End Function
    ''' <summary>
    ''' Looks up the tournament by competition, season and sport through bdTorneos, so that
    ''' connection must be open. Names are returned only through the ByRef arguments and are left
    ''' untouched when there is no match; the function result is always an empty string.
    ''' </summary>
    Public Function GetTornero_gsDeportistas(ByVal iCompe As Long, ByVal iTemp As Integer, ByVal iDep As Integer, _
                                             ByRef sTorneoNB As String, ByRef sTorneoNBB As String) As String
        Dim rsTmp As ADODB.Recordset
        Dim sql As String

        sql = "SELECT Nombre, NombreBrasil FROM Torneos"
        ' These values are numeric parameters joined as text, so they are not escaped like the
        ' string filters.
        sql = sql & " WHERE idCompGeca = " & Trim(iCompe)
        sql = sql & "   AND Anno = " & Trim(iTemp)
        sql = sql & "   AND idDeporte = " & Trim(iDep)

        rsTmp = New ADODB.Recordset
        'Abrir conexion
        rsTmp.Open(sql, bdTorneos)

        If Not rsTmp.EOF Then
            sTorneoNB = Trim(rsTmp.Fields("Nombre").Value)
            sTorneoNBB = Trim(rsTmp.Fields("NombreBrasil").Value)
        End If
        rsTmp.Close()

        GetTornero_gsDeportistas = ""
    End Function
    ''' <summary>
    ''' Resolves the home and away country codes into three name forms each through two separate
    ''' queries. Outputs are cleared first, so an unknown code or a null column leaves an empty
    ''' string. The function result is always empty.
    ''' </summary>
    Public Function GetPaisGeneral(ByVal sSiglasL As String, ByVal sSiglasV As String, ByRef sPaisEspL As String, ByRef sPaisEspV As String, ByRef sPaisPorL As String, ByRef sPaisPorV As String, ByRef sPaisCoiL As String, ByRef sPaisCoiV As String) As String
        Dim rsTmp As ADODB.Recordset
        Dim sql As String

        sPaisEspL = ""
        sPaisEspV = ""
        sPaisPorL = ""
        sPaisPorV = ""
        sPaisCoiL = ""
        sPaisCoiV = ""

        sql = "SELECT * FROM Paises "
        ' The code is trimmed and escaped before it goes into a single-quoted literal, so a code
        ' such as O'X becomes O''X.
        sql = sql & " WHERE Pais = '" & EscaparSQL(Trim(sSiglasL)) & "'"

        rsTmp = New ADODB.Recordset
        'Abrir conexion
        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then
            If Not IsDBNull(rsTmp.Fields("nbPais").Value) Then
                sPaisEspL = Trim(rsTmp.Fields("nbPais").Value)
            End If
            If Not IsDBNull(rsTmp.Fields("nbPaisPOR").Value) Then
                sPaisPorL = Trim(rsTmp.Fields("nbPaisPOR").Value)
            End If
            If Not IsDBNull(rsTmp.Fields("PaisINT").Value) Then
                sPaisCoiL = Trim(rsTmp.Fields("PaisINT").Value)
            End If
        End If
        rsTmp.Close()

        sql = "SELECT * FROM Paises "
        sql = sql & " WHERE Pais = '" & EscaparSQL(Trim(sSiglasV)) & "'"

        rsTmp = New ADODB.Recordset
        'Abrir conexion
        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then
            If Not IsDBNull(rsTmp.Fields("nbPais").Value) Then
                sPaisEspV = Trim(rsTmp.Fields("nbPais").Value)
            End If
            If Not IsDBNull(rsTmp.Fields("nbPaisPOR").Value) Then
                sPaisPorV = Trim(rsTmp.Fields("nbPaisPOR").Value)
            End If
            If Not IsDBNull(rsTmp.Fields("PaisINT").Value) Then
                sPaisCoiV = Trim(rsTmp.Fields("PaisINT").Value)
            End If
        End If
        rsTmp.Close()

        GetPaisGeneral = ""
    End Function
    ''' <summary>
    ''' Doubles backslashes, single quotes and double quotes, so a value is safe inside either quote
    ''' style used by the queries in this module. For example, a\b becomes a\\b and a"b becomes
    ''' a""b.
    ''' </summary>
    Private Function EscaparSQL(ByVal sValor As String) As String
        EscaparSQL = Replace(Replace(Replace(sValor, "\", "\\"), "'", "''"), Chr(34), Chr(34) & Chr(34))
    End Function
End Module
