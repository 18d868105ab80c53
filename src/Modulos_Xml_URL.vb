''' <summary>
''' Writes the URL feed: one UTF-8 XML file whose MIRARIX root holds a single DG element, built from
''' the shared Datos_Param and Datos_Compe values. The file is saved in the competition's store
''' folder, checked for its MIRARIX and DG nodes, then copied to the on-line folder. The return
''' value tells where it stopped: 0 on success, -9999 when the node check returns a message, -2003
''' when the copy fails, and -3000 for any other exception. In each failure case sMensaje holds the
''' text.
''' </summary>
Module Modulos_Xml_URL

    ''' <summary>
    ''' Writes U01_COM.Xml with the DG header and the URL and ITEM parameters, checks its nodes and
    ''' copies it to the on-line folder, as TTV_Generar does.
    ''' </summary>
    Public Function URL_Preparar(ByRef sMensaje As String) As Short

        Dim Directorio_Almacen As String

        URL_Preparar = 0

        ' Built from TipoXml and iCom padded to five digits: TipoXml URL and iCom 7 give
        ' URL_00007.Xml.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"

        ' The per-competition subfolder must already exist, because StreamWriter does not create
        ' folders; a missing one ends in the outer Catch with -3000.
        Directorio_Almacen = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        Try
            streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, False, System.Text.Encoding.UTF8)

            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<MIRARIX>")

            sLinea = "<DG ID=""" & Trim(Datos_Param.iCom) & """"
            sLinea = sLinea & " FN=""" & sFichero_XML & """"
            sLinea = sLinea & " TS=""" & Format(Now, "yyyyMMddHHmmss") & """"
            sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
            sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
            sLinea = sLinea & " URL=""" & Trim(Datos_Param.iURL) & """"
            sLinea = sLinea & " ITEM=""" & Trim(Datos_Param.iITEM) & """"
            sLinea = sLinea & "></DG>"
            streamWriter.WriteLine(Chr(9) & sLinea)

            streamWriter.WriteLine("</MIRARIX>")
            streamWriter.Close()
            streamWriter = Nothing

            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, "<MIRARIX>,<DG")
            If sMensaje <> "" Then
                URL_Preparar = -9999
                Exit Function
            End If

            Try
                FileCopy(Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & Directorio_Almacen & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                URL_Preparar = -2003
            End Try

        Catch ex As Exception
            URL_Preparar = -3000
            sMensaje = ex.ToString
        End Try

    End Function

End Module
