' Shared helpers that read competition, match, phase, team, kit, country and player data from the
' bdMySQL connection through ADODB, plus helpers for folders, a text log, date strings and an XML
' tag-count check. Each query helper builds its statement in the shared sql string, opens a
' recordset on bdMySQL, reads the first row or loops over all rows, and then closes it. Results go
' into shared records such as Datos_Compe, Datos_PAR, Datos_JOR, Array_Equipos and
' array_Equipacion, or they come back as strings such as ready-made XML attribute fragments. Some
' helpers depend on earlier calls. The attribute builders read Datos_Compe, which
' Sacar_Datos_Competicion fills. Get_Array_Datos_Equipos searches the list that
' Cargar_Array_Datos_Equipo builds. Get_Datos_Equipos_Temporadas compares against the match data
' loaded by Sacar_Datos_Partido.
Option Strict Off
Option Explicit On
''' <summary>
''' Option Strict Off lets these members use implicit conversions throughout. For example, Trim on
''' an Integer yields its digits as a string for the SQL text, and a Mid substring can be assigned
''' straight to a Short.
''' </summary>
Module Modulos_Generales
    ''' <summary>
    ''' Walks sDirectorio one segment at a time under sUnidad and creates each folder level that
    ''' does not exist yet. It returns "" when both arguments are non-blank and every creation
    ''' succeeds. If a creation fails, later segments are still attempted, and the message of the
    ''' last failure is returned.
    ''' </summary>
    Function Crear_Directorios(ByVal sUnidad As String, ByVal sDirectorio As String) As String
        Dim i As Integer
        Dim sTmp() As String
        Dim sPath As String

        Crear_Directorios = ""

        ' A blank drive or a blank directory returns "" at once, and nothing is created.
        If Trim(sUnidad) = "" Then
            Exit Function
        End If

        If Trim(sDirectorio) = "" Then
            Exit Function
        End If

        ' With "\Datos\\XML\" the split gives "", "Datos", "", "XML", "". The blank pieces come
        ' from leading, doubled or trailing backslashes and are skipped below, so only
        ' sUnidad\Datos and then sUnidad\Datos\XML are built.
        sTmp = Split(sDirectorio, "\")

        sPath = sUnidad

        For i = 0 To sTmp.Length - 1
            If Trim(sTmp(i)) <> "" Then
                sPath = sPath & "\" & sTmp(i)

                ' sPath grows by one segment per pass, so each parent exists, or has been tried,
                ' before its child.
                If My.Computer.FileSystem.DirectoryExists(sPath) = False Then
                    Try
                        System.IO.Directory.CreateDirectory(sPath)
                    Catch ex As Exception
                        ' The failure is recorded rather than rethrown, so the caller must check
                        ' the returned text to detect it.
                        Crear_Directorios = "ERROR AL CREAR DIRECTORIO!!!! " & ex.Message.ToString
                    End Try
                End If
            End If
        Next i
    End Function

    ''' <summary>
    ''' Loads the Competiciones row with idCompe = iCom into the shared Datos_Compe record and
    ''' returns True when that row exists. When no row matches, it returns False and leaves
    ''' Datos_Compe holding whatever it held before.
    ''' </summary>
    Public Function Sacar_Datos_Competicion(ByVal iCom As Integer) As Boolean
        Dim rsTmp As ADODB.Recordset

        Sacar_Datos_Competicion = False

        sql = "SELECT * FROM Competiciones"
        sql = sql & " WHERE idCompe = " & Trim(iCom)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        If Not rsTmp.EOF Then
            Datos_Compe.idDeporte = rsTmp.Fields("idDeporte").Value
            Datos_Compe.idCompe = rsTmp.Fields("idCompe").Value
            Datos_Compe.nbCompe = rsTmp.Fields("nbCompe").Value
            Datos_Compe.nbCompeOficial = rsTmp.Fields("nbCompeOficial").Value
            Datos_Compe.Temporada = rsTmp.Fields("Temporada").Value
            Datos_Compe.idTipoCompe = rsTmp.Fields("idTipoCompe").Value
            Datos_Compe.idTipoEquipo = rsTmp.Fields("idTipoEquipo").Value
            Datos_Compe.Division = rsTmp.Fields("Division").Value
            Datos_Compe.NJornadas = rsTmp.Fields("NJornadas").Value
            Datos_Compe.idTipoClasificacion = rsTmp.Fields("idTipoClasificacion").Value
            Datos_Compe.idCompeUnico = rsTmp.Fields("idCompeUnico").Value
            Datos_Compe.idCompeOpta = rsTmp.Fields("idCompeOpta").Value
            Datos_Compe.idSeasonOpta = rsTmp.Fields("idSeasonOpta").Value
            Datos_Compe.idDirectosOpta = rsTmp.Fields("idDirectosOpta").Value
            Datos_Compe.idTipoEstadio = rsTmp.Fields("idTipoEstadio").Value
            Datos_Compe.PuntosGanar = rsTmp.Fields("PuntosGanar").Value
            Datos_Compe.PuntosEmpatar = rsTmp.Fields("PuntosEmpatar").Value
            Datos_Compe.PuntosPerder = rsTmp.Fields("PuntosPerder").Value
            Datos_Compe.idEstado = rsTmp.Fields("idEstado").Value
            ' Only this field is trimmed; the others are copied as the database returns them.
            Datos_Compe.idCompeSDAPI = Trim(rsTmp.Fields("idCompeSDAPI").Value)

            Sacar_Datos_Competicion = True
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Function
    ''' <summary>
    ''' Among the competitions that share idCompeUnico and have idEstado 0, returns the one with the
    ''' highest idCompe, because the rows are sorted descending and only the first is read.
    ''' </summary>
    Public Sub Sacar_Nombre_Competicion(ByVal iComUnico As Integer, ByRef iCom As Integer, ByRef sCom As String)
        Dim rsTmp As ADODB.Recordset

        sql = "SELECT * FROM Competiciones"
        sql = sql & " WHERE idCompeUnico = " & Trim(iComUnico)
        sql = sql & "   AND idEstado = 0"
        sql = sql & " ORDER BY idCompe DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        ' The ByRef outputs are reset before reading, so when no row matches the caller receives
        ' -1 and "" rather than the values it passed in.
        iCom = -1 : sCom = ""

        If Not rsTmp.EOF Then
            iCom = rsTmp.Fields("idCompe").Value
            sCom = rsTmp.Fields("nbCompe").Value
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Sub
    ''' <summary>
    ''' Loads one Calendario row, chosen by competition and idCal, into the shared Datos_PAR record,
    ''' and returns True only when that row exists.
    ''' </summary>
    Public Function Sacar_Datos_Partido(ByVal iCom As Integer, ByVal idCal As Integer) As Boolean
        Dim rsTmp As ADODB.Recordset

        Sacar_Datos_Partido = False

        sql = "SELECT codFase"
        sql = sql & ", Jornada"
        sql = sql & ", Grupo"
        sql = sql & ", idCal"
        sql = sql & ", idLoc"
        sql = sql & ", idVis"
        sql = sql & ", nbLoc"
        sql = sql & ", nbVis"
        sql = sql & ", PaisLoc"
        sql = sql & ", PaisVis"
        sql = sql & ", Fecha"
        sql = sql & ", Hora"
        ' The joins are LEFT OUTER, so the match row is still returned when it has no stadium or
        ' no TV row.
        sql = sql & ", EST.idEstadio as idEstadio"
        sql = sql & ", EST.nbEstadio as nbEstadio"
        sql = sql & ", IFNULL(Capacidad,'') AS Capacidad"
        sql = sql & ", GSDirecto"
        ' IFNULL supplies fallback values here: Capacidad becomes "", and a missing TV list
        ' becomes ",,", which still splits on commas into three (empty) entries.
        sql = sql & ", IFNULL(idsTelevisiones,',,') AS idsTelevisiones"
        sql = sql & ", PuestoFinal"
        sql = sql & ", idLoc2"
        sql = sql & ", idVis2"
        sql = sql & ", nbLoc2"
        sql = sql & ", nbVis2"
        sql = sql & ", PaisLoc2"
        sql = sql & ", PaisVis2"
        sql = sql & ", idEquipoLoc"
        sql = sql & ", idEquipoVis"
        sql = sql & ", idCalOpta"
        sql = sql & ", idEstado"
        sql = sql & ", ResLoc"
        sql = sql & ", ResVis"

        sql = sql & " FROM Calendario CAL"
        sql = sql & " LEFT OUTER JOIN Estadios EST ON EST.idEstadio = CAL.idEstadio"
        sql = sql & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
        sql = sql & "                                 AND TV.idClase = 1"
        sql = sql & "                                 AND TV.idCategoria = 1"
        sql = sql & " WHERE idCompe = " & Trim(iCom)
        sql = sql & "   AND idCal = " & Trim(idCal)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        If Not rsTmp.EOF Then
            Datos_PAR.idEstado = rsTmp.Fields("idEstado").Value
            Datos_PAR.iResLoc = rsTmp.Fields("ResLoc").Value
            Datos_PAR.iResVis = rsTmp.Fields("ResVis").Value

            Datos_PAR.idCal = rsTmp.Fields("idCal").Value
            ' codFase and Jornada are stored as idFas and idJor; Get_Datos_Equipos_Temporadas
            ' later combines these two values.
            Datos_PAR.idFas = rsTmp.Fields("codFase").Value
            Datos_PAR.idJor = rsTmp.Fields("Jornada").Value
            Datos_PAR.Grupo = rsTmp.Fields("Grupo").Value
            Datos_PAR.idLoc = rsTmp.Fields("idLoc").Value
            Datos_PAR.idVis = rsTmp.Fields("idVis").Value
            Datos_PAR.nbLoc = rsTmp.Fields("nbLoc").Value
            Datos_PAR.nbVis = rsTmp.Fields("nbVis").Value
            Datos_PAR.sPaisL = rsTmp.Fields("PaisLoc").Value
            Datos_PAR.sPaisV = rsTmp.Fields("PaisVis").Value
            Datos_PAR.sFec = rsTmp.Fields("Fecha").Value
            Datos_PAR.sHor = rsTmp.Fields("Hora").Value
            Datos_PAR.idEstadio = rsTmp.Fields("idEstadio").Value
            Datos_PAR.nbEstadio = rsTmp.Fields("nbEstadio").Value
            Datos_PAR.sCapaEstadio = rsTmp.Fields("Capacidad").Value
            Datos_PAR.iGSDirecto = rsTmp.Fields("GSDirecto").Value
            Datos_PAR.sListaTV = rsTmp.Fields("idsTelevisiones").Value
            Datos_PAR.iPuestoFinal = rsTmp.Fields("PuestoFinal").Value
            Datos_PAR.idLoc2 = rsTmp.Fields("idLoc2").Value
            Datos_PAR.idVis2 = rsTmp.Fields("idVis2").Value
            Datos_PAR.nbLoc2 = rsTmp.Fields("nbLoc2").Value
            Datos_PAR.nbVis2 = rsTmp.Fields("nbVis2").Value
            Datos_PAR.sPaisL2 = rsTmp.Fields("PaisLoc2").Value
            Datos_PAR.sPaisV2 = rsTmp.Fields("PaisVis2").Value
            Datos_PAR.idEquipoLoc = rsTmp.Fields("idEquipoLoc").Value
            Datos_PAR.idEquipoVis = rsTmp.Fields("idEquipoVis").Value
            Datos_PAR.idCalOpta = rsTmp.Fields("idCalOpta").Value

            Sacar_Datos_Partido = True
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Function
    ''' <summary>
    ''' Counts how often each opening tag text and its matching closing text occur in the file, and
    ''' returns a message for the first tag whose counts differ, or "" when all counts match.
    ''' sNodosIni is a comma-separated list of opening texts such as "&lt;Partido,&lt;Equipo".
    ''' </summary>
    Public Function Comprobar_Nodos_Xml(ByVal sFic As String, ByVal sNodosIni As String) As String
        Dim bSalir As Boolean
        Dim x As Short
        Dim Punto As Integer, sResto As String
        Dim sNodos() As String, sNodosF() As String, aCoincidencias1() As Integer, aCoincidencias2() As Integer
        Dim sr As System.IO.StreamReader
        Dim sCadena As String

        ' The closing texts are derived by inserting a slash after every "<", so
        ' "<Partido,<Equipo" becomes "</Partido,</Equipo". The two lists therefore line up index
        ' by index.
        Dim sNodosFin As String = Replace(sNodosIni, "<", "</")

        Comprobar_Nodos_Xml = ""

        sNodos = Split(sNodosIni, ",")
        sNodosF = Split(sNodosFin, ",")

        ' ReDim takes an upper bound, so each counter array gets one slot more than the number of
        ' tags. The extra slot is never read.
        ReDim aCoincidencias1(sNodos.Length)
        ReDim aCoincidencias2(sNodosF.Length)

        ' LEEMOS EL CONTENIDO DE TODO EL FICHERO
        sr = New System.IO.StreamReader(sFic, System.Text.Encoding.UTF8, True)
        sCadena = sr.ReadToEnd()
        sr.Close()

        ' SALVAR LOS NODOS DE INICIO
        For x = 0 To sNodos.Length - 1
            aCoincidencias1(x) = 0
        Next x

        For x = 0 To sNodos.Length - 1
            ' The search restarts from the full text for every tag, so each tag's count is
            ' independent of the others.
            bSalir = False : sResto = sCadena
            Do While Not bSalir
                ' The match is a plain substring search, so an opening text also matches longer
                ' tag names that begin with it.
                Punto = InStr(sResto, sNodos(x))

                If Punto = 0 Then
                    bSalir = True
                Else
                    ' The search resumes one character past the end of the match. For example, in
                    ' "<A><A>" with tag "<A", the first match at 1 leaves "<A>", the second leaves
                    ' "", and the count is 2.
                    sResto = Mid(sResto, Punto + Len(sNodos(x)) + 1)
                    aCoincidencias1(x) = aCoincidencias1(x) + 1
                End If
            Loop
        Next x

        ' SALVAR LOS NODOS DE CIERRE
        For x = 0 To sNodosF.Length - 1
            aCoincidencias2(x) = 0
        Next x

        For x = 0 To sNodosF.Length - 1
            bSalir = False : sResto = sCadena
            Do While Not bSalir
                Punto = InStr(sResto, sNodosF(x))

                If Punto = 0 Then
                    bSalir = True
                Else
                    sResto = Mid(sResto, Punto + Len(sNodosF(x)) + 1)
                    aCoincidencias2(x) = aCoincidencias2(x) + 1
                End If
            Loop
        Next x

        ' COMPROBAR LOS NODOS
        For x = 0 To sNodos.Length - 1
            ' Pairs are compared by position, and the loop stops at the first mismatch, so at most
            ' one mismatch is reported.
            If aCoincidencias1(x) <> aCoincidencias2(x) Then
                Comprobar_Nodos_Xml = "Nodo " & sNodos(x) & " aparece " & Trim(aCoincidencias1(x)) & " veces DISTINTO de " & _
                                      sNodosF(x) & " aparece " & Trim(aCoincidencias2(x))
                Exit For
            End If
        Next x
    End Function

    ''' <summary>
    ''' Appends one line, "time: text", to the file named by FicheroLog. Any failure while opening,
    ''' writing or closing is swallowed, so a logging problem never reaches the caller.
    ''' </summary>
    Public Sub WriteLog(ByVal Texto As String)
        Dim sHora As String

        ' TimeOfDay is a Date value; assigning it to a String formats it as text using the current
        ' culture's time format.
        sHora = TimeOfDay
        ' GUARDAR EN EL ARCHIVO LOG
        Try
            ' The fixed file number 10 is opened and closed within this call, so each line is
            ' flushed immediately. If number 10 is already open elsewhere, the open throws and the
            ' line is silently dropped.
            FileOpen(10, FicheroLog, OpenMode.Append)
            PrintLine(10, Trim(sHora) & ": " & Texto)
            FileClose(10)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the local computer name, or "" if reading it throws.
    ''' </summary>
    Public Function Leer_Nombre_Maquina() As String
        Try
            Leer_Nombre_Maquina = My.Computer.Name
        Catch ex As Exception
            Leer_Nombre_Maquina = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a tEqu for one team, with its country code and coach name taken from Paises and
    ''' Entrenadores. When the team does not exist, it returns the blank defaults set below.
    ''' </summary>
    Public Function Get_Datos_Equipos(ByVal idEquipo As Integer) As tEqu
        Dim rsTmp As ADODB.Recordset
        Dim rEqu As tEqu

        sql = "SELECT nbEquipo"
        sql = sql & ", abrEquipo"
        sql = sql & ", EQU.Pais as Pais"
        sql = sql & ", IFNULL(PaisINT,'') as PaisCOI"
        sql = sql & ", EQU.idEntrenador as idEntrenador"
        sql = sql & ", IFNULL(nbEntrenador,'') as nbEntrenador"

        sql = sql & " FROM Equipos EQU"
        ' The LEFT OUTER JOINs keep the team when it has no country or coach row, and IFNULL turns
        ' those missing names into "".
        sql = sql & " LEFT OUTER JOIN Paises PAI ON PAI.Pais = EQU.Pais"
        sql = sql & " LEFT OUTER JOIN Entrenadores ENT ON ENT.idEntrenador = EQU.idEntrenador"
        sql = sql & " WHERE idEquipo = " & Trim(idEquipo)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        ' The defaults are set before reading, so a missing team yields empty strings and a coach
        ' id of 0.
        rEqu.nbEquipo = ""
        rEqu.abrEquipo = ""
        rEqu.Pais = ""
        rEqu.PaisCOI = ""
        rEqu.idEntrenador = 0
        rEqu.nbEntrenador = ""

        If Not rsTmp.EOF Then
            rEqu.nbEquipo = Trim(rsTmp.Fields("nbEquipo").Value)
            rEqu.abrEquipo = Trim(rsTmp.Fields("abrEquipo").Value)
            rEqu.Pais = Trim(rsTmp.Fields("Pais").Value)
            rEqu.PaisCOI = Trim(rsTmp.Fields("PaisCOI").Value)
            ' The trimmed text is converted back to the numeric field implicitly.
            rEqu.idEntrenador = Trim(rsTmp.Fields("idEntrenador").Value)
            rEqu.nbEntrenador = Trim(rsTmp.Fields("nbEntrenador").Value)
        End If
        rsTmp.Close()
        rsTmp = Nothing

        Get_Datos_Equipos = rEqu
    End Function
    ''' <summary>
    ''' Rebuilds the shared Array_Equipos list with one entry per EquiposTemporadas row of
    ''' competition iCom. Get_Array_Datos_Equipos can then look teams up without querying the
    ''' database.
    ''' </summary>
    Public Sub Cargar_Array_Datos_Equipo(ByVal iCom As Integer)
        Dim rsTmp As ADODB.Recordset
        Dim Equipo As New claseEqu

        sql = "SELECT TEM.idEquipo"
        sql = sql & ", IFNULL(nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(abrEquipo,'') as abrEquipo"
        sql = sql & ", IFNULL(EQU.Pais,'') as Pais"
        sql = sql & ", IFNULL(PaisINT,'') as PaisCOI"

        sql = sql & " FROM EquiposTemporadas TEM"
        ' Team rows with no match in Equipos or Paises still produce an entry; IFNULL gives their
        ' name, abbreviation and country fields as "".
        sql = sql & " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = TEM.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises  PAI ON PAI.Pais     = EQU.Pais"
        sql = sql & " WHERE idCompe = " & Trim(iCom)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        ' The list is replaced on every call, so teams loaded for a previous competition are
        ' dropped.
        Array_Equipos = New List(Of claseEqu)
        Do While Not rsTmp.EOF
            ' A fresh instance is created per row. Reusing one object would make every list item
            ' point to the same data, which would end up holding the last row's values.
            Equipo = New claseEqu
            With Equipo
                .idEquipo = Trim(rsTmp.Fields("idEquipo").Value)
                .nbEquipo = Trim(rsTmp.Fields("nbEquipo").Value)
                .abrEquipo = Trim(rsTmp.Fields("abrEquipo").Value)
                .Pais = Trim(rsTmp.Fields("Pais").Value)
                .PaisCOI = Trim(rsTmp.Fields("PaisCOI").Value)
            End With
            Array_Equipos.Add(Equipo)
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing
    End Sub
    ''' <summary>
    ''' The in-memory counterpart of Get_Datos_Equipos: it searches Array_Equipos, so
    ''' Cargar_Array_Datos_Equipo must run first. The coach fields always stay 0 and "", because the
    ''' list does not carry them.
    ''' </summary>
    Public Function Get_Array_Datos_Equipos(ByVal idEquipo As Integer) As tEqu
        Dim rEqu As tEqu

        rEqu.nbEquipo = ""
        rEqu.abrEquipo = ""
        rEqu.Pais = ""
        rEqu.PaisCOI = ""
        rEqu.idEntrenador = 0
        rEqu.nbEntrenador = ""

        For x As Short = 0 To Array_Equipos.Count - 1
            ' The first entry with the same id wins, and the loop stops there. When no entry
            ' matches, the blank defaults are returned.
            If Array_Equipos.Item(x).idEquipo = idEquipo Then
                rEqu.nbEquipo = Trim(Array_Equipos.Item(x).nbEquipo)
                rEqu.abrEquipo = Trim(Array_Equipos.Item(x).abrEquipo)
                rEqu.Pais = Trim(Array_Equipos.Item(x).Pais)
                rEqu.PaisCOI = Trim(Array_Equipos.Item(x).PaisCOI)
                Exit For
            End If
        Next x

        Get_Array_Datos_Equipos = rEqu
    End Function
    ''' <summary>
    ''' Returns the PaisINT code for a country key through a parameterised query. It returns "ZZZ"
    ''' when no Paises row matches.
    ''' </summary>
    Public Function Get_PaisCOI(ByVal sPais As String) As String
        Dim rsTmp As ADODB.Recordset
        Dim cmdTmp As ADODB.Command

        Get_PaisCOI = "ZZZ"

        sql = "SELECT * FROM Paises"
        sql = sql & " WHERE Pais = ?"

        cmdTmp = New ADODB.Command
        cmdTmp.ActiveConnection = bdMySQL
        cmdTmp.CommandText = sql
        ' The parameter's declared size is the trimmed length, kept at least 1 so that an empty
        ' key still builds a valid varchar parameter.
        cmdTmp.Parameters.Append(cmdTmp.CreateParameter("Pais", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(Trim(sPais))), Trim(sPais)))

        rsTmp = New ADODB.Recordset
        rsTmp.Open(cmdTmp)
        If Not rsTmp.EOF Then
            Get_PaisCOI = Trim(rsTmp.Fields("PaisINT").Value)
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Function
    ''' <summary>
    ''' Builds a zero-padded match code from the competition id and fields of the row rsTmp
    ''' currently points at. The caller owns that recordset and must have it positioned on a row.
    ''' The sport id iDep decides which fields are used.
    ''' </summary>
    Public Function GetCodigoPartido(ByVal iCom As Long, ByVal iDep As Integer, ByVal rsTmp As ADODB.Recordset) As String
        Dim sCod As String

        Select Case iDep
            ' For example, with competition 123, CodFase 2, Jornada 5, idLoc 45 and idVis 678,
            ' this gives "POP_00123_02_05_00045_00678".
            Case 1, 101
                sCod = "POP_"
                sCod = sCod & String.Format("{0:00000}", iCom)
                sCod = sCod & "_" & String.Format("{0:00}", rsTmp.Fields("CodFase").Value)
                sCod = sCod & "_" & String.Format("{0:00}", rsTmp.Fields("Jornada").Value)
                sCod = sCod & "_" & String.Format("{0:00000}", rsTmp.Fields("idLoc").Value)
                sCod = sCod & "_" & String.Format("{0:00000}", rsTmp.Fields("idVis").Value)

            ' Only the competition and round are used, so with the numbers above the code is
            ' "POB_00123_05".
            Case 10, 11, 9, 109
                sCod = "POB_"
                sCod = sCod & String.Format("{0:00000}", iCom)
                sCod = sCod & "_" & String.Format("{0:00}", rsTmp.Fields("Jornada").Value)

            ' The match is identified by idCal instead of the two team ids, giving, for example,
            ' "POB_00123_02_05_00009" for idCal 9.
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                sCod = "POB_"
                sCod = sCod & String.Format("{0:00000}", iCom)
                sCod = sCod & "_" & String.Format("{0:00}", rsTmp.Fields("CodFase").Value)
                sCod = sCod & "_" & String.Format("{0:00}", rsTmp.Fields("Jornada").Value)
                sCod = sCod & "_" & String.Format("{0:00000}", rsTmp.Fields("idCal").Value)

            ' Same layout as the first case, but with the "POB_" prefix.
            Case Else
                sCod = "POB_"
                sCod = sCod & String.Format("{0:00000}", iCom)
                sCod = sCod & "_" & String.Format("{0:00}", rsTmp.Fields("CodFase").Value)
                sCod = sCod & "_" & String.Format("{0:00}", rsTmp.Fields("Jornada").Value)
                sCod = sCod & "_" & String.Format("{0:00000}", rsTmp.Fields("idLoc").Value)
                sCod = sCod & "_" & String.Format("{0:00000}", rsTmp.Fields("idVis").Value)
        End Select

        GetCodigoPartido = sCod
    End Function
    ''' <summary>
    ''' Rebuilds a date string in another field order and separator style, returning "" for empty
    ''' input. The packed "AMD" and "DMA" input formats read fixed positions, so they need exactly
    ''' eight digits and no separators. Separated input may use "-", "/" or "." in both the value
    ''' and the format name.
    ''' </summary>
    Public Function Formatear_Fechas(ByVal sFechaOrigen As String, ByVal sFormatOrigen As String, ByVal sFormatDestino As String) As String
        Dim sNuevaFecha As String, sFec As String, sDia As String, sMes As String, sAno As String

        Formatear_Fechas = ""
        sAno = "" : sMes = "" : sDia = ""
        sNuevaFecha = ""

        If sFechaOrigen = "" Then
            Exit Function
        Else
            sFec = sFechaOrigen
            sFec = Replace(sFec, "/", "-")
            sFec = Replace(sFec, ".", "-")

            ' Normalising the format name lets "A/M/D" and "A.M.D" fall into the "A-M-D" case. An
            ' unrecognised origin format leaves all three parts empty.
            Select Case Replace(Replace(sFormatOrigen, "/", "-"), ".", "-")
                Case "AMD"
                    sDia = Mid(sFec, 7, 2)
                    sMes = Mid(sFec, 5, 2)
                    sAno = Mid(sFec, 1, 4)
                Case "DMA"
                    sDia = Mid(sFec, 1, 2)
                    sMes = Mid(sFec, 3, 2)
                    sAno = Mid(sFec, 5, 4)
                Case "A-M-D"
                    Dim sTmp() As String
                    sTmp = Split(sFec, "-")

                    ' Val followed by padding turns "5" into "05" and any non-numeric part into
                    ' "00". For example, the D/M/A input 5/3/ followed by a four-digit year gives
                    ' the day "05", the month "03" and the year unchanged.
                    sDia = String.Format("{0:00}", Val(sTmp(2)))
                    sMes = String.Format("{0:00}", Val(sTmp(1)))
                    sAno = String.Format("{0:0000}", Val(sTmp(0)))
                Case "D-M-A"
                    Dim sTmp() As String
                    sTmp = Split(sFec, "-")

                    sDia = String.Format("{0:00}", Val(sTmp(0)))
                    sMes = String.Format("{0:00}", Val(sTmp(1)))
                    sAno = String.Format("{0:0000}", Val(sTmp(2)))
            End Select

            ' The target is first built with dashes; the next Select swaps the dashes for the
            ' requested separator. An unrecognised destination format returns "".
            Select Case sFormatDestino
                Case "AMD", "A-M-D", "A/M/D", "A.M.D"
                    sNuevaFecha = sAno & "-" & sMes & "-" & sDia

                Case "DMA", "D-M-A", "D/M/A", "D.M.A"
                    sNuevaFecha = sDia & "-" & sMes & "-" & sAno
            End Select

            Select Case sFormatDestino
                ' The packed forms drop the separators entirely; "A-M-D" and "D-M-A" keep the
                ' dashes because neither Select case below matches them.
                Case "AMD", "DMA"
                    sNuevaFecha = Replace(sNuevaFecha, "-", "")

                Case "A/M/D", "D/M/A"
                    sNuevaFecha = Replace(sNuevaFecha, "-", "/")

                Case "A.M.D", "D.M.A"
                    sNuevaFecha = Replace(sNuevaFecha, "-", ".")
            End Select

            Formatear_Fechas = sNuevaFecha
        End If
    End Function
    ''' <summary>
    ''' Parses the date in the same way as Formatear_Fechas, adds iNroDias days, and returns the
    ''' result in sFormatDestino. Negative day counts move the date backwards.
    ''' </summary>
    Public Function Fechas_Sumar_Dias(ByVal sFechaOrigen As String, ByVal iNroDias As Short, _
                                      ByVal sFormatOrigen As String, ByVal sFormatDestino As String) As String
        Dim sFec As String, iDia As Short, iMes As Short, iAno As Short

        Fechas_Sumar_Dias = ""
        If sFechaOrigen = "" Then
            Exit Function
        Else
            sFec = sFechaOrigen
            sFec = Replace(sFec, "/", "-")
            sFec = Replace(sFec, ".", "-")

            Select Case Replace(Replace(sFormatOrigen, "/", "-"), ".", "-")
                Case "AMD"
                    ' The string pieces are converted to Short implicitly; a non-numeric piece
                    ' throws rather than becoming 0.
                    iDia = Mid(sFec, 7, 2)
                    iMes = Mid(sFec, 5, 2)
                    iAno = Mid(sFec, 1, 4)
                Case "DMA"
                    iDia = Mid(sFec, 1, 2)
                    iMes = Mid(sFec, 3, 2)
                    iAno = Mid(sFec, 5, 4)
                Case "A-M-D"
                    Dim sTmp() As String
                    sTmp = Split(sFec, "-")

                    iDia = sTmp(2)
                    iMes = sTmp(1)
                    iAno = sTmp(0)
                Case "D-M-A"
                    Dim sTmp() As String
                    sTmp = Split(sFec, "-")

                    iDia = sTmp(0)
                    iMes = sTmp(1)
                    iAno = sTmp(2)
            End Select

            ' DateSerial carries an overflowing day into the following months and years, for
            ' example day 30 plus 5 in a 30-day month becomes day 5 of the next month. The Date is
            ' then turned into text with the current culture's short date. It is read back as
            ' D/M/A, so that culture must write day first with "/", "-" or "." separators.
            sFec = DateSerial(iAno, iMes, iDia + iNroDias)
            Fechas_Sumar_Dias = Formatear_Fechas(sFec, "D/M/A", sFormatDestino)
        End If
    End Function
    ''' <summary>
    ''' Returns the fragment ` PETA="..." PGRAL="..."` for the current competition. Each event's
    ''' absolute idPruebaUnico goes to PGRAL when it is above 100 and to PETA otherwise, as
    ''' comma-separated lists in Orden order. For example, ids -3, 105 and 7 give PETA "3,7" and
    ''' PGRAL "105". Datos_Compe must be loaded first, and Datos_JOR.idJor as well for the per-round
    ''' branches.
    ''' </summary>
    Public Function Get_Atributos_PETA_PGRAL() As String
        Dim iCodPrPeta As Short
        Dim rsTmp As ADODB.Recordset
        Dim sTmpPETA As String, sTmpPGRAL As String

        ' Sport 111, and sport 11 with Division 16, read the events scheduled for the current
        ' round; every other case reads the competition template by idCompeUnico.
        Select Case Datos_Compe.idDeporte
            Case 111
                sql = "SELECT * FROM CalendarioPruebas"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                sql = sql & " ORDER BY Orden"

                rsTmp = New ADODB.Recordset
                rsTmp.Open(sql, bdMySQL)

                sTmpPETA = ""
                sTmpPGRAL = ""
                Do While Not rsTmp.EOF
                    ' Math.Abs means a negative id is classified and listed by its magnitude.
                    iCodPrPeta = Math.Abs(rsTmp.Fields("idPruebaUnico").Value)

                    If iCodPrPeta > 100 Then
                        ' A comma is added only once the list already holds an item, so neither
                        ' list has a leading comma.
                        If Trim(sTmpPGRAL) <> "" Then
                            sTmpPGRAL = sTmpPGRAL & ","
                        End If

                        sTmpPGRAL = sTmpPGRAL & Trim(iCodPrPeta)
                    Else
                        If Trim(sTmpPETA) <> "" Then
                            sTmpPETA = sTmpPETA & ","
                        End If

                        sTmpPETA = sTmpPETA & Trim(iCodPrPeta)
                    End If

                    rsTmp.MoveNext()
                Loop
                rsTmp.Close()

                Get_Atributos_PETA_PGRAL = " PETA=" & Chr(34) & sTmpPETA & Chr(34) & " PGRAL=" & Chr(34) & sTmpPGRAL & Chr(34)
            Case 11
                Select Case Datos_Compe.Division
                    Case 16
                        sql = "SELECT * FROM CalendarioPruebas"
                        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                        sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)
                        sql = sql & " ORDER BY Orden"

                        rsTmp = New ADODB.Recordset
                        rsTmp.Open(sql, bdMySQL)

                        sTmpPETA = ""
                        sTmpPGRAL = ""
                        Do While Not rsTmp.EOF
                            iCodPrPeta = Math.Abs(rsTmp.Fields("idPruebaUnico").Value)

                            If iCodPrPeta > 100 Then
                                If Trim(sTmpPGRAL) <> "" Then
                                    sTmpPGRAL = sTmpPGRAL & ","
                                End If

                                sTmpPGRAL = sTmpPGRAL & Trim(iCodPrPeta)
                            Else
                                If Trim(sTmpPETA) <> "" Then
                                    sTmpPETA = sTmpPETA & ","
                                End If

                                sTmpPETA = sTmpPETA & Trim(iCodPrPeta)
                            End If

                            rsTmp.MoveNext()
                        Loop
                        rsTmp.Close()

                        Get_Atributos_PETA_PGRAL = " PETA=" & Chr(34) & sTmpPETA & Chr(34) & " PGRAL=" & Chr(34) & sTmpPGRAL & Chr(34)
                    Case Else
                        ' The template query skips events whose absolute id is 0 or 30.
                        sql = "SELECT * FROM CalendarioPruebasPlantilla"
                        sql = sql & " WHERE idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
                        sql = sql & "   AND abs(idPruebaUnico) NOT IN (0,30)"
                        sql = sql & " ORDER BY Orden"

                        rsTmp = New ADODB.Recordset
                        rsTmp.Open(sql, bdMySQL)

                        sTmpPETA = ""
                        sTmpPGRAL = ""
                        Do While Not rsTmp.EOF
                            iCodPrPeta = Math.Abs(rsTmp.Fields("idPruebaUnico").Value)

                            If iCodPrPeta > 100 Then
                                If Trim(sTmpPGRAL) <> "" Then
                                    sTmpPGRAL = sTmpPGRAL & ","
                                End If

                                sTmpPGRAL = sTmpPGRAL & Trim(iCodPrPeta)
                            Else
                                If Trim(sTmpPETA) <> "" Then
                                    sTmpPETA = sTmpPETA & ","
                                End If

                                sTmpPETA = sTmpPETA & Trim(iCodPrPeta)
                            End If

                            rsTmp.MoveNext()
                        Loop
                        rsTmp.Close()

                        Select Case Datos_Compe.idDeporte
                            ' In this branch the sport is always 11, so an empty PGRAL is always
                            ' replaced by "101,104".
                            Case 10, 11:
                                If sTmpPGRAL = "" Then
                                    sTmpPGRAL = "101,104"
                                End If
                        End Select

                        Get_Atributos_PETA_PGRAL = " PETA=" & Chr(34) & sTmpPETA & Chr(34) & " PGRAL=" & Chr(34) & sTmpPGRAL & Chr(34)
                End Select
            Case Else
                sql = "SELECT * FROM CalendarioPruebasPlantilla"
                sql = sql & " WHERE idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
                sql = sql & "   AND abs(idPruebaUnico) NOT IN (0,30)"
                sql = sql & " ORDER BY Orden"

                rsTmp = New ADODB.Recordset
                rsTmp.Open(sql, bdMySQL)

                sTmpPETA = ""
                sTmpPGRAL = ""
                Do While Not rsTmp.EOF
                    iCodPrPeta = Math.Abs(rsTmp.Fields("idPruebaUnico").Value)

                    If iCodPrPeta > 100 Then
                        If Trim(sTmpPGRAL) <> "" Then
                            sTmpPGRAL = sTmpPGRAL & ","
                        End If

                        sTmpPGRAL = sTmpPGRAL & Trim(iCodPrPeta)
                    Else
                        If Trim(sTmpPETA) <> "" Then
                            sTmpPETA = sTmpPETA & ","
                        End If

                        sTmpPETA = sTmpPETA & Trim(iCodPrPeta)
                    End If

                    rsTmp.MoveNext()
                Loop
                rsTmp.Close()

                ' Sport 11 never reaches this branch, so only sport 10 gets the "101,104" fallback
                ' here.
                Select Case Datos_Compe.idDeporte
                    Case 10, 11:
                        If sTmpPGRAL = "" Then
                            sTmpPGRAL = "101,104"
                        End If
                End Select

                Get_Atributos_PETA_PGRAL = " PETA=" & Chr(34) & sTmpPETA & Chr(34) & " PGRAL=" & Chr(34) & sTmpPGRAL & Chr(34)
        End Select
    End Function
    ''' <summary>
    ''' Returns the fragment ` NFAS="..." NJOR="..." NGRU="..."` for Datos_Compe. A competition with
    ''' a fixed round count reports no phases or groups. Otherwise, the phases are listed from the
    ''' highest CodFase down, as three comma lists aligned by position.
    ''' </summary>
    Public Function Get_Atributos_NFAS_NJOR_NGRU() As String
        Dim rsTmp As ADODB.Recordset
        Dim sTmpNFAS As String, sTmpNJOR As String, sTmpNGRU As String

        ' For example, a competition with 38 rounds gives NFAS "0", NJOR "38" and NGRU "0" without
        ' querying the database.
        If Datos_Compe.NJornadas <> 0 Then
            Get_Atributos_NFAS_NJOR_NGRU = " NFAS=" & Chr(34) & "0" & Chr(34) & " NJOR=" _
                                           & Chr(34) & Trim(Datos_Compe.NJornadas) & Chr(34) & " NGRU=" & Chr(34) & "0" & Chr(34)
        Else
            sql = "SELECT * FROM CompeticionesFases "
            sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
            sql = sql & " ORDER BY CodFase DESC"
            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdMySQL)

            sTmpNFAS = "" : sTmpNJOR = "" : sTmpNGRU = ""
            Do While Not rsTmp.EOF
                If Trim(sTmpNFAS) <> "" Then
                    sTmpNFAS = sTmpNFAS & ","
                End If
                sTmpNFAS = sTmpNFAS & Trim(rsTmp.Fields("CodFase").Value)

                If Trim(sTmpNJOR) <> "" Then
                    sTmpNJOR = sTmpNJOR & ","
                End If
                sTmpNJOR = sTmpNJOR & Trim(rsTmp.Fields("NJornadas").Value)

                If Trim(sTmpNGRU) <> "" Then
                    sTmpNGRU = sTmpNGRU & ","
                End If

                ' A phase of type 3 with 0 groups is reported as 1 group. For example, phase 2 (6
                ' rounds, type 3, 0 groups) and phase 1 (1 round, type 1, 0 groups) give NFAS
                ' "2,1", NJOR "6,1" and NGRU "1,0".
                Select Case rsTmp.Fields("TFases").Value
                    Case 3
                        If rsTmp.Fields("NGrupos").Value = 0 Then
                            sTmpNGRU = sTmpNGRU & "1"
                        Else
                            sTmpNGRU = sTmpNGRU & Trim(rsTmp.Fields("NGrupos").Value)
                        End If
                    Case Else
                        sTmpNGRU = sTmpNGRU & Trim(rsTmp.Fields("NGrupos").Value)
                End Select

                rsTmp.MoveNext()
            Loop
            rsTmp.Close()
            rsTmp = Nothing

            Get_Atributos_NFAS_NJOR_NGRU = " NFAS=" & Chr(34) & sTmpNFAS & Chr(34) & " NJOR=" _
                                           & Chr(34) & sTmpNJOR & Chr(34) & " NGRU=" & Chr(34) & sTmpNGRU & Chr(34)
        End If
    End Function
    ''' <summary>
    ''' Returns one column of a team, named by sCampo, as trimmed text, or "0" when the team does
    ''' not exist or the value is NULL. sCampo must be an actual Equipos column, because it is used
    ''' both in the SELECT and for the field lookup.
    ''' </summary>
    Public Function Get_Atributos_Equipos(ByVal iEqu As Integer, ByVal sCampo As String) As String
        Dim rsTmp As ADODB.Recordset

        sql = "SELECT " & sCampo & " FROM Equipos"
        sql = sql & " WHERE idEquipo = " & Trim(iEqu)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then
            If IsDBNull(rsTmp.Fields(sCampo).Value) = False Then
                Get_Atributos_Equipos = Trim(rsTmp.Fields(sCampo).Value)
            Else
                Get_Atributos_Equipos = "0"
            End If
        Else
            Get_Atributos_Equipos = "0"
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Function
    ''' <summary>
    ''' Same lookup as Get_PaisCOI, but it returns "" both for a missing country and for a NULL
    ''' PaisINT.
    ''' </summary>
    Public Function Get_Pais_COI(ByVal sSiglas As String) As String
        Dim rsTmp As ADODB.Recordset
        Dim cmdTmp As ADODB.Command
        ' This local sql hides the shared one, so this call leaves the shared statement text
        ' unchanged.
        Dim sql As String

        Get_Pais_COI = ""
        sql = "SELECT PaisINT FROM Paises " _
            & " WHERE Pais = ?"

        cmdTmp = New ADODB.Command
        cmdTmp.ActiveConnection = bdMySQL
        cmdTmp.CommandText = sql
        cmdTmp.Parameters.Append(cmdTmp.CreateParameter("Pais", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(Trim(sSiglas))), Trim(sSiglas)))

        rsTmp = New ADODB.Recordset
        rsTmp.Open(cmdTmp)
        If Not rsTmp.EOF Then
            If IsDBNull(rsTmp.Fields("PaisINT").Value) = False Then
                Get_Pais_COI = Trim(rsTmp.Fields("PaisINT").Value)
            Else
                Get_Pais_COI = ""
            End If
        Else
            Get_Pais_COI = ""
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Function
    ''' <summary>
    ''' Returns the first character of the team's Grupo value, or "" when the team does not exist or
    ''' Grupo is blank.
    ''' </summary>
    Public Function Ver_Conferencia(ByVal iEqu As Integer) As String
        Dim rsTmp As ADODB.Recordset
        Dim sReturn As String

        sReturn = ""

        sql = "SELECT * FROM Equipos "
        sql = sql & " WHERE idEquipo = " & Trim(iEqu)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        If Not rsTmp.EOF Then
            If Trim(rsTmp.Fields("Grupo").Value) <> "" Then
                sReturn = Mid(rsTmp.Fields("Grupo").Value, 1, 1)
            End If
        End If
        rsTmp.Close()
        rsTmp = Nothing

        Ver_Conferencia = sReturn
    End Function
    ''' <summary>
    ''' Fills the phase-title table, indexed by phase code counting back from the final: 1 is the
    ''' final, 2 the semifinals, 3 the quarterfinals and 4 the last sixteen. Codes 5 to 10 are
    ''' numbered rounds, where 10 is the first. Code 0 maps to "". The table needs at least indices
    ''' 0 to 10.
    ''' </summary>
    Public Sub Cargar_Fases()
        Array_Titulos_Fases(10) = "1ª Ronda"
        Array_Titulos_Fases(9) = "2ª Ronda"
        Array_Titulos_Fases(8) = "3ª Ronda"
        Array_Titulos_Fases(7) = "4ª Ronda"
        Array_Titulos_Fases(6) = "5ª Ronda"
        Array_Titulos_Fases(5) = "6ª Ronda"
        Array_Titulos_Fases(4) = "Octavos"
        Array_Titulos_Fases(3) = "Cuartos"
        Array_Titulos_Fases(2) = "Semifinales"
        Array_Titulos_Fases(1) = "Final"
        Array_Titulos_Fases(0) = ""
    End Sub
    ''' <summary>
    ''' Loads the type, qualifier count, group count, win count and description of phase iFas of
    ''' competition Datos_Param.iCom into Datos_JOR.
    ''' </summary>
    Public Sub Get_Sacar_Tipo_de_Fase(ByVal iFas As Short)
        Dim rsTmp As ADODB.Recordset

        ' The fields are reset first, so a phase with no row leaves zeros and "" instead of the
        ' previous phase's values.
        Datos_JOR.idTipoFas = 0 : Datos_JOR.iNroCLF = 0 : Datos_JOR.NGrupos = 0
        Datos_JOR.NVictorias = 0 : Datos_JOR.nbFase = ""

        sql = "SELECT TFases, NClasificados, NGrupos, NVictorias, DesFase FROM CompeticionesFases "
        sql = sql & " WHERE idCompe = " & Trim(Datos_Param.iCom)
        sql = sql & "   AND codFase = " & Trim(iFas)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        If Not rsTmp.EOF Then
            Datos_JOR.idTipoFas = rsTmp.Fields("TFases").Value
            Datos_JOR.iNroCLF = rsTmp.Fields("NClasificados").Value
            Datos_JOR.NGrupos = rsTmp.Fields("NGrupos").Value
            Datos_JOR.NVictorias = rsTmp.Fields("NVictorias").Value
            Datos_JOR.nbFase = rsTmp.Fields("DesFase").Value
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Sub
    ''' <summary>
    ''' Sets the three shared Datos_Equipo values for one team in one competition. Without a row
    ''' they stay -1, 1 and 0.
    ''' </summary>
    Public Sub Get_Datos_Equipos_Temporadas(ByVal iCom As Integer, ByVal iEqu As Integer)
        Dim rsTmp As ADODB.Recordset

        sql = "SELECT * FROM EquiposTemporadas"
        sql = sql & " WHERE idCompe = " & Trim(iCom)
        sql = sql & "   AND idEquipo = " & Trim(iEqu)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        Datos_Equipo_idSistema = -1
        Datos_Equipo_idEquipacion = 1
        Datos_Equipo_Convocatoria = 0

        If Not rsTmp.EOF Then
            Datos_Equipo_idSistema = rsTmp.Fields("idSistema").Value
            ' Kit number 1 is kept unless the row names a positive one.
            If rsTmp.Fields("idEquipacion").Value > 0 Then
                Datos_Equipo_idEquipacion = rsTmp.Fields("idEquipacion").Value
            End If
            ' The confirmed round is stored as phase times 100 plus round. For example, phase 2
            ' round 5 is 205, so Datos_PAR must hold the current match from Sacar_Datos_Partido
            ' before this call.
            If Datos_PAR.idJor + (Datos_PAR.idFas * 100) = rsTmp.Fields("JorFaseConfirmada").Value Then
                Datos_Equipo_Convocatoria = 1
            End If
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Sub
    ''' <summary>
    ''' Fills array_Equipacion with the upper-cased colour code of each garment of one kit, using
    ''' idPrenda as the index.
    ''' </summary>
    Public Sub Get_Datos_Equipaciones(ByVal iEqu As Integer, ByVal iEquipacion As Integer)
        Dim rsTmp As ADODB.Recordset

        ' ReDim without Preserve clears all four slots (0 to 3), so garments missing from the
        ' query stay Nothing. An idPrenda outside 0 to 3 raises an index error.
        ReDim array_Equipacion(3)

        sql = "SELECT * FROM Equipaciones"
        sql = sql & " WHERE idEquipo = " & Trim(iEqu)
        sql = sql & "   AND idEquipacion = " & Trim(iEquipacion)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        Do While Not rsTmp.EOF
            array_Equipacion(rsTmp.Fields("idPrenda").Value) = UCase(rsTmp.Fields("codColorHtml").Value)
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing
    End Sub
    ''' <summary>
    ''' Returns the player's trimmed abbreviation, or "" when no Jugadores row matches.
    ''' </summary>
    Public Function Get_Abr_Jugador(ByVal idJugador As Integer) As String
        Dim rsTmp As ADODB.Recordset

        Get_Abr_Jugador = ""

        sql = "SELECT abrJugador FROM Jugadores"
        sql = sql & " WHERE idJugador = " & Trim(idJugador)

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)
        If Not rsTmp.EOF Then
            Get_Abr_Jugador = Trim(rsTmp.Fields("abrJugador").Value)
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Function
End Module
