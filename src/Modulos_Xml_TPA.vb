''' <summary>
''' Builds an XML file of reference data for the current competition number and publishes it.
''' TPA_Preparar only delegates to TPA_Generar. TPA_Generar opens the shared streamWriter on a UTF-8
''' file in the storage folder and writes a &lt;DG&gt; header. It then writes the &lt;Paises&gt;,
''' &lt;Teles&gt;, &lt;CatAgencia&gt; and &lt;TimeZones&gt; sections from MySQL queries and closes
''' &lt;MIRARIX&gt;; Sacar_Televisones writes the &lt;Teles&gt; part. The closed file is checked for
''' its expected nodes and then copied to the online directory. The function returns 0 on success or
''' a negative code, and sMensaje carries the error text back through ByRef.
''' </summary>
Module Modulos_Xml_TPA

    Public Function TPA_Preparar(ByRef sMensaje As String) As Short

        ' Passes sMensaje on by reference so the caller receives any error text set by
        ' TPA_Generar.
        TPA_Preparar = TPA_Generar(sMensaje)
    End Function

    Public Function TPA_Generar(ByRef sMensaje As String) As Short

        Dim rsTmp As ADODB.Recordset
        Dim Directorio_Almacen As String

        ' Starts at 0, so a path that ends without setting an error code reports success.
        TPA_Generar = 0

        ' iCom is padded with zeros to five digits, so iCom 42 gives a name ending in _00042.Xml.
        ' The header attributes FN and FG repeat this same name.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"

        ' Each competition number has its own subfolder; iCom 42 adds 00042\ to
        ' Directorio_Almacen. Unidad_Almacen is put in front wherever the full path is used.
        Directorio_Almacen = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' The writer is created before the Try, so a failure to create the file, such as a missing
        ' 00042 folder, reaches the caller as an exception and does not return -3000. Passing
        ' False overwrites any earlier file with the same number.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, False, System.Text.Encoding.UTF8)

        Try

            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<MIRARIX>")

            sLinea = "<DG ID=""1"" "
            sLinea = sLinea & "DES=""" & ANSI_To_UTF8("Listado de paises, siglas Mirarix, siglas ISO 3166 y código númerico MiraRix") & """"
            sLinea = sLinea & " FN=""" & Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"""
            sLinea = sLinea & " FG=""" & Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"""
            ' TS is a 14-digit stamp: a four-digit year, then month, day, hour, minute and second,
            ' each padded to two digits.
            sLinea = sLinea & " TS=""" & String.Format("{0:0000}", Year(Today))
            sLinea = sLinea & String.Format("{0:00}", Month(Today))
            sLinea = sLinea & String.Format("{0:00}", Day(Today))
            sLinea = sLinea & String.Format("{0:00}", Hour(TimeOfDay))
            sLinea = sLinea & String.Format("{0:00}", Minute(TimeOfDay))
            sLinea = sLinea & String.Format("{0:00}", Second(TimeOfDay)) & """"
            sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
            sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
            sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
            sLinea = sLinea & "></DG>"
            streamWriter.WriteLine(Chr(9) & sLinea)

            'PAISES

            sql = " SELECT idPais"
            sql = sql & ", Pais"
            ' IFNULL turns missing values into empty strings so that Trim and UCase below get text
            ' for these columns.
            sql = sql & ", IFNULL(nbPais,'') as nbPais"
            sql = sql & ", IFNULL(PaisINT,'') as PaisINT"
            sql = sql & ", nbPaisINT"
            sql = sql & ", idPaisISO"
            sql = sql & ", AlfaISO3"
            sql = sql & ", IFNULL(nbPaisPOR,'') as nbPaisPOR"
            sql = sql & " FROM Paises"
            sql = sql & " ORDER BY nbPais"

            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdMySQL)

            streamWriter.WriteLine(Chr(9) & "<Paises>")
            Do While rsTmp.EOF = False

                sLinea = "<PAIS IDGS=""" & Trim(rsTmp.Fields("idPais").Value) & """ "
                ' NB and NBGS both come from nbPais. NB is the upper-case form and NBGS keeps the
                ' stored case.
                sLinea = sLinea & "NB=""" & ANSI_To_UTF8(Trim(UCase(rsTmp.Fields("nbPais").Value))) & """ "
                sLinea = sLinea & "NBGS=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbPais").Value)) & """ "
                sLinea = sLinea & "NBCOI=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbPaisINT").Value)) & """ "
                sLinea = sLinea & "SIGLASGS=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Pais").Value)) & """ "
                sLinea = sLinea & "SIGLASCOI=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisINT").Value)) & """ "
                sLinea = sLinea & "IDISO3166=""" & Trim(rsTmp.Fields("IdpaisISO").Value) & """ "
                sLinea = sLinea & "SISO3166=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("AlfaISO3").Value)) & """ "
                sLinea = sLinea & "NBPOR=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbPaisPOR").Value)) & """ "
                sLinea = sLinea & "></PAIS>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                rsTmp.MoveNext()

            Loop

            streamWriter.WriteLine(Chr(9) & "</Paises>")

            ' The recordset is closed and released before rsTmp is reused. The catch block closes
            ' whatever rsTmp still points to.
            rsTmp.Close()
            rsTmp = Nothing

            'TELEVISIONES(FUTURO DEPRECATED)

            Sacar_Televisones()

            'CONCEPTOS

            sql = "SELECT idConcepto"
            ' The line above rebuilds sql from scratch after Sacar_Televisones overwrote it. Only
            ' concepts with idTipo 12 become <CAT> entries, in id order.
            sql = sql & ", nbConcepto"
            sql = sql & ", abrConcepto"
            sql = sql & " FROM Conceptos "
            sql = sql & " WHERE idTipo = 12"
            sql = sql & " ORDER BY idConcepto"

            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdMySQL)

            streamWriter.WriteLine(Chr(9) & "<CatAgencia>")

            Do While rsTmp.EOF = False

                sLinea = "<CAT ID=""" & Trim(rsTmp.Fields("IdConcepto").Value) & """"
                sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbConcepto").Value)) & """"
                sLinea = sLinea & " NC=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("abrConcepto").Value)) & """"
                sLinea = sLinea & "></CAT>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                rsTmp.MoveNext()

            Loop

            streamWriter.WriteLine(Chr(9) & "</CatAgencia>")

            rsTmp.Close()
            rsTmp = Nothing

            'TimeZones

            sql = "SELECT idZona"
            sql = sql & ", Pais_Zona"
            sql = sql & ", idPaisISO"
            sql = sql & ", LatLong"
            sql = sql & " FROM TimeZones "
            sql = sql & " ORDER BY idZona"

            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdMySQL)

            sLinea = "<TimeZones>"
            streamWriter.WriteLine(Chr(9) & sLinea)

            Do While rsTmp.EOF = False

                sLinea = "<TZ IDTZ=""" & Trim(rsTmp.Fields("idZona").Value) & """"
                sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("Pais_Zona").Value)) & """"
                sLinea = sLinea & " IDISO3166=""" & Trim(rsTmp.Fields("idPaisISO").Value) & """"
                ' Only the zone name goes through ANSI_To_UTF8. IDTZ, IDISO3166 and LL are written
                ' as stored, after Trim.
                sLinea = sLinea & " LL=""" & Trim(rsTmp.Fields("LatLong").Value) & """"
                sLinea = sLinea & "></TZ>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                rsTmp.MoveNext()

            Loop

            sLinea = "</TimeZones>"
            streamWriter.WriteLine(Chr(9) & sLinea)

            rsTmp.Close()
            rsTmp = Nothing

            'FINAL

            streamWriter.WriteLine("</MIRARIX>")

            ' The writer is flushed and closed so that Comprobar_Nodos_Xml reads the finished file
            ' from disk. Setting it to Nothing stops the catch block from closing it again.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            ' The list includes <Teles and <TELE because Sacar_Televisones writes that section
            ' into this same file. A non-empty result counts as failure and returns -9999 without
            ' copying the file online.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, "<MIRARIX>,<DG,<Paises,<PAIS,<Teles,<TELE,<CatAgencia,<CAT,<TimeZones,<TZ")
            If sMensaje <> "" Then
                TPA_Generar = -9999
                Exit Function
            End If

            '//////////////////////////////////////////////////////////////
            '// Copiar XML a Web
            '//////////////////////////////////////////////////////////////
            Try

                ' Only a file that passed the node check reaches the online directory, under the
                ' same file name. If the copy fails, the stored file stays and the function
                ' returns -2003 with both paths in sMensaje.
                FileCopy(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)

            Catch ex As Exception

                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                TPA_Generar = -2003
                Exit Function

            End Try

        Catch ex As Exception
            ' Any other error lands here, including one raised inside Sacar_Televisones. The
            ' writer is closed to release the partial file, and sMensaje gets the full exception
            ' text with code -3000.
            If Not streamWriter Is Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            If Not rsTmp Is Nothing Then rsTmp.Close()
            TPA_Generar = -3000
            sMensaje = ex.ToString
        End Try

    End Function

End Module
