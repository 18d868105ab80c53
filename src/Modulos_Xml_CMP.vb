''' <summary>
''' Builds one competition's XML catalogue from MySQL data, then checks the file and copies it to
''' two other folders. CMP_Preparar hands off to CMP_Generar, which opens the shared streamWriter,
''' writes the root element and calls one section routine per block in a fixed order. Each section
''' runs an ADODB query over bdMySQL and passes every row to a detail routine, which builds one
''' element in the shared sLinea buffer and writes it through the same writer. Which queries run and
''' which attributes appear depend on Datos_Compe.idDeporte, idTipoCompe, idTipoEquipo,
''' idTipoEstadio and Datos_DLL.TipoXml. The module-level sql, sLinea, sFichero_XML and CMJ_ values
''' are shared between routines, so sFichero_XML must be set and the writer open before any section
''' runs. Helper functions look up tennis rankings, summed player statistics and the next round.
''' </summary>
Module Modulos_Xml_CMP

    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Preparar
    ' Tipo           : Function
    ' Descripción    : Catalogo de Partidos
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Function CMP_Preparar(ByRef sMensaje As String) As Short

        ' This only delegates, so sMensaje and the return code come straight from CMP_Generar: 0,
        ' -9999 or -2003, plus any exception that CMP_Generar lets through.
        CMP_Preparar = CMP_Generar(sMensaje)

    End Function

    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Generar
    ' Tipo           : Function
    ' Descripción    : Catalogo de Partidos
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 15/03/2012 - Aniadir la DEP del equipo al Nodo Jugador
    ' ----------------------------------------------------------------
    Public Function CMP_Generar(ByRef sMensaje As String) As Short

        ' Writes the catalogue for competition Datos_Param.iCom, checks its nodes and copies it to
        ' the publishing and archive folders. Returns 0 on success, -9999 when the node check
        ' fails and -2003 when a copy fails. Database or file errors raised while the sections are
        ' written close the writer here and reach the caller.
        Dim iRetorno As Short = 0
        Dim sDirectorio As String

        ' The competition number is padded to five digits, so TipoXml CMP with iCom 42 gives
        ' CMP_00042.Xml. This module-level name is also read by CMP_Seccion_Datos_Generales for
        ' the FN and FG attributes, so it must be set before any section runs.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"

        ' Each competition gets its own folder named with the same five-digit number, such as
        ' 00042\ for iCom 42. The path is relative, and Datos_DLL.Unidad_Almacen is put in front
        ' of it each time the file is opened or copied.
        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' Fichero de Catalogo
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)
        ' The writer was opened with append set to False, so any earlier file of the same name is
        ' replaced. Every section writes through this shared streamWriter, so it must stay open
        ' until the closing root tag. On any exception the writer is closed and cleared before the
        ' rethrow, which leaves a partial file on disk and skips the node check and both copies.
        Try
        ' The declaration states UTF-8, which matches the encoding given to the writer; text
        ' columns are also passed through ANSI_To_UTF8 in the detail routines before they are
        ' written.
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        ' Sections are written in a fixed order below, and the node check further down lists the
        ' same element prefixes, so adding, renaming or removing a section means updating that
        ' list as well.
        streamWriter.WriteLine("<Competicion>")

        ' Seccion: Datos_Generales
        CMP_Seccion_Datos_Generales()

        ' Seccion: Equipos
        streamWriter.WriteLine(vbTab & "<Equipos>")
        ' The wrapper tags are written here and the section writes only the inner <Eq> lines, so a
        ' section that finds no rows still produces an empty <Equipos> element.
        CMP_Seccion_Equipos()
        streamWriter.WriteLine(vbTab & "</Equipos>")

        ' Seccion: Jugadores
        streamWriter.WriteLine(vbTab & "<Jugadores>")
        ' For the tennis codes the player list comes from the calendar match slots; every other
        ' sport reads it from the season roster in JugadoresTemporadas.
        CMP_Seccion_Jugadores()
        streamWriter.WriteLine(vbTab & "</Jugadores>")

        ' Seccion: Jugadores Municipales
        Select Case Datos_DLL.TipoXml
            ' Only the CMJ catalogue gets the extra <JugadoresMun> block, which is filled from
            ' ClasificacionPruebas; <JugadoresMun> is not among the prefixes passed to the node
            ' check below.
            Case "CMJ"
                streamWriter.WriteLine(vbTab & "<JugadoresMun>")
                CMP_Seccion_Jugadores_Clasificaciones()
                streamWriter.WriteLine(vbTab & "</JugadoresMun>")
        End Select

        ' Seccion: Arbitros
        streamWriter.WriteLine(vbTab & "<Arbitros>")
        ' Referees, coaches, presidents and kits are skipped inside their own routines for some
        ' sports; in that case only the empty wrapper pair is written.
        CMP_Seccion_Arbitros()
        streamWriter.WriteLine(vbTab & "</Arbitros>")

        ' Seccion: Entrenadores
        streamWriter.WriteLine(vbTab & "<Entrenadores>")
        CMP_Seccion_Entrenadores()
        streamWriter.WriteLine(vbTab & "</Entrenadores>")

        ' Seccion: Presidentes
        streamWriter.WriteLine(vbTab & "<Presidentes>")
        CMP_Seccion_Presidentes()
        streamWriter.WriteLine(vbTab & "</Presidentes>")

        ' Seccion: Estadios
        streamWriter.WriteLine(vbTab & "<Estadios>")
        ' Stadiums can come from up to three sources, depending on idTipoEstadio and the sport;
        ' with idTipoEstadio 4 nothing is written between these tags.
        CMP_Seccion_Estadios()
        streamWriter.WriteLine(vbTab & "</Estadios>")

        ' Seccion: Equipaciones
        streamWriter.WriteLine(vbTab & "<Equipaciones>")
        CMP_Seccion_Equipaciones()
        streamWriter.WriteLine(vbTab & "</Equipaciones>")

        ' Closing the root element is the last write inside the Try, so an exception in any
        ' section leaves the file without it.
        streamWriter.WriteLine("</Competicion>")
        Catch ex As Exception
            streamWriter.Close()
            streamWriter = Nothing
            ' Throw with no argument rethrows the same exception with its original stack trace, so
            ' the caller sees the database or file error itself and not a wrapped one.
            Throw
        End Try
        ' Flush and Close must come before the node check, because the check receives only the
        ' file path, and text still buffered in the writer would not yet be on disk. Setting the
        ' field to Nothing marks the shared writer as released.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        ' The second argument is a comma-separated list of element prefixes, from <Competicion> to
        ' <Eqp. A non-empty result is treated as the error text and returned to the caller in
        ' sMensaje.
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, _
                "<Competicion>,<DG,<Equipos,<Eq,<Jugadores,<Jg,<Arbitros,<Ar,<Entrenadores,<En,<Presidentes,<Pr,<Estadios,<Es,<Equipaciones,<Eqp")

        ' Any message from the check jumps straight to the exit, so a catalogue that fails the
        ' check is never copied to either folder.
        If Not sMensaje = "" Then
            iRetorno = -9999
            GoTo salir_generar
        End If

        Try
            ' The first copy goes to the online folder, Unidad_OnLine plus Directorio_OnLine,
            ' under the same file name. If it fails, the archive copy below is not attempted.
            FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
        Catch ex As Exception
            ' The message holds both the source path and the destination path, so the caller can
            ' report which copy failed.
            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
            iRetorno = -2003
            GoTo salir_generar
        End Try

        Try
            ' The second copy goes to a fixed CMP subfolder under Unidad_Almacen, where the padded
            ' competition number keeps each file name distinct. Both copy failures return -2003
            ' and differ only in the message.
            FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_Almacen & "\Drasara\CMP\" & sFichero_XML)
        Catch ex As Exception
            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_Almacen & "\Drasara\CMP\" & sFichero_XML
            iRetorno = -2003
            GoTo salir_generar
        End Try

' This label is reached by the error jumps and also by falling through after the second copy; in
' the second case iRetorno still holds 0.
salir_generar:
        CMP_Generar = iRetorno
    End Function


    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Datos_Generales
    ' Tipo           : Sub
    ' Descripción    : Seccion de Datos Generales
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 16/03/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Datos_Generales()
        ' -------------------------------------------------------------
        ' INICIO SECCION: Datos_Generales
        ' -------------------------------------------------------------
        sLinea = "<DG ID=""" & Trim(Datos_Compe.idCompe) & """"
        ' Des and DES always carry the same trimmed competition name, and CD and DEP the same
        ' sport code; both spellings are written with identical values.
        sLinea = sLinea & " Des=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " CD=""" & Trim(Datos_Compe.idDeporte) & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        ' The points for a win, a draw and a loss are copied from Datos_Compe unchanged, after
        ' Trim has turned them into text.
        sLinea = sLinea & " PG=""" & Trim(Datos_Compe.PuntosGanar) & """"
        sLinea = sLinea & " PE=""" & Trim(Datos_Compe.PuntosEmpatar) & """"
        sLinea = sLinea & " PP=""" & Trim(Datos_Compe.PuntosPerder) & """"
        ' TEQU holds idTipoEquipo, the same value that later decides in
        ' CMP_Seccion_Jugadores_Detalle whether club attributes are added to each player.
        sLinea = sLinea & " TEQU=""" & Trim(Datos_Compe.idTipoEquipo) & """"

        ' FN and FG carry the file name on every path. Only the CMJ type can also add the round
        ' and stadium attributes, and it does so only for competitions of type 7.
        Select Case Datos_DLL.TipoXml
            Case "CMJ"
                ' This is the file name with any CMP_ replaced by CMJ_. Because sFichero_XML
                ' already starts with the TipoXml value, a name such as CMJ_00042.Xml passes
                ' through unchanged.
                sLinea = sLinea & " FN=""" & Trim(Replace(sFichero_XML, "CMP_", "CMJ_")) & """"
                sLinea = sLinea & " FG=""" & Trim(Replace(sFichero_XML, "CMP_", "CMJ_")) & """"

                Select Case Datos_Compe.idTipoCompe
                    Case 7 ' Municipal
                        ' Get_Proxima_Jornada fills the module-level CMJ_Jornada, CMJ_idEstadio
                        ' and CMJ_nbEstadio, so it must run before the attributes below read them.
                        Get_Proxima_Jornada()
                        sLinea = sLinea & " FA=""0"""
                        ' The round is padded to at least two digits, so 4 becomes 04 while 12 and
                        ' 105 stay as they are. When no calendar row matched, the value written is
                        ' 00.
                        sLinea = sLinea & " JOR=""" & String.Format("{0:00}", CMJ_Jornada) & """"
                        sLinea = sLinea & " NES=""" & Trim(CMJ_idEstadio) & """"
                        sLinea = sLinea & " EST=""" & ANSI_To_UTF8(Trim(CMJ_nbEstadio)) & """"
                End Select

            ' Every TipoXml other than CMJ writes the unchanged file name in both attributes, with
            ' no round or stadium.
            Case Else
                sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
                sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        End Select

        ' DIV repeats Datos_Compe.Division. The player and team queries that filter on
        ' idDemarcacion compare against this same value.
        sLinea = sLinea & " DIV=""" & Trim(Datos_Compe.Division) & """"
        ' Local time as 14 digits: four for the year, then two each for month, day, hour, minute
        ' and second, with no separators. The clock is read once.
        Dim dAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=""" & String.Format("{0:0000}", dAhora.Year) & String.Format("{0:00}", dAhora.Month) & String.Format("{0:00}", dAhora.Day) & String.Format("{0:00}", dAhora.Hour) & String.Format("{0:00}", dAhora.Minute) & String.Format("{0:00}", dAhora.Second) & """"
        ' WIDSEASON is written from idSeasonOpta on every path, whatever the competition type.
        sLinea = sLinea & " WIDSEASON=""" & Trim(Datos_Compe.idSeasonOpta) & """"
        ' When idCompeOpta is -1, WIDCOMP falls back to idCompeSDAPI. Any other value, including
        ' 0, is written as it is.
        If Datos_Compe.idCompeOpta = -1 Then
            sLinea = sLinea & " WIDCOMP=""" & Trim(Datos_Compe.idCompeSDAPI) & """"
        Else
            sLinea = sLinea & " WIDCOMP=""" & Trim(Datos_Compe.idCompeOpta) & """"
        End If

        ' IDUNICO and TEMP are copied unchanged. TEMP is the same Temporada string that
        ' Get_Ranking_Tenis uses as a prefix when it looks up ranking dates.
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
        ' The element gets an explicit closing tag instead of being self-closing, as every element
        ' in this module does. It is indented one tab, as a direct child of <Competicion>.
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)
        ' -------------------------------------------------------------
        ' FIN SECCION: Datos_Generales
        ' -------------------------------------------------------------

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Equipos
    ' Tipo           : Sub
    ' Descripción    : Seccion de Equipos
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Equipos()

        ' -------------------------------------------------------------
        ' INICIO SECCION: Equipos
        ' -------------------------------------------------------------

        Select Case Datos_Compe.idDeporte

            ' For the tennis codes, teams exist only when idTipoCompe is 11, and their ties are
            ' read from CalendarioDavis. Any other tennis competition leaves <Equipos> empty.
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil, Tenis valoraciones

                Select Case Datos_Compe.idTipoCompe

                    Case 11 'Davis
                        CMP_Seccion_Equipos_Calendario()

                End Select

            Case Else

                ' Every other sport lists the teams registered for the competition in
                ' EquiposTemporadas.
                CMP_Seccion_Equipos_Temporadas() ' Universo de Equipos de la Competicion

        End Select

        ' -------------------------------------------------------------
        ' FIN SECCION: Equipos
        ' -------------------------------------------------------------

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Equipos_Temporadas
    ' Tipo           : Sub
    ' Descripción    : Seccion de Equipos de la Temporada
    '
    ' Creado         : 07/09/2012
    ' Modificado     : 07/09/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Equipos_Temporadas()

        Dim rsTemporada As ADODB.Recordset

        ' The id is taken from the Equipos join, not from EquiposTemporadas. A season row whose
        ' team has no Equipos record therefore yields a null idEquipo, and
        ' CMP_Seccion_Equipos_Detalle skips that row.
        sql = "SELECT EQU.idEquipo"
        ' Every column the detail routine reads is wrapped in IFNULL, so Trim never receives
        ' DBNull. Numeric-looking columns default to '0' and the rest to an empty string.
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.Pais,'')     as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(Provincia,'')    as Provincia"
        sql = sql & ", IFNULL(Localidad,'')    as Localidad"
        sql = sql & ", IFNULL(idEstadio,'0')   as idEstadio"
        sql = sql & ", IFNULL(abrEquipo,'')    as abrEquipo"
        sql = sql & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sql = sql & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sql = sql & ", IFNULL(idEquipoOPta,'') as idEquipoOpta"
        sql = sql & ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
        sql = sql & ", IFNULL(Fundacion,'')    as Fundacion"
        sql = sql & " FROM EquiposTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Equipos EQU    ON EQU.idEquipo = TEM.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises PAI     ON PAI.Pais = EQU.Pais"
        ' This filters on Datos_Param.iCom, the same number used in the file name, while the
        ' player and classification queries filter on Datos_Compe.idCompe.
        sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
        sql = sql & " ORDER BY idEquipo"

        ' The recordset is opened on the shared bdMySQL connection with default cursor options and
        ' read forward once. Each row goes to the detail routine, which writes at most one <Eq>
        ' line.
        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        Do While Not rsTemporada.EOF
            CMP_Seccion_Equipos_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        ' Close and Nothing release the recordset before the next section opens its own. An
        ' exception inside the loop skips these two lines and goes on to the Try in CMP_Generar.
        rsTemporada.Close()
        rsTemporada = Nothing

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Equipos_Jugadores
    ' Tipo           : Sub
    ' Descripción    : Seccion de Equipos de los Jugadores
    '
    ' Creado         : 04/03/2012
    ' Modificado     : 12/04/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Equipos_Jugadores()

        Dim rsTemporada As ADODB.Recordset

        sql = ""
        ' DISTINCT over the joined team columns folds the many players of one team into a single
        ' row, because every selected column depends only on the team.
        sql = "SELECT DISTINCT JUG.idEquipo"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.Pais,'')     as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(Provincia,'')    as Provincia"
        sql = sql & ", IFNULL(Localidad,'')    as Localidad"
        sql = sql & ", IFNULL(idEstadio,'0')   as idEstadio"
        sql = sql & ", IFNULL(abrEquipo,'')    as abrEquipo"
        sql = sql & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sql = sql & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sql = sql & ", IFNULL(idEquipoOPta,'') as idEquipoOpta"
        sql = sql & ", IFNULL(Fundacion,'')    as Fundacion"
        sql = sql & " FROM Jugadores JUG"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"
        ' Teams are found through players of the competition's sport whose idDemarcacion equals
        ' Datos_Compe.Division, not through a season table.
        sql = sql & " WHERE JUG.idDeporte = " & Datos_Compe.idDeporte.ToString
        sql = sql & "   AND idDemarcacion = " & Datos_Compe.Division.ToString
        ' Players whose team id is zero or below, or exactly 9999, are left out, so those ids
        ' never produce an <Eq> line from this query.
        sql = sql & "   AND JUG.idEquipo > 0"
        sql = sql & "   AND JUG.idEquipo <> 9999"
        sql = sql & " ORDER BY idEquipo"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        Do While Not rsTemporada.EOF
            CMP_Seccion_Equipos_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Equipos_Clasificacion
    ' Tipo           : Sub
    ' Descripción    : Seccion de Equipos que han jugado 
    '
    ' Creado         : 04/03/2012
    ' Modificado     : 12/04/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Equipos_Clasificacion()

        Dim rsTemporada As ADODB.Recordset

        sql = ""
        ' Teams come from the competition's ClasificacionPruebas rows with idClf 1 and a positive
        ' team id. DISTINCT keeps one row for a team that appears in several classification rows.
        sql = "SELECT DISTINCT CLF.idEquipo"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.Pais,'')     as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(Provincia,'')    as Provincia"
        sql = sql & ", IFNULL(Localidad,'')    as Localidad"
        sql = sql & ", IFNULL(idEstadio,'0')   as idEstadio"
        sql = sql & ", IFNULL(abrEquipo,'')    as abrEquipo"
        sql = sql & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sql = sql & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sql = sql & ", IFNULL(idEquipoOPta,'') as idEquipoOpta"
        sql = sql & ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
        sql = sql & ", IFNULL(Fundacion,'')    as Fundacion"
        sql = sql & " FROM ClasificacionPruebas CLF"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = CLF.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & "   AND idClf = 1"
        sql = sql & "   AND CLF.idEquipo > 0"
        sql = sql & " ORDER BY idEquipo"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        Do While Not rsTemporada.EOF
            CMP_Seccion_Equipos_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Equipos_Calendario
    ' Tipo           : Sub
    ' Descripción    : Seccion de Equipos que han jugado en el Calendario
    '
    ' Creado         : 04/03/2012
    ' Modificado     : 05/03/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Equipos_Calendario()

        Dim rsTemporada As ADODB.Recordset

        Dim iCampo As Short
        ' One SELECT is built for each calendar column named here, and the loop joins them into a
        ' single query.
        Dim aCampo = {"idLoc", "idVis"}

        sql = ""
        ' Index 0 starts the text with the idLoc SELECT, and from index 1 on UNION DISTINCT is put
        ' in front. A team that is local in one tie and visitor in another is therefore listed
        ' once.
        For iCampo = 0 To UBound(aCampo)
            If iCampo > 0 Then
                sql = sql & " UNION DISTINCT"
            End If
            sql = sql & " SELECT DISTINCT EQU.idEquipo"
            sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
            sql = sql & ", IFNULL(EQU.Pais,'')     as Pais"
            sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
            sql = sql & ", IFNULL(Provincia,'')    as Provincia"
            sql = sql & ", IFNULL(Localidad,'')    as Localidad"
            ' The stadium is a constant empty string here, so the two halves of the union never
            ' differ by stadium.
            sql = sql & ", ''   as idEstadio"
            sql = sql & ", IFNULL(abrEquipo,'')    as abrEquipo"
            sql = sql & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
            sql = sql & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
            sql = sql & ", IFNULL(idEquipoOPta,'') as idEquipoOpta"
            sql = sql & ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
            sql = sql & ", IFNULL(Fundacion,'')    as Fundacion"
            sql = sql & " FROM CalendarioDavis CAL"
            ' The join column comes from aCampo, so each half joins Equipos on a different
            ' calendar column and keeps only the rows where that same column is positive.
            sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = CAL." & aCampo(iCampo)
            sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"
            sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
            sql = sql & "   AND " & aCampo(iCampo) & " > 0"
        Next iCampo
        ' ORDER BY is appended after the loop, so it sorts the whole union and not just its last
        ' SELECT.
        sql = sql & " ORDER BY idEquipo"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        Do While Not rsTemporada.EOF
            CMP_Seccion_Equipos_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing


    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Equipos_Detalle
    ' Tipo           : Sub
    ' Descripción    : Datos de Detalle del Equipo
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Equipos_Detalle(ByVal rsTmp As ADODB.Recordset)

        Dim sPaginaWeb As String

        ' A row whose team id is null, such as a season row with no matching Equipos record,
        ' writes nothing at all.
        If Not IsDBNull(rsTmp.Fields("idEquipo").Value) Then
            sLinea = ""
            ' sLinea is the module-level line buffer that every section uses, so it is rebuilt
            ' from scratch for each row.
            sLinea = sLinea & "<Eq ID=""" & Trim(rsTmp.Fields("idEquipo").Value) & """"
            sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
            sLinea = sLinea & " PA=""" & Trim(rsTmp.Fields("Pais").Value) & """"
            sLinea = sLinea & " PACOI=""" & Trim(rsTmp.Fields("PaisCOI").Value) & """"

            sLinea = sLinea & " COR=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("abrEquipo").Value)) & """"

            ' Tennis codes get no location, stadium or ranking attributes. Codes 11, 10, 111, 211,
            ' 9 and 109 skip them as well. Every other sport adds PR, LO, NES and RFF.
            Select Case Datos_Compe.idDeporte
                Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil, Tenis valoraciones
                    ' NADA
                Case Else
                    Select Case Datos_Compe.idDeporte
                        Case 11, 10, 111, 211, 9, 109 'Davis, FedCup, Tenis de Mesa, Badminton, Boxeo, MMA
                            ' NADA
                        Case Else
                            sLinea = sLinea & " PR=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Provincia").Value)) & """"
                            sLinea = sLinea & " LO=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Localidad").Value)) & """"
                            sLinea = sLinea & " NES=""" & Trim(rsTmp.Fields("idEstadio").Value) & """"
                            sLinea = sLinea & " RFF=""" & Trim(rsTmp.Fields("InternacionalRkg").Value) & """"
                    End Select
            End Select

            ' Carriage returns are removed before trimming, so a stored value that ends in a line
            ' break does not reach the attribute.
            sPaginaWeb = ANSI_To_UTF8(Trim(Replace(rsTmp.Fields("PaginaWeb").Value, Chr(13), "")))

            If Not Trim(sPaginaWeb) = "" Then
                If InStr(LCase(sPaginaWeb), "http://") = 0 And InStr(LCase(sPaginaWeb), "https://") = 0 Then     'Si por defecto no esta
                    sPaginaWeb = "http://" & sPaginaWeb         ' lo inserto
                End If
            End If
            sLinea = sLinea & " URL=""" & sPaginaWeb & """"

            ' Codes 11, 10, 111 and 211 get no WIDEQ or FUND. Codes 1 and 101 take WIDEQ from the
            ' Opta column. Every other sport, the tennis codes included, takes WIDEQ from the
            ' SDAPI column.
            Select Case Datos_Compe.idDeporte
                Case 11, 10, 111, 211 'Davis, FedCup, Tenis de Mesa, Badminton
                    ' NADA
                Case Else
                    Select Case Datos_Compe.idDeporte
                        Case 1, 101 ' Futbol , Futbol Sala
                            sLinea = sLinea & " WIDEQ=""" & Trim(rsTmp.Fields("idEquipoOPta").Value) & """"
                            sLinea = sLinea & " FUND=""" & Trim(rsTmp.Fields("Fundacion").Value) & """"
                        Case Else
                            sLinea = sLinea & " WIDEQ=""" & Trim(rsTmp.Fields("idEquipoSDAPI").Value) & """"
                            sLinea = sLinea & " FUND=""" & Trim(rsTmp.Fields("Fundacion").Value) & """"
                    End Select
            End Select

            sLinea = sLinea & "></Eq>"
            ' Team lines are indented two tabs, one level below the <Equipos> wrapper.
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
        End If

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Arbitros
    ' Tipo           : Sub
    ' Descripción    : Seccion de Arbitros
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Arbitros()

        Dim rsTemporada As ADODB.Recordset
        Dim iCont As Short

        ' -------------------------------------------------------------
        ' INICIO SECCION: Arbitros
        ' -------------------------------------------------------------
        Select Case Datos_Compe.idDeporte
            ' Codes 11, 10, 111, 211, 9, 109 and the tennis codes write no referee lines; only the
            ' remaining sports run the query below.
            Case 11, 10 'Davis, FedCup
                ' NO DISPONIBLE
            Case 111, 211 'Tenis de Mesa, Badminton
                ' NO DISPONIBLE
            Case 9, 109 'Boxeo
                ' NO DISPONIBLE
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil
                ' NADA
            Case Else
                sql = ""
                ' The first SELECT takes referees assigned to the competition's matches in
                ' CalendarioArbitros, and the second takes those registered for it in
                ' ArbitrosTemporadas.
                sql = sql & " SELECT CAL.idArbitro"
                sql = sql & ", IFNULL(ARB.nbArbitro,'') as nbArbitro"
                sql = sql & ", IFNULL(ARB.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                ' A FechaNac stored as 9999 is turned into an empty string, the same result as a
                ' null date.
                sql = sql & ", CASE FechaNac"
                sql = sql & "    WHEN 9999 THEN ''"
                sql = sql & "    ELSE IFNULL(FechaNac,'')"
                sql = sql & "  END as FechaNac"
                sql = sql & ", IFNULL(Profesion,'')    as Profesion"
                sql = sql & ", IFNULL(InternacionalNro,'0')   as InternacionalNro"
                sql = sql & ", IFNULL(Colegio,'')    as Colegio"
                sql = sql & " FROM CalendarioArbitros CAL"
                sql = sql & " LEFT OUTER JOIN Arbitros ARB     ON ARB.idArbitro = CAL.idArbitro"
                sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = ARB.Pais"
                ' The IS NOT NULL test drops calendar or season rows whose referee has no Arbitros
                ' record, so the detail routine never gets a row for an unknown referee.
                sql = sql & " WHERE ARB.idArbitro IS NOT NULL"
                sql = sql & "   AND idCompe = " & Datos_Param.iCom.ToString
                ' UNION DISTINCT keeps one row when a referee appears in both sources with
                ' identical column values. The ORDER BY after the second SELECT sorts the whole
                ' union by referee id.
                sql = sql & " UNION DISTINCT"
                sql = sql & " SELECT ARB.idArbitro"
                sql = sql & ", IFNULL(ARB.nbArbitro,'') as nbArbitro"
                sql = sql & ", IFNULL(ARB.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", CASE FechaNac"
                sql = sql & "    WHEN 9999 THEN ''"
                sql = sql & "    ELSE IFNULL(FechaNac,'')"
                sql = sql & "  END as FechaNac"
                sql = sql & ", IFNULL(Profesion,'')    as Profesion"
                sql = sql & ", IFNULL(InternacionalNro,'0')   as InternacionalNro"
                sql = sql & ", IFNULL(Colegio,'')    as Colegio"
                sql = sql & " FROM ArbitrosTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Arbitros ARB     ON ARB.idArbitro = TEM.idArbitro"
                sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = ARB.Pais"
                sql = sql & " WHERE ARB.idArbitro IS NOT NULL"
                sql = sql & "   AND idCompe = " & Datos_Param.iCom.ToString
                sql = sql & " ORDER BY idArbitro"

                rsTemporada = New ADODB.Recordset
                rsTemporada.Open(sql, bdMySQL)
                iCont = 0
                Do While Not rsTemporada.EOF
                    iCont = iCont + 1
                    CMP_Seccion_Arbitros_Detalle(rsTemporada, iCont)
                    rsTemporada.MoveNext()
                Loop
                rsTemporada.Close()
                rsTemporada = Nothing

        End Select
        ' -------------------------------------------------------------
        ' FIN SECCION: Arbitros
        ' -------------------------------------------------------------

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Arbitros_Detalle
    ' Tipo           : Sub
    ' Descripción    : Datos de Detalle del Arbitro
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Arbitros_Detalle(ByVal rsTmp As ADODB.Recordset, _
                                            ByVal inro As Short)

        ' Each referee line is built from the column aliases set in CMP_Seccion_Arbitros. The
        ' trailing spaces after FCH, PRF, AIN and CLG only add extra blanks between attributes.
        sLinea = "<Ar ID=""" & Trim(rsTmp.Fields("idArbitro").Value) & """" 'valor_externo
        sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbArbitro").Value)) & """"
        sLinea = sLinea & " PA=""" & Trim(rsTmp.Fields("Pais").Value) & """"
        sLinea = sLinea & " PACOI=""" & Trim(rsTmp.Fields("PaisCOI").Value) & """"
        sLinea = sLinea & " FCH=""" & Trim(rsTmp.Fields("FechaNac").Value) & """ "    'fecha_nacimiento
        sLinea = sLinea & " PRF=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Profesion").Value)) & """ "    'Profesion
        sLinea = sLinea & " AIN=""" & Trim(rsTmp.Fields("InternacionalNro").Value) & """ "    'Año Internacional
        sLinea = sLinea & " CLG=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Colegio").Value)) & """ "    'Colegio
        sLinea = sLinea & "></Ar>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)


    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Entrenadores
    ' Tipo           : Sub
    ' Descripción    : Seccion de Entrenadores
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Entrenadores()

        Dim rsTemporada As ADODB.Recordset

        ' -------------------------------------------------------------
        ' INICIO SECCION: Entrenadores
        ' -------------------------------------------------------------
        Select Case Datos_Compe.idDeporte
            ' Codes 10, 111, 211 and the tennis codes write no coach lines. Unlike in the referee
            ' section, codes 11, 9 and 109 do run the query.
            Case 10 ' Badminton
                ' NO DISPONIBLE
            Case 111 ' Tenis de Mesa
                ' NO DISPONIBLE
            Case 211 ' Tenis de Mesa
                ' NO DISPONIBLE
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil
                ' NADA
            Case Else
                sql = "SELECT TEM.idEntrenador as idEntrenador"
                sql = sql & ", IFNULL(ENT.nbEntrenador,'') as nbEntrenador"
                sql = sql & ", IFNULL(ENT.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", IFNULL(FechaNac,'')    as FechaNac"
                sql = sql & ", idEquipo"
                sql = sql & ", idTipoEntrenador"
                ' 05/03/2014 (Aniadir los campos faltantes)
                sql = sql & " FROM EntrenadoresTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Entrenadores ENT     ON ENT.idEntrenador = TEM.idEntrenador"
                sql = sql & " LEFT OUTER JOIN Paises       PAI     ON PAI.Pais = ENT.Pais"
                sql = sql & " WHERE ENT.idEntrenador IS NOT NULL"
                sql = sql & "   AND idCompe = " & Datos_Param.iCom.ToString
                ' FIN: 05/03/2014 (Aniadir los campos faltantes)

                sql = "SELECT TEM.idEntrenador as idEntrenador"
                sql = sql & ", IFNULL(ENT.nbEntrenador,'') as nbEntrenador"
                sql = sql & ", IFNULL(ENT.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", IFNULL(FechaNac,'')    as FechaNac"
                sql = sql & ", idEquipo"
                sql = sql & ", idTipoEntrenador"
                sql = sql & " FROM EntrenadoresTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Entrenadores ENT     ON ENT.idEntrenador = TEM.idEntrenador"
                sql = sql & " LEFT OUTER JOIN Paises       PAI     ON PAI.Pais = ENT.Pais"
                sql = sql & " WHERE ENT.idEntrenador IS NOT NULL"
                sql = sql & "   AND idCompe = " & Datos_Param.iCom.ToString
                ' Rows are sorted by team, so each team's coaches come out together. Coaches with
                ' no Entrenadores record are dropped by the IS NOT NULL test.
                sql = sql & " ORDER BY idEquipo"

                rsTemporada = New ADODB.Recordset
                rsTemporada.Open(sql, bdMySQL)
                Do While Not rsTemporada.EOF
                    CMP_Seccion_Entrenadores_Detalle(rsTemporada)
                    rsTemporada.MoveNext()
                Loop
                rsTemporada.Close()
                rsTemporada = Nothing
        End Select
        ' -------------------------------------------------------------
        ' FIN SECCION: Entrenadores
        ' -------------------------------------------------------------

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Entrenadores_Detalle
    ' Tipo           : Sub
    ' Descripción    : Datos de Detalle del Entrenador
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Entrenadores_Detalle(ByVal rsTmp As ADODB.Recordset)

        sLinea = "<En ID=""" & Trim(rsTmp.Fields("idEntrenador").Value) & """" 'valor_externo
        sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEntrenador").Value)) & """"
        ' CE carries the team id from the EntrenadoresTemporadas row, so a coach listed for
        ' several teams of the competition is written once per team.
        sLinea = sLinea & " CE=""" & Trim(rsTmp.Fields("idEquipo").Value) & """ "
        sLinea = sLinea & " PA=""" & Trim(rsTmp.Fields("Pais").Value) & """"
        sLinea = sLinea & " PACOI=""" & Trim(rsTmp.Fields("PaisCOI").Value) & """"
        sLinea = sLinea & " FCH=""" & Trim(rsTmp.Fields("FechaNac").Value) & """"    'fecha_nacimiento
        ' 05/03/2014 (Aniadir los campos faltantes)
        sLinea = sLinea & " TIPO=""" & Trim(rsTmp.Fields("idTipoEntrenador").Value) & """"
        ' FIN: 05/03/2014 (Aniadir los campos faltantes)
        sLinea = sLinea & "></En>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Presidentes
    ' Tipo           : Sub
    ' Descripción    : Seccion de Presidentes
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Presidentes()

        Dim rsTemporada As ADODB.Recordset

        ' -------------------------------------------------------------
        ' INICIO SECCION: Presidentes
        ' -------------------------------------------------------------
        Select Case Datos_Compe.idDeporte
            ' Codes 10, 111, 211, 9, 109 and the tennis codes skip the query; every other sport
            ' lists presidents through the season's teams.
            Case 10 'Tenis de Mesa
                ' NO DISPONIBLE
            Case 111 'Tenis de Mesa
                ' NO DISPONIBLE
            Case 211 'Tenis de Mesa
                ' NO DISPONIBLE
            Case 9, 109 'Boxeo
                ' NO DISPONIBLE
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil
                ' NADA
            Case Else
                ' The president is reached through the team record's idPresidente, giving one row
                ' per season team whose idPresidente is positive.
                sql = "SELECT TEM.idEquipo"
                sql = sql & ", IFNULL(PRE.nbPresidente,'') as nbPresidente"
                ' When a team points to a president missing from Presidentes, the row still comes
                ' through with idPresidente 0 and an empty name, so a line with ID="0" is written.
                sql = sql & ", IFNULL(PRE.idPresidente,0)  as idPresidente"
                sql = sql & " FROM EquiposTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Equipos     EQU     ON EQU.idEquipo = TEM.idEquipo"
                sql = sql & " LEFT OUTER JOIN Presidentes PRE     ON PRE.idPresidente = EQU.idPresidente"
                sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                sql = sql & "   AND EQU.idPresidente > 0"
                sql = sql & " ORDER BY idEquipo"

                rsTemporada = New ADODB.Recordset
                rsTemporada.Open(sql, bdMySQL)
                Do While Not rsTemporada.EOF
                    CMP_Seccion_Presidentes_Detalle(rsTemporada)
                    rsTemporada.MoveNext()
                Loop
                rsTemporada.Close()
                rsTemporada = Nothing
        End Select
        ' -------------------------------------------------------------
        ' FIN SECCION: Presidentes
        ' -------------------------------------------------------------

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Presidentes_Detalle
    ' Tipo           : Sub
    ' Descripción    : Datos de Detalle del Presidente
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Presidentes_Detalle(ByVal rsTmp As ADODB.Recordset)

        ' ID is the president and CE the team, so a president linked to two teams of the
        ' competition is written twice.
        sLinea = "<Pr ID=""" & Trim(rsTmp.Fields("idPresidente").Value) & """" 'valor_externo
        sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbPresidente").Value)) & """"
        sLinea = sLinea & " CE=""" & Trim(rsTmp.Fields("idEquipo").Value) & """ "
        sLinea = sLinea & "></Pr>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Jugadores
    ' Tipo           : Sub
    ' Descripción    : Seccion de Jugadores
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 04/03/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Jugadores()

        ' -------------------------------------------------------------
        ' INICIO SECCION: Jugadores
        ' -------------------------------------------------------------

        Select Case Datos_Compe.idDeporte
            ' Tennis codes take players from the calendar match slots, so a tennis catalogue lists
            ' only players who appear in one of the competition's matches. Every other sport uses
            ' JugadoresTemporadas.
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil, Tenis Valoraciones
                CMP_Seccion_Jugadores_Tenis()
            Case Else
                CMP_Seccion_Jugadores_Temporada()
        End Select

        ' -------------------------------------------------------------
        ' FIN SECCION: Jugadores
        ' -------------------------------------------------------------

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Jugadores_Temporada
    ' Tipo           : Sub
    ' Descripción    : Seccion de Jugadores
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 15/03/2012 - Aniadir la DEP del equipo al Nodo Jugador
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Jugadores_Temporada()

        Dim rsTemporada As ADODB.Recordset

        sql = ""
        ' Two team references are selected. idEquipo is the team in JugadoresTemporadas and
        ' becomes CE, while idEquipoJugador, nbEquipo and abrEquipo come from the player's own
        ' JUG.idEquipo and feed Eq, CL and CodCL.
        sql = sql & " SELECT TEM.idJugador"
        sql = sql & ", IFNULL(TEM.idEquipo,0) as idEquipo"
        sql = sql & ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sql = sql & ", IFNULL(JUG.nbJugador,'') as nbJugador "
        sql = sql & ", IFNULL(JUG.ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(JUG.abrJugador,'') as abrJugador"
        sql = sql & ", IFNULL(PAI.Pais,'')  as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", CASE FechaNac"
        sql = sql & "    WHEN 9999 THEN ''"
        sql = sql & "    ELSE IFNULL(FechaNac,'')"
        sql = sql & "  END as FechaNac"
        ' A null idDemarcacion becomes 3 and a null idJugadorOpta becomes -1; the detail writes
        ' these defaults unchanged in DE and WIDJG.
        sql = sql & ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sql = sql & ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sql = sql & ", IFNULL(Altura,'0') as Altura"
        sql = sql & ", IFNULL(Peso,'0') as Peso"
        sql = sql & ", IFNULL(TEM.Dorsal,'0') as Dorsal"
        sql = sql & ", IFNULL(idConcepto5,'') as idConcepto5"
        sql = sql & ", IFNULL(idConcepto6,'') as idConcepto6"
        sql = sql & ", IFNULL(idJugadorOpta,'-1') as idJugadorOpta"
        sql = sql & ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sql = sql & ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sql = sql & " FROM JugadoresTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = TEM.idJugador"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        ' Paises is joined twice: PAI for the player's own country and PAIEQ for the country of
        ' the player's team, which is written as PAE.
        sql = sql & " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        ' Rows are sorted by season team and then by player id, so each team's players are grouped
        ' together in the output.
        sql = sql & " ORDER BY idEquipo, idJugador"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        Do While Not rsTemporada.EOF
            CMP_Seccion_Jugadores_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Jugadores_Motor
    ' Tipo           : Sub
    ' Descripción    : Seccion de Jugadores
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 15/03/2012 - Aniadir la DEP del equipo al Nodo Jugador
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Jugadores_Motor()

        Dim rsTemporada As ADODB.Recordset

        sql = ""
        ' This uses the same column set as the season query but reads Jugadores directly, for the
        ' competition's sport and an idDemarcacion equal to Division. CE here is therefore the
        ' player's current team.
        sql = sql & " SELECT idJugador"
        sql = sql & ", IFNULL(JUG.idEquipo,0) as idEquipo"
        sql = sql & ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sql = sql & ", IFNULL(nbJugador,'') as nbJugador "
        sql = sql & ", IFNULL(ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(abrJugador,'') as abrJugador"
        sql = sql & ", IFNULL(PAI.Pais,'')  as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", CASE FechaNac"
        sql = sql & "    WHEN 9999 THEN ''"
        sql = sql & "    ELSE IFNULL(FechaNac,'')"
        sql = sql & "  END as FechaNac"
        sql = sql & ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sql = sql & ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sql = sql & ", IFNULL(Altura,'0') as Altura"
        sql = sql & ", IFNULL(Peso,'0') as Peso"
        sql = sql & ", IFNULL(JUG.Dorsal,'0') as Dorsal"
        sql = sql & ", IFNULL(idConcepto5,'') as idConcepto5"
        sql = sql & ", IFNULL(idConcepto6,'') as idConcepto6"
        sql = sql & ", IFNULL(idJugadorOpta,'-1') as idJugadorOpta"
        sql = sql & ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sql = sql & ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sql = sql & " FROM Jugadores JUG"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sql = sql & " WHERE JUG.idDeporte = " & Datos_Compe.idDeporte.ToString
        sql = sql & "   AND idDemarcacion = " & Datos_Compe.Division.ToString
        ' Players on team 9999 are excluded, while players with team 0 or no team are kept,
        ' because IFNULL turns a null team into 0.
        sql = sql & "   AND JUG.idEquipo <> 9999"
        sql = sql & " ORDER BY idJugador"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        Do While Not rsTemporada.EOF
            CMP_Seccion_Jugadores_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Jugadores_Clasificaciones
    ' Tipo           : Sub
    ' Descripción    : Seccion de Jugadores
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 15/03/2012 - Aniadir la DEP del equipo al Nodo Jugador
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Jugadores_Clasificaciones()

        Dim rsTemporada As ADODB.Recordset

        sql = ""
        ' Players come from ClasificacionPruebas rows with idClf 1 and a positive player id, and
        ' fill <JugadoresMun> only in the CMJ catalogue. FechaNac is not mapped from 9999 here, so
        ' that stored value is written unchanged.
        sql = sql & " SELECT DISTINCT CLF.idJugador"
        sql = sql & ", IFNULL(JUG.idEquipo,0) as idEquipo"
        sql = sql & ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sql = sql & ", IFNULL(JUG.nbJugador,'') as nbJugador "
        sql = sql & ", IFNULL(JUG.ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(JUG.abrJugador,'') as abrJugador"
        sql = sql & ", IFNULL(PAI.Pais,'')  as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(FechaNac,'') as FechaNac"
        sql = sql & ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sql = sql & ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sql = sql & ", IFNULL(Altura,'0') as Altura"
        sql = sql & ", IFNULL(Peso,'0') as Peso"
        sql = sql & ", IFNULL(JUG.Dorsal,'0') as Dorsal"
        sql = sql & ", IFNULL(idConcepto5,'') as idConcepto5"
        sql = sql & ", IFNULL(idConcepto6,'') as idConcepto6"
        sql = sql & ", IFNULL(idJugadorOpta,'-1') as idJugadorOpta"
        sql = sql & ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sql = sql & ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sql = sql & " FROM ClasificacionPruebas CLF"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = CLF.idJugador"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & "   AND idClf = 1"
        sql = sql & "   AND CLF.idJugador > 0"
        sql = sql & " ORDER BY idJugador"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        Do While Not rsTemporada.EOF
            CMP_Seccion_Jugadores_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing

    End Sub

    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Jugadores_Tenis
    ' Tipo           : Sub
    ' Descripción    : Seccion de Jugadores
    '
    ' Creado         : 06/05/2010
    ' Modificado     : 15/03/2012 - Aniadir la DEP del equipo al Nodo Jugador
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Jugadores_Tenis()

        Dim rsTemporada As ADODB.Recordset

        Dim iCampo As Short
        ' Four calendar slots are scanned, idLoc, idLoc2, idVis and idVis2, so a player is found
        ' whichever of the four slots holds them.
        Dim aCampo = {"idLoc", "idLoc2", "idVis", "idVis2"}

        sql = ""
        For iCampo = 0 To UBound(aCampo)
            If iCampo > 0 Then
                sql = sql & " UNION DISTINCT"
            End If
            sql = sql & " SELECT idJugador"
            ' Team and position columns are constant empty strings, which the detail writes as
            ' empty CE, DE, DD and DO. The tennis branch of the detail reads none of the columns
            ' that are left out of this query.
            sql = sql & ", '' as idEquipo"
            sql = sql & ", '' as nbEquipo"
            sql = sql & ", '' as abrEquipo"
            sql = sql & ", IFNULL(JUG.nbJugador,'') as nbJugador "
            sql = sql & ", IFNULL(JUG.ncJugador,'') as ncJugador"
            sql = sql & ", IFNULL(JUG.abrJugador,'') as abrJugador"
            sql = sql & ", IFNULL(PAI.Pais,'')  as Pais"
            sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
            sql = sql & ", CASE FechaNac"
            sql = sql & "    WHEN 9999 THEN ''"
            sql = sql & "    ELSE IFNULL(FechaNac,'')"
            sql = sql & "  END as FechaNac"
            sql = sql & ", '' as idDemarcacion"
            sql = sql & ", '' as idDemarcacionDet"
            sql = sql & ", IFNULL(Altura,'0') as Altura"
            sql = sql & ", IFNULL(Peso,'0') as Peso"
            sql = sql & ", '' as Dorsal"
            sql = sql & ", IFNULL(idConcepto5,'') as idConcepto5"
            sql = sql & ", IFNULL(idConcepto6,'') as idConcepto6"
            sql = sql & ", IFNULL(idJugadorOpta,'-1') as idJugadorOpta"
            sql = sql & " FROM Calendario CAL"
            sql = sql & " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = CAL." & aCampo(iCampo)
            sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
            sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
            ' Only positive slot values are kept, and UNION DISTINCT merges a player found in
            ' several slots or matches into one row.
            sql = sql & "   AND " & aCampo(iCampo) & " > 0"
        Next iCampo
        sql = sql & " ORDER BY idJugador"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        Do While Not rsTemporada.EOF
            CMP_Seccion_Jugadores_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Jugadores_Detalle
    ' Tipo           : Sub
    ' Descripción    : Datos de Detalle del Jugador
    '
    ' Modificado     : 20/11/2012 - Adaptar el conceto de la nacionalidad del equipo
    '                               para el Badminton
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Jugadores_Detalle(ByVal rsTmp As ADODB.Recordset)

        ' All player routines share this detail routine, so every recordset passed in must supply
        ' the columns read here unconditionally. Team, club and ranking attributes are added only
        ' for the sports tested below.
        sLinea = "<Jg ID=""" & Trim(rsTmp.Fields("idJugador").Value) & """"  'valor_externo
        sLinea = sLinea & " CE=""" & Trim(rsTmp.Fields("idEquipo").Value) & """"
        sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbJugador").Value)) & """"
        sLinea = sLinea & " NC=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("ncJugador").Value)) & """"
        sLinea = sLinea & " PA=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Pais").Value)) & """"
        sLinea = sLinea & " PACOI=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisCOI").Value)) & """"
        sLinea = sLinea & " FCH=""" & Trim(rsTmp.Fields("FechaNac").Value) & """"
        sLinea = sLinea & " DE=""" & Trim(rsTmp.Fields("idDemarcacion").Value) & """"
        sLinea = sLinea & " AL=""" & Trim(rsTmp.Fields("Altura").Value) & """"
        sLinea = sLinea & " PE=""" & Trim(rsTmp.Fields("Peso").Value) & """"
        sLinea = sLinea & " DO=""" & Trim(rsTmp.Fields("Dorsal").Value) & """"
        sLinea = sLinea & " DD=""" & Trim(rsTmp.Fields("idDemarcacionDet").Value) & """"
        sLinea = sLinea & " SK=""" & Trim(rsTmp.Fields("IdConcepto5").Value) & """" 'Pie Habil
        sLinea = sLinea & " HA=""" & Trim(rsTmp.Fields("IdConcepto6").Value) & """" 'Mano Habil

        ' Tennis codes stop here with no team attribute at all; the nested Select Case handles
        ' every other sport.
        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil, Tenis Valoraciones
                ' NADA
            Case Else
                Select Case Datos_Compe.idDeporte
                    ' Codes 11, 10, 111 and 211 write the team's full name in Eq. Codes 9 and 109
                    ' write its short name, and when idTipoEquipo is 2 they also add the club name
                    ' and id.
                    Case 11, 10, 111, 211 'Davis, FedCup, Tenis de Mesa , Bedminton
                        sLinea = sLinea & " Eq=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
                    Case 9, 109 ' Boxeo
                        sLinea = sLinea & " Eq=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("abrEquipo").Value)) & """"
                        Select Case Datos_Compe.idTipoEquipo
                            Case 2 ' Clubes
                                sLinea = sLinea & " CL=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
                                sLinea = sLinea & " CodCL=""" & Trim(rsTmp.Fields("idEquipoJugador").Value) & """"
                        End Select
                    Case Else
                        ' For all remaining sports the club attributes appear only when
                        ' idTipoEquipo is 2, and NIN and PAE are added together with them.
                        Select Case Datos_Compe.idTipoEquipo
                            Case 2 ' Clubes
                                sLinea = sLinea & " CL=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
                                sLinea = sLinea & " CodCL=""" & Trim(rsTmp.Fields("idEquipoJugador").Value) & """"

                                Select Case Datos_Compe.idDeporte
                                    Case 1 ' Futbol
                                        ' For sport 1, NIN is the NPJ total from
                                        ' GetSumEstadisticaJugador, not the stored
                                        ' InternacionalNro. That function returns -1 when no row
                                        ' qualifies or when any row holds -1.
                                        sLinea = sLinea & " NIN=""" & Trim(GetSumEstadisticaJugador(rsTmp.Fields("idJugador").Value, "NPJ")) & """"
                                    Case Else
                                        sLinea = sLinea & " NIN=""" & Trim(rsTmp.Fields("InternacionalNro").Value) & """"
                                End Select

                                sLinea = sLinea & " PAE=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisCOIEquipo").Value)) & """"
                        End Select
                End Select
        End Select

        Select Case Datos_Compe.idDeporte
            ' Codes 12 and 112 get two ranking lookups, RAP from ranking type 1 and RWR from type
            ' 2. Each lookup runs up to two queries per player.
            Case 12, 112 'Tenis e Individual
                sLinea = sLinea & " RAP=""" & Get_Ranking_Tenis(CInt(rsTmp.Fields("idJugador").Value), 1) & """"
                sLinea = sLinea & " RWR=""" & Get_Ranking_Tenis(CInt(rsTmp.Fields("idJugador").Value), 2) & """"
        End Select

        ' WIDJG is -1 for a player with no Opta id, because of the IFNULL default in the queries.
        sLinea = sLinea & " WIDJG=""" & Trim(rsTmp.Fields("idJugadorOpta").Value) & """"

        ' 23/03/2016
        Select Case Datos_Compe.idDeporte
            ' Only codes 10 and 11 add the player's short name as COR.
            Case 10, 11 'Badminton, FedCup
                sLinea = sLinea & " COR=""" & Trim(rsTmp.Fields("abrJugador").Value) & """"
        End Select
        ' FIN: 23/03/2016

        sLinea = sLinea & "></Jg>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : Get_Ranking_Tenis
    ' Tipo           : Function
    ' Descripción    : Ranking del Jugador de Tenis
    '
    ' Creado         : 27/02/2012
    ' Modificado     : 27/02/2012
    ' ----------------------------------------------------------------
    Public Function Get_Ranking_Tenis(ByVal idJug As Integer, _
                                      ByVal idTipo As Short) As String

        Dim rsTemporada As ADODB.Recordset
        Dim idCompeRanking As Integer
        Dim sFecha As String

        sFecha = ""
        ' The result starts as an empty string. The jump to the exit label leaves it unchanged, so
        ' an empty string is returned when no ranking date exists.
        Get_Ranking_Tenis = ""

        ' idTipo picks the ranking: type 1 maps codes 12 and 112 to 7400 and 7401, and type 2 maps
        ' them to 7453 and 7454. Any other sport or idTipo leaves idCompeRanking at 0, and the
        ' queries run with that id.
        Select Case idTipo

            Case 1 ' ATP

                Select Case Datos_Compe.idDeporte
                    Case 12 '  Tenis Individual
                        idCompeRanking = 7400
                    Case 112 '  Tenis Individual Femenino
                        idCompeRanking = 7401
                End Select

            Case 2 ' ITF

                Select Case Datos_Compe.idDeporte
                    Case 12 '  Tenis Individual
                        idCompeRanking = 7453
                    Case 112 '  Tenis Individual Femenino
                        idCompeRanking = 7454
                End Select

        End Select

        ' The first query finds the latest ranking date within the season. LIKE with the trimmed
        ' Temporada as a prefix matches every Fecha that starts with it, and MAX picks the latest
        ' of them.
        sql = "SELECT MAX(Fecha) FROM ClasificacionTenis"
        sql = sql & " WHERE idCompe = " & Trim(idCompeRanking)
        sql = sql & "   AND Fecha LIKE '" & Trim(Datos_Compe.Temporada) & "%'"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        sFecha = ""
        If Not rsTemporada.EOF Then
            ' MAX returns one row with a null value when nothing matches, so it is the null test,
            ' not EOF, that detects an empty ranking.
            If Not IsDBNull(rsTemporada.Fields(0).Value) Then
                sFecha = rsTemporada.Fields(0).Value
            End If
        End If
        rsTemporada.Close()
        rsTemporada = Nothing

        If sFecha = "" Then
            GoTo salir_Get_Ranking_Tenis
        End If

        sql = "SELECT * FROM ClasificacionTenis"
        sql = sql & " WHERE idCompe = " & Trim(idCompeRanking)
        sql = sql & "   AND idJugador = " & Trim(idJug)
        ' The date found above is put back in quotes exactly as read, so only this player's rows
        ' for that single ranking date can match.
        sql = sql & "   AND Fecha = '" & sFecha & "'"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        If Not rsTemporada.EOF Then
            ' Puesto is returned trimmed, as text, and the caller writes it directly into RAP or
            ' RWR.
            Get_Ranking_Tenis = Trim(rsTemporada.Fields("Puesto").Value)
        Else
            ' A player missing from that date's ranking is reported as +200 instead of being left
            ' empty.
            Get_Ranking_Tenis = "+200"
        End If
        rsTemporada.Close()
        rsTemporada = Nothing

salir_Get_Ranking_Tenis:

    End Function
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Equipaciones
    ' Tipo           : Sub
    ' Descripción    : Seccion de Equipaciones
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Equipaciones()

        Dim rsTemporada As ADODB.Recordset

        ' -------------------------------------------------------------
        ' INICIO SECCION: Equipaciones
        ' -------------------------------------------------------------

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil, Tenis Valoraciones
                ' NADA
            Case Else
                Select Case Datos_Compe.idDeporte
                    ' Codes 11, 10, 111, 211, 9, 109 and the tennis codes write no kit lines.
                    Case 11, 10 'Davis, FedCup
                        ' NO DISPONIBLE
                    Case 111, 211 'Tenis de Mesa
                        ' NO DISPONIBLE
                    Case 9, 109 'Boxeo
                        ' NO DISPONIBLE
                    Case Else
                        sql = "SELECT TEM.idEquipo"
                        sql = sql & ", IFNULL(EQP.idEquipacion,'') as idEquipacion"
                        sql = sql & ", IFNULL(idPrenda,'')  as idPrenda"
                        sql = sql & ", IFNULL(codColorHtml,'')  as codColorHtml"
                        sql = sql & " FROM EquiposTemporadas TEM"
                        ' Both joins are RIGHT OUTER, so the row set starts from every
                        ' Equipaciones record. The WHERE on idCompe then drops kits whose team has
                        ' no EquiposTemporadas row for this competition, which leaves only the
                        ' kits of season teams.
                        sql = sql & " RIGHT OUTER JOIN Equipos      EQU     ON EQU.idEquipo = TEM.idEquipo"
                        sql = sql & " RIGHT OUTER JOIN Equipaciones EQP     ON EQP.idEquipo = EQU.idEquipo"
                        sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                        ' Rows are sorted by team, then kit, then garment, so each kit's garments
                        ' appear consecutively in the output.
                        sql = sql & " ORDER BY idEquipo, EQP.idEquipacion, idPrenda"

                        rsTemporada = New ADODB.Recordset
                        rsTemporada.Open(sql, bdMySQL)
                        Do While Not rsTemporada.EOF
                            CMP_Seccion_Equipaciones_Detalle(rsTemporada)
                            rsTemporada.MoveNext()
                        Loop
                        rsTemporada.Close()
                        rsTemporada = Nothing
                End Select
        End Select
        ' -------------------------------------------------------------
        ' FIN SECCION: Equipaciones
        ' -------------------------------------------------------------

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Equipaciones_Detalle
    ' Tipo           : Sub
    ' Descripción    : Datos de Detalle
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Equipaciones_Detalle(ByVal rsTmp As ADODB.Recordset)

        sLinea = ""
        sLinea = sLinea & "<Eqp CE=""" & Trim(rsTmp.Fields("idEquipo").Value) & """"
        sLinea = sLinea & " IDEqp=""" & Trim(rsTmp.Fields("idEquipacion").Value) & """"
        sLinea = sLinea & " CodPrd=""" & Trim(rsTmp.Fields("idPrenda").Value) & """"
        ' The colour code is upper-cased, so ff00aa is written as FF00AA; an empty code stays
        ' empty.
        sLinea = sLinea & " CodColor=""" & UCase(Trim(rsTmp.Fields("codColorHtml").Value)) & """"
        sLinea = sLinea & "></Eqp>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Estadios
    ' Tipo           : Sub
    ' Descripción    : Seccion de Estadios
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Estadios()

        Dim rsTemporada As ADODB.Recordset
        Dim iCont As Short

        ' -------------------------------------------------------------
        ' INICIO SECCION: Estadios
        ' -------------------------------------------------------------
        Select Case Datos_Compe.idTipoEstadio

            ' idTipoEstadio 4 returns before the shared ORDER BY and query below, so <Estadios>
            ' stays empty.
            Case 4 'Sin detalle (Tenis)

                Exit Sub

            Case Else

                sql = ""
                ' The first source is the stadiums used by the competition's calendar matches,
                ' positive ids only.
                sql = sql & " SELECT DISTINCT CAL.idEstadio as idEstadio"
                sql = sql & ", IFNULL(EST.nbEstadio,'') as nbEstadio"
                sql = sql & ", IFNULL(EST.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", IFNULL(Localidad,'')    as Localidad"
                sql = sql & ", IFNULL(Provincia,'')    as Provincia"
                sql = sql & ", IFNULL(Capacidad,'')    as Capacidad"
                sql = sql & ", IFNULL(Largo,'')        as Largo"
                sql = sql & ", IFNULL(Ancho,'')        as Ancho"
                sql = sql & ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                sql = sql & ", IFNULL(Direccion,'')    as Direccion"
                sql = sql & ", IFNULL(Coordenadas,'')  as Coordenadas"
                sql = sql & ", IFNULL(Fundacion,'')  as Fundacion"
                sql = sql & ", IFNULL(FechaUltModif,'')  as FechaUltModif"
                sql = sql & " FROM Calendario CAL"
                sql = sql & " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = CAL.idEstadio"
                sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"
                sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                sql = sql & "   AND CAL.idEstadio > 0"

                Select Case Datos_Compe.idTipoEstadio
                    ' idTipoEstadio 3 stops after the calendar source. Every other type also adds
                    ' the home stadiums of the season teams.
                    Case 3 ' Tenis, Tenis de Mesa, Badminton
                        ' Nada
                    Case Else
                        sql = sql & " UNION DISTINCT"

                        ' Every branch of this union selects the same fourteen aliased columns in
                        ' the same order, as UNION requires, so a new column has to be added to
                        ' every SELECT.
                        sql = sql & " SELECT EST.idEstadio as idEstadio"
                        sql = sql & ", IFNULL(EST.nbEstadio,'') as nbEstadio"
                        sql = sql & ", IFNULL(EST.Pais,'')     as Pais"
                        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                        sql = sql & ", IFNULL(EST.Localidad,'')    as Localidad"
                        sql = sql & ", IFNULL(EST.Provincia,'')    as Provincia"
                        sql = sql & ", IFNULL(Capacidad,'')    as Capacidad"
                        sql = sql & ", IFNULL(Largo,'')        as Largo"
                        sql = sql & ", IFNULL(Ancho,'')        as Ancho"
                        sql = sql & ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                        sql = sql & ", IFNULL(Direccion,'')    as Direccion"
                        sql = sql & ", IFNULL(Coordenadas,'')  as Coordenadas"
                        sql = sql & ", IFNULL(EST.Fundacion,'')  as Fundacion"
                        sql = sql & ", IFNULL(FechaUltModif,'')  as FechaUltModif"
                        sql = sql & " FROM EquiposTemporadas TEM"
                        sql = sql & " LEFT OUTER JOIN Equipos  EQU     ON EQU.idEquipo = TEM.idEquipo"
                        sql = sql & " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = EQU.idEstadio"
                        sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"
                        sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                        sql = sql & "   AND EQU.idEstadio > 0"
                End Select

                ' The third source, stadiums listed in EstadiosTemporadas, is added only for
                ' sports outside the tennis codes and codes 11, 10, 111, 211, 9 and 109.
                Select Case Datos_Compe.idDeporte
                    Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Tenis , Tenis Individual, Tenis Juvenil, Tenis Valoraciones
                        ' NADA
                    Case Else
                        Select Case Datos_Compe.idDeporte
                            Case 11, 10, 111, 211, 9, 109 'Davis, FedCup, Tenis de Mesa, Badminton, Boxeo, MMA
                                ' NADA
                            Case Else
                                sql = sql & " UNION DISTINCT"
                                sql = sql & " SELECT TEM.idEstadio as idEstadio"
                                sql = sql & ", IFNULL(nbEstadio,'') as nbEstadio"
                                sql = sql & ", IFNULL(EST.Pais,'')     as Pais"
                                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                                sql = sql & ", IFNULL(Localidad,'')    as Localidad"
                                sql = sql & ", IFNULL(Provincia,'')    as Provincia"
                                sql = sql & ", IFNULL(Capacidad,'')    as Capacidad"
                                sql = sql & ", IFNULL(Largo,'')        as Largo"
                                sql = sql & ", IFNULL(Ancho,'')        as Ancho"
                                sql = sql & ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                                sql = sql & ", IFNULL(Direccion,'')    as Direccion"
                                sql = sql & ", IFNULL(Coordenadas,'')  as Coordenadas"
                                sql = sql & ", IFNULL(EST.Fundacion,'')  as Fundacion"
                                sql = sql & ", IFNULL(FechaUltModif,'')  as FechaUltModif"
                                sql = sql & " FROM EstadiosTemporadas TEM"
                                sql = sql & " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = TEM.idEstadio"
                                sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"
                                sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                                sql = sql & "   AND TEM.idEstadio > 0"

                        End Select
                End Select

        End Select

        ' The ORDER BY is appended after all branches, so it sorts the whole union. UNION DISTINCT
        ' keeps a stadium once when several sources return it with the same values.
        sql = sql & " ORDER BY idEstadio"

        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        iCont = 0
        Do While Not rsTemporada.EOF
            iCont = iCont + 1
            CMP_Seccion_Estadios_Detalle(rsTemporada)
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing

        ' -------------------------------------------------------------
        ' FIN SECCION: Estadios
        ' -------------------------------------------------------------

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Seccion_Estadios_Detalle
    ' Tipo           : Sub
    ' Descripción    : Datos de Detalle
    '
    ' Creado         : 22/02/2012
    ' Modificado     : 22/02/2012
    ' ----------------------------------------------------------------
    Public Sub CMP_Seccion_Estadios_Detalle(ByVal rsTmp As ADODB.Recordset)

        Dim sLongitud As String
        Dim sLatitud As String
        Dim sCoordenadas As String
        Dim sCoor As String()

        sLongitud = ""
        sLatitud = ""

        ' Coordinates are stored as text. The parentheses are removed and the rest is split on the
        ' comma, so (40.4,-3.7) gives 40.4 and -3.7. The first part is written as CGLA and the
        ' second as CGLO; with no comma, only CGLA gets a value.
        sCoordenadas = Replace(rsTmp.Fields("Coordenadas").Value, "(", "")
        sCoordenadas = Replace(sCoordenadas, ")", "")

        sCoor = Split(sCoordenadas, ",")
        sLongitud = sCoor(0)
        If sCoor.Length > 1 Then
            sLatitud = sCoor(1)
        End If

        sLinea = "<Es ID=""" & Trim(rsTmp.Fields("idEstadio").Value) & """"
        sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEstadio").Value)) & """"
        sLinea = sLinea & " PA=""" & Trim(rsTmp.Fields("Pais").Value) & """"
        sLinea = sLinea & " PACOI=""" & Trim(rsTmp.Fields("PaisCOI").Value) & """"
        sLinea = sLinea & " LO=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Localidad").Value)) & """ "
        sLinea = sLinea & " PR=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Provincia").Value)) & """ "
        sLinea = sLinea & " LG=""" & Trim(rsTmp.Fields("Largo").Value) & """ "
        sLinea = sLinea & " AN=""" & Trim(rsTmp.Fields("Ancho").Value) & """ "
        sLinea = sLinea & " CP=""" & Trim(rsTmp.Fields("Capacidad").Value) & """ "
        sLinea = sLinea & " IDTZ=""" & Trim(rsTmp.Fields("idZonaHoraria").Value) & """ "
        sLinea = sLinea & " CGLA=""" & Trim(sLongitud) & """ "
        sLinea = sLinea & " CGLO=""" & Trim(sLatitud) & """ "
        sLinea = sLinea & " ADD=""" & Trim(rsTmp.Fields("Direccion").Value) & """ "

        ' 23/03/2016
        Select Case Datos_Compe.idDeporte
            ' Only codes 10 and 11 add Fundacion and FechaUltModif, as ACONST and AMODIF.
            Case 10, 11 'Badminton, FedCup
                sLinea = sLinea & " ACONST=""" & Trim(rsTmp.Fields("Fundacion").Value) & """ "
                sLinea = sLinea & " AMODIF=""" & Trim(rsTmp.Fields("FechaUltModif").Value) & """ "
        End Select
        ' FIN: 23/03/2016

        sLinea = sLinea & "></Es>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    ' ----------------------------------------------------------------
    ' Procedimiento  : GetSumEstadisticaJugador
    ' Tipo           : Function
    ' Descripción    : Estadistica de Jugador
    '
    ' Creado         : 07/03/2012
    ' Modificado     : 07/03/2012
    ' ----------------------------------------------------------------
    Public Function GetSumEstadisticaJugador(ByVal idJugador As Integer, ByVal sEst As String) As Integer

        Dim rsTemporada As ADODB.Recordset
        Dim sSql As String

        GetSumEstadisticaJugador = 0

        ' sEst is both a selected column and the field read back in the loop, so it must name a
        ' column of Palmares_Jugadores. NPJ is always filtered on, whatever sEst is.
        sSql = "SELECT Palmares_Jugadores." & sEst
        sSql = sSql & ", Palmares_Jugadores.idEquipo "
        sSql = sSql & ", Palmares_Jugadores.idCompeUnico "
        sSql = sSql & ", Palmares_Jugadores.Year "
        sSql = sSql & " FROM Palmares_Jugadores, CompeticionesUID"
        ' Rows are limited to protagonist type 6 for this player, an NPJ above zero, and
        ' competitions whose idTipoEquipo in CompeticionesUID is 2.
        sSql = sSql & " WHERE idTipoProtagonista = 6"
        sSql = sSql & "   AND idProtagonista = " & Trim(idJugador)
        sSql = sSql & "   AND NPJ > 0"
        sSql = sSql & "   AND Palmares_Jugadores.idCompeUnico = CompeticionesUID.idCompeUnico "
        sSql = sSql & "   AND idTipoEquipo = 2"
        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sSql, bdMySQL)
        ' When no row qualifies, the result is -1 rather than 0.
        If rsTemporada.EOF Then
            GetSumEstadisticaJugador = -1
            rsTemporada.Close()
            rsTemporada = Nothing
            Exit Function
        End If
        Do While Not rsTemporada.EOF
            ' A -1 in any row makes the whole result -1 and discards the partial sum; otherwise
            ' the values add up. For example, 10, 5 and 3 give 18, while 10 followed by -1 gives
            ' -1.
            If rsTemporada.Fields(sEst).Value = -1 Then
                GetSumEstadisticaJugador = -1
                Exit Do
            End If
            GetSumEstadisticaJugador = GetSumEstadisticaJugador + rsTemporada.Fields(sEst).Value
            rsTemporada.MoveNext()
        Loop
        rsTemporada.Close()
        rsTemporada = Nothing

    End Function
    ' ----------------------------------------------------------------
    ' Procedimiento  : CMP_Comprobar_si_Primera_Jornada_Fin
    ' Tipo           : Function
    ' Descripción    : Comprueba si la primera jornada esta finalizada
    '
    ' Creado         : 10/05/2010
    ' Modificado     : 10/05/2010
    ' ----------------------------------------------------------------
    Public Function CMP_Comprobar_si_Primera_Jornada_Fin() As Boolean

        Dim rsTemporada As ADODB.Recordset

        CMP_Comprobar_si_Primera_Jornada_Fin = False

        ' Returns True when the competition has at least one calendar row for round 1 with
        ' idEstado 7; the row contents themselves are not read.
        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & "   AND Jornada = 1"
        sql = sql & "   AND idEstado = 7"
        rsTemporada = New ADODB.Recordset
        rsTemporada.Open(sql, bdMySQL)
        If Not rsTemporada.EOF Then
            CMP_Comprobar_si_Primera_Jornada_Fin = True
        End If

        rsTemporada.Close()
        rsTemporada = Nothing

    End Function
    ' ----------------------------------------------------------------
    ' Procedimiento  : Get_Proxima_Jornada
    ' Tipo           : Sub
    ' Descripción    : Obtiene la proxima jornada de la competicion
    '                  y su estadio
    ' ----------------------------------------------------------------
    Public Sub Get_Proxima_Jornada()

        Dim rsTemporada As ADODB.Recordset
        Dim iPasada As Short
        Dim aEstado = {"<7", "=7"}
        Dim aOrden = {"", "DESC"}

        ' The three module-level results are reset first, so a competition with no matching
        ' calendar rows ends with round 0, stadium 0 and an empty name.
        CMJ_Jornada = 0
        CMJ_idEstadio = 0
        CMJ_nbEstadio = ""
        ' Pass 0 reads rows with idEstado below 7 in ascending round order and takes the lowest
        ' such round. Only when that finds nothing, or a round of 0, does pass 1 take the highest
        ' round among rows with idEstado 7. With rounds 1 to 3 at 7 and rounds 4 and 5 below it,
        ' the result is round 4; with every round at 7 up to 38, it is 38.
        For iPasada = 0 To UBound(aEstado)
            sql = "SELECT Jornada "
            ' IFNULL keeps idEstadio at '0' and the name empty when the calendar row has no
            ' stadium, so the assignments below never receive DBNull.
            sql = sql & ", IFNULL(CAL.idEstadio,'0') as idEstadio"
            sql = sql & ", IFNULL(nbEstadio,'') as nbEstadio"
            sql = sql & " FROM Calendario CAL"
            sql = sql & " LEFT OUTER JOIN Estadios EST    ON EST.idEstadio = CAL.idEstadio"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            ' The comparison text from aEstado is appended straight after the column name,
            ' producing idEstado <7 or idEstado =7. aOrden uses the same index, so pass 0 sorts
            ' ascending by default and pass 1 sorts descending.
            sql = sql & "   AND idEstado " & aEstado(iPasada)
            sql = sql & " ORDER BY Jornada " & aOrden(iPasada)

            rsTemporada = New ADODB.Recordset
            rsTemporada.Open(sql, bdMySQL)
            If Not rsTemporada.EOF Then
                ' Only the first row is read, so when a round has several matches, the stadium
                ' comes from whichever row the database returns first for that round.
                CMJ_Jornada = rsTemporada.Fields("Jornada").Value
                CMJ_idEstadio = rsTemporada.Fields("idEstadio").Value
                CMJ_nbEstadio = rsTemporada.Fields("nbEstadio").Value
            End If
            rsTemporada.Close()
            rsTemporada = Nothing

            If Not CMJ_Jornada = 0 Then
                Exit For
            End If
        Next iPasada

    End Sub
End Module
