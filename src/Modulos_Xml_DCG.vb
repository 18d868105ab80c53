''' <summary>
''' Builds an XML ranking of a competition's top goal scorers, stores it in a per-competition folder
''' and then copies it to an online directory. DCG_Generar drives the flow: it opens the
''' module-level streamWriter, writes the root, writes the general-data element through
''' DCG_Seccion_Datos_Generales, and writes the player elements through DCG_Seccion_Jugadores, which
''' calls Sacar_Atributo_Goles_Penalti once for each row. The section writers rely on streamWriter
''' being open and on sFichero_XML already being set, so they only work when called from inside
''' DCG_Generar. The shared sql and sLinea variables are overwritten by every query and line.
''' </summary>
Module Modulos_Xml_DCG
    Public Function DCG_Preparar(ByRef sMensaje As String) As Short
        ' The result code and the ByRef message both pass straight through to the caller.
        DCG_Preparar = DCG_Generar(sMensaje)
    End Function

    Public Function DCG_Generar(ByRef sMensaje As String) As Short
        DCG_Generar = 0
        '
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"
        '
        Dim Subdirectorio As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' The file is opened before the Try, so an error creating it reaches the caller instead of
        ' becoming -3000.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & Subdirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)
        Try
            '
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<CLF>")
            '
            DCG_Seccion_Datos_Generales()
            '
            streamWriter.WriteLine(Chr(9) & "<Jugadores>")
            sMensaje = ""
            ' The section's return value is ignored. After the query opens, sMensaje holds the
            ' ranking SQL, so an exception later in the loop is reported together with that query
            ' text.
            DCG_Seccion_Jugadores(sMensaje)
            streamWriter.WriteLine(Chr(9) & "</Jugadores>")
            '
            streamWriter.WriteLine("</CLF>")
            ' The writer is flushed, closed and released before the node check so the file is
            ' complete on disk and the Catch below does not close it a second time.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing
            '
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & Subdirectorio & sFichero_XML, "<CLF>,<DG,<Jugadores,<JUG")
            If sMensaje <> "" Then
                ' Return codes: 0 means success, -9999 means a node is missing and nothing is
                ' copied, -2003 means the copy failed, and -3000 means any other exception.
                DCG_Generar = -9999
            Else
                Try
                    ' The file is copied only after the node check passes, and the stored copy
                    ' stays in the per-competition folder whether or not the copy succeeds.
                    FileCopy(Datos_DLL.Unidad_Almacen & Subdirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
                    sMensaje = "FICHEROS GENERADOS EN" & Chr(13) & Chr(13) & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & Subdirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    DCG_Generar = -2003
                End Try
            End If
        Catch ex As Exception
            DCG_Generar = -3000
            sMensaje = sMensaje & Chr(13) & Chr(13) & ex.ToString
            ' The writer is already Nothing if the failure came after it was closed, for example
            ' in the node check or the copy message.
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
        End Try
        '
    End Function
    '
    Public Sub DCG_Seccion_Datos_Generales()
        ' Each value is wrapped in double quotes with Chr(34), and only the two names pass through
        ' ANSI_To_UTF8.
        sLinea = "<DG ID=" & Chr(34) & Trim(Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        ' FCH is yyyyMMdd, HOR is HHmm, and TS is yyyyMMddHHmmss.
        sLinea = sLinea & " FCH=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & Chr(34)
        ' The time 9:05 becomes "0905". Every part is zero-padded to a fixed width.
        sLinea = sLinea & " HOR=" & Chr(34) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & Chr(34)
        ' FN and FG carry the same file name, for example TipoXml_00042.Xml.
        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(CStr(Datos_Compe.idDeporte)) & Chr(34)
        sLinea = sLinea & " WIDSEASON=" & Chr(34) & Trim(Datos_Compe.idSeasonOpta) & Chr(34)
        sLinea = sLinea & " WIDCOMP=" & Chr(34) & Trim(Datos_Compe.idCompeOpta) & Chr(34)
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(CStr(Datos_Compe.Temporada)) & Chr(34)
        sLinea = sLinea & "></DG>"
        '
        streamWriter.WriteLine(Chr(9) & sLinea)
    End Sub
    '
    Public Function DCG_Seccion_Jugadores(ByRef sMensaje As String) As Short
        Dim Con As ADODB.Recordset

        Dim ii As Short

        ii = 0
        ' Nothing later changes this value, so the function returns 0 on every path that
        ' completes.
        DCG_Seccion_Jugadores = 0

        ' Grouping by player and team means a player who scored for two teams appears in two rows,
        ' each with its own Total.
        sql = "SELECT  CRR.idJugador"
        ' IFNULL turns a missing player name into an empty string, so the CStr call in the loop
        ' receives text.
        sql = sql & ", IFNULL(JUG.nbJugador,'') as nbJugador"
        sql = sql & ", EQU.idEquipo"
        sql = sql & ", EQU.nbEquipo"
        sql = sql & ", Count(*) as Total"
        sql = sql & " FROM Carrusel CRR"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = CRR.idJugador"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo  = CRR.idEquipo"
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
        ' Total counts plain goals and penalty goals together. GP later reports only the penalty
        ' part.
        sql = sql & "   AND idAccion IN(" & Trim(CStr(eAcciones.enGol)) & "," & Trim(CStr(eAcciones.enGolPenalti)) & ")"
        ' The competition and idEstado filters match those in Sacar_Atributo_Goles_Penalti, so GP
        ' is drawn from the same set of events.
        sql = sql & "   AND idEstado = 0"
        ' This leaves out events with no player assigned.
        sql = sql & "   AND CRR.idJugador > 0"
        sql = sql & " GROUP BY CRR.idJugador, JUG.nbJugador, EQU.idEquipo, EQU.nbEquipo"
        ' Players tied on goals are ordered by name, and the 30-row limit can split a tie.
        sql = sql & " ORDER BY Total DESC, nbJugador"
        ' In MySQL, LIMIT 0, 30 means an offset of 0 and at most 30 rows.
        sql = sql & " LIMIT 0, 30"
        Con = New ADODB.Recordset
        Con.Open(sql, bdMySQL)
        '
        sMensaje = sql

        ' When no rows match, nothing is written here and the Jugadores element stays empty.
        Do While Con.EOF = False
            ii = ii + 1
            ' PTO is the row position 1 to 30, so tied players still get different numbers.
            sLinea = "<JUG PTO=" & Chr(34) & Trim(CStr(ii)) & Chr(34)
            sLinea = sLinea & " NID=" & Chr(34) & Trim(CStr(Con.Fields("idJugador").Value)) & Chr(34)
            sLinea = sLinea & " NB=" & Chr(34) & ANSI_To_UTF8(Trim(CStr(Con.Fields("nbJugador").Value))) & Chr(34)
            sLinea = sLinea & " CE=" & Chr(34) & Trim(CStr(Con.Fields("idEquipo").Value)) & Chr(34)
            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(CStr(Con.Fields("nbEquipo").Value))) & Chr(34)
            sLinea = sLinea & " TO=" & Chr(34) & Trim(CStr(Con.Fields("Total").Value)) & Chr(34)
            ' This runs one extra query per listed player.
            sLinea = sLinea & " GP=" & Chr(34) & Trim(CStr(Sacar_Atributo_Goles_Penalti(CLng(Con.Fields("idJugador").Value)))) & Chr(34)
            sLinea = sLinea & "></JUG>"
            '
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)
            Con.MoveNext()
        Loop
        Con.Close()
        Con = Nothing
    End Function

    ''' <summary>
    ''' Counts one player's penalty goals in the current competition. It is not split by team, so
    ''' for a player listed under two teams, both rows get the same GP.
    ''' </summary>
    Public Function Sacar_Atributo_Goles_Penalti(iJug As Long) As Short
        Dim iTotal As Short
        Dim Con As ADODB.Recordset

        iTotal = 0

        sql = "SELECT  count(*) as Total"
        sql = sql & " FROM Carrusel CRR"
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
        sql = sql & "   AND idAccion IN(" & Trim(CStr(eAcciones.enGolPenalti)) & ")"
        sql = sql & "   AND idEstado = 0"
        sql = sql & "   AND idJugador =" & Trim(CStr(iJug))
        Con = New ADODB.Recordset
        Con.Open(sql, bdMySQL)
        '
        If (Con.EOF = False) Then
            iTotal = CShort(Con.Fields("Total").Value)
        End If
        '
        Con.Close()
        Con = Nothing
        Return iTotal
    End Function
End Module
