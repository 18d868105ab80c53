''' <summary>
''' Builds an XML file listing television entries for the current competition number and publishes
''' it, following the same steps as TPA_Generar. TTV_Generar opens the shared streamWriter and
''' writes the &lt;DG&gt; header. Sacar_Televisones then adds the &lt;Teles&gt; section, and
''' TTV_Generar closes &lt;MIRARIX&gt;, checks the nodes and copies the file online. TPA_Generar
''' also calls Sacar_Televisones, so it writes into whichever file the shared writer has open. The
''' caller must open that writer first and close it afterwards.
''' </summary>
Module Modulos_Xml_TTV

    Public Function TTV_Preparar(ByRef sMensaje As String) As Short

        ' Returns the code from TTV_Generar unchanged, and sMensaje passes through by reference.
        TTV_Preparar = TTV_Generar(sMensaje)
    End Function

    Public Function TTV_Generar(ByRef sMensaje As String) As Short

        Dim Directorio_Almacen As String

        TTV_Generar = 0

        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"

        Directorio_Almacen = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' As in TPA_Generar, the writer is created outside the Try, so a failure to open the file
        ' reaches the caller directly. False overwrites an earlier file with the same name.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, False, System.Text.Encoding.UTF8)

        Try

            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<MIRARIX>")

            sLinea = "<DG ID=""1"" "
            sLinea = sLinea & "DES=""" & ANSI_To_UTF8("Listado de TV's que aparecen en los calendariso de las competiciones") & """"
            sLinea = sLinea & " FN=""" & Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"""
            sLinea = sLinea & " FG=""" & Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"""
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

            ' Sacar_Televisones opens and closes its own recordset, so no rsTmp is needed here. An
            ' error inside it propagates to the catch below and returns -3000.
            Sacar_Televisones()

            streamWriter.WriteLine("</MIRARIX>")

            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            ' Only the header and the television nodes are required in this file. A non-empty
            ' result returns -9999 and skips the online copy.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, "<MIRARIX>,<DG,<Teles,<TELE")
            If sMensaje <> "" Then
                TTV_Generar = -9999
                Exit Function
            End If

            '//////////////////////////////////////////////////////////////
            '// Copiar XML a Web
            '//////////////////////////////////////////////////////////////
            Try

                ' The copy runs only after the node check passes. On failure both paths go into
                ' sMensaje with code -2003, and the stored file stays in place.
                FileCopy(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)

            Catch ex As Exception

                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                TTV_Generar = -2003
                Exit Function

            End Try

        Catch ex As Exception
            ' The partial file is released by closing the writer. sMensaje then gets the whole
            ' exception text.
            If Not streamWriter Is Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            TTV_Generar = -3000
            sMensaje = ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' This writes the &lt;Teles&gt; section into the shared streamWriter. That writer must already
    ''' be open and inside &lt;MIRARIX&gt;. The method also overwrites the shared sql and sLinea.
    ''' </summary>
    Public Sub Sacar_Televisones()

        'TELEVISIONES

        sql = "SELECT idTV"
        sql = sql & ", nbTV"
        sql = sql & ", abrTV"
        sql = sql & ", idTipo"
        sql = sql & ", idsTelevisiones"
        sql = sql & " FROM Televisiones "
        ' Only televisions with idClase 1 are exported, in idTV order.
        sql = sql & " WHERE idClase = 1"
        sql = sql & " ORDER BY idTV"

        Dim rsTmp As New ADODB.Recordset

        ' Open runs before the Try, so if the query fails the Finally never calls Close on an
        ' unopened recordset and the exception goes to the caller.
        rsTmp.Open(sql, bdMySQL)
        Try

        sLinea = "<Teles>"
        streamWriter.WriteLine(Chr(9) & sLinea)

        Do While rsTmp.EOF = False

            'CASO GENERAL
            sLinea = "<TELE ID=""" & Trim(rsTmp.Fields("idTV").Value) & """"
            sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbTV").Value)) & """"
            sLinea = sLinea & " NC=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("abrTV").Value)) & """"
            ' idTipo chooses the CTVS form. 1 writes an empty CTVS, 2 writes idsTelevisiones
            ' without its first and last character, and any other value leaves the attribute out.
            Select Case rsTmp.Fields("idTipo").Value
                Case 1 'GENERAL
                    sLinea = sLinea & " CTVS="""""
                Case 2 'PJ - Programas de Juego
                    ' Mid from position 2 with length Len-2 drops one character at each end, so
                    ' ABCDEFG becomes BCDEF. A value shorter than two characters gives a negative
                    ' length, which Mid rejects with an exception that reaches the caller's catch.
                    sLinea = sLinea & " CTVS=""" & Mid(rsTmp.Fields("idsTelevisiones").Value, 2, Len(rsTmp.Fields("idsTelevisiones").Value) - 2) & """"
            End Select

            sLinea = sLinea & "></TELE>"
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

            rsTmp.MoveNext()

        Loop

        sLinea = "</Teles>"
        streamWriter.WriteLine(Chr(9) & sLinea)
        Finally
            ' Finally closes the recordset even when a write fails. The exception still carries on
            ' to the calling function.
            rsTmp.Close()
        End Try
        rsTmp = Nothing


    End Sub

End Module
