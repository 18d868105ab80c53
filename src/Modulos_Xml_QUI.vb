' Builds a quiniela XML file for one competition from the MySQL tables and copies it to the online
' directory. QUI_Preparar resolves the competition id, then loads competition and round data into
' the shared Datos_QUI globals. QUI_Generar then names and opens the file and writes a DG element
' followed by Jor elements, each holding its Par match elements. Finally it checks the node tags
' and copies the file. Every section routine writes through the module-level streamWriter, sLinea
' and sql, so they only work while QUI_Generar has the writer open. QUC output covers every round
' of the competition, while QUJ output covers only round idJorFin.
Imports ADODB
Imports System.IO
Imports NORSATRA.Modulos_UTF8
Imports NORSATRA.Variables_Globales
Imports NORSATRA.Modulos_Generales
Imports NORSATRA.Modulos_QUI

Module Modulos_Xml_QUI

  Public Function QUI_Preparar(ByRef sMensaje As String) As Short
    ' An iCom of zero means no competition was passed in, so it is looked up; a lookup result of
    ' -1 stops here with -2007 and no file is written.
    If Datos_Param.iCom = 0 Then
      Datos_Param.iCom = Modulos_QUI.QUI_Sacar_id_Competicion()
      If Datos_Param.iCom = -1 Then
        sMensaje = "ERROR. NO SE PUEDE IDENTIFICAR EL ID DE LA COMPETICIÓN DE QUINIELA"
        Return -2007
      End If
    End If
    ' Both loaders must run before QUI_Generar, because idJorFin and idJorIni feed the file name
    ' and the DG attributes.
    Sacar_Datos_Competicion(Datos_Param.iCom)
    Sacar_Datos_Competicion_Quiniela()
    Return QUI_Generar(sMensaje)
  End Function
  Function QUI_Generar(ByRef sMensaje As String) As Short
    Dim sDirectorio As String = ""
    ' For example, TipoXml "QUJ", iCom 42 and idJorFin 7 give sFichero_XML "QUJ_00042_07.Xml" and
    ' sFichero_XML_FG "QU1_00042.Xml". With "QUC" both names are "QUC_00042.Xml".
    sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
    Select Case Datos_DLL.TipoXml
      Case "QUC"
        sFichero_XML_FG = sFichero_XML
      Case "QUJ"
        sFichero_XML_FG = Replace(sFichero_XML, "QUJ", "QU1")
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_QUI.idJorFin)
    End Select
    sFichero_XML = sFichero_XML & ".Xml"
    sFichero_XML_FG = sFichero_XML_FG & ".Xml"

    ' Each competition gets its own five-digit store folder, e.g. "00042\". Opening the writer
    ' with append False replaces any earlier file of the same name.
    sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
    streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)

    Try
      streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
      Select Case Datos_DLL.TipoXml
        Case "QUC"
          streamWriter.WriteLine("<Quiniela>")
        Case "QUJ"
          streamWriter.WriteLine("<JornadaQuiniela>")
      End Select
      ' Elements are written in document order: the root open tag, then DG, then the rounds, then
      ' the root close tag.
      QUI_Seccion_Datos_Generales()
      Select Case Datos_DLL.TipoXml
        Case "QUC"
          QUI_Seccion_Jornadas(0)
        Case "QUJ"
          QUI_Seccion_Jornadas(Datos_QUI.idJorFin)
      End Select
      Select Case Datos_DLL.TipoXml
        Case "QUC"
          streamWriter.WriteLine("</Quiniela>")
        Case "QUJ"
          streamWriter.WriteLine("</JornadaQuiniela>")
      End Select
      ' The writer is closed before Comprobar_Nodos_Xml reads the same path, so the check sees the
      ' complete file on disk.
      streamWriter.Flush()
      streamWriter.Close()
      streamWriter = Nothing

      Select Case Datos_DLL.TipoXml
        Case "QUC"
          ' The second argument is a comma-separated list of tag prefixes the file must contain.
          ' Any non-empty result is reported as malformed with -9999, and the file stays in the
          ' store without being copied online.
          sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<Quiniela>,<DG,<Jor,<Par")
        Case "QUJ"
          sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<JornadaQuiniela>,<DG,<Jor,<Par")
      End Select
      If sMensaje <> "" Then
        sMensaje = "ERROR. Xml mal formado " & vbCr & vbCr & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML
        Return -9999
      End If

      Try
        ' QUC is copied once. QUJ is also copied a second time under the fixed FG name, so the
        ' online folder holds both the per-round file and one file per competition that each run
        ' overwrites. Either copy failing returns -2003.
        FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
        Select Case Datos_DLL.TipoXml
          Case "QUC"
          Case "QUJ"
            Try
              FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG)
            Catch ex As Exception
              sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
              Return -2003
            End Try
        End Select
        ' Reaching the end without a Return gives the Short default 0, which is the success code.
        sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
      Catch ex As Exception
        sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
        Return -2003
      End Try

    Catch ex As Exception
      ' Any other exception returns -3000 with the full exception text, and closes the writer if
      ' it is still open.
      QUI_Generar = -3000
      sMensaje = ex.ToString
      If streamWriter IsNot Nothing Then
        streamWriter.Close()
        streamWriter = Nothing
      End If
    End Try
  End Function
  ''' <summary>
  ''' Writes the single DG line. QUC gets ULT (idJorFin) and ULC (idJorIni); QUJ gets JOR and that
  ''' round's date converted from AMD to D-M-A. TS is a 14-digit local timestamp, e.g. 09:05:03 ends
  ''' in "090503".
  ''' </summary>
  Sub QUI_Seccion_Datos_Generales()
    sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
    sLinea = sLinea & " DES=""" & ANSI_To_UTF8("Quiniela") & """"
    Select Case Datos_DLL.TipoXml
      Case "QUC"
        sLinea = sLinea & " ULT=""" & Trim(Datos_QUI.idJorFin) & """"
        sLinea = sLinea & " ULC=""" & Trim(Datos_QUI.idJorIni) & """"
      Case "QUJ"
        sLinea = sLinea & " JOR=""" & Trim(Datos_QUI.idJorFin) & """"
        sLinea = sLinea & " FEC=""" & Formatear_Fechas(Datos_QUI.sFecFin, "AMD", "D-M-A") & """"
    End Select
    sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
    sLinea = sLinea & " FG=""" & Trim(sFichero_XML_FG) & """"
    sLinea = sLinea & " TS=""" & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & """"
    sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
    sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
    sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
    sLinea = sLinea & "></DG>"

    streamWriter.WriteLine(vbTab & sLinea)
  End Sub
  ''' <summary>
  ''' An iJor of 0 adds no round filter, so every round of the competition is written in ascending
  ''' order. Each Jor open tag is written before its matches and closed after them.
  ''' </summary>
  Sub QUI_Seccion_Jornadas(ByVal iJor As Short)
    sql = "SELECT * FROM Quiniela_Jornadas"
    sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
    If iJor > 0 Then
      sql = sql & " AND JornadaQuiniela = " & Trim(iJor)
    End If
    sql = sql & " ORDER BY JornadaQuiniela"

    Dim rsJornadas As New Recordset
    rsJornadas.Open(sql, bdMySQL)
    While Not rsJornadas.EOF
      sLinea = "<Jor ID=""" & Trim(rsJornadas.Fields("JornadaQuiniela").Value) & """"
      sLinea = sLinea & " FEC=""" & Trim(Formatear_Fechas(rsJornadas.Fields("Fecha").Value, "AMD", "D-M-A")) & """"
      sLinea = sLinea & " AAC=""" & Trim(rsJornadas.Fields("ApuestasActivas").Value) & """"
      sLinea = sLinea & " A0=""" & Trim(rsJornadas.Fields("Recaudacion").Value) & """"
      sLinea = sLinea & " P0=""" & Trim(rsJornadas.Fields("Premios").Value) & """"
      ' The prize attributes A1/P1 through A6/P6 are inserted between P0 and A7, and A7 is always
      ' written empty.
      sLinea = sLinea & QUI_Sacar_Premiados(rsJornadas.Fields("JornadaQuiniela").Value)
      sLinea = sLinea & " A7="""""
      sLinea = sLinea & " P7=""" & Trim(rsJornadas.Fields("Bote").Value) & """"
      sLinea = sLinea & ">"
      streamWriter.WriteLine(vbTab & sLinea)

      QUI_Seccion_Partidos(rsJornadas.Fields("JornadaQuiniela").Value)

      sLinea = "</Jor>"
      streamWriter.WriteLine(vbTab & sLinea)
      rsJornadas.MoveNext()
    End While
    rsJornadas.Close()
    rsJornadas = Nothing
  End Sub
  Function QUI_Sacar_Premiados(ByVal iJor As Short) As String
    Dim sCadena As String = ""
    Dim Acertantes(6) As String
    Dim Premios(6) As String
    Dim iAci As Short = 0

    sql = "SELECT * FROM Quiniela_Cantidades"
    sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
    sql = sql & "   AND JornadaQuiniela = " & Trim(iJor)
    sql = sql & " ORDER BY idAciertos"

    Dim rsCantidades As New Recordset
    rsCantidades.Open(sql, bdMySQL)
    For iAci = 1 To 6
      ' Placeholders are laid out as A1, P1, A2, P2 … A6, P6, which fixes the attribute order in
      ' the output.
      sCadena = sCadena & " A" & Trim(iAci) & "=""@A" & Trim(iAci) & "@"""
      sCadena = sCadena & " P" & Trim(iAci) & "=""@P" & Trim(iAci) & "@"""
      ' Assigning 0 to these String arrays stores "0", which is the value left for slots that no
      ' row fills.
      Acertantes(iAci) = 0
      Premios(iAci) = 0
    Next
    Dim aAciertos As Object = New Object() {"-", "-", "-", "-", "-", "-", "-", "-", "-", "-", "5", "4", "3", "2", "1", "6", "-"}
    While Not rsCantidades.EOF
      ' idAciertos is used as an index into aAciertos to choose the slot: 10 to 14 map to slots 5
      ' down to 1, and 15 maps to slot 6. Rows are read in idAciertos order, so if two rows map to
      ' one slot the later row wins.
      iAci = aAciertos(rsCantidades.Fields("idAciertos").Value)
      Acertantes(iAci) = Trim(rsCantidades.Fields("Acertantes").Value)
      ' The decimal point becomes a comma, e.g. "1234.56" is written as "1234,56".
      Premios(iAci) = Replace(Trim(rsCantidades.Fields("Cantidad").Value), ".", ",")
      rsCantidades.MoveNext()
    End While

    For iAci = 1 To 6
      sCadena = Replace(sCadena, "@A" & Trim(iAci) & "@", Trim(Acertantes(iAci)))
      sCadena = Replace(sCadena, "@P" & Trim(iAci) & "@", Trim(Premios(iAci)))
    Next
    rsCantidades.Close()
    rsCantidades = Nothing

    QUI_Sacar_Premiados = sCadena
  End Function
  ''' <summary>
  ''' Writes one Par line per match of the round, ordered by Orden and indented one level deeper
  ''' than Jor. Team names come through LEFT joins on Quiniela_Equipos and are passed through
  ''' ANSI_To_UTF8.
  ''' </summary>
  Sub QUI_Seccion_Partidos(ByVal iJor As Short)
    sql = "SELECT QUI.* "
    sql = sql & ", LOC.nbEquipo as nbLoc"
    sql = sql & ", VIS.nbEquipo as nbVis"
    sql = sql & ", CodFase"
    sql = sql & ", Jornada"
    sql = sql & ", COM.nbCompe"
    sql = sql & " FROM Quiniela_Calendario QUI"
    sql = sql & " LEFT OUTER JOIN Competiciones COM ON COM.idCompe = QUI.idCompe"
    sql = sql & " LEFT OUTER JOIN Quiniela_Equipos LOC ON LOC.idEquipo = QUI.idLoc"
    sql = sql & " LEFT OUTER JOIN Quiniela_Equipos VIS ON VIS.idEquipo = QUI.idVis"
    sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
    sql = sql & "   AND JornadaQuiniela = " & Trim(iJor)
    sql = sql & " ORDER BY QUI.Orden"

    Dim rsPartidos As New Recordset
    rsPartidos.Open(sql, bdMySQL)
    While Not rsPartidos.EOF
      sLinea = "<Par ID=""" & Trim(rsPartidos.Fields("Orden").Value) & """"
      sLinea = sLinea & " EL=""" & ANSI_To_UTF8(Trim(rsPartidos.Fields("nbLoc").Value)) & """"
      sLinea = sLinea & " EV=""" & ANSI_To_UTF8(Trim(rsPartidos.Fields("nbVis").Value)) & """"
      sLinea = sLinea & " CEL=""" & Trim(rsPartidos.Fields("idLoc").Value) & """"
      sLinea = sLinea & " CEV=""" & Trim(rsPartidos.Fields("idVis").Value) & """"
      sLinea = sLinea & " SG=""" & Trim(rsPartidos.Fields("Signo").Value) & """"
      sLinea = sLinea & " CO=""" & Trim(rsPartidos.Fields("idCompe").Value) & """"
      sLinea = sLinea & " CF=""" & Trim(rsPartidos.Fields("CodFase").Value) & """"
      sLinea = sLinea & " JO=""" & Trim(rsPartidos.Fields("Jornada").Value) & """"
      sLinea = sLinea & " SGP=""" & Trim(rsPartidos.Fields("SignoP").Value) & """"
      sLinea = sLinea & "></Par>"
      streamWriter.WriteLine(vbTab & vbTab & sLinea)
      rsPartidos.MoveNext()
    End While
    rsPartidos.Close()
    rsPartidos = Nothing
  End Sub
  ''' <summary>
  ''' Writes the same Par line as QUI_Seccion_Partidos, but CF and JO come from Calendario rows
  ''' matched on idCompe and idCal. IFNULL turns a missing calendar row into 0.
  ''' </summary>
  Sub QUI_Seccion_Partidos_Con_Calendario(ByVal iJor As Short)
    sql = "SELECT QUI.* "
    sql = sql & ", LOC.nbEquipo as nbLoc"
    sql = sql & ", VIS.nbEquipo as nbVis"
    sql = sql & ", IFNULL(CAL.Fecha,'') as FechaCAL"
    sql = sql & ", IFNULL(CAL.CodFase,0) as CodFase"
    sql = sql & ", IFNULL(CAL.Jornada,0) as Jornada"
    sql = sql & ", COM.nbCompe"
    sql = sql & " FROM Quiniela_Calendario QUI"
    sql = sql & " LEFT OUTER JOIN Competiciones COM ON COM.idCompe = QUI.idCompe"
    sql = sql & " LEFT OUTER JOIN Calendario    CAL ON CAL.idCompe = QUI.idCompe"
    sql = sql & "                                  AND CAL.idCal   = QUI.idCal"
    sql = sql & " LEFT OUTER JOIN Quiniela_Equipos LOC ON LOC.idEquipo = QUI.idLoc"
    sql = sql & " LEFT OUTER JOIN Quiniela_Equipos VIS ON VIS.idEquipo = QUI.idVis"
    sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
    sql = sql & "   AND JornadaQuiniela = " & Trim(iJor)
    sql = sql & " ORDER BY QUI.Orden"

    Dim rsPartidos As New Recordset
    rsPartidos.Open(sql, bdMySQL)
    While Not rsPartidos.EOF
      sLinea = "<Par ID=""" & Trim(rsPartidos.Fields("Orden").Value) & """"
      sLinea = sLinea & " EL=""" & ANSI_To_UTF8(Trim(rsPartidos.Fields("nbLoc").Value)) & """"
      sLinea = sLinea & " EV=""" & ANSI_To_UTF8(Trim(rsPartidos.Fields("nbVis").Value)) & """"
      sLinea = sLinea & " CEL=""" & Trim(rsPartidos.Fields("idLoc").Value) & """"
      sLinea = sLinea & " CEV=""" & Trim(rsPartidos.Fields("idVis").Value) & """"
      sLinea = sLinea & " SG=""" & Trim(rsPartidos.Fields("Signo").Value) & """"
      sLinea = sLinea & " CO=""" & Trim(rsPartidos.Fields("idCompe").Value) & """"
      sLinea = sLinea & " CF=""" & Trim(rsPartidos.Fields("CodFase").Value) & """"
      sLinea = sLinea & " JO=""" & Trim(rsPartidos.Fields("Jornada").Value) & """"
      sLinea = sLinea & " SGP=""" & Trim(rsPartidos.Fields("SignoP").Value) & """"
      sLinea = sLinea & "></Par>"
      streamWriter.WriteLine(vbTab & vbTab & sLinea)
      rsPartidos.MoveNext()
    End While
    rsPartidos.Close()
    rsPartidos = Nothing
  End Sub
  ''' <summary>
  ''' Both round numbers default to 1 and both dates to empty, so a competition with no matching
  ''' rows still produces a usable file name.
  ''' </summary>
  Sub Sacar_Datos_Competicion_Quiniela()
    Datos_QUI.idJorFin = 1
    Datos_QUI.idJorIni = 1
    Datos_QUI.sFecFin = ""
    Datos_QUI.sFecIni = ""

    sql = "SELECT * FROM Quiniela_Jornadas"
    sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
    ' An idJor of 0 picks the highest round whose idEstado is non-zero; any other value picks
    ' exactly that round.
    Select Case Datos_Param.idJor
      Case 0
        sql = sql & "   AND idEstado <> 0"
      Case Else
        sql = sql & "   AND JornadaQuiniela = " & Datos_Param.idJor.ToString
    End Select

    sql = sql & " ORDER BY JornadaQuiniela DESC"

    Dim rsJornadas As New Recordset
    rsJornadas.Open(sql, bdMySQL)
    If Not rsJornadas.EOF Then
      ' Because of the DESC order, the first row is the highest matching round, and only that row
      ' is read.
      Datos_QUI.idJorFin = CShort(rsJornadas.Fields("JornadaQuiniela").Value)
      Datos_QUI.sFecFin = CStr(rsJornadas.Fields("Fecha").Value)
    End If
    rsJornadas.Close()
    rsJornadas = Nothing

    ' idJorIni becomes the highest round with at least one match whose SignoP is neither a single
    ' space nor empty.
    sql = "SELECT MAX(JornadaQuiniela) FROM Quiniela_Calendario"
    sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
    sql = sql & "   AND SignoP NOT IN(' ', '')"

    Dim rsMaxPartidosPuntuados As New Recordset
    rsMaxPartidosPuntuados.Open(sql, bdMySQL)
    ' MAX returns NULL when no match qualifies, and in that case idJorIni keeps its default of 1.
    If Not rsMaxPartidosPuntuados.EOF AndAlso IsDBNull(rsMaxPartidosPuntuados.Fields(0).Value) = False Then
      Datos_QUI.idJorIni = CShort(rsMaxPartidosPuntuados.Fields(0).Value)
    End If
    rsMaxPartidosPuntuados.Close()
    rsMaxPartidosPuntuados = Nothing

  End Sub
End Module
