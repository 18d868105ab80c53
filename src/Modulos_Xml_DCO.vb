''' <summary>
''' Builds an XML classification file for one competition and matchday, then copies it to an online
''' directory. DCO_Preparar hands off to DCO_Generar. DCO_Generar first resolves the matchday and
''' its date into Datos_JOR and names the output files. It then opens the shared streamWriter and
''' writes a &lt;CLF&gt; root holding a &lt;DG&gt; general-data element and a &lt;Jugadores&gt;
''' block of &lt;JUG&gt; rows. The section writers rely on module-level state that DCO_Generar sets
''' beforehand (streamWriter open, Datos_JOR filled, sFichero_XML and sFichero_XML_FG named), so its
''' call order must be kept. Failures come back as negative codes with a text in sMensaje.
''' </summary>
Module Modulos_Xml_DCO

    ' DCO_Preparar
    '
    ' ----------------------------------------------------------------------------------
    Public Function DCO_Preparar(ByRef sMensaje As String) As Short

        ' Returns DCO_Generar's code unchanged; because sMensaje is ByRef, the result text reaches
        ' the caller too.
        DCO_Preparar = DCO_Generar(sMensaje)

    End Function

    ' DCO_Generar
    '
    ' ----------------------------------------------------------------------------------
    Public Function DCO_Generar(ByRef sMensaje As String) As Short
        Dim sRuta_Destino As String
        Dim iResultado As Short

        ' Zero means success; each failure path below overwrites it with a negative code before
        ' leaving.
        DCO_Generar = 0

        '####################################################################
        ' SACAR DATOS DE LA JORNADA
        iResultado = DCO_Sacar_datos_Jornada()
        ' Only a negative result aborts; zero or positive values carry on to file generation.
        Select Case iResultado
            Case Is < 0 ' Error
                sMensaje = "NO EXISTE CALENDARIO EN LA COMPETICIÓN CON ID=" & Datos_Param.iCom.ToString
                DCO_Generar = iResultado
                GoTo SalirDeGenerar
        End Select
        '#####################################################################

        '####################################################################
        ' FICHEROS DE SALIDA
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        ' The file name is built from TipoXml, the competition id padded to five digits and a
        ' fixed suffix per sport. For example, competition 42 with sport 12 gives TipoXml &
        ' "_00042_02_0164.Xml", while sports not listed get no suffix.
        Select Case Datos_Compe.idDeporte
            Case 12
                sFichero_XML = sFichero_XML & "_02_0164"
            Case 112
                sFichero_XML = sFichero_XML & "_02_0165"
            Case 9
                sFichero_XML = sFichero_XML & "_02_0300"
            Case 109
                sFichero_XML = sFichero_XML & "_02_0301"
        End Select
        sFichero_XML = sFichero_XML & ".Xml"
        ' This name is only written into the FG attribute of <DG>; no file by that name is created
        ' here.
        sFichero_XML_FG = "CGF_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML_FG = sFichero_XML_FG & ".Xml"
        ' Each competition gets its own padded subfolder, and the drive from Unidad_Almacen is
        ' prepended when the file is opened.
        sRuta_Destino = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' ABRIR FICHERO DE SALIDA
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sRuta_Destino & sFichero_XML, False, System.Text.Encoding.UTF8)
        Try
            ' XML
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")

            ' CLASIFICACIÓN
            streamWriter.WriteLine("<CLF>")

            ' DATOS GENERALES
            DCO_Seccion_Datos_Generales()

            ' JUGADORES
            DCO_Seccion_Jugadores()

            ' The root is closed only after both sections, which share this same writer, have been
            ' written.
            streamWriter.WriteLine("</CLF>")

            ' CERRAR FICHERO
            streamWriter.Flush()
            streamWriter.Close()
            ' Clearing the reference keeps the Catch below from closing the writer a second time.
            streamWriter = Nothing

            ' The markers are passed as one comma-separated string. Any non-empty reply counts as
            ' failure, gives -9999 and skips the copy.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sRuta_Destino & sFichero_XML, "<CLF>,<DG,<Jugadores>,<CON,<JUG")
            If sMensaje <> "" Then : DCO_Generar = -9999 : GoTo SalirDeGenerar : End If

            ' COPIAR FICHEROS AL D.D. EXTERNO.
            Try
                ' Copies under the same file name. If this fails, the code is -2003 but the stored
                ' file stays in place.
                FileCopy(Datos_DLL.Unidad_Almacen & sRuta_Destino & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
                sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sRuta_Destino &
                            sFichero_XML & " en el directorio " &
                            Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine &
                            sFichero_XML
                DCO_Generar = -2003
            End Try

        Catch ex As Exception
            ' Any exception while writing or checking lands here. The writer is closed if still
            ' open, and the partly written file is left on disk.
            DCO_Generar = -3000
            sMensaje = ex.ToString
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
        End Try
' Target of the early exits; the function returns whatever code was set before the jump.
SalirDeGenerar:
    End Function

    ' DCO_Seccion_Jugadores
    '
    ' ----------------------------------------------------------------------------------
    Public Sub DCO_Seccion_Jugadores()
        Dim rsTmp As ADODB.Recordset

        ' All players go into a single <CON ID="Puntos"> group.
        streamWriter.WriteLine(vbTab & "<Jugadores>")
        streamWriter.WriteLine(vbTab & vbTab & "<CON ID=""Puntos"">")

        ' The LEFT JOINs keep players with no country or team, and IFNULL turns those missing
        ' joined columns into empty strings.
        sql = "SELECT CLF.*"
        sql = sql & ", IFNULL(ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(JUG.Pais, '') as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'') as PaisCoi"
        sql = sql & ", IFNULL(EQU.idEquipo,'') as idEquipo"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sql = sql & " FROM ClasificacionTenis CLF"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador= CLF.idJugador"
        sql = sql & " LEFT OUTER JOIN Paises    PAI ON PAI.Pais     = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo = JUG.idEquipo"
        ' Competition and matchday ids are concatenated directly into the SQL text, and
        ' Datos_JOR.idJor must already be resolved.
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
        ' Rows are written in Puesto order, so the XML lists players by position.
        sql = sql & " ORDER BY Puesto"
        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        Do While rsTmp.EOF = False

            ' Sports 9 and 109 use the layout with team attributes; every other sport uses the
            ' points layout.
            Select Case Datos_Compe.idDeporte
                Case 9, 109
                    DCO_Seccion_Jugadores_Detalle_Ciclismo(rsTmp)
                Case Else
                    DCO_Seccion_Jugadores_Detalle(rsTmp)
            End Select
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing

        streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        streamWriter.WriteLine(vbTab & "</Jugadores>")

    End Sub

    ' DCO_Seccion_Jugadores_Detalle
    '
    ' ----------------------------------------------------------------------------------
    Public Sub DCO_Seccion_Jugadores_Detalle(ByVal rsTmp As ADODB.Recordset)
        ' One <JUG> per row, with ID carrying Puesto. CON1 to CON4 hold Puntos, Diferencia, Pais
        ' and Torneos, and only the name passes through ANSI_To_UTF8.
        sLinea = "<JUG ID=""" & Trim(rsTmp.Fields("Puesto").Value) & """"
        sLinea = sLinea & " CJ=""" & Trim(rsTmp.Fields("idJugador").Value) & """"
        sLinea = sLinea & " NJ=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("ncJugador").Value)) & """"
        sLinea = sLinea & " CON1=""" & Trim(rsTmp.Fields("Puntos").Value) & """"
        sLinea = sLinea & " CON2=""" & Trim(rsTmp.Fields("Diferencia").Value) & """"
        sLinea = sLinea & " CON3=""" & Trim(rsTmp.Fields("Pais").Value) & """"
        sLinea = sLinea & " PACOI=""" & Trim(rsTmp.Fields("PaisCoi").Value) & """"
        sLinea = sLinea & " CON4=""" & Trim(rsTmp.Fields("Torneos").Value) & """"
        sLinea = sLinea & "></JUG>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

    End Sub

    ' DCO_Seccion_Datos_Generales
    '
    ' ----------------------------------------------------------------------------------
    Public Sub DCO_Seccion_Datos_Generales()
        ' The id is padded to four digits, so 42 becomes "0042". ULT takes Datos_JOR.sFec, so the
        ' matchday must be resolved before this runs.
        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " ULT=""" & Datos_JOR.sFec & """"
        sLinea = sLinea & " TCOM=""" & Trim(Datos_Compe.idTipoCompe) & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " FG=""" & Trim(sFichero_XML_FG) & """"
        ' The timestamp has the form year, month, day, hour, minute, second with no separators.
        ' Each part reads the clock separately.
        sLinea = sLinea & " TS=""" &
                String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & """"

        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub


    ' DCO_Sacar_datos_Jornada
    '
    ' ----------------------------------------------------------------------------------
    Public Function DCO_Sacar_datos_Jornada() As Short
        Dim rsTmp As ADODB.Recordset

        DCO_Sacar_datos_Jornada = 0
        ' A requested matchday of 0 means "use the latest matchday in the classification".
        Datos_JOR.idJor = Datos_Param.idJor
        ' SI NO SE ESPECIFICA JORNADA SE TOMA LA ÚLTIMA JORNADA DE LA CLASIFICACIÓN
        If Datos_JOR.idJor = 0 Then
            sql = "SELECT MAX(Jornada) FROM ClasificacionTenis"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdMySQL)
            ' With no rows or a NULL maximum, idJor stays 0 and later queries look for matchday 0.
            If rsTmp.EOF = False Then
                If IsDBNull(rsTmp.Fields(0).Value) = False Then
                    Datos_JOR.idJor = rsTmp.Fields(0).Value
                End If
            End If
            rsTmp.Close()
            rsTmp = Nothing
        End If
        ' The date is looked up even when no matchday was found, and is empty if Calendario has no
        ' matching row.
        Datos_JOR.sFec = DCO_Sacar_Fecha_Jornada()

    End Function

    ' DCO_Sacar_Fecha_Jornada
    '
    ' ----------------------------------------------------------------------------------
    Public Function DCO_Sacar_Fecha_Jornada() As String
        Dim rsTmp As ADODB.Recordset

        ' Empty is returned when Calendario has no row for this competition and matchday.
        DCO_Sacar_Fecha_Jornada = ""
        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        If rsTmp.EOF = False Then
            ' Only the first matching row is used; its stored year-month-day value is reformatted
            ' to day-month-year.
            DCO_Sacar_Fecha_Jornada = Formatear_Fechas(rsTmp.Fields("Fecha").Value, "AMD", "D-M-A")
        End If
        rsTmp.Close()
        rsTmp = Nothing

    End Function

    ' DCO_Seccion_Jugadores_Detalle_Ciclismo
    '
    ' ----------------------------------------------------------------------------------
    Public Sub DCO_Seccion_Jugadores_Detalle_Ciclismo(ByVal rsTmp As ADODB.Recordset)
        ' Unlike the points layout, this adds team name, id and abbreviation, and writes no CON2
        ' or CON4.
        sLinea = "<JUG ID=""" & Trim(rsTmp.Fields("Puesto").Value) & """"
        sLinea = sLinea & " CJ=""" & Trim(rsTmp.Fields("idJugador").Value) & """"
        sLinea = sLinea & " NJ=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("ncJugador").Value)) & """"
        sLinea = sLinea & " EQ=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
        sLinea = sLinea & " IDEQ=""" & Trim(rsTmp.Fields("idEquipo").Value) & """"
        sLinea = sLinea & " ABREQ=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("abrEquipo").Value)) & """"
        ' With Torneos 0, CON1 holds just the points; otherwise both values are joined by a comma,
        ' so 120 points and 3 give "120,3".
        If rsTmp.Fields("Torneos").Value = 0 Then
            sLinea = sLinea & " CON1=""" & Trim(rsTmp.Fields("Puntos").Value) & """"
        Else
            sLinea = sLinea & " CON1=""" & Trim(rsTmp.Fields("Puntos").Value) & "," & Trim(rsTmp.Fields("Torneos").Value) & """"
        End If
        sLinea = sLinea & " CON3=""" & Trim(rsTmp.Fields("Pais").Value) & """"
        sLinea = sLinea & " PACOI=""" & Trim(rsTmp.Fields("PaisCoi").Value) & """"
        sLinea = sLinea & "></JUG>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

    End Sub


End Module
