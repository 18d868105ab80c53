' Builds a competition XML file in a storage folder, checks its nodes, then copies it to an online
' folder. ALI_Generar opens the shared streamWriter and writes the declaration and root element.
' It then calls the general-data section and either the GP section or the teams section; each
' section appends lines to that open writer and builds its queries in the shared sql variable.
' sFichero_XML must be set before ALI_Seccion_Datos_Generales runs, because it writes the file
' name. Alias lookups take their alias ids from AliasConfig and their names from the Alias table.
Imports System.Xml

Module Modulos_Xml_ALI

    ''' <summary>
    ''' Returns ALI_Generar's code unchanged; sMensaje is ByRef, so the caller gets the check or
    ''' copy message back.
    ''' </summary>
    Public Function ALI_Preparar(ByRef sMensaje As String) As Int16

        ALI_Preparar = ALI_Generar(sMensaje)

    End Function


    Public Function ALI_Generar(ByRef sMensaje As String) As Int16

        ALI_Generar = 0

        ' For example, TipoXml "X" and iCom 42 give "X_00042.Xml", stored in Directorio_Almacen
        ' followed by "00042\".
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"

        Dim PathFichero_XML As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' Passing False overwrites any earlier file of the same name instead of appending to it.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & PathFichero_XML & sFichero_XML, False, System.Text.Encoding.UTF8)

        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<Competicion>")

        ALI_Seccion_Datos_Generales()

        ' Sport ids 11, 10 and 111 get the GP section; every other sport gets the teams section.
        Select Case Datos_Compe.idDeporte
            Case 11, 10, 111
                ALI_Seccion_Motor()
            Case Else
                ALI_Seccion_Equipos()
        End Select

        streamWriter.WriteLine("</Competicion>")

        ' Closing here writes the whole file to disk before its path is handed to the node check
        ' and the copy.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        '   22-06-2015
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & PathFichero_XML & sFichero_XML, "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
        ' A non-empty check result counts as failure: the function returns -9999 and skips the
        ' copy.
        If sMensaje <> "" Then
            ALI_Generar = -9999
            Exit Function
        End If

        ' On success the code stays 0 and sMensaje names the online folder; any exception gives
        ' -2003 and a message naming both paths. The stored file stays in place either way.
        Try
            FileCopy(Datos_DLL.Unidad_Almacen & PathFichero_XML & sFichero_XML,
                     Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)

            sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr &
                       Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
        Catch ex As Exception
            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & PathFichero_XML & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
            ALI_Generar = -2003
        End Try

    End Function

    Public Sub ALI_Seccion_Datos_Generales()

        ' The ID is padded to four digits (7 becomes "0007"). Des/DES, CD/DEP and FN/FG each write
        ' the same value twice.
        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        sLinea = sLinea & " Des=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " CD=""" & Trim(Datos_Compe.idDeporte) & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        sLinea = sLinea & " TEQU=""" & Trim(Datos_Compe.idTipoEquipo) & """"
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        ' Alias id 50 is looked up for the competition; with no alias row, the untrimmed
        ' competition name is used.
        sLinea = sLinea & " ALIAS50=""" & ANSI_To_UTF8(ALI_Get_Alias_Competicion(50, Datos_Compe.idCompe, Datos_Compe.nbCompe)) & """"

        ' TS is built as yyyyMMddHHmmss from the local clock, e.g. 20240105093007.
        sLinea = sLinea & " TS=""" &
                 String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) &
                 String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) &
                 String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & """"

        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"


        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub


    Public Sub ALI_Seccion_Equipos()

        Dim ListaAlias As String = ALI_Sacar_Lista_de_idAlias()
        Dim lAlias() As String
        ' Split on an empty string returns one empty element, which would run the alias loop once
        ' with an empty idAlias. The empty array gives UBound -1, so the loop is skipped.
        lAlias = Split(ListaAlias, ",")
        If ListaAlias = "" Then lAlias = New String() {}

        Dim rstEquipos As ADODB.Recordset
        Dim rstAlias As ADODB.Recordset
        Dim sAlias As String
        Dim iAlias As Int16
        Dim sql_where As String

        ' Competition type 10 takes its teams from the quiniela calendar. An empty id list becomes
        ' "NULL", so "IN (NULL)" is still valid SQL and matches no team. Other types read the
        ' competition's season teams; the outer join turns a missing name into ''.
        Select Case Datos_Compe.idTipoCompe
            Case 10
                sql_where = ALI_Sacar_Where_Equipos_Quiniela()
                sql = "SELECT idEquipo, nbEquipo"
                sql = sql & " FROM Equipos"
                If Trim(sql_where) = "" Then sql_where = "NULL"
                sql = sql & " WHERE idEquipo IN (" & Trim(sql_where) & ")"
            Case Else
                sql = "SELECT TEM.idEquipo as idEquipo"
                sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
                sql = sql & " FROM EquiposTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Equipos   EQU  ON TEM.idEquipo = EQU.idEquipo"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        End Select

        rstEquipos = New ADODB.Recordset
        rstEquipos.Open(sql, bdMySQL)

        sLinea = "<Equipos>"
        streamWriter.WriteLine(vbTab & sLinea)

        While rstEquipos.EOF = False

            sAlias = ""

            sLinea = "<Eq ID=""" & Trim(rstEquipos!idEquipo) & """"

            ' One query per team and alias id. Each alias attribute falls back to the team name
            ' when no row exists with item type 2.
            For iAlias = 0 To UBound(lAlias)

                sql = "SELECT * FROM Alias"
                sql = sql & " WHERE idTipoItem = 2"
                sql = sql & "   AND idItem = " & Trim(rstEquipos!idEquipo)
                sql = sql & "   AND idAlias = " & lAlias(iAlias)
                sql = sql & " ORDER BY idAlias"

                rstAlias = New ADODB.Recordset
                rstAlias.Open(sql, bdMySQL)

                sAlias = sAlias & " ALIAS" & lAlias(iAlias) & "="

                If rstAlias.EOF = False Then
                    sAlias = sAlias & """" & ANSI_To_UTF8(Trim(rstAlias!nbAlias)) & """"
                Else
                    sAlias = sAlias & """" & ANSI_To_UTF8(Trim(rstEquipos!nbEquipo)) & """"
                End If
                rstAlias.Close()


            Next

            ' Alias id 2 is written as plain ALIAS; for the list "2,5" the line gets ALIAS="…"
            ' ALIAS5="…".
            sLinea = sLinea & Replace(sAlias, "ALIAS2=", "ALIAS=")

            sLinea = sLinea & "></Eq>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            rstEquipos.MoveNext()
        End While

        sLinea = "</Equipos>"
        streamWriter.WriteLine(vbTab & sLinea)

        rstEquipos.Close()
        rstEquipos = Nothing

    End Sub

    ''' <summary>
    ''' Returns a comma-separated list of home ids plus away ids not already among them, so each id
    ''' appears once. Home 3,4 and away 4,9 give "3,4,9". The result is empty when the calendar has
    ''' no rows.
    ''' </summary>
    Function ALI_Sacar_Where_Equipos_Quiniela() As String

        Dim sql_equipos As String
        Dim rst As ADODB.Recordset

        sql_equipos = ""

        sql = "SELECT DISTINCT idLoc"
        sql = sql & " FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)

        rst = New ADODB.Recordset
        rst.Open(sql, bdMySQL)


        While rst.EOF = False

            If Trim(sql_equipos) <> "" Then sql_equipos = sql_equipos & ","
            sql_equipos = sql_equipos & Trim(rst!idLoc)
            rst.MoveNext()
        End While

        rst.Close()
        rst = Nothing

        sql = "SELECT DISTINCT idVis"
        sql = sql & " FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
        ' Excluding the home ids here keeps duplicates out of the list. The clause is added only
        ' when there are ids, which avoids an empty "NOT IN ()".
        If sql_equipos <> "" Then sql = sql & "   AND idVis NOT IN (" & sql_equipos & ")"

        rst = New ADODB.Recordset
        rst.Open(sql, bdMySQL)

        While rst.EOF = False

            If Trim(sql_equipos) <> "" Then sql_equipos = sql_equipos & ","
            sql_equipos = sql_equipos & Trim(rst!idVis)
            rst.MoveNext()
        End While

        rst.Close()
        rst = Nothing

        ALI_Sacar_Where_Equipos_Quiniela = sql_equipos

    End Function

    Public Sub ALI_Seccion_Motor()

        Dim ListaAlias As String = ALI_Sacar_Lista_de_idAlias()
        ' lAlias has no declared type, so it holds whichever array is assigned. The empty-string
        ' guard works as in the teams section.
        Dim lAlias
        lAlias = Split(ListaAlias, ",")
        If ListaAlias = "" Then lAlias = New String() {}

        Dim rstGP As ADODB.Recordset
        Dim rstAlias As ADODB.Recordset
        Dim sAlias As String


        sql = "SELECT CAL.*, nbEstadio FROM Calendario CAL"
        sql = sql & " LEFT OUTER JOIN Estadios   EST  ON EST.idEstadio = CAL.idEstadio"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & " ORDER BY Jornada"

        rstGP = New ADODB.Recordset
        rstGP.Open(sql, bdMySQL)

        sLinea = "<GPs>"
        streamWriter.WriteLine(vbTab & sLinea)

        ' Writes one GP per Calendario row, ordered by Jornada. ID comes from Jornada and DES from
        ' nbLoc.
        While rstGP.EOF = False

            sAlias = ""

            sLinea = "<GP ID=""" & Trim(rstGP!Jornada) & """"
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(rstGP!nbLoc)) & """"

            For iAlias As Int16 = 0 To UBound(lAlias)

                ' These aliases use item type 3 and are keyed by the row's idEstadio. When none is
                ' found, they fall back to nbLoc, not the joined stadium name.
                sql = "SELECT * FROM Alias"
                sql = sql & " WHERE idTipoItem = 3"
                sql = sql & "   AND idItem = " & Trim(rstGP!idEstadio)
                sql = sql + "   AND idAlias = " + lAlias(iAlias)
                sql = sql & " ORDER BY idAlias"

                rstAlias = New ADODB.Recordset
                rstAlias.Open(sql, bdMySQL)


                sAlias = sAlias + " ALIAS" + lAlias(iAlias) + "="
                If rstAlias.EOF = False Then
                    sAlias = sAlias & """" & ANSI_To_UTF8(Trim(rstAlias!nbAlias)) & """"
                Else
                    sAlias = sAlias & """" & ANSI_To_UTF8(Trim(rstGP!nbLoc)) & """"
                End If
                rstAlias.Close()


            Next

            sLinea = sLinea & Replace(sAlias, "ALIAS2=", "ALIAS=")


            sLinea = sLinea & "></GP>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            rstGP.MoveNext()
        End While

        sLinea = "</GPs>"
        streamWriter.WriteLine(vbTab & sLinea)

        rstGP.Close()
        rstGP = Nothing

    End Sub


    ''' <summary>
    ''' Looks up the competition alias (item type 1) for the given alias id. It returns nbAlias from
    ''' the first matching row, or nbCom unchanged; the caller does the escaping.
    ''' </summary>
    Function ALI_Get_Alias_Competicion(ByVal iAlias As Int16, ByVal idCom As Integer, ByVal nbCom As String) As String

        Dim rst As ADODB.Recordset

        sql = "SELECT * FROM Alias"
        sql = sql & " WHERE idTipoItem = 1"
        sql = sql & "   AND idItem = " & Trim(idCom)
        sql = sql & "   AND idAlias = " & Trim(iAlias)

        rst = New ADODB.Recordset
        rst.Open(sql, bdMySQL)

        If rst.EOF = False Then
            ALI_Get_Alias_Competicion = rst!nbAlias
        Else
            ALI_Get_Alias_Competicion = nbCom
        End If

        rst.Close()
        rst = Nothing

    End Function


    ''' <summary>
    ''' Reads lstAlias for the current sport and falls back to the sport 0 row when that sport has
    ''' none. It returns "" if neither row exists. Only the first matching row is read.
    ''' </summary>
    Function ALI_Sacar_Lista_de_idAlias() As String

        Dim sLista As String = ""
        Dim rst As ADODB.Recordset

        sql = "SELECT * FROM AliasConfig"
        sql = sql & " WHERE idDeporte = " & Trim(Datos_Compe.idDeporte)

        rst = New ADODB.Recordset
        rst.Open(sql, bdMySQL)

        If rst.EOF = False Then
            sLista = rst!lstAlias
            rst.Close()
            rst = Nothing
        Else
            rst.Close()
            rst = Nothing

            sql = "SELECT * FROM AliasConfig"
            sql = sql & " WHERE idDeporte = 0"

            rst = New ADODB.Recordset
            rst.Open(sql, bdMySQL)

            If rst.EOF = False Then
                sLista = rst!lstAlias
            End If

            rst.Close()
            rst = Nothing
        End If

        Return sLista

    End Function


End Module
