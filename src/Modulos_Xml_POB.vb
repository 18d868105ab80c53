' Builds one XML file describing a single match, then copies it to an online folder if a node
' check on the written file finds nothing wrong. POB_Preparar loads the match and calls
' POB_Generar. POB_Generar names the file, opens the shared streamWriter, and calls the section
' writers in a fixed order. Each section writer builds a line in the shared sLinea buffer and
' writes it through that writer, so they only work while POB_Generar holds the file open. The
' layout branches on Datos_Compe.idDeporte: codes 3, 103, 4 and 104 get team, player and
' per-period score sections, while 12, 112 and 212 get a two-entry result section. Statistics come
' from ADO recordsets on bdMySQL, with "0" written where no row or column applies.
Imports System.IO

Module Modulos_Xml_POB
    ''' <summary>
    ''' Runs Sacar_Datos_Partido with the competition and fixture ids from Datos_Param, then returns
    ''' POB_Generar's code unchanged and passes its message back through sMensaje.
    ''' </summary>
    Public Function POB_Preparar(ByRef sMensaje As String) As Short
        Call Sacar_Datos_Partido(Datos_Param.iCom, Datos_Param.idCal)

        POB_Preparar = POB_Generar(sMensaje)
    End Function

    ''' <summary>
    ''' Returns 0 on success. It returns -9999 when the node check reports a message, and -2003 when
    ''' the copy to the online folder fails. Exceptions raised while writing sections are not turned
    ''' into codes: they propagate after the file is closed.
    ''' </summary>
    Public Function POB_Generar(ByRef sMensaje As String) As Short
        Dim iRes As Short
        iRes = 0

        ' Worked example: TipoXml "X", iCom 42, idFas 1 and idJor 7 give "X_00042_01_07". Each
        ' "{0:00...}" pads to at least that many digits and keeps longer numbers whole.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_PAR.idFas)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_PAR.idJor)
        Select Case Datos_Compe.idDeporte
            ' For these codes the local and visitor ids are appended. For example, idLoc 15 and
            ' idVis 230 make "X_00042_01_07_00015_00230.Xml".
            Case 3, 103, 4, 104
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_PAR.idLoc)
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_PAR.idVis)
            ' For these codes the fixture id is appended instead, and sport codes outside both
            ' lists get no suffix at all.
            Case 12, 112, 212
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_PAR.idCal)
        End Select
        sFichero_XML = sFichero_XML & ".Xml"

        Dim sDirectorio As String
        ' Files are grouped in a subfolder named after the five-digit competition id under
        ' Directorio_Almacen. If that folder does not exist, the StreamWriter constructor throws
        ' DirectoryNotFoundException.
        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' Append is False, so an existing file with the same name is overwritten. Encoding.UTF8
        ' writes a byte order mark before the declaration. This is the module-level writer that
        ' every section routine below uses.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)
        Try
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<Partido>")

        '-- Datos Generales
        Call POB_Seccion_Datos_Generales()

        ' The sections between Partido tags depend on the sport code. Codes outside both lists get
        ' only the DG line and the empty Peliculas element.
        Select Case Datos_Compe.idDeporte
            Case 3, 103, 4, 104
                '-- Seccion Equipos
                Call POB_Seccion_Equipos("EquipoLocal", Datos_PAR.idLoc, Datos_PAR.nbLoc)
                Call POB_Seccion_Equipos("EquipoVisitante", Datos_PAR.idVis, Datos_PAR.nbVis)
            Case 12, 112, 212
                ' The leading tab characters only indent the output; nesting is carried by the
                ' tags themselves.
                streamWriter.WriteLine("	<RESULTADO>")
                Call POB_Seccion_Resultado()
                streamWriter.WriteLine("	</RESULTADO>")
                streamWriter.WriteLine("	<ESTADISTICAS>")
                ' Both statistics entries are written empty, with no data read for them.
                streamWriter.WriteLine("		<ESTA ID=""1""></ESTA>")
                streamWriter.WriteLine("		<ESTA ID=""2""></ESTA>")
                streamWriter.WriteLine("	</ESTADISTICAS>")
        End Select

        ' Peliculas is written empty for every sport code.
        streamWriter.WriteLine("	<Peliculas>")
        streamWriter.WriteLine("	</Peliculas>")

        Select Case Datos_Compe.idDeporte
            Case 3, 103, 4, 104
                streamWriter.WriteLine("	<EVM>")
                streamWriter.WriteLine("	</EVM>")
                streamWriter.WriteLine("	<RTCOS>")
                ' Writes one RC line per played period, read from the Calendario row, inside
                ' RTCOS.
                Call POB_Resultado_Cuartos()
                streamWriter.WriteLine("	</RTCOS>")
            Case 12, 112, 212
                streamWriter.WriteLine("	<AEs>")
                streamWriter.WriteLine("	</AEs>")
        End Select

        streamWriter.WriteLine("</Partido>")
        Catch ex As Exception
            ' A failed section leaves the file closed, not held open, and passes the error on.
            streamWriter.Close()
            streamWriter = Nothing
            Throw
        End Try

        ' The file is only complete on disk after this flush and close, which must happen before
        ' Comprobar_Nodos_Xml reads it back.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        ' The check reads the file from its storage path. Any non-empty returned message is
        ' treated as failure, and the file is then left only in the storage folder.
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<Partido>,<DG,<EquipoLocal,<EquipoLocal,<EquipoVisitante")

        If sMensaje <> "" Then
            iRes = -9999
        Else
            Try
                ' The copy keeps the same file name in the online folder. Any exception here
                ' becomes a message and code -2003 instead of propagating to the caller.
                FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                iRes = -2003
            End Try
        End If

        POB_Generar = iRes

    End Function

    ''' <summary>
    ''' Writes the single DG element with the match's general data. Its attribute set and order
    ''' differ by sport code, and POB_Generar calls it first, right after the root tag.
    ''' </summary>
    Public Sub POB_Seccion_Datos_Generales()
        Dim DatosEquiposL, DatosEquiposV As tEqu
        ' The clock is read once, so every part of the TS timestamp comes from the same instant.
        Dim dAhora As Date = My.Computer.Clock.LocalTime

        ' Team records for both sides supply the coach names, short names and country codes used
        ' below.
        DatosEquiposL = Get_Datos_Equipos(Datos_PAR.idLoc)
        DatosEquiposV = Get_Datos_Equipos(Datos_PAR.idVis)
        ' Arb1 to Arb3 read Datos_Arbitros entries 0, 1 and 2 after this call.
        Call Get_Arbitros_Partido(Datos_Param.idCal)

        Select Case Datos_Compe.idDeporte
            Case 3, 103, 4, 104
                sLinea = "<DG"
                sLinea = sLinea & " Desc=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
                ' CC and ID carry the same four-digit competition id, and Desc and DES carry the
                ' same name. For example, idCompe 7 gives "0007".
                sLinea = sLinea & " CC=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"  '-- Código de la Competición (respecto a muestra)
                sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
                sLinea = sLinea & " ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
                sLinea = sLinea & " EL=""" & ANSI_To_UTF8(Datos_PAR.nbLoc) & """"
                sLinea = sLinea & " CL=""" & String.Format("{0:00000}", Datos_PAR.idLoc) & """"
                sLinea = sLinea & " EV=""" & ANSI_To_UTF8(Datos_PAR.nbVis) & """"
                sLinea = sLinea & " CV=""" & String.Format("{0:00000}", Datos_PAR.idVis) & """"
                sLinea = sLinea & " EnL=""" & ANSI_To_UTF8(DatosEquiposL.nbEntrenador) & """"
                sLinea = sLinea & " EnV=""" & ANSI_To_UTF8(DatosEquiposV.nbEntrenador) & """"
                sLinea = sLinea & " Jn=""" & Trim(Datos_PAR.idJor) & """"
                ' Phase 0 yields an empty Fa; any other phase is padded to two digits, so 3
                ' becomes "03".
                Select Case Datos_PAR.idFas
                    Case 0
                        sLinea = sLinea & " Fa="""""
                    Case Else
                        sLinea = sLinea & " Fa=""" & String.Format("{0:00}", Datos_PAR.idFas) & """"
                End Select
                sLinea = sLinea & " Gr=""" & Trim(Datos_PAR.Grupo) & """"
                ' An empty or blank date string gives an empty Fch rather than calling the date
                ' formatter.
                Select Case Trim(Datos_PAR.sFec)
                    Case ""
                        sLinea = sLinea & " Fch="""""
                    Case Else
                        sLinea = sLinea & " Fch=""" & Formatear_Fechas(Datos_PAR.sFec, "AMD", "A/M/D") & """"
                End Select
                Select Case Trim(Datos_PAR.sHor)
                    Case ""
                        sLinea = sLinea & " HO="""""
                    Case Else
                        ' Only the first four characters of sHor are used, as hours and minutes:
                        ' "2045" becomes "20:45", and "204500" also gives "20:45".
                        sLinea = sLinea & " HO=""" & Mid(Datos_PAR.sHor, 1, 2) & ":" & Mid(Datos_PAR.sHor, 3, 2) & """"
                End Select
                sLinea = sLinea & " Est=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbEstadio)) & """"
                ' These attributes are written as fixed zeros regardless of the match data.
                sLinea = sLinea & " NEsp=""0"""
                sLinea = sLinea & " POc=""0"""
                sLinea = sLinea & " Arb1=""" & ANSI_To_UTF8(Datos_Arbitros(0).nbArbitro) & """"
                sLinea = sLinea & " Arb2=""" & ANSI_To_UTF8(Datos_Arbitros(1).nbArbitro) & """"
                sLinea = sLinea & " Arb3=""" & ANSI_To_UTF8(Datos_Arbitros(2).nbArbitro) & """"
                sLinea = sLinea & " EP=""" & Trim(Datos_PAR.idEstado) & """"
                sLinea = sLinea & " PL=""" & Trim(Datos_PAR.iResLoc) & """"
                sLinea = sLinea & " PV=""" & Trim(Datos_PAR.iResVis) & """"
                sLinea = sLinea & " Prt=""0"""
                sLinea = sLinea & " MP=""00"""
                sLinea = sLinea & " SP=""00"""
                sLinea = sLinea & " MLC=""0"""
                sLinea = sLinea & " MVC=""0"""
                sLinea = sLinea & " RPL=""0"""
                sLinea = sLinea & " RPV=""0"""
                sLinea = sLinea & " CAPA=""" & Trim(Datos_PAR.sCapaEstadio) & """"
                sLinea = sLinea & " NES=""" & Trim(Datos_PAR.idEstadio) & """"
                sLinea = sLinea & " NIV=""0"""
                sLinea = sLinea & " TCOM=""" & Trim(Datos_Compe.idTipoCompe) & """" '-- CAMPO NO OBLIGATORIO
                sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """" '-- CAMPO NO OBLIGATORIO
                sLinea = sLinea & " CORL=""" & Trim(DatosEquiposL.abrEquipo) & """"
                sLinea = sLinea & " CORV=""" & Trim(DatosEquiposV.abrEquipo) & """"
                sLinea = sLinea & " TEQU=""" & Trim(Datos_Compe.idTipoEquipo) & """"
                sLinea = sLinea & " CON8=""" & Trim(Datos_PAR.iPuestoFinal) & """"
                ' FN and FG both repeat the file name built in POB_Generar, so this routine
                ' depends on sFichero_XML having been set first.
                sLinea = sLinea & " FN=""" & sFichero_XML & """"
                sLinea = sLinea & " FG=""" & sFichero_XML & """"
                sLinea = sLinea & " P1=""""" '-- TEXTO INFORMATIVO PARTIDO PUBLICABLE (información editada)
                sLinea = sLinea & " P2=""""" '-- TEXTO INFORMATIVO PARTIDO PUBLICABLE (información editada)
                sLinea = sLinea & " P3=""""" '-- TEXTO INFORMATIVO PARTIDO PUBLICABLE (información editada)
                sLinea = sLinea & " IDPAR=""" & Trim(Datos_Param.idCal) & """"
                sLinea = sLinea & " HRI=""""" '-- TEXTO INFORMATIVO PRE-PARTIDO A AVISAR CON URGENCIA (información editada)
                sLinea = sLinea & " HRIOFF="""""   '-- TEXTO INFORMATIVO PRE-PARTIDO NO ACTUALIZABLE A AVISAR CON URGENCIA (información editada)
                ' Drops the first and last character of the trimmed list, so ",3,7," becomes "3,7".
                ' A list shorter than two characters gives an empty CTVS.
                sLinea = sLinea & " CTVS=""" & Mid(Trim(Datos_PAR.sListaTV), 2, Math.Max(Len(Trim(Datos_PAR.sListaTV)) - 2, 0)) & """"  '-- Lista de Territorios separados por comas
                ' A 14-digit local timestamp, read once: four digits for the year, then two each for month,
                ' day, hour, minute and second.
                sLinea = sLinea & " TS=""" & String.Format("{0:0000}", dAhora.Year) & String.Format("{0:00}", dAhora.Month) & String.Format("{0:00}", dAhora.Day) & String.Format("{0:00}", dAhora.Hour) & String.Format("{0:00}", dAhora.Minute) & String.Format("{0:00}", dAhora.Second) & """"
                sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
                sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
                sLinea = sLinea & " PACOIL=""" & Trim(DatosEquiposL.PaisCOI) & """"
                sLinea = sLinea & " PACOIV=""" & Trim(DatosEquiposV.PaisCOI) & """"
            Case 12, 112, 212
                '-- Tenis
                sLinea = "<DG"
                ' In this branch ID comes before Desc. Jn and Fa are always two digits, so idJor 5
                ' gives "05" here but "5" in the other branch, and phase 0 gives "00" rather than
                ' empty.
                sLinea = sLinea & " ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"   '-- ESQ no
                sLinea = sLinea & " Desc=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
                sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
                sLinea = sLinea & " Jn=""" & String.Format("{0:00}", Datos_PAR.idJor) & """"   '-- Campo Correcto en XML-210
                sLinea = sLinea & " Fa=""" & String.Format("{0:00}", Datos_PAR.idFas) & """"
                sLinea = sLinea & " Gr=""" & Trim(Datos_PAR.Grupo) & """"
                Select Case Trim(Datos_PAR.sFec)
                    Case ""
                        sLinea = sLinea & " FEC="""""
                    Case Else
                        sLinea = sLinea & " FEC=""" & Formatear_Fechas(Datos_PAR.sFec, "AMD", "A/M/D") & """"
                End Select
                ' Unlike HO in the other branch, HOR is the trimmed raw time string with no colon
                ' inserted.
                sLinea = sLinea & " HOR=""" & Trim(Datos_PAR.sHor) & """"
                sLinea = sLinea & " HRI="""""   '-- TEXTO INFORMATIVO PRE-PARTIDO A AVISAR CON URGENCIA (información editada)
                sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
                sLinea = sLinea & " TCOM=""" & Trim(Datos_Compe.idTipoCompe) & """"
                sLinea = sLinea & " IDPAR=""" & Trim(Datos_Param.idCal) & """"
                ' The set, court and condition attributes are written empty, and EST, FR and NS
                ' are fixed values.
                sLinea = sLinea & " EST=""0"""
                sLinea = sLinea & " TSET1="""""
                sLinea = sLinea & " TSET2="""""
                sLinea = sLinea & " TSET3="""""
                sLinea = sLinea & " TSET4="""""
                sLinea = sLinea & " TSET5="""""
                sLinea = sLinea & " TPIS="""""
                sLinea = sLinea & " TVTO="""""
                sLinea = sLinea & " TMPRTR="""""
                sLinea = sLinea & " TATM="""""
                sLinea = sLinea & " FN=""" & sFichero_XML & """"
                sLinea = sLinea & " FG=""" & sFichero_XML & """"
                sLinea = sLinea & " FR=""0"""
                sLinea = sLinea & " NS=""3"""
                sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
                sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
        End Select

        ' Both branches leave the element open in sLinea, so the closing is added once here.
        sLinea = sLinea & "></DG>"

        streamWriter.WriteLine("	" & sLinea)

    End Sub

    ''' <summary>
    ''' Writes the opening element named by sSeccion with team statistics and kit attributes, then
    ''' that team's players, then the closing tag. DE1 holds attribute names and DEF1 the matching
    ''' column names at the same index. The loop runs to UBound(DE1) and indexes DEF1, so both
    ''' arrays must be the same length.
    ''' </summary>
    Public Sub POB_Seccion_Equipos(ByVal sSeccion As String, ByVal iEqu As Integer, ByVal sEqu As String)
        Dim DE1, DEF1 As Object

        ' Declared as Object so each sport branch can assign a String array to the same variable.
        DE1 = ""
        DEF1 = ""

        Call Get_Datos_Equipos_Temporadas(Datos_Compe.idCompe, iEqu)
        Call Get_Datos_Equipaciones(iEqu, Datos_Equipo_idEquipacion)

        ' sSeccion is followed by a space and each attribute adds its own leading space, so the
        ' tag contains two spaces, which XML accepts.
        sLinea = "<" & sSeccion & " "
        sLinea = sLinea & " Nb=""" & ANSI_To_UTF8(Trim(sEqu)) & """"
        sLinea = sLinea & " CE=""" & String.Format("{0:00000}", iEqu) & """"

        Dim iInd As Short

        Select Case Datos_Compe.idDeporte
            Case 3, 103
                DE1 = New String() {"PM", "NC", "NA", "NBP", "NBR", "NFC", "NFR", "NRO", "NRD", "T2", "T2OK", "T3", "T3OK", "T1", "T1OK", "NTR", "NTA", "NTM"}
                ' Empty DEF1 entries make Sacar_Estadisticas_Partido_Equipo skip its query, so
                ' those attributes come out as "0" even in state 7.
                DEF1 = New String() {"C019", "", "C012", "C014", "C013", "C018", "C017", "C011", "C010", "C005", "C004", "C007", "C006", "C009", "C008", "C016", "C015", ""}

            Case 4, 104
                DE1 = New String() {"C1", "C2", "C3", "C4", "C5", "C6", "C7", "C8", "C9", "C10", "C11", "C12", "C13", "C14", "C15", "C16", "C17", "C18", "C19", "C20", "C21", "C22", "C23", "C24", "C25", "C26", "C27", "C28", "C29", "C30", "C31", "C32", "C33", "C34", "C35", "C36", "C37", "C38", "C39", "C40", "C41", "C42", "C43", "C44", "C45", "C46", "C47", "C48", "C49", "C50", "C51", "C52", "C53", "C54", "C55", "C56", "C57", "C58", "C59", "C60", "C61", "C62", "C63", "C64", "C65", "C66", "C67", "C68", "C69", "C70", "C71", "C72", "C73", "C74", "C75", "C76", "C77", "C78", "C79", "C80", "C81", "C82", "C83", "C84", "C85", "C86", "C87", "C88", "C89", "C90", "C91", "C92", "C93", "C94", "C95", "C96", "C97", "C98"}
                DEF1 = New String() {"C1", "C2", "C3", "C4", "C5", "C6", "C7", "C8", "C9", "C10", "C11", "C12", "C13", "C14", "C15", "C16", "C17", "C18", "C19", "C20", "C21", "C22", "C23", "C24", "C25", "C26", "C27", "C28", "C29", "C30", "C31", "C32", "C33", "C34", "C35", "C36", "C37", "C38", "C39", "C40", "C41", "C42", "C43", "C44", "C45", "C46", "C47", "C48", "C49", "C50", "C51", "C52", "C53", "C54", "C55", "C56", "C57", "C58", "C59", "C60", "C61", "C62", "C63", "C64", "C65", "C66", "C67", "C68", "C69", "C70", "C71", "C72", "C73", "C74", "C75", "C76", "C77", "C78", "C79", "C80", "C81", "C82", "C83", "C84", "C85", "C86", "C87", "C88", "C89", "C90", "C91", "C92", "C93", "C94", "C95", "C96", "C97", "C98"}
        End Select

        ' Only match state 7 queries the database, with one query per attribute: 18 per team for
        ' codes 3 and 103, and 98 for codes 4 and 104. Every other state writes "0" for all
        ' attributes.
        For iInd = 0 To UBound(DE1)
            Select Case Datos_PAR.idEstado
                Case 7
                    sLinea = sLinea & " " & DE1(iInd)
                    sLinea = sLinea & "=" & """"
                    sLinea = sLinea & Sacar_Estadisticas_Partido_Equipo(iEqu, Datos_PAR.idCal, DEF1(iInd)) & """"
                Case Else
                    sLinea = sLinea & " " & DE1(iInd) & "=" & """" & "0" & """"
            End Select
        Next

        Select Case Datos_Compe.idDeporte
            Case 3, 103, 4, 104
                ' The kit colours come from array_Equipacion entries 1 to 3, and UF from
                ' Datos_Equipo_idEquipacion, both read after the two loading calls above.
                sLinea = sLinea & " EC1=""" & array_Equipacion(1) & """"
                sLinea = sLinea & " EC2=""" & array_Equipacion(2) & """"
                sLinea = sLinea & " EC3=""" & array_Equipacion(3) & """"
                sLinea = sLinea & " UF=""" & Trim(Datos_Equipo_idEquipacion) & """"
        End Select

        sLinea = sLinea & ">"
        streamWriter.WriteLine("	" & sLinea)


        ' Player lines are written between this team's opening and closing tags, so they nest
        ' inside it.
        Call POB_Seccion_Jugadores(iEqu)

        sLinea = "</" & sSeccion & ">"
        streamWriter.WriteLine("	" & sLinea)

    End Sub

    ''' <summary>
    ''' Returns the first column of the first row matching the competition, fixture and team, as
    ''' trimmed text. It returns "0" when sCampoTabla is blank or no row matches. sCampoTabla is
    ''' concatenated into the SELECT as it stands.
    ''' </summary>
    Public Function Sacar_Estadisticas_Partido_Equipo(ByVal idEquipo As Integer, ByVal idCal As Integer, ByVal sCampoTabla As String) As String
        Dim RS1 As ADODB.Recordset
        Dim sRes As String

        sRes = "0"
        If Trim(sCampoTabla) <> "" Then
            sql = "SELECT " & sCampoTabla & " FROM Estadisticas_OD_Equipos_Partidos"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idCal   = " & Trim(idCal)
            sql = sql & "   AND idEquipo = " & Trim(idEquipo)

            RS1 = New ADODB.Recordset
            RS1.Open(sql, bdMySQL)
            ' Only the first matching row is read; any further rows are ignored.
            If Not RS1.EOF Then
                sRes = Trim(RS1(0).Value)
            End If
            RS1.Close()
            RS1 = Nothing
        End If

        Sacar_Estadisticas_Partido_Equipo = sRes
    End Function

    ''' <summary>
    ''' Writes one Jugador line for each season entry of the team in this competition whose idPuesto
    ''' is 1 or 10, in name order. In state 7 each player gets one statistics query. That query
    ''' selects each DEF0 expression aliased as the DE0 name at the same index, and the values are
    ''' then read back by column position, so both arrays must stay aligned.
    ''' </summary>
    Public Sub POB_Seccion_Jugadores(ByVal iEqu As Integer)
        Dim DJG As Short
        Dim RS As ADODB.Recordset
        Dim RS1 As ADODB.Recordset

        Dim DE0, DEF0 As Object

        DE0 = ""
        DEF0 = ""
        Select Case Datos_Compe.idDeporte
            Case 3, 103
                DE0 = New String() {"NP", "TJ", "CI", "NA", "NBP", "NBR", "NFC", "NFR", "NRO", "NRD", "T2", "T2OK", "T3", "T3OK", "T1", "T1OK", "NTR", "NTP", "VA"}
                ' Entries here are SQL expressions, not only column names. "C002*60 " scales a
                ' column, and the last entry adds and subtracts several columns in the query
                ' itself.
                DEF0 = New String() {"C019", "C002*60 ", "C003", "C012", "C014", "C013", "C018", "C017", "C011", "C010", "C005", "C004", "C007", "C006", "C009", "C008", "C016", "C015", "C019 + C012 + C015 + C017 + C013 + C008 + C006 + C004 + C010 + C011 - C018 - C016 - C014 - C009 - C007 - C005"}
            Case 4, 104
                DE0 = New String() {"TJ", "CI", "C1", "C2", "C3", "C4", "C5", "C6", "C7", "C8", "C9", "C10", "C11", "C12", "C13", "C14", "C15", "C16", "C17", "C18", "C19", "C20", "C21", "C22", "C23", "C24", "C25", "C26", "C27", "C28", "C29", "C30", "C31", "C32", "C33", "C34", "C35", "C36", "C37", "C38", "C39", "C40", "C41", "C42", "C43", "C44", "C45", "C46", "C47", "C48", "C49", "C50", "C51", "C52", "C53", "C54", "C55", "C56", "C57", "C58", "C59", "C60", "C61", "C62", "C63", "C64", "C65", "C66", "C67", "C68", "C69", "C70", "C71", "C72", "C73", "C74", "C75", "C76", "C77", "C78", "C79", "C80", "C81", "C82", "C83", "C84", "C85", "C86", "C87", "C88", "C89", "C90", "C91", "C92", "C93", "C94", "C95", "C96", "C97", "C98", "J1", "J2", "J3", "J4", "J5"}
                DEF0 = New String() {"TJ", "CI", "C1", "C2", "C3", "C4", "C5", "C6", "C7", "C8", "C9", "C10", "C11", "C12", "C13", "C14", "C15", "C16", "C17", "C18", "C19", "C20", "C21", "C22", "C23", "C24", "C25", "C26", "C27", "C28", "C29", "C30", "C31", "C32", "C33", "C34", "C35", "C36", "C37", "C38", "C39", "C40", "C41", "C42", "C43", "C44", "C45", "C46", "C47", "C48", "C49", "C50", "C51", "C52", "C53", "C54", "C55", "C56", "C57", "C58", "C59", "C60", "C61", "C62", "C63", "C64", "C65", "C66", "C67", "C68", "C69", "C70", "C71", "C72", "C73", "C74", "C75", "C76", "C77", "C78", "C79", "C80", "C81", "C82", "C83", "C84", "C85", "C86", "C87", "C88", "C89", "C90", "C91", "C92", "C93", "C94", "C95", "C96", "C97", "C98", "J1", "J2", "J3", "J4", "J5"}
        End Select

        '-- Sentencia Select
        sql = "SELECT TEM.idJugador as idJugador"
        sql = sql & ", nbJugador"
        ' IFNULL turns a missing dorsal into an empty string, so Dorsal="" is written rather than
        ' failing on a null.
        sql = sql & ", IFNULL(TEM.Dorsal,'') as Dorsal"
        sql = sql & ", idPuesto"
        sql = sql & ", idDemarcacion"
        sql = sql & ", idPosicion"
        sql = sql & " FROM JugadoresTemporadas TEM"
        ' The LEFT OUTER JOIN keeps season rows even when no matching Jugadores row exists.
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = TEM.idJugador"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND TEM.idEquipo = " & Trim(iEqu)
        sql = sql & "   AND idPuesto IN (1,10)"
        sql = sql & " ORDER BY nbJugador"
        RS = New ADODB.Recordset
        Try
            RS.Open(sql, bdMySQL)
            Do Until RS.EOF
                '---------------------------
                sLinea = "<Jugador Dorsal=""" & Trim(RS("Dorsal").Value) & """"
                sLinea = sLinea & " NID=""" & String.Format("{0:00000}", RS("idJugador").Value) & """"
                sLinea = sLinea & " Nb=""" & ANSI_To_UTF8(Trim(RS("nbJugador").Value)) & """"
                ' Pst is written as "10" for both idPuesto values the query accepts.
                sLinea = sLinea & " Pst=""10"""
                sLinea = sLinea & " Dem=""" & Trim(RS("idDemarcacion").Value) & """"
                Select Case Datos_PAR.idEstado
                    Case 7
                        ' Reusing the shared sql string is fine here, because RS was already
                        ' opened with the player query.
                        sql = "SELECT "
                        For DJG = 0 To UBound(DE0)
                            If DJG > 0 Then
                                sql = sql & ", "
                            End If
                            ' For codes 3 and 103 this builds, for example, "SELECT C019 AS  NP,
                            ' C002*60  AS  TJ, C003 AS  CI, ...".
                            sql = sql & DEF0(DJG) & " AS  " & DE0(DJG)
                        Next
                        sql = sql & "  FROM Estadisticas_OD_Jugadores_Partidos"
                        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                        sql = sql & "   AND idCal   = " & Trim(Datos_PAR.idCal)
                        sql = sql & "   AND idEquipo = " & Trim(iEqu)
                        sql = sql & "   AND idJugador = " & Trim(RS("idJugador").Value)

                        RS1 = New ADODB.Recordset
                        RS1.Open(sql, bdMySQL)

                        For DJG = 0 To UBound(DE0)
                            ' When the player has no statistics row, every attribute is written as
                            ' "0", the same as outside state 7.
                            If Not RS1.EOF Then
                                sLinea = sLinea & " " & DE0(DJG) & "=" & """" & Trim(RS1(DJG).Value) & """"
                            Else
                                sLinea = sLinea & " " & DE0(DJG) & "=" & """" & "0" & """"
                            End If
                        Next
                        ' RS1 is closed and cleared for each player, so the Catch block below only
                        ' closes a recordset that is still open.
                        RS1.Close()
                        RS1 = Nothing
                    Case Else
                        For DJG = 0 To UBound(DE0)
                            sLinea = sLinea & " " & DE0(DJG) & "=" & """" & "0" & """"
                        Next
                End Select
                sLinea = sLinea & "></Jugador>"
                streamWriter.WriteLine("		" & sLinea)
                '---------------------------
                RS.MoveNext()
            Loop
            RS.Close()
            RS = Nothing
        Catch ex As Exception
            ' The error is passed on, so a file missing players is not published.
            If Not RS1 Is Nothing Then RS1.Close()
            RS.Close()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Same lookup as Sacar_Estadisticas_Partido_Equipo with an extra filter on the player. It
    ''' returns the trimmed first column of the first row, or "0" when no row matches. Unlike the
    ''' team version, it has no check for a blank column name.
    ''' </summary>
    Public Function Sacar_Estadisticas_Partido_Jugador(ByVal idEquipo As Integer, ByVal idJugador As Integer, ByVal idCal As Integer, ByVal sCampoTabla As String) As String
        Dim RS1 As ADODB.Recordset
        Dim sRes As String

        sRes = "0"
        sql = "SELECT " & sCampoTabla & " FROM Estadisticas_OD_Jugadores_Partidos"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idCal   = " & Trim(idCal)
        sql = sql & "   AND idEquipo = " & Trim(idEquipo)
        sql = sql & "   AND idJugador = " & Trim(idJugador)
        RS1 = New ADODB.Recordset
        RS1.Open(sql, bdMySQL)
        If Not RS1.EOF Then
            sRes = Trim(RS1(0).Value)
        End If
        RS1.Close()
        RS1 = Nothing

        Sacar_Estadisticas_Partido_Jugador = sRes
    End Function

    ''' <summary>
    ''' Writes two RES lines: ID 1 built from the local fields and ID 2 from the visitor fields.
    ''' Score, set, serve and qualification attributes are fixed placeholders. idEquipoLoc or
    ''' idEquipoVis of 0 means a single entrant; any other value means a pair whose two names and
    ''' countries are combined.
    ''' </summary>
    Public Sub POB_Seccion_Resultado()
        Dim sPaisCOI As String = ""
        Dim sPaisCOI2 As String = ""

        '-- 1 Jugador
        sLinea = "<RES ID=""1"""

        sLinea = sLinea & " PTOS=""0"""
        sLinea = sLinea & " SET1="""""    '-- Set1
        sLinea = sLinea & " SET2="""""    '-- Set2
        sLinea = sLinea & " SET3="""""    '-- Set3
        sLinea = sLinea & " SET4="""""    '-- Set4
        sLinea = sLinea & " SET5="""""    '-- Set5
        sLinea = sLinea & " SERV=""0"""      '-- Tiene el Servicio?
        sLinea = sLinea & " CLF=""0"""       '-- Clasificado ?

        Select Case Datos_PAR.idEquipoLoc
            Case 0
                sLinea = sLinea & " PAIS=""" & Trim(Datos_PAR.sPaisL) & """"       '-- Pais
                sLinea = sLinea & " PAISCOI=""" & Get_Pais_COI(Datos_PAR.sPaisL) & """"     '-- Pais
                sLinea = sLinea & " NID=""" & Trim(Datos_PAR.idLoc) & """"
                sLinea = sLinea & " EQ=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbLoc)) & """"
                sLinea = sLinea & " NIDJUG1=""" & Trim(Datos_PAR.idLoc) & """"
                sLinea = sLinea & " JUG1=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbLoc)) & """"
                sLinea = sLinea & " NIDJUG2=""0"""
                sLinea = sLinea & " JUG2="""""
            Case Else
                sPaisCOI = Get_Pais_COI(Datos_PAR.sPaisL) '-- Pais
                sPaisCOI2 = Get_Pais_COI(Datos_PAR.sPaisL2) '-- Pais

                ' "{0,-3}" left-aligns each code in three characters without cutting longer ones.
                ' For example, "ES" and "FR" give "ES FR ".
                sLinea = sLinea & " PAIS=""" & String.Format("{0,-3}", Trim(Datos_PAR.sPaisL)) & String.Format("{0,-3}", Trim(Datos_PAR.sPaisL2)) & """"       '-- Pais
                sLinea = sLinea & " PAISCOI=""" & sPaisCOI & sPaisCOI2 & """"     '-- Pais
                sLinea = sLinea & " NID=""" & Trim(Datos_PAR.idEquipoLoc) & """"
                ' The pair's names are joined with " # ", so "A" and "B" give EQ="A # B".
                sLinea = sLinea & " EQ=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbLoc) & " # " & Trim(Datos_PAR.nbLoc2)) & """"
                ' NIDJUG1 carries the negated pair id and NIDJUG2 the pair id itself, so
                ' idEquipoLoc 12 gives "-12" and "12".
                sLinea = sLinea & " NIDJUG1=""" & Trim(Datos_PAR.idEquipoLoc * (-1)) & """"
                sLinea = sLinea & " JUG1=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbLoc)) & """"

                sLinea = sLinea & " NIDJUG2=""" & Trim(Datos_PAR.idEquipoLoc) & """"
                sLinea = sLinea & " JUG2=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbLoc2)) & """"

        End Select

        '-- Servidor
        sLinea = sLinea & " NIDJUDSRV=""0"""
        sLinea = sLinea & " NBJUDSRV="""""

        ' Rankings are only looked up for a single entrant, with selectors 1 and 2 for PAP and
        ' PCC; pairs get empty values.
        Select Case Datos_PAR.idEquipoLoc
            Case 0
                sLinea = sLinea & " PAP=""" & Get_Ranking_Tenis(Datos_PAR.idLoc, 1) & """"        '-- PAP (posición actualizada)
                sLinea = sLinea & " PCC=""" & Get_Ranking_Tenis(Datos_PAR.idLoc, 2) & """"
            Case Else
                sLinea = sLinea & " PAP="""""       '-- PAP (posición actualizada)
                sLinea = sLinea & " PCC="""""
        End Select
        sLinea = sLinea & "></RES>"

        streamWriter.WriteLine("		" & sLinea)

        '-- 2 Jugador
        sLinea = "<RES ID=""2"""
        sLinea = sLinea & " PTOS=""0"""
        sLinea = sLinea & " SET1="""""    '-- Set1
        sLinea = sLinea & " SET2="""""    '-- Set2
        sLinea = sLinea & " SET3="""""    '-- Set3
        sLinea = sLinea & " SET4="""""    '-- Set4
        sLinea = sLinea & " SET5="""""    '-- Set5
        sLinea = sLinea & " SERV=""0"""      '-- Tiene el Servicio?
        sLinea = sLinea & " CLF=""0"""      '-- Clasificado ?

        Select Case Datos_PAR.idEquipoVis
            Case 0
                sLinea = sLinea & " PAIS=""" & Trim(Datos_PAR.sPaisV) & """"               '-- Pais
                sLinea = sLinea & " PAISCOI=""" & Get_Pais_COI(Datos_PAR.sPaisV) & """"     '-- Pais
                sLinea = sLinea & " NID=""" & Trim(Datos_PAR.idVis) & """"
                sLinea = sLinea & " EQ=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbVis)) & """"
                sLinea = sLinea & " NIDJUG1=""" & Trim(Datos_PAR.idVis) & """"
                sLinea = sLinea & " JUG1=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbVis)) & """"
                sLinea = sLinea & " NIDJUG2=""0"""
                sLinea = sLinea & " JUG2="""""
            Case Else
                sPaisCOI = Get_Pais_COI(Datos_PAR.sPaisV) '-- Pais
                sPaisCOI2 = Get_Pais_COI(Datos_PAR.sPaisV2) '-- Pais

                ' Same padding as the first entry: each visitor code is left-aligned in three
                ' characters.
                sLinea = sLinea & " PAIS=""" & String.Format("{0,-3}", Trim(Datos_PAR.sPaisV)) & String.Format("{0,-3}", Trim(Datos_PAR.sPaisV2)) & """"       '-- Pais
                sLinea = sLinea & " PAISCOI=""" & sPaisCOI & sPaisCOI2 & """"     '-- Pais
                sLinea = sLinea & " NID=""" & Trim(Datos_PAR.idEquipoVis) & """"
                sLinea = sLinea & " EQ=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbVis) & " # " & Trim(Datos_PAR.nbVis2)) & """"
                ' As for the local pair, idEquipoVis 12 gives NIDJUG1 "-12" and NIDJUG2 "12".
                sLinea = sLinea & " NIDJUG1=""" & Trim(Datos_PAR.idEquipoVis * (-1)) & """"
                sLinea = sLinea & " JUG1=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbVis)) & """"

                sLinea = sLinea & " NIDJUG2=""" & Trim(Datos_PAR.idEquipoVis) & """"
                sLinea = sLinea & " JUG2=""" & ANSI_To_UTF8(Trim(Datos_PAR.nbVis2)) & """"
        End Select

        '-- Servidor
        sLinea = sLinea & " NIDJUDSRV=""0"""
        sLinea = sLinea & " NBJUDSRV="""""

        ' The rankings for this second entry are looked up with idVis.
        Select Case Datos_PAR.idEquipoLoc
            Case 0
                sLinea = sLinea & " PAP=""" & Get_Ranking_Tenis(Datos_PAR.idVis, 1) & """"        '-- PAP (posición actualizada)
                sLinea = sLinea & " PCC=""" & Get_Ranking_Tenis(Datos_PAR.idVis, 2) & """"
            Case Else
                sLinea = sLinea & " PAP="""""       '-- PAP (posición actualizada)
                sLinea = sLinea & " PCC="""""
        End Select
        sLinea = sLinea & "></RES>"
        streamWriter.WriteLine("		" & sLinea)

    End Sub

    ''' <summary>
    ''' Reads this fixture's Calendario row and writes one RC line for each numbered score pair,
    ''' ResL1/ResV1 up to ResL9/ResV9. It stops at the first pair where both values are 0. For
    ''' example, 20-18 and then 0-0 give a single RC with ID 1. If no row matches, nothing is
    ''' written and RTCOS stays empty.
    ''' </summary>
    Public Sub POB_Resultado_Cuartos()
        Dim RS As ADODB.Recordset
        Dim sCadena As String
        Dim iCont As Short

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idCal = " & Trim(Datos_PAR.idCal)

        RS = New ADODB.Recordset
        RS.Open(sql, bdMySQL)

        If Not RS.EOF Then
            iCont = 1
            Do
                ' A 0-0 pair ends the list even if later pairs hold scores. The bound of 9 stops
                ' the loop before it asks for a ResL10 column.
                If RS("ResL" & Trim(iCont)).Value = 0 And RS("ResV" & Trim(iCont)).Value = 0 Then Exit Do
                sCadena = "<RC ID=""" & Trim(iCont) & """ MLC=""" & Trim(RS("ResL" & Trim(iCont)).Value) & """ MVC=""" & Trim(RS("ResV" & Trim(iCont)).Value) & """></RC>"
                streamWriter.WriteLine("		" & sCadena)

                iCont = iCont + 1
            Loop While iCont <= 9
        End If

        ' The recordset is closed whether or not a row was found.
        RS.Close()
        RS = Nothing

    End Sub

End Module
