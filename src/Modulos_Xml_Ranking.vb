' Generates ranking XML files for a competition. RKG_Preparar opens the per-competition football
' statistics databases, then processes either every matching service row or a single table. For
' each table, RKG_Preparar_Tabla loads the table's definition from MySQL into Datos_CLF_XML and
' into the parallel module arrays (T_COL, T_SEC, T_WHE, T_MED, T_FLOW and the attribute arrays).
' It then picks a generator routine by sport, product prefix and protagonist. RKG_Abrir_Fichero
' and RKG_Cerrar_Fichero bracket one output file through the shared streamWriter and sFichero_XML.
' All state passes through module-level globals, so each table's definition must be loaded before
' its generator runs.
Imports System.IO
Imports ADODB

Module Modulos_Xml_Ranking

    Public Function RKG_Preparar(ByRef sMensaje As String) As Short

        ' The flags are reset so that FINAL closes only the databases opened in this call, and the
        ' split size goes back to its default of 30.
        bExiste_Gral = False
        bExiste_Flow = False
        iNroItems_Maximo = 30


        Dim iRet As Short = 0, iRet2 As Short

        ' Only sport codes 1 and 101 open the statistics databases. A nonzero result jumps to
        ' FINAL, so no table is generated.
        Select Case Datos_Compe.idDeporte

            Case 1, 101
                iRet2 = RKG_Abrir_BBDD_Estadisticas_FUT(sMensaje)
                If iRet2 <> 0 Then
                    iRet = iRet2
                    GoTo FINAL
                End If

            Case Else

        End Select

        Try

            ' iTabla 0 means "every service row that matches". Any other value processes just that
            ' table. The return values of both calls are ignored.
            Select Case Datos_Param.iTabla

                Case 0 : RKG_Preparar_Servicios(sMensaje)
                Case Else : RKG_Preparar_Tabla(sMensaje)

            End Select

        Catch ex As Exception
            ' -8888 marks a caught exception. The writer is flushed and closed so a half-written
            ' file is not left open; a second error here, for example when no file is open, is
            ' swallowed.
            sMensaje = "ERROR EN DLL RANKINGS. " & ex.Message.ToString
            iRet = -8888
            Try
                streamWriter.Flush()
                streamWriter.Close()
                streamWriter = Nothing
            Catch ex2 As Exception

            End Try
        End Try

        ' This runs after success, a caught exception and a failed open, so opened databases
        ' are closed either way.
FINAL:
        If bExiste_Gral Then
            bdEst_Gral.Close()
        End If
        If bExiste_Flow Then
            bdEst_Flow.Close()
        End If


        ' Returns 0 on success, -7777 when a statistics directory could not be created, or -8888
        ' after an exception.
        Return iRet

    End Function

    ''' <summary>
    ''' Opens two per-competition Access databases: the "BE" general one into bdEst_Gral and the
    ''' "BF" one into bdEst_Flow. Each sets its own existence flag.
    ''' </summary>
    Public Function RKG_Abrir_BBDD_Estadisticas_FUT(ByRef sMensaje As String) As Short

        Dim sDir, sFich, sFichero As String, iRet As Short = 0

        sFich = ""
        sFichero = ""
        ' For example, idCompe 123 gives "BE00123" and the path
        ' "\Infofutbol\Estadisticas\BE00123\" under the server drive.
        sFich = "BE" & String.Format("{0:00000}", Datos_Compe.idCompe)
        sDir = "\Infofutbol\Estadisticas\" & sFich & "\"
        ' A missing directory is created. If creation fails, the method sets -7777 but still goes
        ' on to check for the database file.
        If My.Computer.FileSystem.DirectoryExists(Datos_DLL.Unidad_Servidor & sDir) = False Then
            Try : Directory.CreateDirectory(Datos_DLL.Unidad_Servidor & sDir)
            Catch ex As Exception
                iRet = -7777
                sMensaje = "NO PUEDE CREAR EL DIRECTORIO " & sFich
            End Try
        End If

        ' A missing .mdb is not an error: bExiste_Gral stays False, and code using bdEst_Gral must
        ' check that flag first.
        If My.Computer.FileSystem.FileExists(Datos_DLL.Unidad_Servidor & sDir & sFich & ".mdb") = False Then

        Else
            bExiste_Gral = True
            bdADO = New ADOconnection
            bdEst_Gral = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, sDir, sFich, 5)
            bdADO = Nothing
        End If

        sFichero = ""
        ' The same steps are repeated for the "BF" database. A failure here overwrites any message
        ' left by the "BE" step.
        sFich = "BF" & String.Format("{0:00000}", Datos_Compe.idCompe)
        sDir = "\Infofutbol\Estadisticas\" & sFich & "\"
        If My.Computer.FileSystem.DirectoryExists(Datos_DLL.Unidad_Servidor & sDir) = False Then
            Try : Directory.CreateDirectory(Datos_DLL.Unidad_Servidor & sDir)
            Catch ex As Exception
                iRet = -7777
                sMensaje = "NO PUEDE CREAR EL DIRECTORIO " & sFich
            End Try
        End If

        If My.Computer.FileSystem.FileExists(Datos_DLL.Unidad_Servidor & sDir & sFich & ".mdb") = False Then

        Else
            bExiste_Flow = True
            bdADO = New ADOconnection
            bdEst_Flow = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, sDir, sFich, 5)
            bdADO = Nothing
        End If

        Return iRet

    End Function

    ''' <summary>
    ''' Each distinct (table, team, prefix) row from Servicios is copied into Datos_Param and run
    ''' through RKG_Preparar_Tabla. Always returns 0.
    ''' </summary>
    Public Function RKG_Preparar_Servicios(ByRef sMensaje As String) As Short

        Dim iRet As Short = 0

        sql = "SELECT DISTINCT idTabla, idEquipo, siglasProducto FROM Servicios"
        sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
        ' The type "RKG" selects both the DCF and OCF products. Any other type is used as the
        ' product prefix itself, with single quotes doubled.
        Select Case Datos_DLL.TipoXml
            Case "RKG"
                sql = sql & " AND siglasProducto IN('DCF','OCF')"
            Case Else
                sql = sql & " AND siglasProducto = '" & Replace(Datos_DLL.TipoXml, "'", "''") & "'"
        End Select
        ' When called from RKG_Preparar, iTabla is 0, so this filter is skipped; only the team
        ' filter can apply.
        If Datos_Param.iTabla <> 0 Then sql = sql & "   AND idTabla = " & Datos_Param.iTabla.ToString
        If Datos_Param.iEqu <> 0 Then sql = sql & "   AND idEquipo = " & Datos_Param.iEqu.ToString

        Dim rs As Recordset
        rs = New Recordset
        rs.Open(sql, bdMySQL)
        Try
        Do While rs.EOF = False

            ' These writes overwrite the caller's Datos_Param, so after the loop it holds the last
            ' row's values.
            Datos_Param.iTabla = rs.Fields("idTabla").Value
            Datos_Param.iEqu = rs.Fields("idEquipo").Value
            Datos_Param.sSiglas = rs.Fields("siglasProducto").Value
            RKG_Preparar_Tabla(sMensaje)
            rs.MoveNext()

        Loop
        Finally
            ' The recordset is closed also when an error goes on to RKG_Preparar.
            rs.Close()
        End Try
        rs = Nothing

        Return iRet

    End Function

    ''' <summary>
    ''' Loads one table's definition and runs the generator it selects. When ClasificacionesXml has
    ''' no row for the table, nothing is generated and 0 is returned.
    ''' </summary>
    Public Function RKG_Preparar_Tabla(ByRef sMensaje As String) As Short

        Dim iRet As Short = 0

        '-- Nombre de la clasificacion XML
        sql = "SELECT * FROM ClasificacionesXml"
        sql = sql & " WHERE idTabla = " & Trim(Datos_Param.iTabla)

        Dim rs As New Recordset
        rs.Open(sql, bdMySQL)
        If rs.EOF = False Then
            Datos_CLF_XML.idTabla = Datos_Param.iTabla
            Datos_CLF_XML.idEquipo = Datos_Param.iEqu
            ' The table's own team list gets the requested team appended. For example, "4,7" with
            ' team 12 gives "4,7,12", and an empty list gives "12".
            Datos_CLF_XML.sWhereEQU = rs.Fields("idEquipoLista").Value
            If Datos_CLF_XML.idEquipo > 0 Then
                If Trim(Datos_CLF_XML.sWhereEQU) <> "" Then Datos_CLF_XML.sWhereEQU = Datos_CLF_XML.sWhereEQU & ","
                Datos_CLF_XML.sWhereEQU = Datos_CLF_XML.sWhereEQU & Trim(Datos_Param.iEqu)
            End If
            ' The product prefix comes from the parameters. The table's own siglasProducto goes
            ' into sPrefijo instead.
            Datos_CLF_XML.sSiglas = Datos_Param.sSiglas

            Datos_CLF_XML.nbTabla = rs.Fields("nbTabla").Value
            Datos_CLF_XML.sPrefijo = rs.Fields("siglasProducto").Value
            Datos_CLF_XML.iNroItems = rs.Fields("NumeroItems").Value
            Datos_CLF_XML.idProta = rs.Fields("idProtagonista").Value
            Datos_CLF_XML.idTipoOrden = rs.Fields("idTipoOrden").Value
            Datos_CLF_XML.sOrderBy = rs.Fields("OrderBy").Value
            Datos_CLF_XML.bdCompe = rs.Fields("idCompeUnicoLista").Value
            Datos_CLF_XML.LstEquipos = rs.Fields("idEquipoLista").Value
            Datos_CLF_XML.idDep = rs.Fields("idDeporte").Value
            Datos_CLF_XML.idListaAttr = rs.Fields("idListaAttr").Value

            ' The split size is reset for each table; only protagonist 10 raises it to 100.
            iNroItems_Maximo = 30

            ' Protagonist 10 shares XML type 2 with 2. A protagonist not listed here keeps the
            ' idTipoXml left by the previous table.
            Select Case Datos_CLF_XML.idProta

                Case 1 : Datos_CLF_XML.idTipoXml = 1
                Case 2 : Datos_CLF_XML.idTipoXml = 2
                Case 10 : Datos_CLF_XML.idTipoXml = 2
                    iNroItems_Maximo = 100

                Case 9 : Datos_CLF_XML.idTipoXml = 9
                Case 3 : Datos_CLF_XML.idTipoXml = 3

            End Select

            ' The column arrays must be filled before any generator runs. The attribute arrays are
            ' reloaded only when the table has an attribute list.
            RKG_Sacar_Secciones_Columnas_Xml()
            If Datos_CLF_XML.idListaAttr > 0 Then RKG_Sacar_Secciones_Columnas_Attr_Xml()

            Select Case Datos_Compe.idDeporte

                ' In football DCF, protagonists 9 and 10 both go to DCF_Preparar_Jugadores, and
                ' only protagonist 2 receives the team id.
                Case 1, 101
                    Select Case Datos_CLF_XML.sSiglas

                        Case "DCF"
                            Select Case Datos_CLF_XML.idProta
                                Case 3 : DCF_Generar_Arbitros_FUT()
                                Case 1 : DCF_Generar_Equipos_FUT()
                                Case 2 : DCF_Generar_Jugadores_FUT(Datos_CLF_XML.idEquipo)
                                Case 10 : DCF_Preparar_Jugadores()
                                Case 9 : DCF_Preparar_Jugadores()
                            End Select

                        Case "OCF"
                            Select Case Datos_CLF_XML.idProta
                                Case 3 : OCF_Generar_Arbitros_FUT()
                                Case 1 : OCF_Generar_Equipos_FUT()
                                Case 2 : OCF_Generar_Jugadores_FUT()
                            End Select

                        Case Else

                    End Select


                ' Other sports have no branch for protagonists 3 or 9, and any prefix other than
                ' DCF or OCF generates nothing.
                Case Else


                    Select Case Datos_CLF_XML.sSiglas

                        Case "DCF"
                            Select Case Datos_CLF_XML.idProta
                                Case 1 : DCF_Generar_Equipos_OD()
                                Case 2 : DCF_Generar_Jugadores_OD(Datos_CLF_XML.idEquipo)
                                Case 10 : DCF_Preparar_Jugadores()
                            End Select

                        Case "OCF"
                            Select Case Datos_CLF_XML.idProta
                                Case 1 : OCF_Generar_Equipos_OD()
                                Case 2 : OCF_Generar_Jugadores_OD()
                            End Select

                    End Select


            End Select

        Else  '-- No existe clasificacion XML

        End If
        rs.Close()
        rs = Nothing

        Return iRet

    End Function

    ''' <summary>
    ''' Acts only for order type 2. An order on "NGolesEnContra" sets code 2; otherwise the order
    ''' column is looked up in T_COL, which RKG_Sacar_Secciones_Columnas_Xml must have filled.
    ''' </summary>
    Public Sub RKG_Sacar_Orden_Xml()

        Dim iRet As Short = 0
        Dim sOrder As String = "", sWhe As String = ""
        Dim i As Short

        Select Case Datos_CLF_XML.idTipoOrden

            Case 2
                If InStr(Datos_CLF_XML.sOrderBy, "NGolesEnContra") > 0 Then
                    iRet = 2
                Else
                    sOrder = Datos_CLF_XML.sOrderBy
                    ' For example, "Goles DESC" becomes "Goles". The replacement is
                    ' case-sensitive, so a lowercase " desc" would remain and the lookup would
                    ' find no match.
                    sOrder = Trim(sOrder.Replace(" DESC", ""))
                    sOrder = Trim(sOrder.Replace(" ASC", ""))

                    For i = 0 To T_COL.Length - 1

                        ' The comparison ignores case. The first matching column gives its WHERE
                        ' text, and a flow flag of "1" sets code 1.
                        If UCase(T_COL(i)) = UCase(sOrder) Then
                            sWhe = T_WHE(i)
                            If T_FLOW(i) <> "1" Then
                            Else
                                iRet = 1
                            End If
                            Exit For

                        End If
                    Next
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Reads the detail rows in idDetalle order into five comma lists, one entry per row, then
    ''' splits them into arrays that share the same index for each row.
    ''' </summary>
    Public Sub RKG_Sacar_Secciones_Columnas_Xml()

        Dim rs_Seccion_Columna As Recordset

        sql = "SELECT * FROM ClasificacionesXmlDetalle DET"
        sql = sql & " WHERE idTabla = " & Trim(Datos_CLF_XML.idTabla)
        sql = sql & " ORDER BY idDetalle"
        rs_Seccion_Columna = New Recordset
        rs_Seccion_Columna.Open(sql, bdMySQL)
        Datos_CLF_XML.sColumnas = ""
        Datos_CLF_XML.sSecciones = ""
        Datos_CLF_XML.sWhere = ""
        Datos_CLF_XML.sMedias = ""
        Datos_CLF_XML.sChkFlow = ""
        Do While rs_Seccion_Columna.EOF = False
            If Trim(Datos_CLF_XML.sColumnas) <> "" Then Datos_CLF_XML.sColumnas = Datos_CLF_XML.sColumnas & ","
            If Trim(Datos_CLF_XML.sSecciones) <> "" Then Datos_CLF_XML.sSecciones = Datos_CLF_XML.sSecciones & ","
            If Trim(Datos_CLF_XML.sWhere) <> "" Then Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere & ","
            If Trim(Datos_CLF_XML.sMedias) <> "" Then Datos_CLF_XML.sMedias = Datos_CLF_XML.sMedias & ","
            If Trim(Datos_CLF_XML.sChkFlow) <> "" Then Datos_CLF_XML.sChkFlow = Datos_CLF_XML.sChkFlow & ","
            Datos_CLF_XML.sColumnas = Datos_CLF_XML.sColumnas & Trim(rs_Seccion_Columna.Fields("Columna").Value)
            Datos_CLF_XML.sSecciones = Datos_CLF_XML.sSecciones & Trim(rs_Seccion_Columna.Fields("SeccionXml").Value)
            ' An empty WhereSelect is written as "?" so the list is non-empty and its comma slot
            ' is kept. For example, rows "" and "x" give "?,x", which becomes ",x" and splits to
            ' {"", "x"}. Values must not contain commas, or they would split across entries.
            If Trim(rs_Seccion_Columna.Fields("WhereSelect").Value) = "" Then Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere & "?" Else Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere & Trim(rs_Seccion_Columna.Fields("WhereSelect").Value)
            Datos_CLF_XML.sMedias = Datos_CLF_XML.sMedias & Trim(rs_Seccion_Columna.Fields("Media").Value)
            Datos_CLF_XML.sChkFlow = Datos_CLF_XML.sChkFlow & Trim(rs_Seccion_Columna.Fields("chkFlow").Value)


            rs_Seccion_Columna.MoveNext()
        Loop
        Datos_CLF_XML.sWhere = Replace(Datos_CLF_XML.sWhere, "?", "")

        rs_Seccion_Columna.Close()
        rs_Seccion_Columna = Nothing

        ' Split of an empty list returns one empty element, so a table with no detail rows still
        ' gives T_COL a length of 1.
        T_COM = Split(Datos_CLF_XML.bdCompe, ",")
        T_COL = Split(Datos_CLF_XML.sColumnas, ",")
        T_SEC = Split(Datos_CLF_XML.sSecciones, ",")
        T_WHE = Split(Datos_CLF_XML.sWhere, ",")
        T_MED = Split(Datos_CLF_XML.sMedias, ",")
        T_FLOW = Split(Datos_CLF_XML.sChkFlow, ",")

        ' The upper bound is T_COL.Length, so the totals array has one slot more than there are
        ' columns.
        ReDim T_TOTAL_TEMP(T_COL.Length)
        For iR As Short = 0 To T_COL.Length - 1
            T_TOTAL_TEMP(iR) = 0
        Next

    End Sub

    ''' <summary>
    ''' Loads the attribute columns that apply to every protagonist (idProtagonista 0) or to the
    ''' current one, as two parallel arrays. If this is not called, the arrays keep the previous
    ''' table's values.
    ''' </summary>
    Public Sub RKG_Sacar_Secciones_Columnas_Attr_Xml()

        Dim rs_Seccion_Columna As Recordset
        Dim sClasificacion As String = ""

        sql = "SELECT * FROM ClasificacionesXmlAttr"
        sql = sql & " WHERE idListaAttr = " & Trim(Datos_CLF_XML.idListaAttr)
        sql = sql & "   AND idProtagonista IN(0, " & Trim(Datos_CLF_XML.idProta) & ")"
        sql = sql & " ORDER BY idDetalle"
        rs_Seccion_Columna = New Recordset
        rs_Seccion_Columna.Open(sql, bdMySQL)
        Datos_CLF_XML.sColumnasAttr = ""
        Datos_CLF_XML.sSeccionesAttr = ""
        Do While rs_Seccion_Columna.EOF = False
            If Trim(Datos_CLF_XML.sColumnasAttr) <> "" Then Datos_CLF_XML.sColumnasAttr = Datos_CLF_XML.sColumnasAttr & ","
            If Trim(Datos_CLF_XML.sSeccionesAttr) <> "" Then Datos_CLF_XML.sSeccionesAttr = Datos_CLF_XML.sSeccionesAttr & ","
            Datos_CLF_XML.sColumnasAttr = Datos_CLF_XML.sColumnasAttr & Trim(rs_Seccion_Columna.Fields("Columna").Value)
            Datos_CLF_XML.sSeccionesAttr = Datos_CLF_XML.sSeccionesAttr & Trim(rs_Seccion_Columna.Fields("AttrXml").Value)
            rs_Seccion_Columna.MoveNext()
        Loop

        rs_Seccion_Columna.Close()
        rs_Seccion_Columna = Nothing

        T_COL_ATTR = Split(Datos_CLF_XML.sColumnasAttr, ",")
        T_SEC_ATTR = Split(Datos_CLF_XML.sSeccionesAttr, ",")

    End Sub

    ''' <summary>
    ''' Builds the file name from the prefix, competition, protagonist and table. For example,
    ''' "DCF", 45, 2 and 7 give "DCF_00045_02_00007.Xml". The file is then opened in the store
    ''' directory, and the header and DG line are written.
    ''' </summary>
    Public Sub RKG_Abrir_Fichero(ByVal iNroItems As Short, ByVal iNroFic As Short)

        Dim sDirectorio As String

        sFichero_XML = Datos_CLF_XML.sSiglas & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_CLF_XML.idProta)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_CLF_XML.idTabla)

        Select Case Datos_CLF_XML.idProta

            Case 10
                ' Protagonist 10 adds the team, for example "_00012", so each team gets its own
                ' file.
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_CLF_XML.idEquipo)

        End Select

        ' A "-NN" part suffix is added only when the item count is above the split size, for
        ' example "-01", so each split file keeps its own name.
        If iNroItems > 0 And iNroItems > iNroItems_Maximo Then sFichero_XML = sFichero_XML & "-" & String.Format("{0:00}", iNroFic)

        sFichero_XML = sFichero_XML & ".Xml"

        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' An existing file is overwritten. The competition's store directory is not created here,
        ' so it must already exist.
        streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<CLF>")

        RKG_Seccion_Datos_Generales()

    End Sub

    ''' <summary>
    ''' Must follow RKG_Cerrar's partner RKG_Abrir_Fichero. It closes the root element and releases
    ''' the writer, then copies the file to the online directory. A failed copy returns -2003 and
    ''' leaves the stored file in place.
    ''' </summary>
    Public Function RKG_Cerrar_Fichero(ByRef sMensaje As String) As Short

        Dim sDirectorio As String, iRet As Short = 0

        streamWriter.WriteLine("</CLF>")
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        Try : FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
        Catch ex As Exception
            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
            iRet = -2003
        End Try

        Return iRet

    End Function

    ''' <summary>
    ''' Writes the single DG line of general data. The ids are padded to four digits here, against
    ''' five in the file name, and FN and FG both carry the file name.
    ''' </summary>
    Public Sub RKG_Seccion_Datos_Generales()

        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " IDXML=""" & String.Format("{0:0000}", Datos_CLF_XML.idTabla) & """"
        sLinea = sLinea & " TIPXML=""" & Trim(Datos_CLF_XML.idTipoXml) & """"
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " TCOM=""" & Trim(Datos_Compe.idTipoCompe) & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        ' CODF and JOR come from the MySQL calendar, while CE and EQ are filled in only for
        ' protagonist 10.
        sLinea = sLinea & Get_Atributos_CODF_JOR()
        sLinea = sLinea & Get_Atributos_CE_EQ()

        ' TS is the local time as yyyyMMddHHmmss, read from the clock once.
        Dim dAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=""" & String.Format("{0:0000}", dAhora.Year) & _
                                     String.Format("{0:00}", dAhora.Month) & _
                                     String.Format("{0:00}", dAhora.Day) & _
                                     String.Format("{0:00}", dAhora.Hour) & _
                                     String.Format("{0:00}", dAhora.Minute) & _
                                     String.Format("{0:00}", dAhora.Second) & """"

        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"

        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub

    Public Sub RKG_Rellenar()

    End Sub

    ''' <summary>
    ''' Starts with empty CE and EQ attributes. For protagonist 10 it looks up the team name, and
    ''' when no team is found the empty attributes are kept.
    ''' </summary>
    Public Function Get_Atributos_CE_EQ() As String

        Get_Atributos_CE_EQ = " CE="""" EQ="""""
        Select Case Datos_CLF_XML.idProta
            Case 10

                sql = "SELECT * FROM Equipos"
                sql = sql & " WHERE idEquipo = " & Trim(Datos_CLF_XML.idEquipo)

                Dim rs As Recordset
                rs = New Recordset
                rs.Open(sql, bdMySQL)
                If rs.EOF = False Then
                    Get_Atributos_CE_EQ = " CE=""" & Trim(Datos_CLF_XML.idEquipo) & """ EQ=""" & ANSI_To_UTF8(Trim(rs.Fields("nbEquipo").Value)) & """"
                End If
                rs.Close()
                rs = Nothing

        End Select

    End Function

    Public Function Get_Atributos_CODF_JOR() As String

        Dim rs As Recordset, iCodFase As Short, iJorna As Short

        ' Finds the lowest phase code among calendar rows with state 7, or 0 when there are none.
        sql = "SELECT IFNULL( MIN(codFase), 0) FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idEstado = 7"
        rs = New Recordset
        rs.Open(sql, bdMySQL)
        iCodFase = 0
        If rs.EOF = False Then iCodFase = rs.Fields(0).Value

        rs.Close()
        rs = Nothing

        ' Takes the highest Jornada of that phase with state 7, or 1 when there is none. For
        ' example, phases 2 and 3 present with jornadas 5 and 6 in phase 2 give CODF="2" JOR="6".
        sql = "SELECT IFNULL( MAX(Jornada), 1) FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND codFase = " & Trim(iCodFase)
        sql = sql & "   AND idEstado = 7"
        rs = New Recordset
        rs.Open(sql, bdMySQL)
        ' The aggregate query always returns one row, so the 0 default stays only if the recordset
        ' is empty.
        iJorna = 0
        If rs.EOF = False Then iJorna = rs.Fields(0).Value

        rs.Close()
        rs = Nothing

        Get_Atributos_CODF_JOR = " CODF=""" & Trim(iCodFase) & """ JOR=""" & Trim(iJorna) & """"

    End Function

End Module
