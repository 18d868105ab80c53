''' <summary>
''' Builds a competition-calendar XML file for the list in Datos_Param.idLista, writes it under the
''' storage directory for Datos_Param.iCom, checks its nodes and copies it to the online directory.
''' CCO_Generar opens the module-level streamWriter and writes the declaration and root element,
''' then CCO_Seccion_Datos_Generales and CCO_ListaCompeticiones append lines through that same
''' writer, so they only work while it is open and between the root tags. The sport and season used
''' in the file name come from the first list item via GetDeporteTemporadaDeLista. Results are short
''' error codes, with the error text returned in the ByRef sMensaje.
''' </summary>
Module Modulos_Xml_CCO

    '--------------------------------------------------------------------------------------------
    ' FUNCION     : CCO_Preparar
    ' FECHA       : 01-03-2018      
    ' ARGUMENTOS  :        sMensaje = Devuelve descripcion del error
    ' DEVUELVE    : Codigo del error
    '--------------------------------------------------------------------------------------------
    Function CCO_Preparar(ByRef sMensaje As String) As Short

        Dim iError As Short

        ' The file is generated here whatever TipoXml holds; when TipoXml is "CCO" the Select
        ' below generates it a second time, and only the last call's code is returned.
        iError = CCO_Generar(sMensaje)

        Select Case Datos_DLL.TipoXml

            Case "CCO"
                Datos_DLL.TipoXml = "CCO"
                iError = CCO_Generar(sMensaje)

        End Select

        Return (iError)

    End Function

    '--------------------------------------------------------------------------------------------
    ' FUNCION     : CCO_Generar
    ' FECHA       : 01-03-2018
    ' ARGUMENTOS  :      sMensaje = Devuelve descripcion del error
    ' DEVUELVE    : Codigo del error
    '--------------------------------------------------------------------------------------------
    Public Function CCO_Generar(ByRef sMensaje As String) As Short

        Dim iError As Short
        Dim idDeporte As Short
        Dim idTemporada As Integer

        iError = 0

        ' Sport and season come from the first item of the list only; both are -1 when the list is
        ' empty or its first competition row is missing.
        idDeporte = GetDeporteTemporadaDeLista(Datos_Param.idLista, idTemporada)

        ' Example: TipoXml "CCO", iCom 12, sport 1 and season 7 give "CCO_00012_01_00007.Xml";
        ' with the -1 defaults the parts become "-01" and "-00001". The shared sFichero_XML is
        ' also written into the DG attributes FN and FG.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & "_" & String.Format("{0:00}", idDeporte) & "_" & String.Format("{0:00000}", idTemporada) & ".Xml"

        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' The writer is created before the Try, so a bad path throws straight to the caller.
        ' Append False overwrites an existing file, and Encoding.UTF8 writes a byte-order mark
        ' ahead of the declaration.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)

        Try
            streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")

            streamWriter.WriteLine("<CalendarioCompeticiones>")

            CCO_Seccion_Datos_Generales(Datos_Param.idLista, idDeporte, idTemporada)

            streamWriter.WriteLine(vbTab & "<ListaCompeticiones>")
            ' Every competition line is written inside ListaCompeticiones, so this call must sit
            ' between the two wrapper lines.
            CCO_ListaCompeticiones(Datos_Param.idLista)
            streamWriter.WriteLine(vbTab & "</ListaCompeticiones>")

            streamWriter.WriteLine("</CalendarioCompeticiones>")
            streamWriter.Flush()
            streamWriter.Close()

            streamWriter = Nothing
        Catch ex As Exception
            ' The writer is closed so the file is not left locked; the error still reaches the caller.
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            Throw
        End Try

        ' The finished file is checked for the listed node markers; any non-empty message counts
        ' as failure, returns -9999 and skips the copy to the online directory.
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML,
                                       "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM,<ListaCompeticiones,<Competicion,<FASE")
        If sMensaje <> "" Then
            iError = -9999
            GoTo Salir_GC
        End If

        '-----------------------------------------------------------------------------
        ' Copiar fichero generado a la ONLINE
        '-----------------------------------------------------------------------------
        Try
            ' The copy keeps the same file name. On failure the code is -2003 and sMensaje names
            ' both paths; on success the code stays 0 and sMensaje keeps the empty result of the
            ' check.
            FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML,
                     Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
        Catch ex As Exception
            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
            iError = -2003
        End Try

Salir_GC:

        Return (iError)

    End Function

    '--------------------------------------------------------------------------------------------
    ' FUNCION     : CCO_Seccion_Datos_Generales
    ' FECHA       : 02-03-2018
    '--------------------------------------------------------------------------------------------
    Sub CCO_Seccion_Datos_Generales(ByVal idLista As Integer, ByVal idDeporte As Short, ByVal idTemporada As Integer)

        ' ID and IDUNICO come from Datos_Compe and DES from Datos_Param, not from the arguments;
        ' only sport and season use the parameters. Trim turns the numbers into text, and values
        ' are inserted as they come.
        sLinea = "<DG ID=" & Chr(34) & Trim(Datos_Compe.idCompe) & Chr(34) & " "
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Datos_Param.sDes) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(idDeporte) & Chr(34)
        sLinea = sLinea & " FN=" & Chr(34) & sFichero_XML & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & sFichero_XML & Chr(34)
        ' TS is 14 digits: the four-digit year, then the two-digit month, day, hour, minute and
        ' second of the local clock, each read separately.
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & Chr(34)
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(idTemporada) & Chr(34)
        ' DG is written as an empty element with an explicit closing tag, one tab deep under the
        ' root.
        sLinea = sLinea & "></DG>"

        streamWriter.WriteLine(vbTab & sLinea)

    End Sub

    '--------------------------------------------------------------------------------------------
    ' FUNCION     : CCO_ListaCompeticiones
    ' FECHA       : 02-03-2018
    '--------------------------------------------------------------------------------------------
    Sub CCO_ListaCompeticiones(ByVal idLista As Short)

        Dim sSQL As String
        Dim r As ADODB.Recordset
        Dim rC As ADODB.Recordset

        ' Items are read in idItem order, which sets the order of the Competicion elements in the
        ' file.
        sSQL = "SELECT * FROM Listas_Items" _
            & " WHERE idLista = " & Trim(CStr(idLista)) _
            & " ORDER BY idItem"

        r = New ADODB.Recordset

        r.Open(sSQL, bdMySQL)

        While Not r.EOF
            ' The left joins keep a competition even when it has no matching sport concept (idTipo
            ' 4) or country. A missing country gives PaisINT 'ZZZ', which PACOI then carries.
            sSQL = "SELECT COM.*, DEP.*, IFNULL(PaisINT,'ZZZ') as PaisINT FROM Competiciones COM"

            sSQL = sSQL & " LEFT OUTER JOIN Conceptos DEP     ON DEP.idConcepto  = COM.iddeporte"
            sSQL = sSQL & "                                  AND DEP.idTipo      = 4"
            sSQL = sSQL & " LEFT OUTER JOIN Paises PAIS     ON PAIS.Pais  = COM.Pais"

            sSQL = sSQL & " WHERE idCompe = " & Trim(r.Fields.Item("idItem").Value)

            rC = New ADODB.Recordset

            rC.Open(sSQL, bdMySQL)

            ' One element is written for each joined row, so an item with no Competiciones row
            ' adds nothing to the list.
            While Not rC.EOF

                sLinea = "<Competicion ID=" & Chr(34) & Trim(rC.Fields("idCompe").Value) & Chr(34)
                sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(rC.Fields("nbCompe").Value)) & Chr(34)
                sLinea = sLinea & " DEP=" & Chr(34) & Trim(rC.Fields("idDeporte").Value) & Chr(34)
                sLinea = sLinea & " TEQU=" & Chr(34) & Trim(rC.Fields("idTipoEquipo").Value) & Chr(34)
                sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(rC.Fields("idCompeUnico").Value) & Chr(34)
                sLinea = sLinea & " TEMP=" & Chr(34) & Trim(rC.Fields("Temporada").Value) & Chr(34)
                ' A null start or end date produces an empty attribute instead of leaving the
                ' attribute out.
                If Not IsDBNull(rC.Fields("FechaInicio").Value) Then
                    sLinea = sLinea & " FINICIO=" & Chr(34) & Trim(rC.Fields("FechaInicio").Value) & Chr(34)
                Else
                    sLinea = sLinea & " FINICIO=" & Chr(34) & "" & Chr(34)
                End If
                If Not IsDBNull(rC.Fields("FechaFin").Value) Then
                    sLinea = sLinea & " FFIN=" & Chr(34) & Trim(rC.Fields("FechaFin").Value) & Chr(34)
                Else
                    sLinea = sLinea & " FFIN=" & Chr(34) & "" & Chr(34)
                End If
                sLinea = sLinea & " DIV=" & Chr(34) & Trim(rC.Fields("Division").Value) & Chr(34)
                sLinea = sLinea & " WIDCOMP=" & Chr(34) & Trim(rC.Fields("idCompeOpta").Value) & Chr(34)
                sLinea = sLinea & " WIDSEASON=" & Chr(34) & Trim(rC.Fields("idSeasonOpta").Value) & Chr(34)
                sLinea = sLinea & " PACOI=" & Chr(34) & ANSI_To_UTF8(Trim(rC.Fields("PaisINT").Value)) & Chr(34)
                sLinea = sLinea & ">"

                ' Each competition is an opening and a closing tag on two lines, two tabs deep,
                ' with no child nodes.
                streamWriter.WriteLine(vbTab & vbTab & sLinea)

                sLinea = "</Competicion>"
                streamWriter.WriteLine(vbTab & vbTab & sLinea)

                rC.MoveNext()

            End While

            ' The inner recordset is closed for each item before the outer one advances.
            rC.Close()
            rC = Nothing

            r.MoveNext()

        End While

        r.Close()
        r = Nothing

    End Sub

    '--------------------------------------------------------------------------------------------
    ' FUNCION     : GetDeporteTemporadaDeLista
    ' FECHA       : 02-03-2018
    '--------------------------------------------------------------------------------------------
    Function GetDeporteTemporadaDeLista(ByVal idLista As Integer, ByRef idTemporada As Integer)

        Dim sSQL As String
        Dim r As ADODB.Recordset
        Dim rC As ADODB.Recordset

        ' Both outputs default to -1. They keep that value when the list has no items or its first
        ' item has no Competiciones row. The return value is untyped and is converted to Short by
        ' the caller.
        GetDeporteTemporadaDeLista = -1
        idTemporada = -1

        sSQL = "SELECT * FROM Listas_Items" _
            & " WHERE idLista = " & Trim(idLista) _
            & " ORDER BY idItem"

        r = New ADODB.Recordset

        r.Open(sSQL, bdMySQL)

        ' Only the first item (lowest idItem) is read, so other items in the list never affect the
        ' sport or season.
        If Not r.EOF Then
            sSQL = "SELECT * FROM Competiciones" _
                & " WHERE idCompe = " & Trim(r.Fields.Item("idItem").Value)

            rC = New ADODB.Recordset

            rC.Open(sSQL, bdMySQL)

            If Not rC.EOF Then
                GetDeporteTemporadaDeLista = rC.Fields("idDeporte").Value
                idTemporada = rC.Fields("Temporada").Value
            End If

            rC.Close()
            rC = Nothing

        End If

        r.Close()
        r = Nothing

    End Function

End Module
