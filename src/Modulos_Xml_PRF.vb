Option Strict Off
Option Explicit On

Imports ADODB
Imports System
Imports System.IO
Imports Microsoft.VisualBasic

Module Modulos_Xml_PRF

#Region "FUNCIONES PRINCIPALES DEL MODULO "

	' *******************************************************
	'Preparar para Generar XML de Previas Resumen
	'08-08-2007
	' *******************************************************
	Function PRF_Preparar(ByRef sMensaje As String) As Short

        Dim iRes As Short
        Dim Resultado As Short = 0

        ' =====================================================================

        ' MOTOR.
        Select Case Datos_Compe.idDeporte

            ' Sports 10 and 11 take their own path and skip everything below.
            Case 10, 11

                Resultado = PRF_MOTOR_Preparar(sMensaje)

            Case Else

                ' OTROS DEPORTES.
                ' =====================================================================

                ' Para Futbol abrimos la base de datos de estadisticas de la competicion.
                Select Case Datos_Compe.idDeporte
                    Case 1, 101
                        ' The statistics database is opened before PRF_Nivel_Competicion, which
                        ' reads it, and before the sections that test bExiste_Gral.
                        iRes = PRF_Abrir_BBDD_Estadisticas(sMensaje)
                        ' Any error code from opening returns at once, before the XML file is
                        ' created.
                        If iRes <> 0 Then
                            Resultado = iRes
                            PRF_Preparar = Resultado
                            Exit Function
                        End If
                End Select

                ' PARA ESTE PARTIDO Y LA CATEGORIA_______________________________________________________________________

                Datos_Compe.iNivelCompe = PRF_Nivel_Competicion()

                ' Cargamos los equipos de la calendario (COM) y los equipos TV.
                Sacar_Datos_Partido(Datos_Param.iCom, Datos_Param.idCal)

                ' Generamos las previas.    
                Resultado = PRF_Generar(sMensaje)

                ' Para Futbol cerramos la base de datos de estadisticas si se abrio.
                Select Case Datos_Compe.idDeporte
                    Case 1, 101
                        ' bdEst_Gral is opened only when the file existed, so it is closed under
                        ' the same test.
                        If bExiste_Gral Then
                            bdEst_Gral.Close()
                        End If
                End Select

        End Select

        PRF_Preparar = Resultado

    End Function

	' *******************************************************
	' GENERAR XML DE PREVIAS
	'16-03-2001
	' *******************************************************
	Public Function PRF_Generar(ByRef sMensaje As String) As Short
		Dim Resultado As Short = 0
        Dim sSubDirectorio As String

		' =====================================================================
		' PREPARACION Y GENERACION
		' =====================================================================

		' GENERAMOS EL NOMBRE DEL FICHERO XML
		sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
		' Every part of the name is zero-padded: competition 123, phase 2, matchday 7 and teams 45
		' and 678 give TipoXml_00123_02_07_00045_00678.Xml.
		sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_PAR.idFas)
		sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_PAR.idJor)
		sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_PAR.idLoc)
		sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_PAR.idVis)
		sFichero_XML = sFichero_XML & ".Xml"

		' PREPARAMOS EL FICHERO XML  
		sSubDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
		' False overwrites any existing file with the same name, and Encoding.UTF8 writes a byte
		' order mark. The writer is module-level and every section writes through it, so it must
		' be opened before them and closed after them.
		streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, False, System.Text.Encoding.UTF8)

		streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
		streamWriter.WriteLine("<Previas>")

		' SECCIONES DE LAS PREVIAS
		' =====================================================================
		PRF_Seccion_Datos_Generales()
		' Sections run in this order, which is the order of their elements inside Previas.
		PRF_Seccion_Clf_Actual()
		PRF_Seccion_Resultados()
		PRF_Seccion_Historico_Resultados()
		PRF_Seccion_Historico_Palmares()
		PRF_Seccion_Estadisticas(1)
		PRF_Seccion_Estadisticas(2)
		PRF_Seccion_Estadisticas(3)

		' FINALIZAR FICHERO XML
		' =====================================================================
		streamWriter.WriteLine("</Previas>")
		streamWriter.Flush()
		streamWriter.Close()
		streamWriter = Nothing

		' COPIA EL XML ALMACEN EN EL DIRECTORIO ONLINE
		' =====================================================================
		If sMensaje <> "" Then
			Resultado = -9999
		Else
			Try
				FileCopy(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
			Catch myExpcetion As Exception
                ' A failed copy leaves the storage file in place and returns -2003, with both
                ' paths in the message.
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
				Resultado = -2003
			End Try
		End If

		' SALIDA DE LA FUNCION
		PRF_Generar = Resultado

	End Function


	' ************************************************************
	' GENERAR CLASIFICACION ACTUAL
	'20-02-2007
	' ************************************************************
	Public Sub PRF_Seccion_Clf_Actual()
		Dim iJor As Short

		' Cargamos el tipo de fase  idTipoFase.
		Get_Sacar_Tipo_de_Fase(Datos_PAR.idFas)

		' Jornada para la clasificacion a sacar.
		iJor = PRF_Maxima_Jornada_Clasificacion()

		streamWriter.WriteLine(vbTab & "<ClfActual>")

		' Si es una liga o se trata de un Fase de Grupos.
		Select Case Datos_Compe.idTipoCompe
			' Leagues (idTipoCompe 1) and grouped phases read standings that are already stored in
			' Clasificacion.
			Case 1

				' CLASIFICACION LOCAL
				PRF_Seccion_Clf_Clasificacion(iJor, Datos_PAR.idLoc, Datos_PAR.nbLoc, 1)

				' CLASIFICACION VISITANTE
				PRF_Seccion_Clf_Clasificacion(iJor, Datos_PAR.idVis, Datos_PAR.nbVis, 2)

			Case Else

				' With no groups, the standings are rebuilt from played calendar matches, without
				' position or points.
				If Datos_JOR.NGrupos = 0 Then

					' El partido se juega en una grupo o fase unica.
					' En este caso, sacamos la clasificacion calculando los datos de la clasifiacion por partidos

					PRF_Seccion_Clf_Calendario(Datos_PAR.idLoc, Datos_PAR.nbLoc, 1)
					PRF_Seccion_Clf_Calendario(Datos_PAR.idVis, Datos_PAR.nbVis, 2)

				Else

					' El partido se juega en una grupo o fase de promocion.
					' En este caso, cargamos la clasifiacion en el liguero de la Clasifiaciones ya calculadas 
					' para todas las jornadas del total de grupos a traves de la tabla de la clasifiacion.

					' CLASIFICACION LOCAL
					PRF_Seccion_Clf_Clasificacion(iJor, Datos_PAR.idLoc, Datos_PAR.nbLoc, 1)

					' CLASIFICACION VISITANTE
					PRF_Seccion_Clf_Clasificacion(iJor, Datos_PAR.idVis, Datos_PAR.nbVis, 2)

				End If

		End Select

		streamWriter.WriteLine(vbTab & "</ClfActual>")

	End Sub

	' ************************************************************
	' GENERAR RESULTADOS
	'01-03-2007
	' ************************************************************
	Public Sub PRF_Seccion_Resultados()

		streamWriter.WriteLine(vbTab & "<Resultados>")

		Select Case Datos_Compe.idTipoCompe
			Case 1

				' RESULTADOS EQUIPO LOCAL
				PRF_Seccion_Resultados_Detalle(Datos_PAR.idLoc, Datos_PAR.nbLoc, 1)

				' FORMA EQUIPO VISITANTE
				PRF_Seccion_Resultados_Detalle(Datos_PAR.idVis, Datos_PAR.nbVis, 2)
			Case Else

				' FORMA EQUIPO LOCAL.
				' Sacamos todos los resultados sin tener en cuenta: grupo o jornada
				PRF_Seccion_Resultados_Detalle(Datos_PAR.idLoc, Datos_PAR.nbLoc, 1)

				' FORMA EQUIPO VISITANTE.
				' Sacamos todos los resultados sin tener en cuenta: grupo o jornada
				PRF_Seccion_Resultados_Detalle(Datos_PAR.idVis, Datos_PAR.nbVis, 2)
		End Select

		streamWriter.WriteLine(vbTab & "</Resultados>")

	End Sub

	' ************************************************************
	' GENERAR HISTORICO RESULTADOS
    '17-07-2009
	' ************************************************************
	Public Sub PRF_Seccion_Historico_Resultados()
		Dim bdHis As Connection
		Dim sNombreBD_Historico As String = ""

		Select Case Datos_Compe.idDeporte
			' Only sports 1, 3 and 4 have a history file. For any other sport, or when the file is
			' missing, the whole Historico element is left out of the XML.
			Case 1
				sNombreBD_Historico = "HistoricoRes"
			Case 3
				sNombreBD_Historico = "HistoricoResBC"
			Case 4
				sNombreBD_Historico = "HistoricoResBM"
			Case 2
				Exit Sub
			Case Else
				Exit Sub
		End Select

		'Abrimos base de datos mdb si existe
		If Not My.Computer.FileSystem.FileExists(Datos_DLL.Unidad_Servidor & "\Drasara\Historicos\" & sNombreBD_Historico & ".mdb") Then
			Exit Sub
		End If

		bdADO = New ADOconnection
		' bdADO is module-level and only needed to open the connection, so it is released at once.
		bdHis = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, "\Drasara\Historicos\", sNombreBD_Historico, 5)
		bdADO = Nothing

		' GENERAR HISTORICO RESULTADO_______________________________________________________
		PRF_Seccion_Historico_Resultados_Detalle(bdHis)

		' CERRAR BASE DE DATOS MDB
		bdHis.Close()

	End Sub

	' ************************************************************
	' GENERAR ESTADISTICAS EQUIPOS
	'21-08-2009
	' ************************************************************
	Public Sub PRF_Seccion_Estadisticas(ByVal iOpcion As Short)
		Dim bdPrevias As Connection
		Dim sNombreBD_Previas As String = "IdiomasPrevias"

		' Abrimos la base de datos mdb de previas si existe
		If Not My.Computer.FileSystem.FileExists(Datos_DLL.Unidad_Servidor & "\Drasara\BasesDatos\" & sNombreBD_Previas & ".mdb") Then
			Exit Sub
		End If

		bdADO = New ADOconnection
        bdPrevias = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, "\Drasara\BasesDatos\", sNombreBD_Previas, 5)
        bdADO = Nothing

		Select Case iOpcion
			Case 1
				'Generar Estadisticas de Equipos
				PRF_Seccion_Estadisticas_Equipos(bdPrevias)
			Case 2
				' AccJugadores is omitted entirely without the general database, whereas
				' AccEquipos and the star section still write zero-filled content.
				If bExiste_Gral Then

					'Generar Estadisticas de Jugadores
					PRF_Seccion_Estadisticas_Jugadores(bdPrevias)

				End If
			Case 3
				'Generar Estadisticas de Estrellas
				PRF_Seccion_Estadisticas_Estrellas(bdPrevias)
		End Select

		bdPrevias.Close()

	End Sub

    ' ************************************************************
    ' G E N E R A R     H I S T O R I C O S     P A L M A R E S
    '05-10-2010
    ' ************************************************************
    Public Sub PRF_Seccion_Historico_Palmares()
        Dim bdHis As Connection
        Dim sNombreBD_Historico As String = ""

        Select Case Datos_Compe.idDeporte
            ' Uses the same history file as the results history. Without it, the Palmares element
            ' is left out entirely.
            Case 1
                sNombreBD_Historico = "HistoricoRes"
            Case 3
                sNombreBD_Historico = "HistoricoResBC"
            Case 4
                sNombreBD_Historico = "HistoricoResBM"
            Case 2
                Exit Sub
            Case Else
                Exit Sub
        End Select

        'Abrimos base de datos mdb si existe
        If Not My.Computer.FileSystem.FileExists(Datos_DLL.Unidad_Servidor & "\Drasara\Historicos\" & sNombreBD_Historico & ".mdb") Then
            Exit Sub
        End If

        bdADO = New ADOconnection
        bdHis = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, "\Drasara\Historicos\", sNombreBD_Historico, 5)
        bdADO = Nothing

        ' GENERAR HISTORICO PALMARES_______________________________________________________
        PRF_Seccion_Historico_Palmares_Detalle(bdHis)

        ' CERRAR BASE DE DATOS MDB
        bdHis.Close()

	End Sub

#End Region

#Region "FUNCIONES AUXILIARES DEL MODULO"

	' ************************************************************
	' GENERAR ZONA DE CLASIFICACION SEGUN CLASIFICACION
	'23-03-2015
	' ************************************************************
	Public Sub PRF_Seccion_Clf_Clasificacion(ByVal iJor As Short, ByVal iEqu As Integer, ByVal sEqu As String, ByVal iNro As Short)

		' Sin jornada de clasificacion no hay datos.
		If iJor = -1 Then
			Exit Sub
		End If

		' BUSCAMOS EL PUESTO Y EL DETALLE DE LA CLASIFICACION.
		sql = "SELECT * FROM Clasificacion"
		' Reads the stored row of team iEqu at matchday iJor, the latest one before the current
		' matchday.
		sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
		sql = sql & "   AND codFase = " & Trim(Datos_PAR.idFas)
		sql = sql & "   AND Jornada = " & Trim(iJor)
		sql = sql & "   AND idEquipo = " & Trim(iEqu)

        Dim rsTmp As New ADODB.Recordset
		rsTmp.Open(sql, bdMySQL)

		If Not (rsTmp.EOF) Then
            lPU = Trim(rsTmp.Fields("Puesto").Value)
            lPT = Trim(rsTmp.Fields("NPuntos").Value)
            lPJ = Trim(rsTmp.Fields("NPartidosJugados").Value)
            lPG = Trim(rsTmp.Fields("NPartidosGanados").Value)
            lPE = Trim(rsTmp.Fields("NPartidosEmpatados").Value)
            lPP = Trim(rsTmp.Fields("NPartidosPerdidos").Value)
            lGF = Trim(rsTmp.Fields("NGolesAFavor").Value)
            lGC = Trim(rsTmp.Fields("NGolesEnContra").Value)

            lPTC = Trim(rsTmp.Fields("NPuntosCasa").Value)
            lPJC = Trim(rsTmp.Fields("NPartidosJugadosCasa").Value)
            lPGC = Trim(rsTmp.Fields("NPartidosGanadosCasa").Value)
            lPEC = Trim(rsTmp.Fields("NPartidosEmpatadosCasa").Value)
            lPPC = Trim(rsTmp.Fields("NPartidosPerdidosCasa").Value)
            lGFC = Trim(rsTmp.Fields("NGolesAFavorCasa").Value)
            lGCC = Trim(rsTmp.Fields("NGolesEnContraCasa").Value)

            lPTF = Trim(rsTmp.Fields("NPuntosFuera").Value)
            lPJF = Trim(rsTmp.Fields("NPartidosJugadosFuera").Value)
            lPGF = Trim(rsTmp.Fields("NPartidosGanadosFuera").Value)
            lPEF = Trim(rsTmp.Fields("NPartidosEmpatadosFuera").Value)
            lPPF = Trim(rsTmp.Fields("NPartidosPerdidosFuera").Value)
            lGFF = Trim(rsTmp.Fields("NGolesAFavorFuera").Value)
            lGCF = Trim(rsTmp.Fields("NGolesEnContraFuera").Value)
        Else
            ' Sin fila para el equipo, todo a cero (no los datos del equipo anterior).
            lPU = 0 : lPT = 0 : lPJ = 0 : lPG = 0 : lPE = 0 : lPP = 0 : lGF = 0 : lGC = 0
            lPTC = 0 : lPJC = 0 : lPGC = 0 : lPEC = 0 : lPPC = 0 : lGFC = 0 : lGCC = 0
            lPTF = 0 : lPJF = 0 : lPGF = 0 : lPEF = 0 : lPPF = 0 : lGFF = 0 : lGCF = 0
		End If

		rsTmp.Close()
		rsTmp = Nothing

		' PRF_Seccion_Clf_Detalle writes from the module-level l* fields, so they must be set
		' before this call. Here the home/away breakdown is included.
		Call PRF_Seccion_Clf_Detalle(sEqu, iNro, True)
	End Sub

	' ************************************************************
	' GENERAR ZONA DE CLASIFICACION CON LOS DATOS CARGADOS
	'29-08-2012
	' ************************************************************
	Sub PRF_Seccion_Clf_Detalle(ByVal sEqu As String, ByVal iNro As Short, ByVal bCasaFuera As Boolean)

		' Datos de puestos y posiciones.
		sLinea = "<EQU ID=" & Chr(34) & Trim(iNro) & Chr(34)
        ' All values come from the module-level l* fields. iNro 1 marks the home team and 2 the
        ' visitor.
        sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(sEqu)) & Chr(34)
        sLinea = sLinea & " PTO=" & Chr(34) & Trim(lPU) & Chr(34)
        sLinea = sLinea & " PUN=" & Chr(34) & Trim(lPT) & Chr(34)
        sLinea = sLinea & " PJ=" & Chr(34) & Trim(lPJ) & Chr(34)
        sLinea = sLinea & " PG=" & Chr(34) & Trim(lPG) & Chr(34)
        sLinea = sLinea & " PE=" & Chr(34) & Trim(lPE) & Chr(34)
        sLinea = sLinea & " PP=" & Chr(34) & Trim(lPP) & Chr(34)
        sLinea = sLinea & " GF=" & Chr(34) & Trim(lGF) & Chr(34)
        sLinea = sLinea & " GC=" & Chr(34) & Trim(lGC) & Chr(34)

		' Si se juegan todos los partidos, sacamos tambien los datos de partidos en casa y fuera:
		If bCasaFuera = True Then
			sLinea = sLinea & " PUNC=" & Chr(34) & Trim(lPTC) & Chr(34)
			sLinea = sLinea & " PJC=" & Chr(34) & Trim(lPJC) & Chr(34)
			sLinea = sLinea & " PGC=" & Chr(34) & Trim(lPGC) & Chr(34)
			sLinea = sLinea & " PEC=" & Chr(34) & Trim(lPEC) & Chr(34)
			sLinea = sLinea & " PPC=" & Chr(34) & Trim(lPPC) & Chr(34)
			sLinea = sLinea & " GFC=" & Chr(34) & Trim(lGFC) & Chr(34)
			sLinea = sLinea & " GCC=" & Chr(34) & Trim(lGCC) & Chr(34)
			sLinea = sLinea & " PUNF=" & Chr(34) & Trim(lPTF) & Chr(34)
			sLinea = sLinea & " PJF=" & Chr(34) & Trim(lPJF) & Chr(34)
			sLinea = sLinea & " PGF=" & Chr(34) & Trim(lPGF) & Chr(34)
			sLinea = sLinea & " PEF=" & Chr(34) & Trim(lPEF) & Chr(34)
			sLinea = sLinea & " PPF=" & Chr(34) & Trim(lPPF) & Chr(34)
			sLinea = sLinea & " GFF=" & Chr(34) & Trim(lGFF) & Chr(34)
			sLinea = sLinea & " GCF=" & Chr(34) & Trim(lGCF) & Chr(34)
		End If

		' Fin de linea.
		sLinea = sLinea & "></EQU>"

		' Escritura de datos.
		streamWriter.WriteLine(vbTab & vbTab & sLinea)
	End Sub

    ' ************************************************************
    ' GENERAR ZONA DE CLASIFICACION CALCULADA A PARTIR DEL CALENDARIO
    ' ************************************************************
    Public Sub PRF_Seccion_Clf_Calendario(ByVal iEqu As Integer, ByVal sEqu As String, ByVal iNro As Short)
        Dim iCodigoFasJornada As Integer
        Dim iGolesContra As Short
        Dim iGolesFavor As Short
        Dim iEmpatados As Short
        Dim iGanados As Short
        Dim iJugados As Short
        Dim iPerdidos As Short
        Dim rsTmp As ADODB.Recordset

        ' BUSCAMOS LOS PARTIDOS JUGADOS ANTES DE LA FASE Y JORNADA DEL PARTIDO.
        iCodigoFasJornada = ((9999 - Datos_PAR.idFas) * 100) + Datos_PAR.idJor

        sql = "SELECT (((9999 - codFase) * 100) + Jornada) AS CodFasJor"
        sql = sql & ", CAL.* FROM Calendario CAL"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND ( idLoc = " & Trim(iEqu) & " OR  idVis = " & Trim(iEqu) & ")"
        sql = sql & "   AND idEstado = 7"

        ' SUMA DE FASE/JORNADA MENOR AL PARTIDO
        sql = sql & " HAVING ((((9999 - codFase) * 100) + Jornada)) < " & Trim(iCodigoFasJornada)

        ' The HAVING above keeps rows whose code is below the current one: the same phase with an
        ' earlier matchday, or any phase with a higher codFase. MySQL accepts HAVING without GROUP
        ' BY and lets it filter on the computed value. Ascending CodFasJor lists the highest phase
        ' first, then its matchdays upward.
        sql = sql & " ORDER BY CodFasJor"
        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        Do While Not rsTmp.EOF

            ' Partidos jugados y empatados (contando los penaltis).
            iJugados = iJugados + 1
            ' A match counts as a draw only when goals plus shoot-out penalties are level. Wins
            ' and losses below use the same sums, but the goal totals add plain goals without
            ' penalties. For example, 1-1 with penalties 4-3 is a home win with 1 goal for and 1
            ' against.
            If (rsTmp.Fields("ResLoc").Value + rsTmp.Fields("PenLoc").Value) = (rsTmp.Fields("ResVis").Value + rsTmp.Fields("PenVis").Value) Then
                iEmpatados = iEmpatados + 1
            End If

            ' Select Case tests idLoc first, and the WHERE guarantees that the team is on one of
            ' the two sides.
            Select Case iEqu
                Case rsTmp.Fields("idLoc").Value

                    ' El equipo juega como local.
                    If (rsTmp.Fields("ResLoc").Value + rsTmp.Fields("PenLoc").Value) > (rsTmp.Fields("ResVis").Value + rsTmp.Fields("PenVis").Value) Then
                        iGanados = iGanados + 1
                    End If
                    If (rsTmp.Fields("ResLoc").Value + rsTmp.Fields("PenLoc").Value) < (rsTmp.Fields("ResVis").Value + rsTmp.Fields("PenVis").Value) Then
                        iPerdidos = iPerdidos + 1
                    End If
                    iGolesFavor = iGolesFavor + rsTmp.Fields("ResLoc").Value
                    iGolesContra = iGolesContra + rsTmp.Fields("ResVis").Value

                Case rsTmp.Fields("idVis").Value

                    ' El equipo juega como visitante.
                    If (rsTmp.Fields("ResLoc").Value + rsTmp.Fields("PenLoc").Value) > (rsTmp.Fields("ResVis").Value + rsTmp.Fields("PenVis").Value) Then
                        iPerdidos = iPerdidos + 1
                    End If
                    If (rsTmp.Fields("ResLoc").Value + rsTmp.Fields("PenLoc").Value) < (rsTmp.Fields("ResVis").Value + rsTmp.Fields("PenVis").Value) Then
                        iGanados = iGanados + 1
                    End If
                    iGolesContra = iGolesContra + rsTmp.Fields("ResLoc").Value
                    iGolesFavor = iGolesFavor + rsTmp.Fields("ResVis").Value

            End Select

            rsTmp.MoveNext()
        Loop

        rsTmp.Close()
        rsTmp = Nothing

        ' Sin puesto ni puntos.
        lPU = 0
        lPT = 0
        lPJ = iJugados
        lPG = iGanados
        lPE = iEmpatados
        lPP = iPerdidos
        lGF = iGolesFavor
        lGC = iGolesContra

        Call PRF_Seccion_Clf_Detalle(sEqu, iNro, False)
    End Sub

    ' ************************************************************
    ' GENERAR ZONA DE RESULTADOS
    ' LOS EQUIPOS NO TIENEN MAS DATOS QUE EL NOMBRE DEL EQUIPO.
    '31-08-2012
    ' ************************************************************
    Sub PRF_Seccion_Resultados_Detalle(ByVal iEqu As Integer, ByVal sEqu As String, ByVal iNro As Short)
        Dim iCodigoFasJornada As Integer
        Dim rsTmp As ADODB.Recordset

        ' BUSCAMOS LA FASE Y JORNADAS DONDE HALLAR LA POSICION.
        iCodigoFasJornada = ((9999 - Datos_PAR.idFas) * 100) + Datos_PAR.idJor

        sql = "SELECT (((9999 - codFase) * 100) + Jornada) AS CodFasJor"
        sql = sql & ", CAL.* FROM Calendario CAL"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND ( idLoc = " & Trim(iEqu) & " OR  idVis = " & Trim(iEqu) & ")"
        sql = sql & "   AND idEstado = 7"

        ' SUMA DE FASE/JORNADA MENOR AL PARTIDO
        sql = sql & " HAVING ((((9999 - codFase) * 100) + Jornada)) < " & Trim(iCodigoFasJornada)

        sql = sql & " ORDER BY CodFasJor"
        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        ' SECCION RESULTADOS - DETALLE
        sLinea = "<RES ID=" & Chr(34) & Trim(iNro) & Chr(34) & ">"
        ' RES is written even when there are no earlier matches, and is then left empty.
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

        Do While Not rsTmp.EOF

            ' Los datos en bloque de una jornada.
            PRF_Seccion_Resultados_Detalle_Jornada(rsTmp, iEqu, sEqu)
            rsTmp.MoveNext()
        Loop

        ' FIN DE LA SECCION DE RESULTADOS
        sLinea = "</RES>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

        rsTmp.Close()
        rsTmp = Nothing

    End Sub

    ' -----------------------------------------------------------
    ' GENERAR LOS RESULTADOS DE UN EQUIPO POR JORNADA
    '07-09-2012
    ' -----------------------------------------------------------
    Sub PRF_Seccion_Resultados_Detalle_Jornada(ByVal rsTmp As Recordset, ByVal iEqu As Integer, ByVal sEqu As String)
        Dim sDatos As String
        Dim iCodEqu As Integer
        Dim Local As Short
        Dim Visitante As Short
        Dim sNomVis As String
        Dim sPUE As String

        ' Datos del rival.
        iCodEqu = 0
        sNomVis = ""

        ' DATOS DEL PARTIDO.
        ' Jornada, fase y grupo.
        sLinea = "<JOR ID=" & Chr(34) & Trim(rsTmp.Fields("Jornada").Value) & Chr(34)

        Select Case rsTmp.Fields("codFase").Value
            Case 0
                sLinea = sLinea & " FAS=" & Chr(34) & "0" & Chr(34)
            Case Else
                sLinea = sLinea & " FAS=" & Chr(34) & String.Format("{0:00}", rsTmp.Fields("codFase").Value) & Chr(34)
        End Select

        ' Datos: signo partido, puesto y grupo.
        sDatos = ""

        ' Analizamos los datos.
        Select Case iEqu
            Case rsTmp.Fields("idLoc").Value

                ' EN EL CALENDARIO, EL EQUIPO DEL QUE ESTAMOS SACANDO LAS PREVIAS
                ' JUEGA COMO LOCAL EN EL PARTIDO
                iCodEqu = rsTmp.Fields("idVis").Value
                sNomVis = rsTmp.Fields("nbVis").Value

                ' Each code is a result letter plus a venue letter: E for a draw, G for a win, P
                ' for a loss, followed by C at home or F away. This result ignores the penalty
                ' columns, unlike the standings rebuilt from the calendar.
                Select Case rsTmp.Fields("ResLoc").Value
                    Case rsTmp.Fields("ResVis").Value
                        sDatos = "EC"
                    Case Is > rsTmp.Fields("ResVis").Value
                        sDatos = "GC"
                    Case Is < rsTmp.Fields("ResVis").Value
                        sDatos = "PC"
                End Select

                Local = rsTmp.Fields("ResLoc").Value
                Visitante = rsTmp.Fields("ResVis").Value

            Case rsTmp.Fields("idVis").Value

                ' EN EL CALENDARIO, EL EQUIPO DEL QUE ESTAMOS SACANDO LAS PREVIAS
                ' JUEGA COMO VISITANTE EN EL PARTIDO

                iCodEqu = rsTmp.Fields("idLoc").Value
                sNomVis = rsTmp.Fields("nbLoc").Value

                Select Case rsTmp.Fields("ResLoc").Value
                    Case rsTmp.Fields("ResVis").Value
                        sDatos = "EF"
                    Case Is > rsTmp.Fields("ResVis").Value
                        sDatos = "PF"
                    Case Is < rsTmp.Fields("ResVis").Value
                        sDatos = "GF"
                End Select

                ' For an away match the two counts are swapped, so NGF always holds the team's own
                ' goals and NGC the rival's. A 2-3 away win is written as NGF 3, NGC 2.
                Visitante = rsTmp.Fields("ResLoc").Value
                Local = rsTmp.Fields("ResVis").Value

        End Select

        sLinea = sLinea & " RES=" & Chr(34) & sDatos & Chr(34)

        ' The position is looked up at each result's own phase and matchday. It stays empty for
        ' any idTipoCompe other than 1.
        sPUE = Trim(PRF_Seccion_Resultados_Detalle_Puesto(rsTmp.Fields("codFase").Value, rsTmp.Fields("Jornada").Value, iEqu, sEqu))

        sLinea = sLinea & " PUE=" & Chr(34) & sPUE & Chr(34)
        sLinea = sLinea & " NGF=" & Chr(34) & Trim(Local) & Chr(34)
        sLinea = sLinea & " NGC=" & Chr(34) & Trim(Visitante) & Chr(34)
        sLinea = sLinea & " CEQ=" & Chr(34) & String.Format("{0:0000}", iCodEqu) & Chr(34)
        sLinea = sLinea & " NEQ=" & Chr(34) & ANSI_To_UTF8(sNomVis) & Chr(34)
        sLinea = sLinea & "></JOR>"

        ' Grabamos el dato en el fichero XML
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
    End Sub

    ' -----------------------------------------------------------
    ' GENERAR PUESTO DE UN EQUIPO EN EL RESULTADO
    '08-08-2012
    ' -----------------------------------------------------------
    Function PRF_Seccion_Resultados_Detalle_Puesto(ByVal iFas As Short, ByVal iJor As Short, ByVal iEqu As Integer, ByVal sEqu As String) As String
        Dim sPue As String = ""
        Dim rsTmp As Recordset

        ' Primero comprobamos si es una liga.
        Select Case Datos_Compe.idTipoCompe

            ' Si se trata de una liga, buscamos el puesto en la clasificacion. 
            Case 1

                ' BUSCAMOS EL PUESTO DEL EQUIPO EN LA CLASIFICACION. *********
                sql = "SELECT Puesto"
                sql = sql & " FROM Clasificacion"
                sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
                sql = sql & "   AND codFase = " & iFas.ToString
                sql = sql & "   AND Jornada = " & iJor.ToString
                sql = sql & "   AND idEquipo = " & iEqu.ToString
                rsTmp = New ADODB.Recordset
                rsTmp.Open(sql, bdMySQL)

                If Not (rsTmp.EOF) Then
                    sPue = Trim(rsTmp.Fields("Puesto").Value)
                End If

                rsTmp.Close()
                rsTmp = Nothing

        End Select

        PRF_Seccion_Resultados_Detalle_Puesto = sPue
    End Function

    ' ************************************************************************************
    ' HISTORICO DE RESULTADOS ENTRE LOS DOS EQUIPOS
    ' ************************************************************************************
    Public Sub PRF_Seccion_Historico_Resultados_Detalle(ByVal bdHis As Connection)
        Dim iPos As Short
        Dim iVez As Short
        Dim iDesde As Short
        Dim rsTmp As ADODB.Recordset

        ' Contiene los nuevos codigos para las temporadas
        ReDim t_JO(1000)
        ReDim t_FA(1000)
        ReDim t_GL(1000)
        ReDim t_GV(1000)
        ReDim t_DI(1000)
        ReDim t_TE(1000)
        ReDim t_PL(1000)
        ReDim t_PV(1000)
        ReDim t_PuL(1000)
        ReDim t_PuV(1000)
        ReDim t_FEC(1000)

        ' INICIALIZAMOS CONTADORES
        iNPG = 0
        iNPP = 0
        iNPE = 0
        iUPG_L = 0
        iUPG_V = 0
        iUPE = 0
        iGOL_FAV = 0
        iGOL_CON = 0
        iDesde = 0

        ' DESCRIBIMOS EQUIVALENCIAS ENTRE TEMPORADAS DE LA COMPETICION EN CURSO
        sql = "SELECT * FROM Equivalencias"
        sql = sql & " WHERE idUnico = " & Datos_Compe.idCompeUnico.ToString

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdHis)
        If rsTmp.EOF Then
            rsTmp.Close()
            Exit Sub
        End If

        ' LocVis, Completa and AñoResultados come from the first Equivalencias row only. The
        ' remaining rows contribute just their Division.
        Dim iCodigoLV As Short = rsTmp.Fields("LocVis").Value

        iDesde = 0
        ' En la tabla de equivalencias existe una categoria con datos completos para todas las temporadas.
        If Not IsDBNull(rsTmp.Fields("Completa").Value) Then
            If rsTmp.Fields("Completa").Value <> 1 Then
                ' Si no esta completa, el campo "AñoResultados" marca desde cuando hay historicos.
                iDesde = rsTmp.Fields("AñoResultados").Value
            End If
        End If

        ' Recorremos los datos para saber que Divisiones utilizaremos.
        Dim xDivision As String = ""
        Do Until rsTmp.EOF
            If xDivision <> "" Then
                xDivision = xDivision & ","
            End If
            xDivision = xDivision & Trim(rsTmp.Fields("Division").Value)
            rsTmp.MoveNext()
        Loop

        sql = "SELECT * FROM Resultados"

        ' Localia.
        sql = sql & " WHERE Division  IN (" & Trim(xDivision) & ")"

        ' CUANDO NO HAY EQUIVALENCIAS, IGUAL LOCALIA QUE VISITANTE. *********
        Select Case iCodigoLV

            ' With LocVis 0, idTipoCompe 1 reads only the same home/away pairing. Types 2, 6 and
            ' 11 also read the reversed pairing, and when the current phase is not 1 the reversed
            ' pairing is limited to CodFase 1. Any other idTipoCompe reads both pairings.
            Case 0

                ' Dependiendo del tipo de competicion hay que sacar los resultados en casa o fuera
                Select Case Datos_Compe.idTipoCompe
                    Case 1
                        sql = sql & " AND CodigoLoc = " & Trim(Datos_PAR.idLoc)
                        sql = sql & " AND CodigoVis = " & Trim(Datos_PAR.idVis)
                    Case 2, 6, 11
                        ' Sacamos en casa y fuera.
                        If Datos_PAR.idFas <> 1 Then
                            sql = sql & " AND     ( (CodFase > 1 AND CodigoLoc = " & Trim(Datos_PAR.idLoc) & " AND CodigoVis = " & Trim(Datos_PAR.idVis) & ")"
                            sql = sql & "       OR  (CodFase = 1 AND   ((CodigoLoc = " & Trim(Datos_PAR.idLoc) & " AND CodigoVis = " & Trim(Datos_PAR.idVis) & ") "
                            sql = sql & "                            OR (CodigoLoc = " & Trim(Datos_PAR.idVis) & " AND CodigoVis = " & Trim(Datos_PAR.idLoc) & "))))"
                        Else
                            sql = sql & " AND (   (CodigoLoc = " & Trim(Datos_PAR.idLoc) & " AND CodigoVis = " & Trim(Datos_PAR.idVis) & ")"
                            sql = sql & "      OR (CodigoLoc = " & Trim(Datos_PAR.idVis) & " AND CodigoVis = " & Trim(Datos_PAR.idLoc) & "))"
                        End If
                    Case Else
                        sql = sql & " AND (   (CodigoLoc = " & Trim(Datos_PAR.idLoc) & " AND CodigoVis = " & Trim(Datos_PAR.idVis) & ")"
                        sql = sql & "      OR (CodigoLoc = " & Trim(Datos_PAR.idVis) & " AND CodigoVis = " & Trim(Datos_PAR.idLoc) & "))"
                End Select

            Case Else

                ' Cuando hay equivalencias sacamos en casa y fuera todos los datos de los partidos que se jueguen entre los dos
                ' clubes.
                sql = sql & " AND (   (CodigoLoc = " & Trim(Datos_PAR.idLoc) & " AND CodigoVis = " & Trim(Datos_PAR.idVis) & ")"
                sql = sql & "      OR (CodigoLoc = " & Trim(Datos_PAR.idVis) & " AND CodigoVis = " & Trim(Datos_PAR.idLoc) & "))"

        End Select


        ' # ORDEN DE SELECCION DE REGISTROS
        sql = sql & " ORDER BY Temporada DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdHis)

        ' contador de datos.
        iVez = 0

        Do While Not (rsTmp.EOF)

            ' Contador de datos a mostrar.
            iVez = iVez + 1


            ' Rows past the 1000th are not listed, but they still feed the totals below.
            If iVez <= 1000 Then

                ' DATOS DE LA TEMPORADA.
                t_TE(iVez) = Trim(rsTmp.Fields("Temporada").Value)
                t_JO(iVez) = Trim(rsTmp.Fields("Jornada").Value)
                t_FA(iVez) = Trim(rsTmp.Fields("CodFase").Value)
                t_DI(iVez) = Trim(rsTmp.Fields("Division").Value)

                ' Si hay datos de fecha
                t_FEC(iVez) = ""
                If Not IsDBNull(rsTmp.Fields("Fecha").Value) Then

                    If Trim(rsTmp.Fields("Fecha").Value) <> "" Then
                        t_FEC(iVez) = Formatear_Fechas(rsTmp.Fields("Fecha").Value, "AMD", "A/M/D")
                    End If
                End If

                ' GRABAMOS LOS CAMPOS PARA LOCAL Y VISITANTE.
                If rsTmp.Fields("CodigoLoc").Value = Datos_PAR.idLoc Then
                    t_GL(iVez) = Trim(rsTmp.Fields("GolesLoc").Value)
                    t_GV(iVez) = Trim(rsTmp.Fields("GolesVis").Value)
                    If Not IsDBNull(rsTmp.Fields("PuestoLoc").Value) Then
                        t_PL(iVez) = Trim(rsTmp.Fields("PuestoLoc").Value)
                    Else
                        t_PL(iVez) = 0
                    End If
                    If Not IsDBNull(rsTmp.Fields("PuestoVis").Value) Then
                        t_PV(iVez) = Trim(rsTmp.Fields("PuestoVis").Value)
                    Else
                        t_PV(iVez) = 0
                    End If
                    t_PuL(iVez) = Trim(rsTmp.Fields("PuntosLoc").Value)
                    t_PuV(iVez) = Trim(rsTmp.Fields("PuntosVis").Value)

                Else
                    t_GL(iVez) = Trim(rsTmp.Fields("GolesVis").Value)
                    t_GV(iVez) = Trim(rsTmp.Fields("GolesLoc").Value)
                    If Not IsDBNull(rsTmp.Fields("PuestoVis").Value) Then
                        t_PL(iVez) = Trim(rsTmp.Fields("PuestoVis").Value)
                    Else
                        t_PL(iVez) = 0
                    End If
                    If Not IsDBNull(rsTmp.Fields("PuestoLoc").Value) Then
                        t_PV(iVez) = Trim(rsTmp.Fields("PuestoLoc").Value)
                    Else
                        t_PV(iVez) = 0
                    End If

                    t_PuL(iVez) = Trim(rsTmp.Fields("PuntosVis").Value)
                    t_PuV(iVez) = Trim(rsTmp.Fields("PuntosLoc").Value)
                End If
            End If

            ' CONTADORES DE CLASIFICACION TOTAL DE LA COMPETICION EN CURSO.
            ' Goles a favor y en contra, numero de partidos ganado, empatados, perdidos y las ultimas temporadas de cada uno.
            If rsTmp.Fields("CodigoLoc").Value = Datos_PAR.idLoc Then
                iGOL_FAV = iGOL_FAV + rsTmp.Fields("GolesLoc").Value
                iGOL_CON = iGOL_CON + rsTmp.Fields("GolesVis").Value
                Select Case rsTmp.Fields("GolesLoc").Value
                    Case Is > rsTmp.Fields("GolesVis").Value
                        ' Victoria
                        iNPG = iNPG + 1
                        If iUPG_L = 0 Then
                            iUPG_L = rsTmp.Fields("Temporada").Value
                        End If
                    Case Is < rsTmp.Fields("GolesVis").Value
                        ' Derrota
                        iNPP = iNPP + 1
                        If iUPG_V = 0 Then
                            iUPG_V = rsTmp.Fields("Temporada").Value
                        End If
                    Case Else
                        ' Empate
                        iNPE = iNPE + 1
                        If iUPE = 0 Then
                            iUPE = rsTmp.Fields("Temporada").Value
                        End If
                End Select
            Else
                iGOL_FAV = iGOL_FAV + rsTmp.Fields("GolesVis").Value
                iGOL_CON = iGOL_CON + rsTmp.Fields("GolesLoc").Value
                Select Case rsTmp.Fields("GolesVis").Value
                    Case Is > rsTmp.Fields("GolesLoc").Value
                        ' Victoria
                        iNPG = iNPG + 1
                        If iUPG_L = 0 Then
                            iUPG_L = rsTmp.Fields("Temporada").Value
                        End If
                    Case Is < rsTmp.Fields("GolesLoc").Value
                        ' Derrota
                        iNPP = iNPP + 1
                        If iUPG_V = 0 Then
                            iUPG_V = rsTmp.Fields("Temporada").Value
                        End If
                    Case Else
                        ' Empate
                        iNPE = iNPE + 1
                        If iUPE = 0 Then
                            iUPE = rsTmp.Fields("Temporada").Value
                        End If
                End Select
            End If

            rsTmp.MoveNext()
        Loop

        ' DATOS DE VICTORIAS, DERROTAS Y EMPATES.
        sLinea = "<Historico NPAR=" & Chr(34) & Trim(iNPG + iNPP + iNPE) & Chr(34)
        sLinea = sLinea & " NPG=" & Chr(34) & Trim(iNPG) & Chr(34)
        sLinea = sLinea & " NPP=" & Chr(34) & Trim(iNPP) & Chr(34)
        sLinea = sLinea & " NPE=" & Chr(34) & Trim(iNPE) & Chr(34)
        sLinea = sLinea & " UVL=" & Chr(34) & Trim(iUPG_L) & Chr(34)
        sLinea = sLinea & " UVV=" & Chr(34) & Trim(iUPG_V) & Chr(34)
        sLinea = sLinea & " UPE=" & Chr(34) & Trim(iUPE) & Chr(34)
        sLinea = sLinea & " NGF=" & Chr(34) & Trim(iGOL_FAV) & Chr(34)
        sLinea = sLinea & " NGC=" & Chr(34) & Trim(iGOL_CON) & Chr(34)
        sLinea = sLinea & " DESDE=" & Chr(34) & Trim(iDesde) & Chr(34)
        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & sLinea)

        ' Each listed season runs four more queries, so up to 4000 lookups are made when all 1000
        ' slots are filled.
        For iPos = 1 To 1000

            ' Si hay temporada, tambien sacamos datos
            If t_TE(iPos) <> 0 Then
                sLinea = "<TEMP ID=" & Chr(34) & Trim(t_TE(iPos)) & Chr(34)
                ' Matchday 0 is written as a single space.
                If t_JO(iPos) <> 0 Then
                    sLinea = sLinea & " JOR=" & Chr(34) & Trim(t_JO(iPos)) & Chr(34)
                Else
                    sLinea = sLinea & " JOR=" & Chr(34) & " " & Chr(34)
                End If
                sLinea = sLinea & " FAS=" & Chr(34) & String.Format("{0:00}", CShort(t_FA(iPos))) & Chr(34)
                sLinea = sLinea & " DIV=" & Chr(34) & Trim(t_DI(iPos)) & Chr(34)
                sLinea = sLinea & " HRL=" & Chr(34) & Trim(t_GL(iPos)) & Chr(34)
                sLinea = sLinea & " HRV=" & Chr(34) & Trim(t_GV(iPos)) & Chr(34)
                sLinea = sLinea & " HPOL=" & Chr(34) & Trim(t_PL(iPos)) & Chr(34)
                sLinea = sLinea & " HPOV=" & Chr(34) & Trim(t_PV(iPos)) & Chr(34)
                sLinea = sLinea & " HPUL=" & Chr(34) & Trim(t_PuL(iPos)) & Chr(34)
                sLinea = sLinea & " HPUV=" & Chr(34) & Trim(t_PuV(iPos)) & Chr(34)

                ' POSICION Y PUNTOS LOCAL
                PRF_Histotico_Resultados_Posicion_Puesto_Jornada(bdHis, t_TE(iPos), Datos_PAR.idJor, Datos_PAR.idFas, Datos_PAR.idLoc)
                ' The call above returns its results through module-level iPosi and iPtos. Read
                ' them before the next call overwrites them.
                sLinea = sLinea & " HPOMJL=" & Chr(34) & Trim(iPosi) & Chr(34)
                sLinea = sLinea & " HPUMJL=" & Chr(34) & Trim(iPtos) & Chr(34)

                ' POSICION Y PUNTOS VISITANTE
                PRF_Histotico_Resultados_Posicion_Puesto_Jornada(bdHis, t_TE(iPos), Datos_PAR.idJor, Datos_PAR.idFas, Datos_PAR.idVis)
                sLinea = sLinea & " HPOMJV=" & Chr(34) & Trim(iPosi) & Chr(34)
                sLinea = sLinea & " HPUMJV=" & Chr(34) & Trim(iPtos) & Chr(34)

                ' POSICION Y PUNTOS FINALES LOCAL
                PRF_Histotico_Resultados_Posicion_Puesto_Jornada(bdHis, t_TE(iPos), 0, 0, Datos_PAR.idLoc)
                ' Passing 0 as matchday and phase in the call above takes the team's last matchday
                ' of that season, which gives its final position and points.
                sLinea = sLinea & " HPOUJL=" & Chr(34) & Trim(iPosi) & Chr(34)
                sLinea = sLinea & " HPUUJL=" & Chr(34) & Trim(iPtos) & Chr(34)

                ' POSICION Y PUNTOS FINALES VISITANTE
                PRF_Histotico_Resultados_Posicion_Puesto_Jornada(bdHis, t_TE(iPos), 0, 0, Datos_PAR.idVis)
                sLinea = sLinea & " HPOUJV=" & Chr(34) & Trim(iPosi) & Chr(34)
                sLinea = sLinea & " HPUUJV=" & Chr(34) & Trim(iPtos) & Chr(34)
                
                ' FECHAS.
                sLinea = sLinea & " Fch=" & Chr(34) & Trim(t_FEC(iPos)) & Chr(34)

                ' Fin
                sLinea = sLinea & "></TEMP>"
                streamWriter.WriteLine(vbTab & vbTab & sLinea)
            End If
        Next

        streamWriter.WriteLine(vbTab & "</Historico>")

    End Sub

    ' ************************************************************************************
    ' HISTORICO DE PALMARES.
    ' ************************************************************************************
    Public Sub PRF_Seccion_Historico_Palmares_Detalle(ByVal bdHis As Connection)
        Dim iPos As Short
        Dim sDatos As String
        Dim rsTmp As Recordset
        Dim xDivision As String
        Dim iNum As Short

        '/* PALMARES.*/
        Dim sTemp(20) As String
        Dim iCDiv(20) As Short
        Dim sPuesLoc(20) As String
        Dim sPuesVis(20) As String
        Dim sFasLoc(20) As String
        Dim sFasVis(20) As String

        ' /* Palmares. Local.*/
        Dim p_PJL(20) As Short
        Dim p_PGL(20) As Short
        Dim p_PPL(20) As Short
        Dim p_GFL(20) As Short
        Dim p_GCL(20) As Short

        '/* Palmares. Visitante.*/
        Dim p_PJV(20) As Short
        Dim p_PGV(20) As Short
        Dim p_PPV(20) As Short
        Dim p_GFV(20) As Short
        Dim p_GCV(20) As Short

        ' Recorremos los datos para saber que Divisiones utilizaremos.
        sql = "SELECT * FROM Equivalencias"
        sql = sql & " WHERE idUnico = " & Datos_Compe.idCompeUnico.ToString

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdHis)
        If rsTmp.EOF Then
            rsTmp.Close()
            Exit Sub
        End If

        xDivision = ""
        iNum = 0
        Do Until rsTmp.EOF
            iNum = iNum + 1
            If xDivision <> "" Then
                xDivision = xDivision & ","
            End If
            xDivision = xDivision & Trim(rsTmp.Fields("Division").Value)
            rsTmp.MoveNext()

        Loop

        sql = "SELECT DISTINCT Temporada, Division FROM Palmares"
        sql = sql & " WHERE Division  IN (" & Trim(xDivision) & ")"


        ' # ORDEN DE SELECCION DE REGISTROS
        sql = sql & " ORDER BY Temporada DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdHis)
        If rsTmp.EOF Then
            rsTmp.Close()
            Exit Sub
        End If

        Dim i As Short = 0

        '/* Inicializamos la tablas de temporadas y datos las estructuras.*/
        sql = "SELECT DISTINCT Temporada, Division FROM Palmares"
        sql = sql & " WHERE Division  IN (" & Trim(xDivision) & ")"


        ' # ORDEN DE SELECCION DE REGISTROS
        sql = sql & " ORDER BY Temporada DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdHis)
        If rsTmp.EOF Then
            rsTmp.Close()
            Exit Sub
        End If

        i = -1
        Do Until rsTmp.EOF

            i = i + 1
            ' sTemp has 21 slots (0 to 20), so at most the 21 newest season/division pairs are
            ' kept.
            If i > 20 Then Exit Do
            sTemp(i) = rsTmp.Fields(0).Value
            iCDiv(i) = rsTmp.Fields(1).Value

            ' La Informacion del equipo
            sFasLoc(i) = "0"
            sPuesLoc(i) = "0"
            sFasVis(i) = "0"
            sPuesVis(i) = "0"

            ' Resultado de los datos del equipo
            rsTmp.MoveNext()

        Loop

        ' Actualizamos la Informacion de los Equipos
        sql = "SELECT * FROM Palmares"
        sql = sql & " WHERE Division  IN (" & Trim(xDivision) & ")"
        ' Both teams are read in one pass. Any row whose CodigoEquipo is not idLoc is filed as the
        ' visitor's.
        sql = sql & "   AND CodigoEquipo IN (" & Trim(Datos_PAR.idLoc) & ", " & Trim(Datos_PAR.idVis) & ")"

        ' # ORDEN DE SELECCION DE REGISTROS
        sql = sql & " ORDER BY Temporada DESC"

        rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdHis)

        ' Nos situamos en la temporada del registro de palmares
        Do While Not (rsTmp.EOF)

            ' Only slots 0 to 19 are searched. A row is matched by season alone, so when a season
            ' fills two slots because of two divisions, Exit For gives its data to the first slot.
            For iPos = 0 To UBound(sTemp) - 1
                If rsTmp.Fields("Temporada").Value = sTemp(iPos) Then

                    ' Resultado de los datos del equipo
                    If rsTmp.Fields("CodigoEquipo").Value = Datos_PAR.idLoc Then

                        ' ACTUALIZAMOS DATOS SI ES EL EQUIPO LOCAL
                        sPuesLoc(iPos) = Trim(rsTmp.Fields("Puesto").Value)
                        sFasLoc(iPos) = Trim(rsTmp.Fields("CodFase").Value)
                        p_PJL(iPos) = Trim(rsTmp.Fields("PJ").Value)
                        p_PGL(iPos) = Trim(rsTmp.Fields("PG").Value)
                        p_PPL(iPos) = Trim(rsTmp.Fields("PP").Value)
                        p_GFL(iPos) = Trim(rsTmp.Fields("GF").Value)
                        p_GCL(iPos) = Trim(rsTmp.Fields("GC").Value)

                    Else

                        ' ACTUALIZAMOS DATOS SI ES EL EQUIPO VISITANTE
                        sPuesVis(iPos) = Trim(rsTmp.Fields("Puesto").Value)
                        sFasVis(iPos) = Trim(rsTmp.Fields("CodFase").Value)
                        p_PJV(iPos) = Trim(rsTmp.Fields("PJ").Value)
                        p_PGV(iPos) = Trim(rsTmp.Fields("PG").Value)
                        p_PPV(iPos) = Trim(rsTmp.Fields("PP").Value)
                        p_GFV(iPos) = Trim(rsTmp.Fields("GF").Value)
                        p_GCV(iPos) = Trim(rsTmp.Fields("GC").Value)

                    End If
                    Exit For
                End If
            Next
            ' Resultado de los datos de palmares
            rsTmp.MoveNext()

        Loop

        ' PALMARES_______________________________________________________
        streamWriter.WriteLine(vbTab & "<Palmares>")
        For iPos = 0 To 20
            ' Unfilled slots hold Nothing, which trims to "" and ends the list.
            If Trim(sTemp(iPos)) = "" Then Exit For

            ' SI HAY VARIAS DIVISIONES, MARCAMOS LA DIVISION DE LA TEMPORADA.
            If iNum > 1 Then
                Select Case iCDiv(iPos)
                    Case 20
                        sTemp(iPos) = sTemp(iPos) & " (E)"
                    Case 30
                        sTemp(iPos) = sTemp(iPos) & " (W)"
                End Select
            End If

            sDatos = "<TEMP ID=" & Chr(34) & Trim(sTemp(iPos)) & Chr(34)
            sDatos = sDatos & " DIV=" & Chr(34) & Trim(iCDiv(iPos)) & Chr(34)
            sDatos = sDatos & " PTOL=" & Chr(34) & Trim(sPuesLoc(iPos)) & Chr(34)
            sDatos = sDatos & " FASL=" & Chr(34) & String.Format("{0:00}", CShort(sFasLoc(iPos))) & Chr(34)
            sDatos = sDatos & " PJL=" & Chr(34) & Trim(p_PJL(iPos)) & Chr(34)
            sDatos = sDatos & " PGL=" & Chr(34) & Trim(p_PGL(iPos)) & Chr(34)
            sDatos = sDatos & " PPL=" & Chr(34) & Trim(p_PPL(iPos)) & Chr(34)
            sDatos = sDatos & " GFL=" & Chr(34) & Trim(p_GFL(iPos)) & Chr(34)
            sDatos = sDatos & " GCL=" & Chr(34) & Trim(p_GCL(iPos)) & Chr(34)

            sDatos = sDatos & " PTOV=" & Chr(34) & Trim(sPuesVis(iPos)) & Chr(34)
            sDatos = sDatos & " FASV=" & Chr(34) & String.Format("{0:00}", CShort(sFasVis(iPos))) & Chr(34)
            sDatos = sDatos & " PJV=" & Chr(34) & Trim(p_PJV(iPos)) & Chr(34)
            sDatos = sDatos & " PGV=" & Chr(34) & Trim(p_PGV(iPos)) & Chr(34)
            sDatos = sDatos & " PPV=" & Chr(34) & Trim(p_PPV(iPos)) & Chr(34)
            sDatos = sDatos & " GFV=" & Chr(34) & Trim(p_GFV(iPos)) & Chr(34)
            sDatos = sDatos & " GCV=" & Chr(34) & Trim(p_GCV(iPos)) & Chr(34)
            sDatos = sDatos & "></TEMP>"

            streamWriter.WriteLine(vbTab & vbTab & sDatos)
        Next

        ' Fin de la seccion
        streamWriter.WriteLine(vbTab & "</Palmares>")

    End Sub

    ' ************************************************************************************
    ' MONTAMOS LAS ESTADISTICAS DE EQUIPOS
    ' ************************************************************************************
    Public Sub PRF_Seccion_Estadisticas_Equipos(ByVal bdPrevias As Connection)
        Dim iPos As Short
        Dim iCon As Short
        Dim iEqu As Short
        Dim DatIPJ As Single = 0


        ' tablas de  datos de Equipos
        Dim vCampo(99) As String

        ' Index 0 of the first dimension is unused: 1 is the home team and 2 the visitor.
        Dim tDato(2, 99) As Single
        Dim tMedi(2, 99) As String

        ' CARGAMOS EL NOMBRE DE CAMPOS DE ACCIONES DE EQUIPOS
        sql = "SELECT * FROM PreviasXml"
        sql = sql & " WHERE Control = 'AccionesEquipos'"
        ' iNivelCompe is 0 when no general statistics database exists, so in that case only rows
        ' with Nivel 0 or below are used.
        sql = sql & "   AND Nivel <= " & Trim(Datos_Compe.iNivelCompe)
        sql = sql & " ORDER BY Indice"

        Dim rsTmpT As New ADODB.Recordset
        rsTmpT.Open(sql, bdPrevias)

        iCon = 0
        ' vCampo holds 100 names, and more than 100 PreviasXml rows overflow it. Names are packed
        ' from index 0, so the first empty slot marks the end.
        Do While Not rsTmpT.EOF
            vCampo(iCon) = Trim(rsTmpT.Fields("NombreCampo").Value)
            rsTmpT.MoveNext()
            iCon = iCon + 1
        Loop

        rsTmpT.Close()

        ' RECUPERAMOS DATOS DE ACCIONES
        If Not bExiste_Gral Then

            ' GENERAMOS LA SECCION CON DATOS VACIOS SI NO EXISTE LA BASE DE DATOS GENERAL
            ' ============================================================
            streamWriter.WriteLine(vbTab & "<AccEquipos>")

            For iEqu = 1 To 2
                streamWriter.WriteLine(vbTab & vbTab & "<ACC ID=" & Chr(34) & Trim(iEqu) & Chr(34) & ">")

                For iPos = 0 To 99

                    If Trim(vCampo(iPos)) = "" Then Exit For
                    ' These two fields are still loaded and queried but are never written.
                    If Trim(vCampo(iPos)) = "TpC_AciertoAPorteria" Or Trim(vCampo(iPos)) = "TpC_AciertoAGol" Then
                    Else
                        sLinea = "<CON ID=" & Chr(34) & Trim(vCampo(iPos)) & Chr(34)
                        ' Without the general database, each action is written with TOT "0" and an
                        ' empty MED rather than "0,0".
                        sLinea = sLinea & " TOT=" & Chr(34) & "0" & Chr(34)
                        sLinea = sLinea & " MED=" & Chr(34) & "" & Chr(34)
                        sLinea = sLinea & "></CON>"
                        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

                    End If
                Next iPos

                streamWriter.WriteLine(vbTab & vbTab & "</ACC>")

            Next iEqu

            streamWriter.WriteLine(vbTab & "</AccEquipos>")
            Exit Sub

        End If

        ' SI EXISTE LA BASE DE DATOS
        ' PREPARAMOS LOS CAMPOS DE ACCIONES DE LOS EQUIPOS
        sql = "SELECT CodigoEquipo"
        For iPos = 0 To 99
            If Trim(vCampo(iPos)) <> "" Then
                sql = sql & ", " & Trim(vCampo(iPos))
            End If
        Next
        sql = sql & ", NPartidosJugados"

        sql = sql & " FROM Equipos "
        sql = sql & " WHERE CodigoEquipo = " & Trim(Datos_PAR.idLoc)
        sql = sql & " OR    CodigoEquipo = " & Trim(Datos_PAR.idVis)

        Dim rsTEstGeneral As New ADODB.Recordset
        rsTEstGeneral.Open(sql, bdEst_Gral)

        ' EN ESTA TABLA ESTA CALCULADA UNA SUMA DE CADA ACCION PARA TODO EL EQUIPO
        Do While Not rsTEstGeneral.EOF

            For iPos = 0 To 99
                If Trim(vCampo(iPos)) = "" Then Exit For

                ' Determinamos si el equipo es el local o el visitante
                Select Case rsTEstGeneral.Fields("CodigoEquipo").Value
                    Case Datos_PAR.idLoc
                        iEqu = 1
                    Case Datos_PAR.idVis
                        iEqu = 2
                End Select

                ' TOTAL DE LA ACCION
                tDato(iEqu, iPos) = Trim(rsTEstGeneral.Fields(iPos + 1).Value)

                ' MEDIA DE LA ACCION
                DatIPJ = 0
                If rsTEstGeneral.Fields("NPartidosJugados").Value > 0 Then
                    ' Average per game, rounded to one decimal: 25 actions in 10 games give 2.5.
                    ' With zero games the average stays 0.
                    DatIPJ = System.Math.Round(rsTEstGeneral.Fields(iPos + 1).Value / rsTEstGeneral.Fields("NPartidosJugados").Value, 1)
                End If

                ' The decimal point becomes a comma, so 2.5 is written as "2,5". Under a culture
                ' that already formats with a comma, the Replace changes nothing.
                tMedi(iEqu, iPos) = Replace(String.Format("{0:0.0}", DatIPJ), ".", ",")

            Next

            rsTEstGeneral.MoveNext()

        Loop

        rsTEstGeneral.Close()

        ' LISTOS LOS DATOS Y LOS NOMBRES DE CAMPOS GENERAMOS EL XML. ************

        streamWriter.WriteLine(vbTab & "<AccEquipos>")
        
        ' RECORREMOS LOS DATOS DE LOS DIFERENTES EQUIPOS.
        For iEqu = 1 To 2
            streamWriter.WriteLine(vbTab & vbTab & "<ACC ID=" & Chr(34) & Trim(iEqu) & Chr(34) & ">")

            For iPos = 0 To 99

                If Trim(vCampo(iPos)) = "" Then Exit For

                If Trim(vCampo(iPos)) = "TpC_AciertoAPorteria" Or Trim(vCampo(iPos)) = "TpC_AciertoAGol" Then
                Else
                    sLinea = "<CON ID=" & Chr(34) & Trim(vCampo(iPos)) & Chr(34)
                    sLinea = sLinea & " TOT=" & Chr(34) & Trim(tDato(iEqu, iPos)) & Chr(34)
                    sLinea = sLinea & " MED=" & Chr(34) & Trim(tMedi(iEqu, iPos)) & Chr(34)
                    sLinea = sLinea & "></CON>"
                    streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
                End If

            Next iPos

            streamWriter.WriteLine(vbTab & vbTab & "</ACC>")

        Next iEqu

        'FIN DE LA SECCION
        streamWriter.WriteLine(vbTab & "</AccEquipos>")

    End Sub


    ' ************************************************************************************
    ' MONTAMOS LAS ESTADISTICAS DE JUGADORES PARA CADA UNO DE LOS CAMPOS
    ' ************************************************************************************
    Public Sub PRF_Seccion_Estadisticas_Jugadores(ByVal bdPrevias As Connection)
        Dim iPos As Short
        Dim iCon As Short
        Dim iEqu As Short
        Dim DatIPJ As Single = 0
        Dim DatfIPJ As Single = 0

        ' CADA CADENA DE CARACTERES UN JUGADOR. ----------------------------------
        ' LIMITE DE CUATRO JUGADORES POR ACCION. ---------------------------------
        Dim DatJ(99, 3, 3) As String
        Dim DatT(99, 3, 3) As Single
        Dim DatM(99, 3, 3) As Single
        Dim DatD(99, 3, 3) As String

        ' datos por equipo local o equipo visitante
        Dim iUltimoJug(3) As Short
        Dim bDatJug(3) As Boolean

        ' tablas de  datos de Jugadores
        Dim vCampo(99) As String

        ' CARGAMOS EL NOMBRE DE CAMPOS DE ACCIONES DE JUGADORES
        sql = "SELECT * FROM PreviasXml"
        sql = sql & " WHERE Control = 'AccionesJugadores'"
        ' Player actions are filtered by sport, not by Nivel as in the team and star sections.
        sql = sql & "   AND idDeporte = " & Trim(Datos_Compe.idDeporte)
        sql = sql & " ORDER BY Indice"

        Dim rsTmpT As New ADODB.Recordset
        rsTmpT.Open(sql, bdPrevias)

        iCon = 0
        Do While Not rsTmpT.EOF
            vCampo(iCon) = Trim(rsTmpT.Fields("NombreCampo").Value)
            rsTmpT.MoveNext()
            iCon = iCon + 1
        Loop

        rsTmpT.Close()


        ' RECUPERAMOS LAS ACCIONES DE LOS JUGADORES SOLO SI EXISTE LA BASE DE DATOS ------------------------------------.
        If bExiste_Gral Then

            For iPos = 0 To 99

                If Trim(vCampo(iPos)) = "" Then Exit For

                ' PREPARAMOS EL CAMPO JUGADOR PARA RECORRER TODOS LOS NECESARIOS
                sql = "SELECT CodigoEquipo"
                sql = sql & ", NombreEquipo"
                sql = sql & ", NombreJugador"
                sql = sql & ", NumeroJugador"
                sql = sql & ", " & Trim(vCampo(iPos)) & " as Accion"

                sql = sql & ", NMinutosJugados"
                sql = sql & ", NidJugador"

                sql = sql & " FROM Jugadores "

                ' ORDENAMOS POR LA ACCION Y LOS PARTIDOS JUGADOS.
                sql = sql & "ORDER BY " & Trim(vCampo(iPos)) & " DESC"

                ' Rows are sorted by the action, highest first; ties are broken by fewer games,
                ' then fewer starts. The first rows seen for each group are therefore its leaders.
                sql = sql & ", NPartidosJugados , NPartidosTitular "

                Dim rsTmp As New ADODB.Recordset
                rsTmp.Open(sql, bdEst_Gral)
                '* SETEAMOS CONTADORES DE JUGADORES.
                For iEqu = 1 To 3
                    iUltimoJug(iEqu) = 0
                    bDatJug(iEqu) = False
                Next iEqu

                Do While Not rsTmp.EOF

                    ' DEFINIMOS EQUIPO.
                    Select Case rsTmp.Fields("CodigoEquipo").Value

                        ' LOCAL
                        Case Datos_PAR.idLoc
                            iEqu = 1

                        ' VISITANTE
                        Case Datos_PAR.idVis
                            iEqu = 2

                        ' Group 3 collects players of every other team in the competition, and
                        ' their names get the team name in brackets.
                        Case Else
                            iEqu = 3
                    End Select

                    ' bDatJug(iEqu) turns True after a group's fourth player, so later rows for
                    ' that group are skipped. Reading stops once all three groups are full.
                    If Not bDatJug(iEqu) Then

                        ' Datos de los jugadores.
                        DatJ(iPos, iEqu, iUltimoJug(iEqu)) = Trim(rsTmp.Fields("NombreJugador").Value)
                        If iEqu = 3 Then
                            DatJ(iPos, iEqu, iUltimoJug(iEqu)) = DatJ(iPos, iEqu, iUltimoJug(iEqu)) & " ("
                            DatJ(iPos, iEqu, iUltimoJug(iEqu)) = DatJ(iPos, iEqu, iUltimoJug(iEqu)) & Trim(rsTmp.Fields("NombreEquipo").Value)
                            DatJ(iPos, iEqu, iUltimoJug(iEqu)) = DatJ(iPos, iEqu, iUltimoJug(iEqu)) & ")"
                        End If
                        DatD(iPos, iEqu, iUltimoJug(iEqu)) = Trim(rsTmp.Fields("NumeroJugador").Value)
                        ' Column 4 is the aliased action, so the SELECT above must keep that
                        ' column order.
                        DatT(iPos, iEqu, iUltimoJug(iEqu)) = Trim(rsTmp.Fields(4).Value)

                        DatfIPJ = 0
                        If rsTmp.Fields("Accion").Value > 0 Then
                            DatfIPJ = Trim(rsTmp.Fields("NMinutosJugados").Value) / rsTmp.Fields("Accion").Value
                        End If

                        ' Media por participacion.
                        DatIPJ = 0
                        If rsTmp.Fields("Accion").Value > 0 Then
                            ' MED is minutes per action, not per game, rounded to two decimals:
                            ' 500 minutes and 3 goals give 166.67. With no actions it stays 0.
                            DatIPJ = System.Math.Round(rsTmp.Fields("NMinutosJugados").Value / rsTmp.Fields("Accion").Value, 2)
                        End If

                        DatM(iPos, iEqu, iUltimoJug(iEqu)) = DatIPJ
                        iUltimoJug(iEqu) = iUltimoJug(iEqu) + 1

                        ' LIMITE DE JUGADORES POR EQUIPO Y POR DATO
                        If iUltimoJug(iEqu) > 3 Then
                            bDatJug(iEqu) = True
                        End If

                    End If

                    ' TERMINADA LA TABLA.
                    If bDatJug(1) And bDatJug(2) And bDatJug(3) Then Exit Do

                    rsTmp.MoveNext()

                Loop

                rsTmp.Close()
                rsTmp = Nothing

            Next iPos
        End If

        ' RECORREMOS TODAS LAS ACCIONES A LO LARGO DE TODOS LOS EQUIPOS *****************************

        streamWriter.WriteLine(vbTab & "<AccJugadores>")

        ' Without the general database the arrays stay empty, and every line is written with a
        ' blank name and zero totals.
        For iEqu = 1 To 3

            streamWriter.WriteLine(vbTab & vbTab & "<AccJug ID=" & Chr(34) & Trim(iEqu) & Chr(34) & ">")

            For iPos = 0 To 99

                If Trim(vCampo(iPos)) = "" Then Exit For

                For iCon = 0 To 2
                    sLinea = "<CON ID=" & Chr(34) & Trim(vCampo(iPos)) & Chr(34)
                    sLinea = sLinea & " DOR=" & Chr(34) & Trim(DatD(iPos, iEqu, iCon)) & Chr(34)
                    sLinea = sLinea & " JUG=" & Chr(34) & ANSI_To_UTF8(Trim(DatJ(iPos, iEqu, iCon))) & Chr(34)
                    sLinea = sLinea & " TOT=" & Chr(34) & Trim(DatT(iPos, iEqu, iCon)) & Chr(34)
                    sLinea = sLinea & " MED=" & Chr(34) & Trim(DatM(iPos, iEqu, iCon)) & Chr(34)
                    sLinea = sLinea & "></CON>"
                    streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

                Next iCon

            Next iPos

            streamWriter.WriteLine(vbTab & vbTab & "</AccJug>")

        Next iEqu

        streamWriter.WriteLine(vbTab & "</AccJugadores>")


    End Sub

    ' ************************************************************************************
    ' M O N T A M O S   L A S   E S T A D I S T I C A S   E S T R E L L A S.
    ' ************************************************************************************
    Public Sub PRF_Seccion_Estadisticas_Estrellas(ByVal bdPrevias As Connection)
        Dim iPos As Short
        Dim iCon As Short
        Dim iEqu As Short
        Dim sLi As String
        Dim iCuantos As Short
        Dim iPunt As Short
        Dim iDem As Short
        Dim iVal As Single = 0

        Dim bCampoMin As Boolean = False
        Dim bCampoPart As Boolean = False

        ' tablas de  datos de Jugadores
        Dim vCampo(99) As String

        ' C A M P O S   D E    E S T R E L L A S ****
        sql = "SELECT * FROM PreviasXml "
        sql = sql & " WHERE Control = 'AccionesEstrella'"
        sql = sql & "   AND Nivel <= " & Trim(Datos_Compe.iNivelCompe)
        sql = sql & " ORDER BY Indice"

        Dim rsTmpT As New ADODB.Recordset
        rsTmpT.Open(sql, bdPrevias)

        iCon = 0
        Do While Not rsTmpT.EOF

            ' Slot 0 stays empty, so names start at index 1 and at most 99 fit.
            iCon = iCon + 1
            ' Each entry is the two-digit Demar value followed by the field name: Demar 1 and
            ' field X give "01X". Mid(..., 3) strips this prefix when the query is built.
            vCampo(iCon) = String.Format("{0:00}", rsTmpT.Fields("Demar").Value) & Trim(rsTmpT.Fields("NombreCampo").Value)

            If UCase(Trim(rsTmpT.Fields("NombreCampo").Value)) = "NMINUTOSJUGADOS" Then
                bCampoMin = True
            End If

            If UCase(Trim(rsTmpT.Fields("NombreCampo").Value)) = "NPARTIDOSJUGADOS" Then
                bCampoPart = True
            End If

            rsTmpT.MoveNext()
        Loop
        rsTmpT.Close()

        ' PARA CADA EQUIPO.
        For iEqu = 1 To 2
            sLi = ""
            If bExiste_Gral Then

                ' PREPARAMOS EL CAMPO JUGADOR PARA RECORRER TODOS LOS NECESARIOS
                sql = "SELECT CodigoEquipo "
                iCuantos = 0
                For iPos = 1 To 99

                    If Trim(vCampo(iPos)) = "" Then Exit For

                    ' CONTADORES DE RESULTADOS.
                    iCuantos = iCuantos + 1

                    ' CAMPO A TENER EN CUENTA.
                    sql = sql & ", " & Mid(vCampo(iPos), 3)
                Next

                ' Si los minutos o los partidos jugados no estan entre los campos, los añadimos a la consulta.
                If Not bCampoMin Then
                    ' The per-player averages read these two columns by name, so they are added
                    ' when they are not in the list. They go after the listed actions, which keeps
                    ' Fields(1 to iCuantos) aligned with vCampo(1 to iCuantos), since column 0 is
                    ' CodigoEquipo.
                    sql = sql & ", NMinutosJugados "
                End If

                If Not bCampoPart Then
                    sql = sql & ", NPartidosJugados "
                End If

                sql = sql & ", NombreJugador"
                sql = sql & ", NumeroJugador"
                sql = sql & ", CodDemarcacion"
                sql = sql & ", NidJugador"

                sql = sql & " FROM Jugadores "

                Select Case iEqu
                    Case 1
                        sql = sql & " WHERE CodigoEquipo = " & Trim(Datos_PAR.idLoc)
                    Case 2
                        sql = sql & " WHERE CodigoEquipo = " & Trim(Datos_PAR.idVis)
                End Select

                sql = sql & " ORDER BY NombreJugador"

                Dim rsTmpE1 As New ADODB.Recordset
                rsTmpE1.Open(sql, bdEst_Gral)
                Do While Not rsTmpE1.EOF
                    sql = "SELECT TEM.idJugador"
                    sql = sql & ", TEM.Dorsal"
                    sql = sql & ", IFNULL(idDemarcacion,'0') AS idDemarcacion"
                    sql = sql & ", IFNULL(nbJugador,'')      AS nbJugador "
                    sql = sql & ", IFNULL(ncJugador,'')      AS ncJugador "
                    sql = sql & ", IFNULL(FechaNac,'')       AS FechaNac "
                    sql = sql & ", IFNULL(Altura,0)          AS Altura "
                    sql = sql & ", IFNULL(Peso,'0')          AS Peso "
                    sql = sql & ", IFNULL(Pais,'')           AS Pais "

                    sql = sql & " FROM JugadoresTemporadas TEM"
                    sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = TEM.idJugador"
                    sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                    sql = sql & "   AND TEM.idJugador = " & Trim(rsTmpE1.Fields("NidJugador").Value)

                    Dim rsTmpJugTemp = New ADODB.Recordset
                    ' A player with no JugadoresTemporadas row for this competition writes
                    ' nothing, but still joins sLi below.
                    rsTmpJugTemp.Open(sql, bdMySQL)

                    ' PARA CADA JUGADOR.
                    If Not rsTmpJugTemp.EOF Then

                        sLinea = "<DatJug ID=" & Chr(34) & Trim(iEqu) & Chr(34) & " MJ=" & Chr(34) & Trim(rsTmpE1.Fields("NMinutosJugados").Value) & Chr(34)

                        ' Datos del jugador.
                        sLinea = sLinea & PRF_Seccion_Estadisticas_Estrellas_Jugador(rsTmpJugTemp)

                        ' Cerramos la cadena de datos del jugador 
                        sLinea = sLinea & ">"
                        streamWriter.WriteLine(vbTab & sLinea)

                        ' Retocamos las acciones del jugador.
                        For iPos = 1 To iCuantos
                            iPunt = 0
                            If Trim(rsTmpE1.Fields(iPos).Name) <> "NMinutosJugados" Then
                                If rsTmpE1.Fields(iPos).Value > 0 Then
                                    ' Minutes per action, rounded to a whole number with .NET's
                                    ' default round-half-to-even: 450 minutes and 4 goals give
                                    ' 112.5, which is written as 112. The minutes field itself
                                    ' skips this and stays 0.
                                    iPunt = System.Math.Round(rsTmpE1.Fields("NMinutosJugados").Value / rsTmpE1.Fields(iPos).Value)
                                End If
                            End If

                            iVal = 0
                            If Trim(rsTmpE1.Fields(iPos).Name) <> "NPartidosJugados" Then
                                ' Per-game average, rounded to two decimals and then written with
                                ' one: 7 in 3 games gives 2.33, written as "2,3". The games field
                                ' itself is written as "0,0".
                                If rsTmpE1.Fields("NPartidosJugados").Value > 0 Then
                                    ' Convertimos el dato a decimal redondeando a 2 decimales
                                    iVal = System.Math.Round(rsTmpE1.Fields(iPos).Value / rsTmpE1.Fields("NPartidosJugados").Value, 2)
                                End If

                            End If


                            ' Prefix 00 applies to every player, 01 only to players with
                            ' CodDemarcacion 1, and 02 to players with any CodDemarcacion above 1.
                            If Mid(vCampo(iPos), 1, 2) = "00" Or _
                            (Mid(vCampo(iPos), 1, 2) = "01" And rsTmpE1.Fields("CodDemarcacion").Value = 1) Or _
                            (Mid(vCampo(iPos), 1, 2) = "02" And rsTmpE1.Fields("CodDemarcacion").Value > 1) Then

                                sLinea = "<CON ID=" & Chr(34) & Trim(rsTmpE1.Fields(iPos).Name) & Chr(34)
                                sLinea = sLinea & " TOT=" & Chr(34) & Trim(rsTmpE1.Fields(iPos).Value) & Chr(34)
                                sLinea = sLinea & " MED=" & Chr(34) & Trim(iPunt) & Chr(34)
                                sLinea = sLinea & " MEDPAR=" & Chr(34) & Replace(String.Format("{0:0.0}", iVal), ".", ",") & Chr(34)

                                sLinea = sLinea & "></CON>"
                                streamWriter.WriteLine(vbTab & vbTab & sLinea)
                            Else
                                sLinea = ""
                            End If

                        Next iPos

                        ' Cerramos el jugador.
                        streamWriter.WriteLine(vbTab & "</DatJug>")

                    End If

                    'Cerramos el recordset del jugador
                    rsTmpJugTemp.Close()
                    rsTmpJugTemp = Nothing

                    If Trim(sLi) <> "" Then
                        sLi = sLi & ","
                    End If
                    ' sLi lists every player read from the general database, whether written or
                    ' not, so the squad query below leaves them all out.
                    sLi = sLi & Trim(rsTmpE1.Fields("NidJugador").Value)
                    iDem = rsTmpE1.Fields("CodDemarcacion").Value

                    rsTmpE1.MoveNext()

                Loop

                ' Terminado, Cerramos la tabla.
                rsTmpE1.Close()
                rsTmpE1 = Nothing

            End If

            ' SI EXISTE BASE DE DATOS GENERAL ACABAMOS DE INFORMAR SUS DATOS. AHORA 
            ' SACAMOS LOS DATOS DEL RESTO DE JUGADORES DEL EQUIPO LOCAL O VISITANTE

            ' INFORMACION DEL EQUIPO (RESTO DE JUGADORES)
            ' - COMENZAMOS SACANDO LOS DATOS DE LA FICHA PERSONAL
            sql = "SELECT TEM.idJugador"
            sql = sql & ", TEM.Dorsal"
            sql = sql & ", IFNULL(idDemarcacion,'0') AS idDemarcacion"
            sql = sql & ", IFNULL(nbJugador,'')      AS nbJugador "
            sql = sql & ", IFNULL(ncJugador,'')      AS ncJugador "
            sql = sql & ", IFNULL(FechaNac,'')       AS FechaNac "
            sql = sql & ", IFNULL(Altura,0)          AS Altura "
            sql = sql & ", IFNULL(Peso,'0')          AS Peso "
            sql = sql & ", IFNULL(Pais,'')           AS Pais "


            sql = sql & " FROM JugadoresTemporadas TEM"
            sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = TEM.idJugador"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            Select Case iEqu
                Case 1
                    sql = sql & " AND TEM.idEquipo = " & Trim(Datos_PAR.idLoc)
                Case 2
                    sql = sql & " AND TEM.idEquipo = " & Trim(Datos_PAR.idVis)
            End Select

            If Trim(sLi) <> "" Then
                sql = sql & "   AND TEM.idJugador NOT IN (" & sLi & ")"
            End If

            sql = sql & " ORDER BY nbJugador"
            Dim rsTmpE2 As New ADODB.Recordset
            rsTmpE2.Open(sql, bdMySQL)

            Do While Not rsTmpE2.EOF

                ' The rest of the squad gets MJ 0 and zeros for each action allowed by the
                ' player's position. Without the general database sLi is empty, so the whole squad
                ' is written this way.
                sLinea = "<DatJug ID=" & Chr(34) & Trim(iEqu) & Chr(34) & " MJ=" & Chr(34) & "0" & Chr(34)

                ' Datos del jugador.
                sLinea = sLinea & PRF_Seccion_Estadisticas_Estrellas_Jugador(rsTmpE2)

                ' Cerramos la cadena de datos del jugador 
                sLinea = sLinea & ">"
                streamWriter.WriteLine(vbTab & sLinea)

                ' Acciones vacias del jugador.
                For iPos = 1 To 99
                    If Trim(vCampo(iPos)) = "" Then Exit For

                    ' Here the position comes from idDemarcacion in MySQL (0 when null). The block
                    ' above used CodDemarcacion from the general database.
                    If Mid(vCampo(iPos), 1, 2) = "00" Or _
                    (Mid(vCampo(iPos), 1, 2) = "01" And rsTmpE2.Fields("idDemarcacion").Value = 1) Or _
                    (Mid(vCampo(iPos), 1, 2) = "02" And rsTmpE2.Fields("idDemarcacion").Value > 1) Then
                        ' The ID is the field name without its prefix, the same text the block
                        ' above takes from the recordset column name.
                        sLinea = "<CON ID=" & Chr(34) & Trim(Mid(vCampo(iPos), 3)) & Chr(34)
                        sLinea = sLinea & " TOT=" & Chr(34) & "0" & Chr(34)
                        sLinea = sLinea & " MED=" & Chr(34) & "0" & Chr(34)
                        sLinea = sLinea & " MEDPAR=" & Chr(34) & "0" & Chr(34)

                        sLinea = sLinea & "></CON>"
                        streamWriter.WriteLine(vbTab & vbTab & sLinea)
                    End If

                Next iPos

                ' Cerramos el jugador.
                streamWriter.WriteLine(vbTab & "</DatJug>")

                rsTmpE2.MoveNext()
            Loop

            ' Terminado, Cerramos la tabla.
            rsTmpE2.Close()
            rsTmpE2 = Nothing

            ' terminado un equipo
        Next iEqu

    End Sub

	''' <summary>
	''' Builds the attributes a DatJug element shares. The recordset must supply idJugador, Dorsal,
	''' idDemarcacion, nbJugador, ncJugador, FechaNac, Altura, Peso and Pais. Every attribute starts
	''' with a space so it can follow MJ.
	''' </summary>
	Public Function PRF_Seccion_Estadisticas_Estrellas_Jugador(ByVal rsTmp As Recordset) As String
		Dim sDatos As String = ""

		sDatos = sDatos & " NID=" & Chr(34) & String.Format("{0:00000}", rsTmp.Fields("idJugador").Value) & Chr(34)
		sDatos = sDatos & " DOR=" & Chr(34) & Trim(rsTmp.Fields("Dorsal").Value) & Chr(34)
		sDatos = sDatos & " DEM=" & Chr(34) & Trim(rsTmp.Fields("idDemarcacion").Value) & Chr(34)
        sDatos = sDatos & " JUG=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("nbJugador").Value)) & Chr(34)
        sDatos = sDatos & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("ncJugador").Value)) & Chr(34)

		' Fecha de Nacimiento.
		If rsTmp.Fields("FechaNac").Value = "9999" Then
			' The value "9999" is written as an empty date.
			sDatos = sDatos & " NAC= " & Chr(34) & Chr(34)
		Else
			' FechaNac is read as yyyymmdd: "19851203" becomes "03-12-1985". An empty date, which
			' IFNULL turns into '', becomes "--".
			sDatos = sDatos & " NAC= " & Chr(34) & Mid(rsTmp.Fields("FechaNac").Value, 7, 2) & "-" & Mid(rsTmp.Fields("FechaNac").Value, 5, 2) & "-" & Mid(rsTmp.Fields("FechaNac").Value, 1, 4) & Chr(34)
		End If

		' Altura
		If rsTmp.Fields("Altura").Value > 0 Then
			' A null height arrives as 0 and a null weight as '0', so both give an empty attribute
			' instead of "0 cm" or "0 kg".
			sDatos = sDatos & " ALT= " & Chr(34) & Trim(rsTmp.Fields("Altura").Value) & " cm" & Chr(34)
		Else
			sDatos = sDatos & " ALT= " & Chr(34) & Chr(34)
		End If

		' Peso y pais.
		If rsTmp.Fields("Peso").Value > 0 Then
			sDatos = sDatos & " PES= " & Chr(34) & Trim(rsTmp.Fields("Peso").Value) & " kg" & Chr(34)
		Else
			sDatos = sDatos & " PES= " & Chr(34) & Chr(34)
		End If
		If rsTmp.Fields("Pais").Value = "ZZZ" Then
			' "ZZZ" is written as an empty country.
			sDatos = sDatos & " PAI= " & Chr(34) & Chr(34)
		Else
			sDatos = sDatos & " PAI= " & Chr(34) & Trim(rsTmp.Fields("Pais").Value) & Chr(34)
		End If

		PRF_Seccion_Estadisticas_Estrellas_Jugador = sDatos

	End Function

    ''' <summary>
    ''' Returns the position and points of iEqu in season iTem through iPosi and iPtos, both 0 when
    ''' no row is found. Only Division 1 is searched. When iJor and iFas are both 0, the highest
    ''' matchday is taken. Otherwise only iJor filters the query; iFas takes part in the 0/0 test
    ''' and nowhere else.
    ''' </summary>
    Public Sub PRF_Histotico_Resultados_Posicion_Puesto_Jornada(ByVal bdHis As Connection, ByVal iTem As Short, ByVal iJor As Short, ByVal iFas As Short, ByVal iEqu As Integer)

        ' -------------------------- PUESTO Y PUNTOS DEL EQUIPO.
        sql = "SELECT * FROM Resultados"
        sql = sql & " WHERE Temporada = " & Trim(iTem)

        ' # COMPROBAMOS QUE ES TODA LA LIGA
        sql = sql & "   AND Division  = 1"

        ' AVERIGUAMOS EL PUESTO EN LA JORNADA/FASE DADA PARA EL EQUIPO EN CUESTION
        If iJor = 0 And iFas = 0 Then
            ' Si Jorn y Fase, = 0 buscamos Puntos a tope de competicion
        Else
            ' De lo contrario, si se piden aspectos de una jornada, hasta esa jornada 
            ' # DE LA JORNADA
            sql = sql & "   AND Jornada   = " & Trim(iJor)
        End If

        sql = sql & "   AND (CodigoLoc = " & Trim(iEqu)
        sql = sql & " OR CodigoVis = " & Trim(iEqu) & ")"

        ' # ORDEN DE SELECCION DE REGISTROS
        sql = sql & " ORDER BY Jornada DESC"

        Dim rsTmp As New ADODB.Recordset
        rsTmp.Open(sql, bdHis)

        ' Reset first, so a season without a row writes 0 instead of the previous team's values.
        iPosi = 0
        iPtos = 0
        If Not rsTmp.EOF Then

            ' GRABAMOS LOS CAMPOS DE LA JORNADA.
            If rsTmp.Fields("CodigoLoc").Value = iEqu Then
                iPosi = rsTmp.Fields("PuestoLoc").Value
                iPtos = rsTmp.Fields("PuntosLoc").Value
            Else
                iPosi = rsTmp.Fields("PuestoVis").Value
                iPtos = rsTmp.Fields("PuntosVis").Value
            End If

        End If

        rsTmp.Close()

    End Sub

    ' ********************************************************
    ' DATOS GENERALES
    '23-09-2012
    ' *********************************************************
    Public Sub PRF_Seccion_Datos_Generales()
        Dim iNum As Short
        Dim tEquL As tEqu
        Dim tEquV As tEqu

        ' DATOS DE LOS EQUIPOS.
        tEquL = Get_Datos_Equipos(Datos_PAR.idLoc)
        tEquV = Get_Datos_Equipos(Datos_PAR.idVis)

        ' DATOS DE LOS ARBITROS.
        Get_Arbitros_Partido(Datos_Param.idCal)

        sLinea = "<DG "
        ' LA COMPETICION.
        sLinea = sLinea & " ID=" & Chr(34) & String.Format("{0:0000}", Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)

        ' TABLA DE CALENDARIO PARA LA JORNADA Y FASE DE LA PARTIDA.
        sLinea = sLinea & " JOR=" & Chr(34) & String.Format("{0:00}", Datos_PAR.idJor) & Chr(34)

        ' DATOS DE LA FASE
        Select Case Datos_PAR.idFas
            Case 0
                ' Phase 0 gives an empty FA, and a blank group is written as one space.
                sLinea = sLinea & " FA=" & Chr(34) & Chr(34)
            Case Else
                sLinea = sLinea & " FA=" & Chr(34) & String.Format("{0:00}", Datos_PAR.idFas) & Chr(34)
        End Select

        ' DATOS DEL GRUPO.
        Select Case Trim(Datos_PAR.Grupo)
            Case ""
                sLinea = sLinea & " GRU=" & Chr(34) & " " & Chr(34)
            Case Else
                sLinea = sLinea & " GRU=" & Chr(34) & Trim(Datos_PAR.Grupo) & Chr(34)
        End Select


        '' DATOS DE LOS EQUIPOS
        sLinea = sLinea & " CL=" & Chr(34) & String.Format("{0:0000}", Datos_PAR.idLoc) & Chr(34)
        sLinea = sLinea & " CV=" & Chr(34) & String.Format("{0:0000}", Datos_PAR.idVis) & Chr(34)
        sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Datos_PAR.nbLoc) & Chr(34)
        sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Datos_PAR.nbVis) & Chr(34)

        ' DATOS FECHA DEL PARTIDO EN PROCESO
        Select Case Trim(Datos_PAR.sFec)
            Case ""
                sLinea = sLinea & " FE=" & Chr(34) & Chr(34)
            Case Else
                sLinea = sLinea & " FE=" & Chr(34) & Formatear_Fechas(Datos_PAR.sFec, "AMD", "D-M-A") & Chr(34)
        End Select

        ' DATOS DE LA HORA DEL PARTIDO EN PROCESO
        sLinea = sLinea & " HO=" & Chr(34) & Trim(Datos_PAR.sHor) & Chr(34)

        '  DATOS DEL ESTADIO ----------------------------------------------------
        sLinea = sLinea & " ES=" & Chr(34) & Trim(Datos_PAR.nbEstadio) & Chr(34)

        ' DATOS DEL PRIMER ARBITRO.
        sLinea = sLinea & " AR=" & Chr(34) & ANSI_To_UTF8(Datos_Arbitros(0).nbArbitro) & Chr(34)

        '' ENTRENADORES.
        sLinea = sLinea & " ENTL=" & Chr(34) & ANSI_To_UTF8(tEquL.nbEntrenador) & Chr(34)
        sLinea = sLinea & " ENTV=" & Chr(34) & ANSI_To_UTF8(tEquV.nbEntrenador) & Chr(34)

        ' DATOS DE LA CAPACIDAD DEL ESTADIO ----------------------------------------------------
        sLinea = sLinea & " CAP=" & Chr(34) & Trim(Datos_PAR.sCapaEstadio) & Chr(34)

        '' DATO DE EQUIPOS A SACAR EN LA TABLA DE CLASIFICACION POR JORNADA/FASE.
        iNum = PRF_Numero_Equipos_Jornada()
        sLinea = sLinea & " NE=" & Chr(34) & Trim(iNum) & Chr(34)

        '' TIPO DE COMPETICION.
        sLinea = sLinea & " TIP=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)

        ' GRABAMOS LOS CORTOS DE LOS EQUIPOS *********************************************
        sLinea = sLinea & " CORL=" & Chr(34) & ANSI_To_UTF8(tEquL.abrEquipo) & Chr(34)
        sLinea = sLinea & " CORV=" & Chr(34) & ANSI_To_UTF8(tEquV.abrEquipo) & Chr(34)

        ' GRABAMOS EL TIPO DE EQUIPOS DE LA COMPETICION. ****************************
        sLinea = sLinea & " TEQU=" & Chr(34) & Trim(Datos_Compe.idTipoEquipo) & Chr(34)

        '' CODIGO DEL ESTADIO ELEGIDO. ***************************
        sLinea = sLinea & " NES=" & Chr(34) & Trim(Datos_PAR.idEstadio) & Chr(34)

        ' GRABAMOS EL FICHERO QUE VAMOS GENERAR. *******
        sLinea = sLinea & " FN=" & Chr(34) & sFichero_XML & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & sFichero_XML & Chr(34)

        ' DATO IDCALENDARIO DEL PARTIDO    ********************
        sLinea = sLinea & " IDPAR=" & Chr(34) & Trim(Datos_Param.idCal) & Chr(34)

        ' DATO DEL NIVEL DE LA COMPETICION. *************************
        sLinea = sLinea & " NDAT=" & Chr(34) & Trim(Datos_Compe.iNivelCompe) & Chr(34)

        ' DEPORTE AL QUE PERTENECE LA COMPETICION.
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)

        '   TIMESTAMP.
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & _
                                             String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & _
                                             String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & _
                                             String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & _
                                             String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
                                             String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & Chr(34)

        ' NOMBRE DE LA COMPETICION Y TEMPORADA.
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)

        ' PAIS DE LOS EQUIPOS. *********
        sLinea = sLinea & " PACOIL=" & Chr(34) & Trim(tEquL.PaisCOI) & Chr(34)
        sLinea = sLinea & " PACOIV=" & Chr(34) & Trim(tEquV.PaisCOI) & Chr(34)

        ' Drops the first and last characters of the trimmed TV list, so "[3,7]" gives "3,7". A
        ' list shorter than two characters gives an empty CTVS.
        sLinea = sLinea & " CTVS=" & Chr(34) & Mid(Trim(Datos_PAR.sListaTV), 2, Math.Max(Len(Trim(Datos_PAR.sListaTV)) - 2, 0)) & Chr(34)

        ' ID DEL PARTIDO EN EL CALENDARIO DE OPTA. *****
        sLinea = sLinea & " WIDPAR=" & Chr(34) & Trim(Datos_PAR.idCalOpta) & Chr(34)

        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Returns the latest matchday stored in Clasificacion for this phase before the current
    ''' matchday. It returns -1 when there is none, and PRF_Seccion_Clf_Clasificacion then writes
    ''' nothing.
    ''' </summary>
    Public Function PRF_Maxima_Jornada_Clasificacion() As Short
        Dim iJor As Short = -1

        ' Ultima jornada grabada en clasificacion anterior a la jornada actual
        sql = "SELECT MAX(Jornada) FROM Clasificacion"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND codFase = " & Trim(Datos_PAR.idFas)
        sql = sql & "   AND jornada < " & Trim(Datos_PAR.idJor)

        Dim rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdMySQL)

        If Not (rsTmp.EOF) Then
            ' MAX over no rows still returns one row holding NULL, which is why the DBNull test is
            ' needed besides EOF.
            If Not IsDBNull(rsTmp.Fields(0).Value) Then
                iJor = rsTmp.Fields(0).Value
            End If
        End If

        rsTmp.Close()
        rsTmp = Nothing

        Return iJor


    End Function

    ''' <summary>
    ''' Counts the calendar matches of the current phase, matchday and group (when one is set) and
    ''' doubles the count: 10 matches give 20 teams.
    ''' </summary>
    Public Function PRF_Numero_Equipos_Jornada() As Short

        Dim iNum As Short = 0
        Dim cmdTmp As New ADODB.Command

        ' CALENDARIO. PERO SOLO DE UN GRUPO O UN TIPO DE FASE.
        sql = "SELECT Count(*) FROM Calendario"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & "   AND codFase = " & Datos_PAR.idFas.ToString
        sql = sql & "   AND Jornada = " & Datos_PAR.idJor.ToString
        If Trim(Datos_PAR.Grupo) <> "" Then
            ' Quieren sacar los resultados de un grupo.
            sql = sql & "   AND Grupo   = ?"
            ' The single "?" binds to this parameter by position. The parameter is appended only
            ' when the placeholder is, which keeps the two in step.
            cmdTmp.Parameters.Append(cmdTmp.CreateParameter("Grupo", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, Datos_PAR.Grupo))
        End If

        cmdTmp.ActiveConnection = bdMySQL
        cmdTmp.CommandText = sql

        Dim rsTmp = New ADODB.Recordset
        rsTmp.Open(cmdTmp)

        If Not (rsTmp.EOF) Then
            If Not IsDBNull(rsTmp.Fields(0).Value) Then
                iNum = rsTmp.Fields(0).Value
            End If
        End If

        rsTmp.Close()
        rsTmp = Nothing

        ' SUMAMOS EL NUMERO DE EQUIPOS LOCALES Y VISITANTES.
        iNum = iNum * 2

        ' SALIDA DE FUNCION.
        PRF_Numero_Equipos_Jornada = iNum

    End Function

    Public Function PRF_Nivel_Competicion() As Short

        Dim iNivel As Short = 0

        ' LA BBDD GENERAL DE ESTADISTICAS EXISTE PARA LA COMPETICION. ******
        If Not bExiste_Gral Then
            ' Sin informacion para poder asignar un determinado nivel. 
            Exit Function

        End If

        sql = "SELECT * FROM Descripcion"
        Dim rsTmp = New ADODB.Recordset
        rsTmp.Open(sql, bdEst_Gral)

        ' InStr is a plain substring test: "1,2,3,4" gives level 2 and "1,2" gives level 1. An
        ' empty Descripcion table or a missing database gives 0.
        If Not (rsTmp.EOF) Then

            ' Si el nivel incluye los grupos 3 y 4, la competicion es de nivel 2.
            Select Case InStr(rsTmp.Fields("Nivel").Value, "3,4")
                Case Is > 0
                    iNivel = 2
                Case Else
                    iNivel = 1
            End Select
        End If

        rsTmp.Close()
        rsTmp = Nothing

        PRF_Nivel_Competicion = iNivel

    End Function

    ' ************************************************************
    ' ABRIR LA BASE DE DATOS DE ESTADISTICAS DE LA COMPETICION
    ' ************************************************************
    Public Function PRF_Abrir_BBDD_Estadisticas(ByRef sMensaje As String) As Short
        Dim iRes As Short
        Dim sNombreBD As String = ""

        iRes = 0
        ' Competition 42 gives BE00042.
        sNombreBD = "BE" & String.Format("{0:00000}", Datos_Compe.idCompe)
        Dim sDirectorio As String = "\Drasara\Estadisticas\" & sNombreBD & "\"

        ' Si no existe el directorio lo creamos.
        If Not My.Computer.FileSystem.DirectoryExists(Datos_DLL.Unidad_Servidor & sDirectorio) Then
            Try
                ' Creating the folder does not create the mdb, so a new folder still leaves
                ' bExiste_Gral False.
                Directory.CreateDirectory(Datos_DLL.Unidad_Servidor & sDirectorio)
            Catch myException As Exception
                ' The error is returned, but the file check below still runs.
                iRes = -7777
                sMensaje = "NO PUEDE CREAR EL DIRECTORIO " & sNombreBD
            End Try
        End If

        ' Abrimos la base de datos mdb si existe.
        If Not My.Computer.FileSystem.FileExists(Datos_DLL.Unidad_Servidor & sDirectorio & sNombreBD & ".mdb") Then
            bExiste_Gral = False
        Else
            bExiste_Gral = True
            bdADO = New ADOconnection
            bdEst_Gral = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, sDirectorio, sNombreBD, 5)
            bdADO = Nothing
        End If

        PRF_Abrir_BBDD_Estadisticas = iRes

    End Function

#End Region

End Module
