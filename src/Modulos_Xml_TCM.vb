''' <summary>
''' Builds XML files that list a season's competitions from a MySQL database, read through ADODB
''' recordsets, and checks each file after writing it. One generator opens a module-level
''' streamWriter and fills sLinea and sql, then calls the section routines, which all write through
''' that same writer, so the writer must be open before any section runs. The routines run in a
''' fixed order: general data, sports, languages (only in TCM_Generar) and then the competition
''' list, where each competition carries its FASE children. Datos_DLL.TipoXml picks the file name,
''' the filters and some attributes, and TCM_Preparar changes it to produce the TCMF and TCMT
''' variants after a TCM file. Once the file is closed, Comprobar_Nodos_Xml checks its nodes, and
''' TCM_Generar then copies a valid file to the online directory.
''' </summary>
Module Modulos_Xml_TCM

    '========================================================================
    Public Function TCM_Preparar(ByRef sMensaje As String) As Short
        '========================================================================
        TCM_Preparar = TCM_Generar(sMensaje)
        ' Only a TCM run goes on to build two more files. The function returns the code of the
        ' last generator it called, so for TCM the result and sMensaje come from the TCMT file,
        ' and TipoXml is left as "TCMT".
        Select Case Datos_DLL.TipoXml
            Case "TCM"
                ' TipoXml is set before each call because TCMF_TCMT_Generar reads it for the file
                ' name and for the sport filter in the history query.
                Datos_DLL.TipoXml = "TCMF"
                TCM_Preparar = TCMF_TCMT_Generar(sMensaje)
                Datos_DLL.TipoXml = "TCMT"
                TCM_Preparar = TCMF_TCMT_Generar(sMensaje)
        End Select
    End Function
    '========================================================================
    Public Function TCM_Generar(ByRef sMensaje As String) As Short
        '========================================================================
        Dim short_retorno As Short = 0
        Dim sRuta As String
        ' Worked name: TipoXml "TCM" with iCom 42 gives "TCM_00042.Xml", and "TC1" with iCom 42
        ' and iCli 7 gives "TC1_00042_00007.Xml".
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        ' Only TC1 adds the zero-padded client number. The empty cases leave the name as it is.
        Select Case Datos_DLL.TipoXml
            Case "TCM"
            Case "TCMF"
            Case "TCMT"
            Case "TC1"
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_Param.iCli)
        End Select
        sFichero_XML = sFichero_XML & ".Xml"
        ' Each competition number gets its own storage folder, e.g. Directorio_Almacen & "00042\".
        ' The full path is Unidad_Almacen, then this folder, then the file name.
        sRuta = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' The False argument overwrites any earlier file of the same name. The writer is
        ' module-level because every section routine writes through it.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, False, System.Text.Encoding.UTF8)
        Try
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<Competiciones>")
        ' DG is written first and reads sFichero_XML for its FN and FG attributes, so the name
        ' must be set before this call.
        Call TCM_Seccion_Datos_Generales()
        streamWriter.WriteLine(vbTab & "<Deportes>")
        Call TCM_Seccion_Deportes()
        streamWriter.WriteLine(vbTab & "</Deportes>")
        streamWriter.WriteLine(vbTab & "<Idiomas>")
        Call TCM_Seccion_Idiomas()
        streamWriter.WriteLine(vbTab & "</Idiomas>")
        streamWriter.WriteLine(vbTab & "<ListaCompeticiones>")
        ' TC1 lists only competitions tied to the client's services. A TipoXml that matches no
        ' case writes an empty ListaCompeticiones element.
        Select Case Datos_DLL.TipoXml
            Case "TCM", "TCMF", "TCMT"
                Call TCM_Seccion_ListaCompeticiones()
            Case "TC1"
                Call TCM_Seccion_ListaCompeticiones_Clientes()
        End Select
        streamWriter.WriteLine(vbTab & "</ListaCompeticiones>")
        streamWriter.WriteLine("</Competiciones>")
        ' The file is flushed and closed before the node check because Comprobar_Nodos_Xml reads
        ' it back from disk.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing
        Catch ex As Exception
            ' Closed so the partial file is not left locked; the error still reaches the caller.
            If Not streamWriter Is Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            Throw
        End Try
        'NOMBRE por si fuera necesario cambiar el primer literal
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM,<ListaCompeticiones,<Competicion,<FASE")
        ' Return codes: 0 when the file passes the check and is copied, -2003 when the copy fails,
        ' and -9999 when the check fails.
        If sMensaje = "" Then
            Try
                ' The online copy keeps the file name but is placed straight in Directorio_OnLine,
                ' without the per-competition folder.
                FileCopy(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
            Catch ex As Exception
                ' The copy error is turned into a message and a return code, not rethrown, unlike
                ' write errors.
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML _
                & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                short_retorno = -2003
            End Try
        Else
            short_retorno = -9999
        End If
        Return short_retorno
    End Function
    '========================================================================
    Public Function TCMF_TCMT_Generar(ByRef sMensaje As String) As Short
        '========================================================================
        Dim short_retorno As Short = 0
        Dim sRuta As String
        ' No client suffix is added here, so with iCom 42 the names are "TCMF_00042.Xml" and
        ' "TCMT_00042.Xml", stored in the same folder as the TCM file.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"
        sRuta = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, False, System.Text.Encoding.UTF8)
        Try
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<Competiciones>")
        Call TCM_Seccion_Datos_Generales()
        streamWriter.WriteLine(vbTab & "<Deportes>")
        Call TCM_Seccion_Deportes()
        streamWriter.WriteLine(vbTab & "</Deportes>")
        streamWriter.WriteLine(vbTab & "<ListaCompeticiones>")
        ' This file has no Idiomas section and lists history records in place of the full
        ' competition rows.
        Call TCMF_TCMT_Seccion_ListaCompeticiones_Histotico()
        streamWriter.WriteLine(vbTab & "</ListaCompeticiones>")
        streamWriter.WriteLine("</Competiciones>")
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing
        Catch ex As Exception
            ' Closed so the partial file is not left locked; the error still reaches the caller.
            If Not streamWriter Is Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            Throw
        End Try
        'NOMBRE por si fuera necesario cambiar el primer literal
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM,<ListaCompeticiones,<Competicion,<FASE")
        ' This file is only checked: it is not copied online, and a check failure returns -9999.
        If sMensaje <> "" Then
            short_retorno = -9999
        End If
        Return short_retorno
    End Function
    '========================================================================
    Public Sub TCM_Seccion_Datos_Generales()
        '========================================================================
        sLinea = "<DG ID=""" & Trim(Datos_Compe.idCompe) & """ "
        ' The description is a fixed literal converted with ANSI_To_UTF8, like the other text read
        ' from the database.
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8("Listado de todas las competiciones de la temporada") & """"
        ' Only TC1 adds the CLI and IDCLI attributes. TCM, TCMF and TCMT write DG without client
        ' data.
        Select Case Datos_DLL.TipoXml
            Case "TCM"
            Case "TC1"
                sLinea = sLinea & Sacar_Datos_Cliente()
        End Select
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        ' FN and FG both carry the file name that the generator has just set.
        sLinea = sLinea & " FN=""" & sFichero_XML & """"
        sLinea = sLinea & " FG=""" & sFichero_XML & """"
        ' TS is the local time as 14 digits: a four-digit year, then two-digit month, day, hour,
        ' minute and second.
        sLinea = sLinea & " TS=""" _
         & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) _
         & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) _
         & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) _
         & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) _
         & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) _
         & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) _
         & """"
        ' IDUNICO and TEMP come from Datos_Compe, the same source as the DG ID and DEP.
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)
    End Sub
    '========================================================================
    Public Sub TCM_Seccion_Deportes()
        '========================================================================
        sql = "SELECT * FROM Conceptos"
        sql = sql & " WHERE idTipo = 4"
        sql = sql & " ORDER BY idConcepto"
        Dim rsCol As New ADODB.Recordset
        rsCol.Open(sql, bdMySQL)
        ' One Deporte element is written per row. With no rows, the Deportes element stays empty.
        Do While rsCol.EOF = False
            sLinea = "<Deporte ID=""" & Trim(rsCol.Fields("idConcepto").Value) & """ "
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(rsCol.Fields("nbConcepto").Value)) & """"
            sLinea = sLinea & " DesC=""" & ANSI_To_UTF8(Trim(rsCol.Fields("abrConcepto").Value)) & """"
            sLinea = sLinea & " DesEN=""" & ANSI_To_UTF8(Trim(rsCol.Fields("nbConceptoING").Value)) & """"
            sLinea = sLinea & "></Deporte>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            rsCol.MoveNext()
        Loop
        rsCol.Close()
        rsCol = Nothing
    End Sub

    '========================================================================
    Public Sub TCM_Seccion_Idiomas()
        '========================================================================
        sql = "SELECT * FROM Conceptos"
        sql = sql & " WHERE idTipo = 9"
        sql = sql & " ORDER BY idConcepto"
        Dim rsCol As New ADODB.Recordset
        rsCol.Open(sql, bdMySQL)
        Do While rsCol.EOF = False
            sLinea = "<IDM ID=""" & Trim(rsCol.Fields("idConcepto").Value) & """ "
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(rsCol.Fields("nbConcepto").Value)) & """"
            sLinea = sLinea & "></IDM>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            rsCol.MoveNext()
        Loop
        rsCol.Close()
        rsCol = Nothing
    End Sub
    '========================================================================
    Public Sub TCM_Seccion_ListaCompeticiones()
        '========================================================================
        sql = "SELECT COM.*, DEP.*, IFNULL(PaisINT,'ZZZ') as PaisINT FROM Competiciones COM"
        sql = sql & " LEFT OUTER JOIN Conceptos DEP     ON DEP.idConcepto  = COM.iddeporte"
        sql = sql & "                                  AND DEP.idTipo      = 4"
        sql = sql & " LEFT OUTER JOIN Paises PAIS     ON PAIS.Pais  = COM.Pais"
        ' TCM keeps competitions in state 0. TCMF keeps sports 1 and 101 in any state. TCMT has no
        ' filter and lists every competition.
        Select Case Datos_DLL.TipoXml
            Case "TCM"
                sql = sql & " WHERE idEstado = 0"
            Case "TCMF"
                sql = sql & " WHERE idDeporte IN (1,101)"
            Case "TCMT"
        End Select
        sql = sql & " ORDER BY idCompe"
        Dim rsTmp As New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        ' Each row becomes a Competicion element with its FASE children, in idCompe order.
        Do While rsTmp.EOF = False
            Call TCM_Seccion_Competicion(rsTmp)
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
    End Sub
    '========================================================================
    Public Sub TCM_Seccion_ListaCompeticiones_Clientes()
        '========================================================================
        sql = "SELECT * FROM Clientes"
        sql = sql & " WHERE idClienteMaster = " & Datos_Param.iCli.ToString
        Dim rsTmp As New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        Dim sClientes As String = ""
        Do While rsTmp.EOF = False
            ' A comma goes before every id after the first, so the list never starts or ends with
            ' a comma.
            If Trim(sClientes) <> "" Then sClientes = sClientes & ","
            sClientes = sClientes & Trim(rsTmp.Fields("idCliente").Value)
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing
        ' DISTINCT turns the several service rows of one competition into a single row, so each
        ' competition is written once.
        sql = "SELECT DISTINCT SER.idCompe, COM.*, DEP.*, IFNULL(PaisINT,'ZZZ') as PaisINT"
        sql = sql & " FROM Servicios SER"
        sql = sql & " RIGHT OUTER JOIN Competiciones COM ON COM.idCompe = SER.idCompe"
        ' The state-0 condition sits in the join, so services are matched only to competitions in
        ' state 0.
        sql = sql & "                                  AND COM.idEstado= 0"
        sql = sql & " LEFT OUTER JOIN Conceptos DEP     ON DEP.idConcepto  = COM.iddeporte"
        sql = sql & "                                  AND DEP.idTipo      = 4"
        sql = sql & " LEFT OUTER JOIN Paises PAIS     ON PAIS.Pais  = COM.Pais"
        ' This filter keeps only competitions with a service for one of the collected clients; with
        ' no clients, IN (NULL) keeps none.
        If Trim(sClientes) = "" Then sClientes = "NULL"
        sql = sql & " WHERE idCliente IN (" & Trim(sClientes) & ")"
        sql = sql & " ORDER BY SER.idCompe"
        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        Do While rsTmp.EOF = False
            Call TCM_Seccion_Competicion(rsTmp)
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
    End Sub
    '========================================================================
    Public Sub TCM_Seccion_Competicion(ByVal rsTmp As ADODB.Recordset)
        '========================================================================
        sLinea = "<Competicion ID=""" & Trim(rsTmp.Fields("idCompe").Value) & """"
        ' Des and DES carry the same name. TEQ and TEQU, CODGEN and IDUNICO, and TEMP and AINICIO
        ' also repeat one value each.
        sLinea = sLinea & " Des=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbCompe").Value)) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbCompe").Value)) & """"
        sLinea = sLinea & " DEP=""" & Trim(rsTmp.Fields("idDeporte").Value) & """"
        sLinea = sLinea & " TEQ=""" & Trim(rsTmp.Fields("idTipoEquipo").Value) & """"
        sLinea = sLinea & " TEQU=""" & Trim(rsTmp.Fields("idTipoEquipo").Value) & """"
        sLinea = sLinea & " AG=""" & Trim(rsTmp.Fields("opcAgencia").Value) & """"
        sLinea = sLinea & " RE=""" & Trim(rsTmp.Fields("opcResultados").Value) & """"
        sLinea = sLinea & " CRR=""" & Trim(rsTmp.Fields("opcCarrusel").Value) & """"
        sLinea = sLinea & " CLF=""" & Trim(rsTmp.Fields("opcClasificacion").Value) & """"
        sLinea = sLinea & " TIPO=""" & Trim(rsTmp.Fields("idTipoCompe").Value) & """"
        sLinea = sLinea & " TPREVIA=""" & Trim(rsTmp.Fields("idTipoPrevia").Value) & """"
        sLinea = sLinea & " CODGEN=""" & Trim(rsTmp.Fields("idCompeUnico").Value) & """"
        sLinea = sLinea & " IDUNICO=""" & Trim(rsTmp.Fields("idCompeUnico").Value) & """"
        sLinea = sLinea & " TEMP=""" & Trim(rsTmp.Fields("Temporada").Value) & """"
        sLinea = sLinea & " AINICIO=""" & Trim(rsTmp.Fields("Temporada").Value) & """"
        sLinea = sLinea & " CATAG=""" & Trim(rsTmp.Fields("idCategoriaAgenda").Value) & """"
        ' A null start or end date gives an empty attribute in place of a failed conversion. A
        ' non-null date is turned into text by Trim.
        If IsDBNull(rsTmp.Fields("FechaInicio").Value) = False Then
            sLinea = sLinea & " FINICIO=""" & Trim(rsTmp.Fields("FechaInicio").Value) & """"
        Else
            sLinea = sLinea & " FINICIO=""" & """"
        End If
        If IsDBNull(rsTmp.Fields("FechaFin").Value) = False Then
            sLinea = sLinea & " FFIN=""" & Trim(rsTmp.Fields("FechaFin").Value) & """"
        Else
            sLinea = sLinea & " FFIN=""" & """"
        End If
        sLinea = sLinea & " DIV=""" & Trim(rsTmp.Fields("Division").Value) & """"
        sLinea = sLinea & " WIDCOMP=""" & Trim(rsTmp.Fields("idCompeOpta").Value) & """"
        sLinea = sLinea & " WIDSEASON=""" & Trim(rsTmp.Fields("idSeasonOpta").Value) & """"
        sLinea = sLinea & " PACOI=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisINT").Value)) & """"
        sLinea = sLinea & " PA=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Pais").Value)) & """"
        ' When the participant type is 101, TPART takes the Division value. Otherwise it takes the
        ' type itself.
        Select Case rsTmp.Fields("idTipoParticipante").Value
            Case 101
                sLinea = sLinea & " TPART=""" & Trim(rsTmp.Fields("Division").Value) & """"
            Case Else
                sLinea = sLinea & " TPART=""" & Trim(rsTmp.Fields("idTipoParticipante").Value) & """"
        End Select

        ' Only TCMF adds IDEST. TCMT and TC1 go through Case Else, so they write no state either.
        Select Case Datos_DLL.TipoXml
            Case "TCM"
            Case "TCMF"
                sLinea = sLinea & " IDEST=""" & Trim(rsTmp.Fields("idEstado").Value) & """"
        End Select
        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)
        ' Phases are written between the opening and closing tags, so they nest inside the
        ' competition.
        Call TCM_Seccion_Fases(rsTmp)
        sLinea = "</Competicion>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)
    End Sub
    '========================================================================
    Public Sub TCM_Seccion_Fases(ByVal rsCom As ADODB.Recordset)
        '========================================================================
        Select Case rsCom.Fields("idTipoCompe").Value
            Case 1S, 4S, 7S
                sLinea = "<FASE ID=""0"""
                sLinea = sLinea & " GRP=""0"""
                sLinea = sLinea & " NJOR=""" & Trim(rsCom.Fields("NJornadas").Value) & """"
                sLinea = sLinea & "></FASE>"
                streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
            Case Else
                ' Phases are listed by CodFase, highest first. A competition with no phase rows
                ' gets no FASE child.
                sql = "SELECT FAS.*, IFNULL(nbConcepto,'') as nbFase FROM CompeticionesFases FAS"
                sql = sql & " LEFT OUTER JOIN Conceptos CON     ON CON.idConcepto  = FAS.CodFase"
                sql = sql & "                                  AND CON.idTipo      = 22"
                ' The competition id is taken from the outer row, so this nested query needs a
                ' separate recordset.
                sql = sql & " WHERE idCompe = " & Trim(rsCom.Fields("idCompe").Value)
                sql = sql & " ORDER BY CodFase DESC"
                Dim rsFase As New ADODB.Recordset
                rsFase.Open(sql, bdMySQL)
                Do While rsFase.EOF = False
                    sLinea = "<FASE ID=""" & Trim(rsFase.Fields("CodFase").Value) & """"
                    sLinea = sLinea & " GRP=""" & Trim(rsFase.Fields("TGrupos").Value) & """"
                    sLinea = sLinea & " NGRP=""" & Trim(rsFase.Fields("NGrupos").Value) & """"
                    sLinea = sLinea & " NJOR=""" & Trim(rsFase.Fields("NJornadas").Value) & """"
                    sLinea = sLinea & " TFASE=""" & Trim(rsFase.Fields("TFases").Value) & """"
                    sLinea = sLinea & " PTO=""" & Trim(rsFase.Fields("Puesto").Value) & """"
                    sLinea = sLinea & " NCLF=""" & Trim(rsFase.Fields("NClasificados").Value) & """"
                    sLinea = sLinea & " NSETS=""" & Trim(rsFase.Fields("Sets").Value) & """"
                    sLinea = sLinea & " DULTSET=""" & Trim(rsFase.Fields("DifUltSet").Value) & """"
                    ' nbFase comes from a left join and is empty when CodFase has no Conceptos row of
                    ' type 22. Unlike the other values, it is not trimmed.
                    sLinea = sLinea & " NFASE=""" & ANSI_To_UTF8(rsFase.Fields("nbFase").Value) & """"
                    sLinea = sLinea & "></FASE>"
                    streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
                    rsFase.MoveNext()
                Loop
                rsFase.Close()
                rsFase = Nothing
        End Select
    End Sub
    '========================================================================
    Public Function Sacar_Datos_Cliente() As String
        '========================================================================
        sql = "SELECT * FROM ClientesMaster"
        sql = sql & " WHERE idClienteMaster = " & Trim(Datos_Param.iCli)
        Dim sClientes As String
        Dim rsTmp As New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        ' With no matching master client, CLI and IDCLI are written empty, so the DG line keeps
        ' the same attributes either way.
        If rsTmp.EOF = False Then
            sClientes = " CLI=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbClienteMaster").Value)) & """"
            sClientes = sClientes & " IDCLI=""" & Trim(rsTmp.Fields("idClienteMaster").Value) & """"
        Else
            sClientes = " CLI=""" & """"
            sClientes = sClientes & " IDCLI=""" & """"
        End If
        rsTmp.Close()
        rsTmp = Nothing
        Return sClientes
    End Function
    '========================================================================
    Public Sub TCMF_TCMT_Seccion_ListaCompeticiones_Histotico()
        '========================================================================
        sql = "SELECT DET.idCompe as idCompe "
        sql = sql & ", DET.nbCompe as nbCompe"
        sql = sql & ", DET.idTipoCompe as idTipoCompe"
        sql = sql & ", IFNULL(UID.idcompeunico,0) as idCompeUnico"
        sql = sql & ", IFNULL(UID.idDeporte,0)    as idDeporte"
        sql = sql & ", IFNULL(COM.idEstado,7)     as idEstado"
        sql = sql & " FROM CompeticionesUID_Detalle DET"
        sql = sql & " LEFT OUTER JOIN CompeticionesUID UID ON UID.idCompeUnico = DET.idCompeUnico"
        sql = sql & " LEFT OUTER JOIN Competiciones    COM ON COM.idCompe      = DET.idCompe"
        ' Only detail rows that have a unique id above 0 are listed.
        sql = sql & " WHERE DET.idCompeunico > 0"
        ' The TCMF sport filter is in WHERE, so detail rows with no CompeticionesUID match are
        ' dropped. TCMT adds no filter.
        Select Case Datos_DLL.TipoXml
            Case "TCMF"
                sql = sql & " AND UID.idDeporte IN(1, 101)"
            Case "TCMT"
        End Select

        ' Rows are grouped by sport and then ordered by competition.
        sql = sql & " ORDER BY idDeporte, idCompe"
        Dim rsTmp As New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        ' Each history row is a self-closing Competicion element with five attributes and no FASE
        ' children.
        Do While rsTmp.EOF = False
            sLinea = "<Competicion ID=""" & Trim(rsTmp.Fields("idCompe").Value) & """"
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbCompe").Value)) & """"
            sLinea = sLinea & " DEP=""" & Trim(rsTmp.Fields("idDeporte").Value) & """"
            sLinea = sLinea & " TIP=""" & Trim(rsTmp.Fields("idTipoCompe").Value) & """"
            sLinea = sLinea & " EST=""" & Trim(rsTmp.Fields("idEstado").Value) & """"
            sLinea = sLinea & "></Competicion>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
    End Sub

End Module
