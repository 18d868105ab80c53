' Builds calendar XML files of the CNF, CNC, CND and CDV kinds for a competition from MySQL tables
' read through ADODB recordsets. Each file is written to a storage folder, checked for balanced
' tags, and copied to an online folder; after a successful run the competition's matches are
' marked as sent. CNC_Preparar picks the competition ids and the file kinds, and calls CNC_Generar
' once per file. CNC_Generar fills the round data with CNC_Buscar_Fase_Jornada, then opens the
' shared streamWriter, writes the DG header and hands the body to the league/knockout writer or
' the Davis writer. Those writers walk the rows from CNC_Query_Calendario, nest them as Fase, Jor
' and Par elements, and take each match's attributes from CNC_Generar_Seccion_Partido. The
' module-level state they share (streamWriter, sql, sLinea, rsMySQL, sFichero_CNF, Datos_Compe,
' Datos_Jornada, Datos_JOR) must be set in that order, because each step reads what the step
' before it left there.
Imports System.IO

Module Modulos_Xml_CNC

  ''' <summary>
  ''' Returns 0 on success, -2001 for an XML kind it does not know, or the first nonzero code from
  ''' CNC_Generar, and sMensaje carries the matching text. For each competition id in the range it
  ''' loads the competition, makes its storage folder, loads the team array and generates the files.
  ''' Only after all of that succeeds does it flag the competition's matches as sent.
  ''' </summary>
  Function CNC_Preparar(ByRef sMensaje As String) As Short
     Dim iCom1 As Integer
     Dim iComN As Integer
     Dim iCom As Integer
     Dim iError As Short
     Dim sDirectorio As String
     CNC_Preparar = 0
     ' ***** Comprobar si los datos de la competicion son correctos
     Select Case Datos_Compe.idDeporte
        Case 10 ' **** La CNC de las pruebas de Motos es diferente ****'
           iCom1 = Sacar_IDS_Competiciones_Motos(Datos_Param.iCom)
           ' Three consecutive competitions are processed: from iCom1 = 500 the loop covers 500,
           ' 501 and 502. If the lookup returned 0, only the requested competition is processed.
           iComN = iCom1 + 2
           ' T_COMPE_MOTOS is filled before CNC_Rellenar_Array_GANADOR_MOTOS is called. When the
           ' lookup returned 0, slots 2 and 3 are reset to 0, so only the requested id remains in
           ' the table.
           T_COMPE_MOTOS(1) = iCom1
           T_COMPE_MOTOS(2) = iCom1 + 1
           T_COMPE_MOTOS(3) = iCom1 + 2
           If iCom1 = 0 Then
              iCom1 = Datos_Param.iCom : iComN = iCom1
              T_COMPE_MOTOS(1) = iCom1 : T_COMPE_MOTOS(2) = 0 : T_COMPE_MOTOS(3) = 0
           End If
           CNC_Rellenar_Array_GANADOR_MOTOS()
        Case Else
           iCom1 = Datos_Param.iCom
           iComN = Datos_Param.iCom
     End Select


     ' Processing stops at the first competition whose generation fails (Exit For). Competitions
     ' handled before it keep their files and their sent flags.
     For iCom = iCom1 To iComN
        ' ********************************************
        '         Sacar los datos de la competiciones
        '********************************************
        Sacar_Datos_Competicion(iCom)

        ' The folder is the storage root plus the id padded to five digits, so id 42 gives
        ' "00042\". CNC_Generar rebuilds this same relative path from Datos_DLL on its own, so
        ' both places must build it the same way.
        sDirectorio = Crear_Directorios(Datos_DLL.Unidad_Almacen, Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Compe.idCompe) & "\")

        Cargar_Array_Datos_Equipo(iCom)

        ' In the CAL branches each later file is generated only while iError is still 0, so the
        ' code of the first failure is the one returned.
        Select Case Datos_DLL.TipoXml
           Case "CND"
              iError = CNC_Generar("CND", sMensaje, "")

           Case "CNF"
              iError = CNC_Generar("CNF", sMensaje, "")

           Case "CNC"
              iError = CNC_Generar("CNC", sMensaje, "")

           Case "CDV"
              iError = CNC_Generar("CDV", sMensaje, "")

           Case "CAL"
              Select Case Datos_Compe.idDeporte
                 ' In this sport group, type 11 produces CNF, CNC, CND and CDV. Every other type
                 ' produces CNF, CNC and CND.
                 Case 112, 12, 212
                    Select Case Datos_Compe.idTipoCompe
                       Case 11 ' Copa 
                          iError = CNC_Generar("CNF", sMensaje, "")
                          If iError = 0 Then iError = CNC_Generar("CNC", sMensaje, "")
                          If iError = 0 Then iError = CNC_Generar("CND", sMensaje, "")
                          If iError = 0 Then iError = CNC_Generar("CDV", sMensaje, "")

                       Case Else
                          iError = CNC_Generar("CNF", sMensaje, "")
                          If iError = 0 Then iError = CNC_Generar("CNC", sMensaje, "")
                          If iError = 0 Then iError = CNC_Generar("CND", sMensaje, "")
                    End Select

                 Case Else
                    Select Case Datos_Compe.idTipoCompe
                       Case 11 ' Copa Davis
                          iError = CNC_Generar("CNF", sMensaje, "")
                          If iError = 0 Then iError = CNC_Generar("CNC", sMensaje, "")
                          If iError = 0 Then iError = CNC_Generar("CDV", sMensaje, "")

                       ' For these types the data is queried and written once, as CNC. Passing
                       ' "CNF" makes CNC_Generar also save a copy named CNF, with its FN and FG
                       ' rewritten, and publish that copy too.
                       Case 1, 4, 5, 7 ' Liga Regular ó Ligilla Final ó Ligilla Ascenso / Descenso
                          iError = CNC_Generar("CNC", sMensaje, "CNF") ' Generamos el CNC y lo copiamos al CNF

                       Case Else ' Eliminatorias, Play-Off, Play-OffTV, Copa, LigaRegular+Eliminatorias
                          iError = CNC_Generar("CNF", sMensaje, "")
                          If iError = 0 Then iError = CNC_Generar("CNC", sMensaje, "")
                    End Select
              End Select

           Case Else
              ' An unknown kind returns -2001 at once. Competitions earlier in the range may
              ' already have been generated and flagged.
              sMensaje = "No está contemplado sacar un Calendario con las siglas " & UCase(Datos_DLL.TipoXml)
              CNC_Preparar = -2001
              Exit Function
        End Select

        If iError <> 0 Then
           CNC_Preparar = iError : Exit For
        Else
           ' 20140627 tengo en CN y en CNC CORL y CORV mp en CC la defino al compensar

           Select Case Datos_Compe.idDeporte
              Case 12, 112, 212 ' *** Tenis

              Case 19, 119, 219, 72, 172, 272

              Case Else
           End Select

           ' ****** Actualizar los partidos a enviados ******'
           ' Modificamos la tabla de partidos enviados
           sql = "SET Enviado = 1 WHERE idLoc >= 0 AND idVis >= 0"
           sql = sql & " AND idCompe = " & Datos_Compe.idCompe.ToString
           bdMySQL.Execute("UPDATE Calendario " & sql)
           If Datos_Compe.idTipoCompe = 11 Then bdMySQL.Execute("UPDATE CalendarioDavis " & sql)
        End If    ' if generar XML
     Next
  End Function

  ''' <summary>
  ''' Returns 0, -8888 if writing throws, -9999 if the tag counts do not match, -2003 if a copy to
  ''' the online folder fails, -2004 if the local copy fails, or the code from
  ''' CNC_Cambiar_Atributos_FN_FG. The file name is the kind, an underscore, the five-digit id and
  ''' ".Xml"; for example CNC with id 42 gives CNC_00042.Xml. When sCopiarFic is not empty, the file
  ''' is also saved and published under that prefix.
  ''' </summary>
  Function CNC_Generar(ByVal sTipoXml As String, ByRef sMensaje As String, ByVal sCopiarFic As String) As Short
     Dim iError As Short
     Dim iFinGenerarXML As Integer = 0
     Dim iFinCopiaXML As Integer = 0
     Dim sDirectorio As String
     Dim sFecha As String
     Dim sHora As String
     CNC_Generar = 0
     iFinGenerarXML = 0
     iFinCopiaXML = 0

     ' CNC_Buscar_Fase_Jornada must run before the header is written, because the DG section reads
     ' Datos_Jornada. sFichero_CNF must be set before the header too, because DG writes it into FN
     ' and FG.
     iFinGenerarXML = My.Computer.Clock.TickCount
     '20130117 ************************
     CNC_Buscar_Fase_Jornada(Datos_Compe.idCompe)
     '20130117 ************************
     sFichero_CNF = sTipoXml & "_" & String.Format("{0:00000}", Datos_Compe.idCompe) & ".Xml"

     ' The file is opened in overwrite mode as UTF-8 into the shared streamWriter that every
     ' section writer uses. The opening is outside the Try, so a failure here (for example a
     ' folder that does not exist) throws to the caller instead of returning a code.
     sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Compe.idCompe) & "\"
     streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF, False, System.Text.Encoding.UTF8)

     Try
        ' ************ Escribimos los datos de la competicion ************
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        ' The root element is opened here and closed after the body, so the section writers only
        ' ever write its children.
        streamWriter.WriteLine("<Calendario>")
        CNC_Generar_Seccion_Datos_Generales()

        '20181212 Actualiza fecha y hora actualizacion
        sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        ' ************ Escribimos los datos del calendario ************
        Select Case Datos_Compe.idTipoCompe
           ' Types 1, 4, 7 and 8 go to the league writer. Types 2, 6 and 11 go to the Davis writer
           ' for CDV and to the league writer otherwise. Any other type, such as 5, gets a file
           ' holding only the DG header.
           Case 1, 4, 7, 8 ' Liga Regular, Ligilla Final, Ligilla Ascenso / descenso
              sFecha = CNC_Generar_Partidos_Ligas_Eliminatorias(sTipoXml)

           Case 2, 6, 11
              Select Case sTipoXml
                 Case "CDV" ' Es la CNC de partidos de la Copa Davis
                    sFecha = CNC_Generar_Partidos_Copa_Davis(sTipoXml)

                 Case Else       'Copa, Eliminatorias, Play-Off
                    sFecha = CNC_Generar_Partidos_Ligas_Eliminatorias(sTipoXml)
              End Select
        End Select
        streamWriter.WriteLine("</Calendario>")
        streamWriter.Flush()
        ' The writer is closed and released, so the next call starts with a fresh one and the file
        ' is unlocked before it is read back.
        streamWriter.Close()
        streamWriter = Nothing

     Catch ex As Exception
        ' The writer is closed here too, so the partial file is not left locked. It is never
        ' copied online. Close flushes and closes the file even when that flush fails (e.g. disk
        ' full), and such a failure must not stop the -8888.
        Try
           streamWriter.Close()
        Catch ex2 As Exception
        End Try
        streamWriter = Nothing
        sMensaje = "Error: CNC_Generar " & ex.ToString
        CNC_Generar = -8888 : GoTo Salida
     End Try

     sFecha = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
     ' ************ Comprobar si el fichero generado es correcto ************
     sMensaje = CNC_Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF, "<Calendario>,<DG,<Fase,<Jor,<Par,<Ptd", "</Calendario>,</DG,</Fase,</Jor,</Par,</Ptd")
     If sMensaje <> "" Then
        CNC_Generar = -9999
     Else
        ' *** Copiamos el XML en el directorio Online
        Try
           ' The True argument overwrites any earlier file of the same name in the online folder.
           File.Copy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_CNF, True)
        Catch ex As Exception
           sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_CNF
           sMensaje = sMensaje & vbCrLf & "(" & ex.Message.ToString & ")"
           CNC_Generar = -2003 : GoTo Salida
        End Try

        If sCopiarFic = "" Then
           iFinCopiaXML = My.Computer.Clock.TickCount

        Else ' *** Copiar también el xml en nombre del metodo q llamo y ponerle los atributos correspondientes
           ' With sCopiarFic set to "CNF" and id 42, the copy is CNF_00042.Xml, placed in the same
           ' storage folder.
           sFichero_CNC = sCopiarFic & "_" & String.Format("{0:00000}", Datos_Compe.idCompe) & ".Xml"
           Try
              File.Copy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC, True)
           Catch ex As Exception
              sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNF & " en el directorio " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC
              sMensaje = sMensaje & vbCrLf & "(" & ex.Message.ToString & ")"
              CNC_Generar = -2004 : GoTo Salida
           End Try

           ' *** Le cambiamos los atributos FN y FG del node DG del xml  sFichero_CNC
           iError = CNC_Cambiar_Atributos_FN_FG(Datos_DLL.Unidad_Almacen & sDirectorio, sFichero_CNC, sTipoXml, sCopiarFic, sMensaje)
           ' Inside the copy, FN has every occurrence of the original kind replaced by the new
           ' one, so CNC_00042.Xml becomes CNF_00042.Xml, and FG is set to the same value. The
           ' copy is published only if that rewrite succeeded.
           If iError <> 0 Then
              CNC_Generar = iError
           Else
              ' *** Copiamos el XML en el directorio Online
              Try
                 File.Copy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_CNC, True)
              Catch ex As Exception
                 sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_CNC & " en el directorio " & Datos_DLL.Unidad_OnLine & sFichero_CNC
                 sMensaje = sMensaje & vbCrLf & "(" & ex.Message.ToString & ")"
                 CNC_Generar = -2003 : GoTo Salida
              End Try
              iFinCopiaXML = My.Computer.Clock.TickCount
           End If
        End If
     End If
Salida:
  End Function

  ''' <summary>
  ''' Writes the single DG header element through the shared sLinea and streamWriter. It uses
  ''' Datos_Compe, the Datos_Jornada values left by CNC_Buscar_Fase_Jornada, and the current
  ''' sFichero_CNF.
  ''' </summary>
  Sub CNC_Generar_Seccion_Datos_Generales()
     '*******************************
     '    CABECERA: Datos Generales
     '*******************************
     sLinea = "<DG ID=""" & Trim(Datos_Compe.idCompe) & """"
     sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
     sLinea = sLinea & " TIP=""" & Trim(Datos_Compe.idTipoCompe) & """"
     sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"

     ' When no phase has been played yet, the next phase is written instead; for example, iFas 0
     ' and iFasProx 3 give Fase="03".
     If Datos_Jornada.iFas = 0 Then
        sLinea = sLinea & " Fase=""" & String.Format("{0:00}", Datos_Jornada.iFasProx) & """"
     Else
        sLinea = sLinea & " Fase=""" & String.Format("{0:00}", Datos_Jornada.iFas) & """"
     End If

     ' ULT is the last round played, unless none has been played and a next round is known; for
     ' example, iJor 0 and iJorProx 1 give "01", while both at 0 give "00".
     If Datos_Jornada.iJor = 0 And Datos_Jornada.iJorProx <> 0 Then
        sLinea = sLinea & " ULT=""" & String.Format("{0:00}", Datos_Jornada.iJorProx) & """"
     Else
        sLinea = sLinea & " ULT=""" & String.Format("{0:00}", Datos_Jornada.iJor) & """"
     End If

     ' DSIG, JSIG and FSIG carry the next date, round and phase found by CNC_Buscar_Fase_Jornada.
     ' The date is empty when no next round was found.
     sLinea = sLinea & " DSIG=""" & Trim(Datos_Jornada.sFecProx) & """"
     sLinea = sLinea & " JSIG=""" & Format(Datos_Jornada.iJorProx, "00") & """"
     sLinea = sLinea & " FSIG=""" & Format(Datos_Jornada.iFasProx, "00") & """"

     Select Case Datos_Compe.idDeporte
        Case 9, 109 ' **** Piragüismo ****
           sLinea = sLinea & Get_Atributos_PETA_PGRAL()

        Case 12, 112, 212   ' *** Tenis
           sLinea = sLinea & " FDTO=""" & Trim(Datos_Jornada.iFasDto) & """"
     End Select

     '20190801 GET_Atributos_NFAS_NJOR_NGRU, FN,FG son obligatorios
     sLinea = sLinea & " FN=""" & Trim(sFichero_CNF) & """" & " FG=""" & Trim(sFichero_CNF) & """"
     ' FN and FG both name the generated file. CNC_Cambiar_Atributos_FN_FG relies on finding them
     ' here when it retargets a copy.
     sLinea = sLinea & Get_Atributos_NFAS_NJOR_NGRU()

     sLinea = sLinea & " TEQU=""" & Trim(Datos_Compe.idTipoEquipo) & """"
     sLinea = sLinea & " DIV=""" & Trim(Datos_Compe.Division) & """"
     ' TS is the local time as 14 digits: four for the year, then two each for month, day, hour,
     ' minute and second.
     sLinea = sLinea & " TS=""" & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & _
                                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & _
                                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & _
                                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & _
                                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
                                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & """"
     sLinea = sLinea & " WIDSEASON=""" & Trim(Datos_Compe.idSeasonOpta) & """"
     ' WIDCOMP takes the Opta id when it is above 0, otherwise the SDAPI id when it is not empty,
     ' and otherwise "-1".
     If Datos_Compe.idCompeOpta > 0 Then
        sLinea = sLinea & " WIDCOMP=""" & Trim(Datos_Compe.idCompeOpta) & """"
     Else
        If Datos_Compe.idCompeSDAPI <> "" Then
           sLinea = sLinea & " WIDCOMP=""" & Trim(Datos_Compe.idCompeSDAPI) & """"
        Else
           sLinea = sLinea & " WIDCOMP=""-1"""
        End If
     End If
     sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
     sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
     sLinea = sLinea & "></DG>"
     ' DG is written as an explicit open/close pair, which the tag check counts as one "<DG" and
     ' one "</DG".
     streamWriter.WriteLine(vbTab & sLinea)
  End Sub

  ''' <summary>
  ''' For the match row in rsTmp, writes one Prb element per CalendarioPruebas row with the same
  ''' idCal, in Orden order. Rows whose absolute idPruebaUnico is 100 or more are skipped. The
  ''' caller writes these between the Par opening and its closing tag.
  ''' </summary>
  Sub CNC_Generar_Seccion_Pruebas(ByVal rsTmp As ADODB.Recordset)
     Dim iPruebaUnico As Short
     Dim rdoPruebas As ADODB.Recordset
     Dim sLineaLocal As String = ""

     sql = "SELECT * FROM CalendarioPruebas"
     sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
     sql = sql & "   AND idCal   = " & rsTmp.Fields("idCal").Value.ToString

     ' 20150804 NO COGER PRUEBAS NEUTRALIZADAS
     sql = sql & "   AND ABS(idPruebaUnico) < 100"

     sql = sql & " ORDER BY Orden"

     rdoPruebas = New ADODB.Recordset
     rdoPruebas.Open(sql, bdMySQL)
     While Not rdoPruebas.EOF
        ' The stored value is negated to give the column index into the T_COMPE_MOTOS_* tables, so
        ' a stored -2 gives 2.
        iPruebaUnico = (-1) * rdoPruebas.Fields("idPruebaUnico").Value
        Select Case Datos_Compe.idDeporte
           ' For sports 11, 10 and 111 the ID is the absolute idPruebaUnico; every other sport
           ' uses idPrueba.
           Case 11, 10, 111 ' ** Motos, Powerboat 
              sLineaLocal = "<Prb ID=""" & Trim(Math.Abs(rdoPruebas.Fields("idPruebaUnico").Value)) & """"
           Case Else
              sLineaLocal = "<Prb ID=""" & Trim(rdoPruebas.Fields("idPrueba").Value) & """"
        End Select


        sLineaLocal = sLineaLocal & " PDES=""" & ANSI_To_UTF8(Trim(rdoPruebas.Fields("nbPrueba").Value)) & """"
        If Trim(rdoPruebas.Fields("Fecha").Value) <> "" Then
           ' Fecha holds year, month and day in positions 1-4, 5-6 and 7-8, and Mid reorders them
           ' as day-month-year joined by dashes.
           sLineaLocal = sLineaLocal & " PFEC=""" & Mid(rdoPruebas.Fields("Fecha").Value, 7, 2) & "-" & Mid(rdoPruebas.Fields("Fecha").Value, 5, 2) & "-" & Mid(rdoPruebas.Fields("Fecha").Value, 1, 4) & """"
        Else
           sLineaLocal = sLineaLocal & " PFEC="""""
        End If
        sLineaLocal = sLineaLocal & " PHOR=""" & Trim(rdoPruebas.Fields("Hora").Value) & """"
        sLineaLocal = sLineaLocal & " PCES=""" & Trim(rdoPruebas.Fields("idEstado").Value) & """"
        sLineaLocal = sLineaLocal & " ORDEN=""" & Trim(rdoPruebas.Fields("Orden").Value) & """"


        If Not IsDBNull(rdoPruebas.Fields("FechaUTC").Value) Then
           sLineaLocal = sLineaLocal & " TUTC=""" & ANSI_To_UTF8(Trim(rdoPruebas.Fields("FechaUTC").Value)) & """"
        Else
           sLineaLocal = sLineaLocal & " TUTC="""""
        End If

        If Not IsDBNull(rdoPruebas.Fields("DesUTC").Value) Then
           sLineaLocal = sLineaLocal & " DTL=""" & ANSI_To_UTF8(Trim(rdoPruebas.Fields("DesUTC").Value)) & """"
        Else
           sLineaLocal = sLineaLocal & " DTL="""""
        End If

        Select Case Datos_Compe.idDeporte
           Case 10         ' ** MOTOS
              ' Only sport 10 adds TFEC, THOR and TTUTC, read from tables indexed by the match's
              ' Jornada and the index from iPruebaUnico.
              sLineaLocal = sLineaLocal & " TFEC=""" & Trim(T_COMPE_MOTOS_FECHAS(rsTmp.Fields("Jornada").Value, iPruebaUnico)) & """"
              sLineaLocal = sLineaLocal & " THOR=""" & Trim(T_COMPE_MOTOS_HORARIO(rsTmp.Fields("Jornada").Value, iPruebaUnico)) & """"
              sLineaLocal = sLineaLocal & " TTUTC=""" & Trim(T_COMPE_MOTOS_UTC(rsTmp.Fields("Jornada").Value, iPruebaUnico)) & """"
        End Select
        sLineaLocal = sLineaLocal & "></Prb>"

        ' Four tabs nest the element under its Par, which the caller wrote with three.
        streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLineaLocal)
        rdoPruebas.MoveNext()
     End While
     rdoPruebas.Close()
  End Sub

  ''' <summary>
  ''' Writes the Davis body from CalendarioDavis, with rows already ordered by phase, group and
  ''' round. Three nested loops open a Fase for each phase and group, a Jor for each round, and a
  ''' Par for each tie. For each tie a second query writes its individual matches as Ptd elements.
  ''' It always returns "".
  ''' </summary>
  Function CNC_Generar_Partidos_Copa_Davis(ByVal sTipoXml As String) As String
     Dim iFase As Short
     Dim iJornada As Short
     Dim sGrupo As String
     Dim sGrupoComp As String
     Dim rdoTennis As ADODB.Recordset

     sql = CNC_Query_Calendario(sTipoXml, "CalendarioDavis")

     rsMySQL = New ADODB.Recordset
     rsMySQL.Open(sql, bdMySQL)

     While Not rsMySQL.EOF
        ' ************ Datos Fase ************
        iFase = rsMySQL.Fields("CodFase").Value
        ' SEGUN LAS BASES DE DATOS EL GRUPO "" ES IGUAL QUE GRUPO "Z", POR ESO SI LO ENCUENTRA NO PUEDO MOSTRARLO???
        sGrupo = Trim(rsMySQL.Fields("Grupo").Value)
        ' Groups "" and "Z" are treated as the same group and written as GR=" ".
        Select Case sGrupo
           Case "", "Z"
              sLinea = "<Fase ID=""" & String.Format("{0:00}", rsMySQL.Fields("CodFase").Value) & """ GR= "" "">"
           Case Else
              sLinea = "<Fase ID=""" & String.Format("{0:00}", rsMySQL.Fields("CodFase").Value) & """ GR= """ & Trim(rsMySQL.Fields("Grupo").Value) & """>"
        End Select
        streamWriter.WriteLine(vbTab & sLinea)
        sGrupoComp = sGrupo

        ' sGrupoComp holds the group of the row just reached and is refreshed after each MoveNext,
        ' so this loop ends when the group or phase changes and the Fase is then closed.
        While (sGrupo = Trim(sGrupoComp)) And (iFase = rsMySQL.Fields("CodFase").Value)
           ' ************ Datos Jornada ************
           iJornada = rsMySQL.Fields("Jornada").Value
           sLinea = "<Jor ID=""" & String.Format("{0:00}", iJornada) & """"
           sLinea = sLinea & Get_Atributos_FEC_PAR(iJornada, rsMySQL.Fields("CodFase").Value, sGrupo, "")
           sLinea = sLinea & ">"
           streamWriter.WriteLine(vbTab & vbTab & sLinea)

           ' This loop writes ties until the round, group or phase of the next row differs. The
           ' Jor is then closed and the middle loop opens the next round.
           While (iJornada = rsMySQL.Fields("Jornada").Value) And (Trim(sGrupo) = Trim(sGrupoComp)) And
             (rsMySQL.Fields("CodFase").Value = iFase)
              sLinea = "<Par ID=""" & Trim(rsMySQL.Fields("IdCal").Value) & """"
              ' The match attributes end with an open ">", which lets the Ptd elements nest inside
              ' this Par until "</Par>" below.
              sLinea = sLinea & CNC_Generar_Seccion_Partido(rsMySQL, sTipoXml)
              streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

              ' 07/01/2013 - Buscar los partidos a la bd de tennis
              sql = CNC_Query_Calendario_Partidos_Davis(rsMySQL.Fields("idCal").Value)
              ' Each tie gets its own recordset of matches from Calendario linked by idCalDavis;
              ' rows with idEstado 100 are excluded by that query.
              rdoTennis = New ADODB.Recordset
              rdoTennis.Open(sql, bdMySQL)
              While Not rdoTennis.EOF
                 sLinea = "<Ptd ID=""" & Trim(rdoTennis.Fields("IdCal").Value) & """"
                 sLinea = sLinea & CNC_Generar_Seccion_Partido(rdoTennis, sTipoXml)
                 ' Each Ptd is opened and closed on one line, so it has no children.
                 sLinea = sLinea & "</Ptd>"
                 streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)
                 rdoTennis.MoveNext()
              End While
              rdoTennis.Close()
              sLinea = "</Par>"
              streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
              rsMySQL.MoveNext()

              ' After the last row every level exits through its own EOF check. This closes Jor
              ' and Fase in order and never reads fields at EOF.
              If rsMySQL.EOF Then Exit While
              sGrupoComp = rsMySQL.Fields("Grupo").Value
           End While
           streamWriter.WriteLine(vbTab & vbTab & "</Jor>")

           If rsMySQL.EOF Then Exit While

        End While
        streamWriter.WriteLine(vbTab & "</Fase>")
        If rsMySQL.EOF Then Exit While
     End While
     rsMySQL.Close()

     CNC_Generar_Partidos_Copa_Davis = ""
  End Function

  ''' <summary>
  ''' Writes the body in one pass over the rows, remembering the previous phase, group and round.
  ''' The start values -1 and "-1" make the first row open a Fase. A change of phase or group closes
  ''' the current Jor and Fase, and a change of round closes the Jor. It always returns "".
  ''' </summary>
  Function CNC_Generar_Partidos_Ligas_Eliminatorias(ByVal sTipoXml As String) As String
     Dim sFecha As String = ""

     CNC_Generar_Partidos_Ligas_Eliminatorias = ""

     ' ************ Datos Partido ************
     sql = CNC_Query_Calendario(sTipoXml, "Calendario")

     rsMySQL = New ADODB.Recordset
     rsMySQL.Open(sql, bdMySQL)

     ' With no rows nothing is written, so the closing tags at the end are never emitted without
     ' matching opening tags.
     If rsMySQL.EOF Then
        rsMySQL.Close()
        Exit Function
     End If

     Dim iFase As Short = -1
     Dim iJornada As Short = -1
     Dim sGrupo As String = "-1"

     While Not rsMySQL.EOF
        ' A new Fase starts when either CodFase or the trimmed Grupo differs from the previous
        ' row; rows (3,"A") then (3,"B") give two Fase elements.
        If Not ((iFase = rsMySQL.Fields("CodFase").Value) And
             (Trim(sGrupo) = Trim(rsMySQL.Fields("Grupo").Value))) Then

           If iFase <> -1 Then    ' Si la nueva fase no es la primera del fichero
              streamWriter.WriteLine(vbTab & "</Jor>")
              streamWriter.WriteLine(vbTab & "</Fase>")
           End If

           ' Get_Sacar_Tipo_de_Fase fills Datos_JOR for this phase. Its name and type are read
           ' just below, and its idTipoFas is read again by CNC_Generar_Seccion_Partido for every
           ' match in the phase.
           Get_Sacar_Tipo_de_Fase(rsMySQL.Fields("CodFase").Value)
           ' CNC_Generar only sends the types listed here. League types get a bare Fase ID, while
           ' knockout and Davis types also get the group, the description when there is one, and
           ' TFAS.
           Select Case Datos_Compe.idTipoCompe
              Case 1, 4, 7, 8 ' Liga Regular, Ligilla Final, Ligilla Asc./Desc, Regular+Elimin.
                 sLinea = "<Fase ID=""" & String.Format("{0:00}", rsMySQL.Fields("CodFase").Value) & """>"

              Case 2, 6, 11 'Eliminatorias, Playoff, CopaDAvis
                 Select Case rsMySQL.Fields("Grupo").Value
                    Case "", "Z"
                       sLinea = "<Fase ID=""" & String.Format("{0:00}", rsMySQL.Fields("CodFase").Value) & """ GR= "" """
                    Case Else
                       sLinea = "<Fase ID=""" & String.Format("{0:00}", rsMySQL.Fields("CodFase").Value) & """ GR= """ & Trim(rsMySQL.Fields("Grupo").Value) & """"
                 End Select

                 ' ************ Datos Fase ************
                 If Trim(Datos_JOR.nbFase) <> "" Then sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Datos_JOR.nbFase) & """"
                 sLinea = sLinea & " TFAS=""" & Trim(Datos_JOR.idTipoFas) & """"
                 sLinea = sLinea & ">"

           End Select
           streamWriter.WriteLine(vbTab & sLinea)
           ' Resetting the round forces a Jor to open even when the new phase starts with the same
           ' round number as the last one. The previous Jor was already closed above.
           iJornada = -1 ' Para que se abra la jornada (20080229)
        End If

        ' A change of round opens a new Jor, and first closes the previous one unless it was
        ' already closed on a phase change.
        If iJornada <> rsMySQL.Fields("Jornada").Value Then
           If iJornada <> -1 Then
              streamWriter.WriteLine(vbTab & vbTab & "</Jor>")
           End If

           sLinea = "<Jor ID=""" & String.Format("{0:00}", rsMySQL.Fields("Jornada").Value) & """"
           sLinea = sLinea & Get_Atributos_FEC_PAR(rsMySQL.Fields("Jornada").Value, rsMySQL.Fields("CodFase").Value, rsMySQL.Fields("Grupo").Value, rsMySQL.Fields("Fecha").Value)
           sLinea = sLinea & ">"
           streamWriter.WriteLine(vbTab & vbTab & sLinea)

        End If
        sLinea = "<Par ID=""" & Trim(rsMySQL.Fields("IdCal").Value) & """"
        sLinea = sLinea & CNC_Generar_Seccion_Partido(rsMySQL, sTipoXml)
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

        ' Only type 7 in sports 11, 111 and 10 gets Prb children. CNC_Generar_Seccion_Partido
        ' marks the same matches with PRB="S".
        If Datos_Compe.idTipoCompe = 7 Then
           Select Case Datos_Compe.idDeporte
              Case 11, 111, 10
                 CNC_Generar_Seccion_Pruebas(rsMySQL)
           End Select
        End If

        streamWriter.WriteLine(vbTab & vbTab & vbTab & "</Par>")

        ' The keys are stored after the Par is written and before MoveNext, so the next row is
        ' compared against this one.
        iFase = rsMySQL.Fields("CodFase").Value
        sGrupo = rsMySQL.Fields("Grupo").Value
        iJornada = rsMySQL.Fields("Jornada").Value
        sFecha = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        rsMySQL.MoveNext()
     End While
     rsMySQL.Close()

     streamWriter.WriteLine(vbTab & vbTab & "</Jor>")
     streamWriter.WriteLine(vbTab & "</Fase>")

     CNC_Generar_Partidos_Ligas_Eliminatorias = ""
  End Function

  ''' <summary>
  ''' Builds the attribute text of one match from the current row of rsTmp, starting with a space
  ''' and ending with " &gt;"; the caller puts "&lt;Par ID=..." or "&lt;Ptd ID=..." in front. It
  ''' needs the nbEstadio, nbTV, idsTelevisiones and idArbitro columns added by the calendar
  ''' queries. It also overwrites str_Datos_Equipo_Loc, str_Datos_Equipo_Vis and Datos_Arbitros.
  ''' </summary>
  Function CNC_Generar_Seccion_Partido(ByVal rsTmp As ADODB.Recordset, _
                                                  ByVal sTipoXml As String) As String
     Dim sLineaLocal As String = ""
     Dim iDiaSemana As Short
     Dim sPartidoLoc As String = "0"
     Dim sPartidoVis As String = "0"
     Dim sGolesLoc As String = "0"
     Dim sGolesVis As String = "0"
     Dim sVictorias_PlayOff_Davis As String = ""
     Dim iCont As Short

     Select Case Datos_Compe.idTipoCompe
        Case 7
           Select Case Datos_Compe.idDeporte
              Case 11, 111, 10
                 sLineaLocal = sLineaLocal & " PRB=""S"""
           End Select
     End Select

     ' *** Ponemos los idLoc y los idVis en la tabla auxiliar
     str_Datos_Equipo_Loc = Get_Array_Datos_Equipos(rsTmp.Fields("idLoc").Value)
     ' The looked-up team records supply abrEquipo for CORL and CORV further down, unless a tennis
     ' sport overwrites it.
     str_Datos_Equipo_Vis = Get_Array_Datos_Equipos(rsTmp.Fields("idVis").Value)
     ' *** Fin Ponemos los idLoc y los idVis en la tabla auxiliar

     If rsTmp.Fields("idEquipoLoc").Value > 0 Then
        ' When a second team id is set, the team codes come from idEquipoLoc/idEquipoVis and each
        ' name joins two name columns with " # ". Codes are padded to four digits, so 7 becomes
        ' "0007".
        sLineaLocal = sLineaLocal & " CL=""" & String.Format("{0:0000}", rsTmp.Fields("idEquipoLoc").Value) & """"
        sLineaLocal = sLineaLocal & " CV=""" & String.Format("{0:0000}", rsTmp.Fields("idEquipoVis").Value) & """"
        sLineaLocal = sLineaLocal & " EL=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbLoc").Value)) & " # " & _
           ANSI_To_UTF8(Trim(rsTmp.Fields("nbLoc2").Value)) & """"
        sLineaLocal = sLineaLocal & " EV=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbVis").Value)) & " # " & _
           ANSI_To_UTF8(Trim(rsTmp.Fields("nbVis2").Value)) & """"
     Else
        sLineaLocal = sLineaLocal & " CL=""" & String.Format("{0:0000}", rsTmp.Fields("idLoc").Value) & """"
        sLineaLocal = sLineaLocal & " CV=""" & String.Format("{0:0000}", rsTmp.Fields("idVis").Value) & """"
        sLineaLocal = sLineaLocal & " EL=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbLoc").Value)) & """"
        sLineaLocal = sLineaLocal & " EV=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbVis").Value)) & """"
     End If

     sLineaLocal = sLineaLocal & Get_Atributos_Resultado(rsTmp, sTipoXml)

     ' FEC is converted from year-month-day to day-month-year by Formatear_Fechas, and an empty
     ' date stays empty.
     If Trim(rsTmp.Fields("Fecha").Value) = "" Then
        sLineaLocal = sLineaLocal & " FEC="""""
     Else
        sLineaLocal = sLineaLocal & " FEC=""" & Formatear_Fechas(rsTmp.Fields("Fecha").Value, "AMD", "D-M-A") & """"
     End If

     If IsDBNull(rsTmp.Fields("Hora").Value) Then
        sLineaLocal = sLineaLocal & " HOR="" """
     Else
        sLineaLocal = sLineaLocal & " HOR=""" & Trim(rsTmp.Fields("Hora").Value) & """"
     End If

     sLineaLocal = sLineaLocal & " CES=""" & Trim(rsTmp.Fields("idEstado").Value) & """"

     ' The referee array is recreated with four entries for every match, so names from the
     ' previous match cannot carry over. idArbitro is 0 when the query found no referee with order
     ' 1, and then only entry 0 is set.
     ReDim Datos_Arbitros(3)
     If rsTmp.Fields("idArbitro").Value > 0 Then
        Get_Arbitros_Partido(rsTmp.Fields("idCal").Value)
     Else
        Datos_Arbitros(0).idArbitro = 0
        Datos_Arbitros(0).nbArbitro = ""
     End If
     ' ARB and NAR come from entry 0, and entries 1 to 3 feed ARB1 to ARB3 below.
     sLineaLocal = sLineaLocal & " ARB=""" & ANSI_To_UTF8(Datos_Arbitros(0).nbArbitro) & """"
     sLineaLocal = sLineaLocal & " EST=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEstadio").Value)) & """"
     sLineaLocal = sLineaLocal & " NAR=""" & Trim(Datos_Arbitros(0).idArbitro) & """"
     sLineaLocal = sLineaLocal & " NES=""" & Trim(rsTmp.Fields("idEstadio").Value) & """"
     sLineaLocal = sLineaLocal & Get_Atributos_CON1(rsTmp, sTipoXml)
     '20120817 sacamos los atributos CON2..4 correctamente
     sLineaLocal = sLineaLocal & Get_Atributos_CON2_CONG(rsTmp)
     sLineaLocal = sLineaLocal & Get_Atributos_CON3_CON4(rsTmp)

     ' 20170306
     sLineaLocal = sLineaLocal & Get_Atributos_CONP(rsTmp)

     ' ********************************** TV
     If rsTmp.Fields("idTV").Value <> 0 Then
        ' The TV name is written only for a nonzero idTV, while CTV is always written with the raw
        ' id.
        sLineaLocal = sLineaLocal & " TV=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbTV").Value)) & """"
     Else
        sLineaLocal = sLineaLocal & " TV="""""
     End If
     sLineaLocal = sLineaLocal & " CTV=""" & Trim(rsTmp.Fields("idTV").Value) & """"

     Select Case Datos_Compe.idDeporte
        ' These sports append the winners of events 1 to 3 of the match's round. Sport 10 reads
        ' its winners from tables indexed by round and event; CNC_Preparar calls
        ' CNC_Rellenar_Array_GANADOR_MOTOS for that sport before any file is generated.
        Case 9, 109, 11, 111 ' **** Piragüismo  y MOTOS ****
           ' *** PRUEBAS
           sLineaLocal = sLineaLocal & CNC_Ganador_Pruebas(rsTmp.Fields("Jornada").Value, 1)
           sLineaLocal = sLineaLocal & CNC_Ganador_Pruebas(rsTmp.Fields("Jornada").Value, 2)
           sLineaLocal = sLineaLocal & CNC_Ganador_Pruebas(rsTmp.Fields("Jornada").Value, 3)

        Case 10 ' *** Powerboat ***
           sLineaLocal = sLineaLocal & " PTO1=""" & ANSI_To_UTF8(T_COMPE_MOTOS_GANADOR(rsTmp.Fields("Jornada").Value, 1)) & """"
           sLineaLocal = sLineaLocal & " IDPTO1=""" & ANSI_To_UTF8(T_COMPE_MOTOS_ID_GANADOR(rsTmp.Fields("Jornada").Value, 1)) & """"
           sLineaLocal = sLineaLocal & " PTO2=""" & ANSI_To_UTF8(T_COMPE_MOTOS_GANADOR(rsTmp.Fields("Jornada").Value, 2)) & """"
           sLineaLocal = sLineaLocal & " IDPTO2=""" & ANSI_To_UTF8(T_COMPE_MOTOS_ID_GANADOR(rsTmp.Fields("Jornada").Value, 2)) & """"
           sLineaLocal = sLineaLocal & " PTO3=""" & ANSI_To_UTF8(T_COMPE_MOTOS_GANADOR(rsTmp.Fields("Jornada").Value, 3)) & """"
           sLineaLocal = sLineaLocal & " IDPTO3=""" & ANSI_To_UTF8(T_COMPE_MOTOS_ID_GANADOR(rsTmp.Fields("Jornada").Value, 3)) & """"
     End Select

     ' ***********************
     sLineaLocal = sLineaLocal & " CON8=""" & Trim(rsTmp.Fields("PuestoFinal").Value) & """"
     ' A null Orden is written as OR="0".
     If Not IsDBNull(rsTmp.Fields("Orden").Value) Then
        sLineaLocal = sLineaLocal & " OR=""" & Trim(rsTmp.Fields("Orden").Value) & """"
     Else
        sLineaLocal = sLineaLocal & " OR=""0"""
     End If

     '20181018 Vamos a poner el minuto en determinados deportes
     Select Case Datos_Compe.idDeporte
        ' MIN is written only for sports 3 and 103, and is empty when Minuto is null.
        Case 3, 103
           If Not IsDBNull(rsTmp.Fields("Minuto").Value) Then
              sLineaLocal = sLineaLocal & " MIN=""" & Trim(rsTmp.Fields("Minuto").Value) & """"
           Else
              sLineaLocal = sLineaLocal & " MIN="""""
           End If
     End Select

     ' *** Para tenis por dobles, el nombre del equipo es la abreviatura del "Nombre + Apellido" del jugador
     Select Case Datos_Compe.idDeporte
        ' For tennis, the abbreviations come from the players. Division 2 joins both players'
        ' abbreviations with "#", such as "AB#CD".
        Case 12, 112, 212   ' Tenis
           If Datos_Compe.Division = 2 Then  ' Tenis por Dobles
              str_Datos_Equipo_Loc.abrEquipo = Get_Abr_Jugador(rsTmp.Fields("idLoc").Value) & "#" & Get_Abr_Jugador(rsTmp.Fields("idLoc2").Value)
              str_Datos_Equipo_Vis.abrEquipo = Get_Abr_Jugador(rsTmp.Fields("idVis").Value) & "#" & Get_Abr_Jugador(rsTmp.Fields("idVis2").Value)
           Else
              str_Datos_Equipo_Loc.abrEquipo = Get_Abr_Jugador(rsTmp.Fields("idLoc").Value)
              str_Datos_Equipo_Vis.abrEquipo = Get_Abr_Jugador(rsTmp.Fields("idVis").Value)
           End If

           sLineaLocal = sLineaLocal & " CORL=""" & ANSI_To_UTF8(str_Datos_Equipo_Loc.abrEquipo) & """"
           sLineaLocal = sLineaLocal & " CORV=""" & ANSI_To_UTF8(str_Datos_Equipo_Vis.abrEquipo) & """"

        ' For these sports CORL and CORV are always empty.
        Case 19, 119, 219, 72, 172, 272
           ' No sacar la abreviatura del equipo ??????
           sLineaLocal = sLineaLocal & " CORL="""""
           sLineaLocal = sLineaLocal & " CORV="""""

        Case Else
           sLineaLocal = sLineaLocal & " CORL=""" & ANSI_To_UTF8(str_Datos_Equipo_Loc.abrEquipo) & """"
           sLineaLocal = sLineaLocal & " CORV=""" & ANSI_To_UTF8(str_Datos_Equipo_Vis.abrEquipo) & """"
     End Select


     For iCont = 1 To 3  '20170906
        sLineaLocal = sLineaLocal & " ARB" & iCont.ToString & "=""" & ANSI_To_UTF8(Datos_Arbitros(iCont).nbArbitro) & """"
        sLineaLocal = sLineaLocal & " NAR" & iCont.ToString & "=""" & Trim(Datos_Arbitros(iCont).idArbitro) & """"

     Next
     ' DM takes day and month from the Fecha positions; an empty date yields "-".
     sLineaLocal = sLineaLocal & " DM=""" & Mid(rsTmp.Fields("Fecha").Value, 7, 2) & "-" & Mid(rsTmp.Fields("Fecha").Value, 5, 2) & """"
     If Trim(rsTmp.Fields("Fecha").Value) <> "" Then
        ' The date string is built as day/month/year and parsed by CDate under the current
        ' culture. Weekday then counts from Monday as 1 to Sunday as 7, and an empty date gives 0.
        iDiaSemana = Weekday(CDate(Mid(rsTmp.Fields("Fecha").Value, 7, 2) & "/" & Mid(rsTmp.Fields("Fecha").Value, 5, 2) & "/" & Mid(rsTmp.Fields("Fecha").Value, 1, 4)), FirstDayOfWeek.Monday)
        sLineaLocal = sLineaLocal & " DS=""" & Trim(iDiaSemana) & """"
     Else
        sLineaLocal = sLineaLocal & " DS=""0"""
     End If

     sLineaLocal = sLineaLocal & Get_Atributos_PAISL_PAISV(rsTmp)

     ' GSDirecto maps to GD and GDN as follows: 0 gives 0/0, 1 gives 1/0, 2 gives 0/0 and 3 gives
     ' 1/1. Under 0, CP is filled only when GsFicha is above 0. Any other value writes none of GD,
     ' GDN or CP.
     Select Case rsTmp.Fields("GSDirecto").Value
        Case 0
           sLineaLocal = sLineaLocal & " GD=""0"""
           sLineaLocal = sLineaLocal & " GDN=""0"""
           If rsTmp.Fields("GsFicha").Value > 0 Then
              sLineaLocal = sLineaLocal & " CP=""" & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, rsTmp) & """"
           Else
              sLineaLocal = sLineaLocal & " CP="""""
           End If
        Case 1
           sLineaLocal = sLineaLocal & " GD=""1"""
           sLineaLocal = sLineaLocal & " GDN=""0"""
           sLineaLocal = sLineaLocal & " CP=""" & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, rsTmp) & """"

        Case 2
           sLineaLocal = sLineaLocal & " GD=""0"""
           sLineaLocal = sLineaLocal & " GDN=""0"""
           sLineaLocal = sLineaLocal & " CP=""" & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, rsTmp) & """"

        Case 3
           sLineaLocal = sLineaLocal & " GD=""1"""
           sLineaLocal = sLineaLocal & " GDN=""1"""
           sLineaLocal = sLineaLocal & " CP=""" & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, rsTmp) & """"
     End Select

     If Err.Number <> 0 Then
        sLineaLocal = sLineaLocal & " GF=""0"""
     Else
        sLineaLocal = sLineaLocal & " GF=""" & Trim(rsTmp.Fields("GsFicha").Value) & """"
     End If

     If Not IsDBNull(rsTmp.Fields("FechaUTC").Value) Then
        sLineaLocal = sLineaLocal & " TUTC=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("FechaUTC").Value)) & """"
     Else
        sLineaLocal = sLineaLocal & " TUTC="""""
     End If

     If Not IsDBNull(rsTmp.Fields("DesUTC").Value) Then
        sLineaLocal = sLineaLocal & " DTL=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("DesUTC").Value)) & """"
     Else
        sLineaLocal = sLineaLocal & " DTL="""""
     End If

     ' idsTelevisiones is stored with a leading and a trailing delimiter, and Mid drops both:
     ' ",3,7," becomes "3,7". The IFNULL default ",," yields "", and so does a value shorter
     ' than two characters.
     sLineaLocal = sLineaLocal & " CTVS=""" & Mid(Trim(rsTmp.Fields("idsTelevisiones").Value), 2, Math.Max(Len(rsTmp.Fields("idsTelevisiones").Value) - 2, 0)) & """"

     If Not IsDBNull(rsTmp.Fields("NombrePartido").Value) Then
        sLineaLocal = sLineaLocal & " NBP=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("NombrePartido").Value)) & """"
     Else
        sLineaLocal = sLineaLocal & " NBP="""""
     End If

     '20170306
     sVictorias_PlayOff_Davis = ""
     ' For type 6, or for a phase whose Datos_JOR type is 6, the shared sVictorias_PlayOff text is
     ' appended with its attributes renamed, so ' PL="2" PV="1"' becomes ' VICL="2" VICV="1"'.
     Select Case Datos_Compe.idTipoCompe
        Case 6
           ' ************ Datos Partido ************
           sVictorias_PlayOff_Davis = Replace(sVictorias_PlayOff, "PL=", "VICL=")
           sVictorias_PlayOff_Davis = Replace(sVictorias_PlayOff_Davis, "PV=", "VICV=")
           sLineaLocal = sLineaLocal & sVictorias_PlayOff_Davis
        Case Else
           Select Case Datos_JOR.idTipoFas
              Case 6
                 sVictorias_PlayOff_Davis = Replace(sVictorias_PlayOff, "PL=", "VICL=")
                 sVictorias_PlayOff_Davis = Replace(sVictorias_PlayOff_Davis, "PV=", "VICV=")
                 sLineaLocal = sLineaLocal & sVictorias_PlayOff_Davis
           End Select
     End Select

     ' 20140108 Mandar un ID Unico con el IDCALOPTA ó con el IDCALSDAPI
     If Not IsDBNull(rsTmp.Fields("idCalOpta").Value) Then
        ' WIDPAR takes idCalOpta when it is above 0, otherwise idCalSDAPI when it is not empty,
        ' and otherwise "-1". If reading idCalSDAPI throws, the exception is swallowed and no
        ' WIDPAR is written for that match.
        If rsTmp.Fields("idCalOpta").Value > 0 Then
           sLineaLocal = sLineaLocal & " WIDPAR=""" & Trim(rsTmp.Fields("idCalOpta").Value) & """"
        Else
           ' 20170322 Acabar con el error al salir un campo vacio
           Try
              If Trim(rsTmp.Fields("idCalSDAPI").Value) <> "" Then
                 sLineaLocal = sLineaLocal & " WIDPAR=""" & Trim(rsTmp.Fields("idCalSDAPI").Value) & """"
              Else
                 sLineaLocal = sLineaLocal & " WIDPAR=""-1"""
              End If
           Catch ex As Exception
           End Try
        End If
     Else
        sLineaLocal = sLineaLocal & " WIDPAR=""-1"""
     End If

     ' The element is left open, so the caller can add Prb or Ptd children before "</Par>".
     sLineaLocal = sLineaLocal & " >"

     CNC_Generar_Seccion_Partido = sLineaLocal
  End Function

  ''' <summary>
  ''' Builds the calendar SELECT for sTabla (Calendario or CalendarioDavis) for the current
  ''' competition. It adds the stadium name, the TV name and list, and the referee with order 1 as
  ''' computed columns. For sports 9 and 109 the stadium name comes from ConceptosDeportes entries
  ''' of type 11 instead of Estadios.
  ''' </summary>
  Function CNC_Query_Calendario(ByVal sTipoXml As String, ByVal sTabla As String) As String
     Dim bHayProrrogas As Boolean = False
     Dim sLineaLocal As String = ""

     sLineaLocal = "SELECT CAL.*"
     Select Case Datos_Compe.idDeporte
        Case 9, 109
           sLineaLocal = sLineaLocal & ", CASE CAL.idEstadio "
           sLineaLocal = sLineaLocal & "    WHEN 0 THEN ''"
           sLineaLocal = sLineaLocal & "    ELSE   IFNULL(CON.nbConcepto,'') "
           sLineaLocal = sLineaLocal & "  END as nbEstadio"
        Case Else
           sLineaLocal = sLineaLocal & ", CASE CAL.idEstadio "
           sLineaLocal = sLineaLocal & "    WHEN 0 THEN ''"
           sLineaLocal = sLineaLocal & "    ELSE   IFNULL(EST.nbEstadio,'') "
           sLineaLocal = sLineaLocal & "  END as nbEstadio"
     End Select
     ' The IFNULL defaults let the match writer rely on values being present: ",," for the TV list
     ' gives an empty CTVS, and 0 for idArbitro skips the referee lookup.
     sLineaLocal = sLineaLocal & ", IFNULL(TV.nbTV,'')            as nbTV"
     sLineaLocal = sLineaLocal & ", IFNULL(TV.idsTelevisiones,',,') as idsTelevisiones"
     sLineaLocal = sLineaLocal & ", IFNULL(ARB.idArbitro,0)       as idArbitro"

     sLineaLocal = sLineaLocal & "  FROM " & sTabla & " CAL"
     '20130916
     Select Case Datos_Compe.idDeporte
        Case 9, 109
           sLineaLocal = sLineaLocal & " LEFT OUTER JOIN ConceptosDeportes CON ON CON.idDeporte  = " & Trim(Datos_Compe.idDeporte)
           sLineaLocal = sLineaLocal & "                                      AND CON.idTipo      = 11"
           sLineaLocal = sLineaLocal & "                                      AND CON.idConcepto  = CAL.idEstadio"
        Case Else
           sLineaLocal = sLineaLocal & " LEFT OUTER JOIN Estadios     EST ON EST.idEstadio = CAL.idEstadio"
     End Select
     sLineaLocal = sLineaLocal & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
     sLineaLocal = sLineaLocal & "                                 AND TV.idClase = 1"
     sLineaLocal = sLineaLocal & "                                 AND TV.idCategoria = 1"
     ' Only the referee row with idOrden 1 is joined. Its id decides whether Get_Arbitros_Partido
     ' loads the full set of referees.
     sLineaLocal = sLineaLocal & " LEFT OUTER JOIN CalendarioArbitros ARB  ON ARB.idCompe = CAL.idCompe"
     sLineaLocal = sLineaLocal & "                                        AND ARB.idCal   = CAL.idCal"
     sLineaLocal = sLineaLocal & "                                        AND ARB.idOrden = 1"

     sql = sql & "  FROM CalendarioArbitros CAL"
     sLineaLocal = sLineaLocal & " WHERE CAL.idCompe = " & Datos_Compe.idCompe.ToString
     ' Rows with idEstado 100 are excluded except for sports 9 and 109.
     Select Case Datos_Compe.idDeporte
        Case 9, 109
        Case Else
           sLineaLocal = sLineaLocal & "   AND idEstado <> 100 "
     End Select

     ' *** Buscar los partidos ***
     Select Case sTipoXml
        Case "CNC"
        Case "CND"
        Case "CDV"
        Case "CNF"
           sLineaLocal = sLineaLocal & " AND idLoc >= 0"
           sLineaLocal = sLineaLocal & " AND idVis >= 0 "
     End Select

     ' For Davis competitions of Division 1, CNF and CNC keep only rows where either country code
     ' starts with "ESP".
     Select Case Datos_Compe.idTipoCompe
        Case 11 ' *** Copa Davis
           Select Case sTipoXml
              Case "CNF", "CNC" ' *** Solo la FECE
                 Select Case Datos_Compe.Division
                    Case 1
                       sLineaLocal = sLineaLocal & " AND ( PaisLoc LIKE 'ESP%' OR PaisVis LIKE 'ESP%')"
                 End Select
           End Select
     End Select

     '20170306 para que hiciera el ORDER BY pero no la ordenacion
     Select Case Datos_Compe.idDeporte
        ' Every branch uses the same ORDER BY. The writers need rows of one phase, group and round
        ' to be adjacent, and CodFase DESC puts higher phase numbers first.
        Case 19, 119, 219, 72, 172, 272
           sLineaLocal = sLineaLocal & " ORDER BY CodFase DESC, Grupo, Jornada, Orden, PuestoFinal, Fecha, Hora, idCal"
        Case 12, 112, 212
           sLineaLocal = sLineaLocal & " ORDER BY CodFase DESC, Grupo, Jornada, Orden, PuestoFinal, Fecha, Hora, idCal"
        Case Else
           sLineaLocal = sLineaLocal & " ORDER BY CodFase DESC, Grupo, Jornada, Orden, PuestoFinal, Fecha, Hora, idCal"
     End Select

     CNC_Query_Calendario = sLineaLocal
  End Function

  ''' <summary>
  ''' Selects the individual matches of one Davis tie from Calendario by idCalDavis, excluding
  ''' idEstado 100, in Orden, Fecha and Hora order. It builds the same computed columns as
  ''' CNC_Query_Calendario, so CNC_Generar_Seccion_Partido can read these rows too.
  ''' </summary>
  Function CNC_Query_Calendario_Partidos_Davis(ByVal idCalDavis As Integer) As String
     Dim bHayProrrogas As Boolean = False
     Dim sLineaLocal As String = ""

     sLineaLocal = "SELECT CAL.*"
     sLineaLocal = sLineaLocal & ", CASE CAL.idEstadio "
     sLineaLocal = sLineaLocal & "    WHEN 0 THEN ''"
     sLineaLocal = sLineaLocal & "    ELSE   IFNULL(EST.nbEstadio,'') "
     sLineaLocal = sLineaLocal & "  END as nbEstadio"
     sLineaLocal = sLineaLocal & ", IFNULL(TV.nbTV,'')       as nbTV"
     sLineaLocal = sLineaLocal & ", IFNULL(TV.idsTelevisiones,',,')       as idsTelevisiones"
     sLineaLocal = sLineaLocal & ", IFNULL(ARB.idArbitro,0)       as idArbitro"
     sLineaLocal = sLineaLocal & "  FROM Calendario CAL"
     sLineaLocal = sLineaLocal & " LEFT OUTER JOIN Estadios     EST ON CAL.idEstadio = EST.idEstadio"
     sLineaLocal = sLineaLocal & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
     sLineaLocal = sLineaLocal & "                                 AND TV.idClase = 1"
     sLineaLocal = sLineaLocal & "                                 AND TV.idCategoria = 1"
     sLineaLocal = sLineaLocal & " LEFT OUTER JOIN CalendarioArbitros ARB  ON ARB.idCompe = CAL.idCompe"
     sLineaLocal = sLineaLocal & "                                        AND ARB.idCal   = CAL.idCal"
     sLineaLocal = sLineaLocal & "                                        AND ARB.idOrden = 1"


     sLineaLocal = sLineaLocal & " WHERE CAL.idCompe = " & Datos_Compe.idCompe.ToString
     sLineaLocal = sLineaLocal & "   AND idEstado <> 100 "
     sLineaLocal = sLineaLocal & "   AND idCalDavis = " & idCalDavis.ToString
     sLineaLocal = sLineaLocal & " ORDER BY Orden, Fecha, Hora"


     CNC_Query_Calendario_Partidos_Davis = sLineaLocal
  End Function

  ''' <summary>
  ''' Resets Datos_Jornada, then finds the last round played (the latest date with a state outside
  ''' 0, 8, 9 and 100) and the next one after that date. For tennis knockouts it also finds FDTO.
  ''' Event-based sports read CalendarioPruebas and record no phase.
  ''' </summary>
  Sub CNC_Buscar_Fase_Jornada(ByVal iCompe As Integer)
     Dim rdoPrueba As ADODB.Recordset
     Dim sFecha1 As String = ""
     Dim sFecha2 As String = ""
     Datos_Jornada.iFas = 0
     Datos_Jornada.iFasDto = 0
     Datos_Jornada.iFasProx = 0
     Datos_Jornada.iJor = 0
     Datos_Jornada.iJorProx = 0
     Datos_Jornada.sFecProx = ""

     ' *** BUSCAR ULTIMA JORNADA, FASE JUGADA
     Select Case Datos_Compe.idDeporte
        ' ****** LOS DEPORTES CON PRUEBAS'
        Case 11, 10, 111, 211, 9, 109 ' Pruebas
           sql = "SELECT Jornada, Fecha FROM CalendarioPruebas "
           sql = sql & " WHERE idCompe = " & iCompe.ToString
           '20150714 no me vale las jornadas suspendidas 10/07/2015
           sql = sql & "   AND idEstado NOT IN (0,8,9,100)"
           ' The first row is the latest date. In Calendario, ties on date are broken by latest
           ' Hora and then lowest CodFase.
           sql = sql & " ORDER BY Fecha DESC"
           rdoPrueba = New ADODB.Recordset
           rdoPrueba.Open(sql, bdMySQL)
           ' With no played rows, iJor and iFas stay 0 and sFecha1 stays empty, so
           ' Calcular_Fecha_Menos_2Dias takes its four-day branch.
           If Not rdoPrueba.EOF Then
              Datos_Jornada.iJor = rdoPrueba.Fields("Jornada").Value
              sFecha1 = Trim(rdoPrueba.Fields("Fecha").Value)
           End If
           rdoPrueba.Close()
           rdoPrueba = Nothing
        Case Else
           sql = "SELECT Jornada, CodFase, Fecha FROM Calendario "
           sql = sql & " WHERE idCompe = " & iCompe.ToString
           sql = sql & "   AND idEstado NOT IN (0,8,9,100)"
           sql = sql & " ORDER BY Fecha DESC, Hora DESC, CodFase"

           rdoPrueba = New ADODB.Recordset
           rdoPrueba.Open(sql, bdMySQL)
           If Not rdoPrueba.EOF Then
              Datos_Jornada.iJor = rdoPrueba.Fields("Jornada").Value
              Datos_Jornada.iFas = rdoPrueba.Fields("CodFase").Value
              sFecha1 = Trim(rdoPrueba.Fields("Fecha").Value)
           End If
           rdoPrueba.Close()
           rdoPrueba = Nothing
     End Select

     ' *** BUSCAR PROXIMA JORNADA, FASE
     Select Case Datos_Compe.idDeporte
        Case 11, 10, 111, 211, 9, 109
           sql = "SELECT Jornada, Fecha FROM CalendarioPruebas "
           sql = sql & " WHERE idCompe = " & iCompe.ToString
           ' The last date is placed in a double-quoted literal, with backslashes and quotes
           ' doubled so the stored text cannot end the literal early.
           sql = sql & "   AND Fecha > " & """" & Replace(Replace(sFecha1, "\", "\\"), """", """""") & """"
           sql = sql & "   AND idEstado NOT IN (7,8,9,100)"
           sql = sql & " ORDER BY Fecha, Jornada"

           rdoPrueba = New ADODB.Recordset
           rdoPrueba.Open(sql, bdMySQL)
           If Not rdoPrueba.EOF Then
              If Trim(rdoPrueba.Fields("Fecha").Value) <> "" Then
                 ' For event sports the next round is recorded only when it differs from the last
                 ' one, and its phase is always 0.
                 If rdoPrueba.Fields("Jornada").Value <> Datos_Jornada.iJor Then
                    Datos_Jornada.iJorProx = rdoPrueba.Fields("Jornada").Value
                    Datos_Jornada.iFasProx = 0
                    Datos_Jornada.sFecProx = Calcular_Fecha_Menos_2Dias(Trim(rdoPrueba.Fields("Fecha").Value), sFecha1)
                 End If
              End If
           End If
           rdoPrueba.Close()
           rdoPrueba = Nothing
        Case Else
           sql = "SELECT Jornada, CodFase, Fecha FROM Calendario "
           sql = sql & " WHERE idCompe = " & iCompe.ToString
           sql = sql & "   AND Fecha > " & """" & Replace(Replace(sFecha1, "\", "\\"), """", """""") & """"
           sql = sql & "   AND idEstado NOT IN (7,8,9,100)"
           sql = sql & "   AND idLoc >= 0 AND idVis >= 0"

           ' 20170306
           sql = sql & " ORDER BY Fecha, CodFase DESC, Jornada"

           rdoPrueba = New ADODB.Recordset
           rdoPrueba.Open(sql, bdMySQL)
           If Not rdoPrueba.EOF Then
              If Trim(rdoPrueba.Fields("Fecha").Value) <> "" Then
                 ' Type 4 records the next round and phase but leaves DSIG empty. Every other type
                 ' also computes the date.
                 Select Case Datos_Compe.idTipoCompe
                    Case 4 ' Proxima Fase el 06/04/2013 
                       Datos_Jornada.iJorProx = rdoPrueba.Fields("Jornada").Value
                       Datos_Jornada.iFasProx = rdoPrueba.Fields("CodFase").Value
                    Case Else
                       Datos_Jornada.iJorProx = rdoPrueba.Fields("Jornada").Value
                       Datos_Jornada.iFasProx = rdoPrueba.Fields("CodFase").Value
                       Datos_Jornada.sFecProx = Calcular_Fecha_Menos_2Dias(Trim(rdoPrueba.Fields("Fecha").Value), sFecha1)
                 End Select
              End If
           End If
           rdoPrueba.Close()
           rdoPrueba = Nothing
     End Select

     ' Sacamos la fase con el tipo de fase diferente a 1 y 3
     Select Case Datos_Compe.idTipoCompe
        Case 1, 4, 5, 7  ' Liga Regular, Ligilla Final
        ' Nada ????

        Case 2, 3, 6, 11 ' Eliminatorias, Play-Off, Copa Davis
           ' For tennis knockouts, iFasDto becomes the lowest CodFase among rows with idEstado 1.
           ' A null MIN, meaning no such rows, leaves it at 0.
           Select Case Datos_Compe.idDeporte
              ' Tenis ByeByeBye
              Case 12, 112, 212
                 sql = "SELECT MIN(CodFase) FROM Calendario "
                 sql = sql & " WHERE idCompe = " & iCompe.ToString
                 sql = sql & "   AND idEstado = 1"

                 rdoPrueba = New ADODB.Recordset
                 rdoPrueba.Open(sql, bdMySQL)
                 If Not rdoPrueba.EOF Then
                    If Not IsDBNull(rdoPrueba.Fields(0).Value) Then Datos_Jornada.iFasDto = rdoPrueba.Fields(0).Value
                 End If
                 rdoPrueba.Close()
                 rdoPrueba = Nothing
           End Select
     End Select
  End Sub

  ''' <summary>
  ''' Takes the next round's date and the last played date, both as year-month-day strings, and
  ''' returns a year-month-day string that is strictly after the last date, or "". The gap in days
  ''' between the two dates chooses how far back from the next date to start.
  ''' </summary>
  Function Calcular_Fecha_Menos_2Dias(ByVal sFechaMenorPro As String, ByVal sFechaMayorFin As String) As String
     Dim iDias As Short
     Dim dFe1 As Date
     Dim dFe2 As Date
     Dim sFecha As String = ""
     Dim sFechaCalculada As String = ""

     ' With no last date, the gap is treated as 4 days.
     If sFechaMayorFin = "" Then
        iDias = 4
     Else
        dFe1 = New Date(CShort(Mid(sFechaMenorPro, 1, 4)), CShort(Mid(sFechaMenorPro, 5, 2)), CShort(Mid(sFechaMenorPro, 7, 2)))
        dFe2 = New Date(CShort(Mid(sFechaMayorFin, 1, 4)), CShort(Mid(sFechaMayorFin, 5, 2)), CShort(Mid(sFechaMayorFin, 7, 2)))
        iDias = DateDiff(DateInterval.Day, dFe2, dFe1)
     End If

     ' A gap of 0 or 1 returns the next date itself, but only when the phase or round changes. If
     ' phase and round are both the same, sFecha stays empty and the result is "".
     Select Case iDias
        Case Is <= 1
           'Las fechas son iguales, no sacamos nada No era igual de fase y jornada, aunque fuera misma fecha si cambia de fase o de jornada
           If Not (Datos_Jornada.iFas = Datos_Jornada.iFasProx And Datos_Jornada.iJor = Datos_Jornada.iJorProx) Then
              sFecha = Formatear_Fechas(sFechaMenorPro, "AMD", "D/M/A")
           End If
        ' With a gap of 2 or 3, adding the gap to the last date gives exactly the next date.
        Case 2, 3
           sFecha = Trim(DateSerial(CShort(Mid(sFechaMayorFin, 1, 4)), CShort(Mid(sFechaMayorFin, 5, 2)), CShort(Mid(sFechaMayorFin, 7, 2)) + iDias))
        ' With larger gaps, the start is the next date minus 4 days for sports 10 and 11 and minus
        ' 2 days otherwise. With the last date on day 10 and the next on day 20, other sports get
        ' day 18.
        Case Else
           ' Sacar la menor a la menor y tras el bucle, si es mayor a la final poner la final ??? o vacio
           ' ******* Esto lo controlamos en el bucle de abajo, DE SEGURO ???
           Select Case Datos_Compe.idDeporte
              Case 10, 11 ' MotoS, VelaS
                 sFecha = Trim(DateSerial(CShort(Mid(sFechaMenorPro, 1, 4)), CShort(Mid(sFechaMenorPro, 5, 2)), CShort(Mid(sFechaMenorPro, 7, 2)) - 4))
              Case Else
                 sFecha = Trim(DateSerial(CShort(Mid(sFechaMenorPro, 1, 4)), CShort(Mid(sFechaMenorPro, 5, 2)), CShort(Mid(sFechaMenorPro, 7, 2)) - 2))
           End Select
     End Select
     ' The loop moves forward one day at a time until the date is after the last date;
     ' year-month-day strings compare in date order. With the last date on day 10 and the next on
     ' day 14 in sport 10, the start is day 10, which the loop moves to day 11.
     If sFecha <> "" Then
        sFechaCalculada = Formatear_Fechas(sFecha, "D/M/A", "AMD")
        Do While sFechaCalculada <= sFechaMayorFin
           sFecha = Trim(DateSerial(CShort(Mid(sFechaCalculada, 1, 4)), CShort(Mid(sFechaCalculada, 5, 2)), CShort(Mid(sFechaCalculada, 7, 2)) + 1))
           sFechaCalculada = Formatear_Fechas(sFecha, "D/M/A", "AMD")
        Loop
     End If
     Calcular_Fecha_Menos_2Dias = sFechaCalculada

  End Function

  ''' <summary>
  ''' Returns the id of the first competition in a three-competition group, found by subtracting the
  ''' offset given by idCompeUnico 7300, 7301 or 7302. For example, id 501 with 7301 gives 500. Any
  ''' other competition gives 0. This relies on the group's ids being consecutive.
  ''' </summary>
  Function Sacar_IDS_Competiciones_Motos(ByRef iCom As Integer) As Integer
     Dim rdoCom As ADODB.Recordset
     Dim sSqlCom As String

     Sacar_IDS_Competiciones_Motos = 0
     sSqlCom = "SELECT * FROM Competiciones"
     sSqlCom = sSqlCom & " WHERE idCompe = " & iCom.ToString
     sSqlCom = sSqlCom & "   AND idCompeUnico IN (7300,7301,7302)"

     rdoCom = New ADODB.Recordset
     rdoCom.Open(sSqlCom, bdMySQL)
     If Not rdoCom.EOF Then
        Select Case rdoCom.Fields("idCompeUnico").Value
           Case 7300
              Sacar_IDS_Competiciones_Motos = iCom
           Case 7301
              Sacar_IDS_Competiciones_Motos = iCom - 1
           Case 7302
              Sacar_IDS_Competiciones_Motos = iCom - 2
        End Select
     End If
     rdoCom.Close()

  End Function

  ''' <summary>
  ''' Loads the copied file, rewrites FN and FG on each DG element directly under the root, and
  ''' saves the file back. Returns 0, -2005 if loading fails, or -2006 if saving fails. Replace
  ''' changes every occurrence of sTipoOri in FN, so CNC_00042.Xml becomes CNF_00042.Xml.
  ''' </summary>
  Function CNC_Cambiar_Atributos_FN_FG(ByVal sDirectorio As String, sFichero As String, _
        ByVal sTipoOri As String, ByVal sTipoDes As String, ByRef sMensaje As String)
     Dim xmlDoc As New System.Xml.XmlDocument
     Dim xmlNodeListDG As System.Xml.XmlNodeList
     Dim sValor As String
     Dim iCont As Short

     CNC_Cambiar_Atributos_FN_FG = 0

     Try
        xmlDoc.Load(sDirectorio & sFichero)
     Catch ex As Exception
        sMensaje = "ERROR al leer el fichero " & sDirectorio & sFichero & " para cambiar los atributos FN y FG"
        CNC_Cambiar_Atributos_FN_FG = -2005 : GoTo Salida
     End Try
     xmlNodeListDG = Nothing
     xmlNodeListDG = xmlDoc.SelectNodes("*/DG")
     For iCont = 0 To xmlNodeListDG.Count - 1
        ' ********* Cambiamos el atributo FN
        sValor = xmlNodeListDG.Item(iCont).SelectSingleNode("@FN").Value
        sValor = Replace(sValor, sTipoOri, sTipoDes)
        xmlNodeListDG.Item(iCont).SelectSingleNode("@FN").Value = sValor
        '**********
        xmlNodeListDG.Item(iCont).SelectSingleNode("@FG").Value = sValor
     Next
     Try
        xmlDoc.Save(sDirectorio & sFichero)
     Catch ex As Exception
        sMensaje = "ERROR al grabar el fichero " & sDirectorio & sFichero & " después de cambiar los atributos FN y FG"
        CNC_Cambiar_Atributos_FN_FG = -2006 : GoTo Salida
     End Try
Salida:
  End Function

  ''' <summary>
  ''' Reads the whole file and counts how many times each opening marker and each closing marker
  ''' occurs, searching again after each hit. Markers are paired by their position in the two lists,
  ''' which must therefore be in the same order. Returns a message for the first pair whose counts
  ''' differ, or "" when all pairs match.
  ''' </summary>
  Function CNC_Comprobar_Nodos_Xml(ByVal sFic As String, ByVal sNodosIni As String, ByVal sNodosFin As String) As String
     Dim bFlag As Boolean
     Dim iPos As Integer
     Dim iNodoIni() As Short
     Dim iNodoFin() As Short
     Dim sNodosXmlIni() As String
     Dim sNodosXmlFin() As String
     Dim sr As StreamReader
     Dim sNodo, sXml As String
     Dim iCont1, iCont2, iCont3, iCont4, iCont5 As Short
     Dim sAux As String = ""

     sNodosXmlIni = Split(sNodosIni, ",")
     sNodosXmlFin = Split(sNodosFin, ",")
     ReDim iNodoIni(sNodosXmlIni.Length)
     ReDim iNodoFin(sNodosXmlFin.Length)
     ' Byte-order-mark detection is on, so the mark that the UTF-8 writer puts at the start of the
     ' file is not read as text.
     sr = New StreamReader(sFic, System.Text.Encoding.UTF8, True)
     sXml = sr.ReadToEnd 'Leemos el archivo
     sr.Close()
     ' ***** Nodos Iniciales ******
     For iCont1 = 0 To UBound(sNodosXmlIni)
        iNodoIni(iCont1) = 0
     Next
     For iCont2 = 0 To UBound(sNodosXmlIni)
        bFlag = False
        sNodo = sXml
        Do While bFlag = False
           iPos = InStr(sNodo, sNodosXmlIni(iCont2))
           If iPos = 0 Then
              bFlag = True
           Else
              sNodo = Mid(sNodo, iPos + Len(sNodosXmlIni(iCont2)) + 1)
              iNodoIni(iCont2) += 1
           End If
        Loop
     Next
     ' ***** Nodos Finales ******
     For iCont3 = 0 To UBound(sNodosXmlFin)
        iNodoFin(iCont3) = 0
     Next
     For iCont4 = 0 To UBound(sNodosXmlFin)
        bFlag = False
        sNodo = sXml
        Do While bFlag = False
           iPos = InStr(sNodo, sNodosXmlFin(iCont4))
           If iPos = 0 Then
              bFlag = True
           Else
              sNodo = Mid(sNodo, iPos + Len(sNodosXmlFin(iCont4)) + 1)
              iNodoFin(iCont4) += 1
           End If
        Loop
     Next
     ' ***** Comprobar si existen los TAG de inicio y fin par de cada nodo ******
     For iCont5 = 0 To UBound(sNodosXmlIni)
        ' For example, three "<Jor" hits against two "</Jor" hits produce a message for that pair
        ' and end the check.
        If iNodoIni(iCont5) <> iNodoFin(iCont5) Then
           sAux = "Nodo " & sNodosXmlIni(iCont5) & " aparece " & Trim(iNodoIni(iCont5)) & " veces DISTINTO de " & sNodosXmlFin(iCont5) & " aparece " & Trim(iNodoFin(iCont5)) & " veces"
           Exit For
        End If

     Next
     CNC_Comprobar_Nodos_Xml = sAux
  End Function
End Module
