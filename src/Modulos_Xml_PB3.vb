' Builds one XML file per match from its calendar row and its stored team and player statistics,
' saves it in a storage folder per competition, checks its nodes, and then copies it to the online
' folder. PB3_Preparar only forwards to PB3_Generar. PB3_Generar reads the match, writes the DG
' header through the shared streamWriter, and then calls PB3_Sacar_Campos_Estadisticas. That call
' fills the three column tables that decide which dynamic attributes the team, player and legend
' lines carry. Everything relies on the open bdMySQL connection and on Datos_Param, Datos_Compe
' and Datos_DLL being filled before the call.
Imports System
Imports ADODB
Imports System.IO
Imports System.Text
Imports System.Xml


	
Module Modulos_Xml_PB3

	''' <summary>
	''' Returns exactly what PB3_Generar returns, and passes sMensaje ByRef so the caller gets the
	''' same message.
	''' </summary>
	Public Function PB3_Preparar(ByRef sMensaje As String) As Int16
		'
		PB3_Preparar = PB3_Generar(sMensaje)
		'
	End Function

	''' <summary>
	''' Returns 0 on success, with sMensaje set to the empty reply of the node check. Otherwise it
	''' returns -2005 when the match row is missing, -9999 when the node check reports something,
	''' -2003 when the copy fails, or -3000 for an exception while writing, with the exception text
	''' in sMensaje.
	''' </summary>
	Public Function PB3_Generar(ByRef sMensaje As String) As Int16
		' Holds each statistic after Math.Round, so a stored 3.7 is written as "4" and the XML
		' carries only whole numbers.
		Dim tRecEst As Decimal
		'
		PB3_Generar = 0
	
		'Sintaxis SQL.
		sql = "SELECT CAL.*" 
		' The stadium join is LEFT OUTER, so a match without a stadium still returns a row. IFNULL
		' turns the missing name into '' so the Est attribute can trim it.
		sql = sql & ", IFNULL(nbEstadio,'') as nbEstadio"
		sql = sql & " FROM Calendario CAL"
		sql = sql & " LEFT OUTER JOIN Estadios     EST ON EST.idEstadio = CAL.idEstadio"
		' The competition and match ids are numeric values joined straight into the SQL text, and
		' together they pick a single calendar row.
		sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
		sql = sql & "   AND idCal = " & Datos_Param.idCal.ToString
		'
		Dim rsCal As New ADODB.Recordset
		rsCal.Open(sql, bdMySQL)
		' EOF right after Open means no match row exists; the result is -2005 and no file is
		' created.
		If rsCal.EOF Then
			sMensaje = "NO EXISTE PARTIDO EN CALENDARIO ID=" & Datos_Param.idCal.ToString
			rsCal.Close()
			rsCal = Nothing
			PB3_Generar = -2005
		Else
			' These team records supply the short names (CORL/CORV) and the coach name and code
			' (EnL/EnV, CEnL/CEnV) written later in the DG line.
			str_Datos_Equipo_Loc = Get_Datos_Equipos(rsCal.Fields("idLoc").Value)
			str_Datos_Equipo_Vis = Get_Datos_Equipos(rsCal.Fields("idVis").Value)
			'
			sFichero_XML = Datos_DLL.TipoXml & "_"
			sFichero_XML = sFichero_XML & String.Format("{0:00000}", Datos_Param.iCom) & "_"
			sFichero_XML = sFichero_XML & String.Format("{0:00}", rsCal.Fields("CodFase").Value) & "_" 
			sFichero_XML = sFichero_XML & String.Format("{0:00}", rsCal.Fields("Jornada").Value) & "_" 
			sFichero_XML = sFichero_XML & String.Format("{0:00000}", rsCal.Fields("idLoc").Value) & "_"
			sFichero_XML = sFichero_XML & String.Format("{0:00000}", rsCal.Fields("idVis").Value)
			sFichero_XML = sFichero_XML & ".Xml"
			'
			Dim sDirectorio_XML As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
			'
			streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML, False, System.Text.Encoding.UTF8)
			'
			Try
				'
				streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
				' Root element. Child lines are indented with one Chr(9) and player, RC and ATTR
				' lines with two.
				streamWriter.WriteLine("<Partido>")
				'
				sLinea = "<DG ID=" & Chr(34) & String.Format("{0:00000}", Datos_Param.iCom) & Chr(34)					' Codigo competicion TV
				sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Datos_Compe.nbCompe) & Chr(34)			' Descripcion competicion.
				sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)					' Deporte de la competicion.
				sLinea = sLinea & " TCOM=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)				' Tipo competicion del Deporte
				sLinea = sLinea & " IDPAR=" & Chr(34) & Trim(rsCal.Fields("idCal").Value) & Chr(34)			' Codigo del partido
				sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(rsCal.Fields("nbLoc").Value)) & Chr(34)	' Equipo local
				sLinea = sLinea & " CL=" & Chr(34) & String.Format("{0:00000}", rsCal.Fields("idLoc").Value) & Chr(34)		' Codigo del Equipo local
				sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(rsCal.Fields("nbVis").Value)) & Chr(34)	' Equipo visitante
				sLinea = sLinea & " CV=" & Chr(34) & String.Format("{0:00000}", rsCal.Fields("idVis").Value) & Chr(34)		' Codigo del Equipo visitante
				'
				Select Case Datos_Compe.idTipoCompe
					Case 1
						sLinea = sLinea & " Jn=" & Chr(34) & Trim(rsCal.Fields("Jornada").Value) & Chr(34)				' Jornada.
						sLinea = sLinea & " Fa=" & Chr(34) & Chr(34)													' Fase.
						sLinea = sLinea & " Gr=" & Chr(34) & " " & Chr(34)												' Grupo
					Case 2,6					' LIGAS CON FASES Y GRUPOS.
						sLinea = sLinea & " Jn=" & Chr(34) & Trim(rsCal.Fields("Jornada").Value) & Chr(34)				' Jornada.
						sLinea = sLinea & " Fa=" & Chr(34) & Format(rsCal.Fields("CodFase").Value, "00") & Chr(34)		' Fase.
						If IsDBNull(rsCal.Fields("Grupo").Value) Then
							sLinea = sLinea & " Gr=" & Chr(34) & " " & Chr(34)											' Grupo
						Else
							sLinea = sLinea & " Gr=" & Chr(34) & UCase(Trim(rsCal.Fields("Grupo").Value)) & Chr(34)		' Grupo
						End If
					Case 11				' COPAS.
						sLinea = sLinea & " Jn=" & Chr(34) & Trim(rsCal.Fields("Jornada").Value) & Chr(34)				' Jornada.
						sLinea = sLinea & " Fa=" & Chr(34) & Format(rsCal.Fields("CodFase").Value, "00") & Chr(34)		' Fase.
						If IsDBNull(rsCal.Fields("Grupo").Value) Then
							sLinea = sLinea & " Gr=" & Chr(34) & " " & Chr(34)											' Grupo
						Else
							sLinea = sLinea & " Gr=" & Chr(34) & UCase(Trim(rsCal.Fields("Grupo").Value)) & Chr(34)		' Grupo
						End If
				End Select
				'
				sLinea = sLinea & " Fch=" & Chr(34) & Mid(rsCal.Fields("Fecha").Value, 1, 4) & "/" & Mid(rsCal.Fields("Fecha").Value, 5, 2) & "/" & Mid(rsCal.Fields("Fecha").Value, 7, 2) & Chr(34)	' Fecha (yyyymmdd)
				' Hora is read as hhmm text, so "1930" becomes HO="19:30".
				sLinea = sLinea & "  HO=" & Chr(34) & Mid(rsCal.Fields("Hora").Value, 1, 2) & ":" & Mid(rsCal.Fields("Hora").Value, 3, 2) & Chr(34)												' Hora
				' EP is always written as the constant 7.
				sLinea = sLinea & " EP=" & Chr(34) & "7" & Chr(34)													' Estado de partido
				sLinea = sLinea & " GL=" & Chr(34) & Trim(rsCal.Fields("ResLoc").Value) & Chr(34)													' Goles locales (Siempre)
				sLinea = sLinea & " GV=" & Chr(34) & Trim(rsCal.Fields("ResVis").Value) & Chr(34)													' Goles visitantes (Siempre)
				' Sports 3 and 103 skip the penalty attributes PL/PV; every other sport writes
				' them from PenLoc/PenVis.
				Select Case Datos_Compe.idDeporte
					Case 3,103
					Case Else
						sLinea = sLinea & " PL=" & Chr(34) & Trim(rsCal.Fields("PenLoc").Value) & Chr(34)												' Goles locales Penaltis
						sLinea = sLinea & " PV=" & Chr(34) & Trim(rsCal.Fields("PenVis").Value) & Chr(34)												' Goles visitante Penaltis
				End Select
				'
				sLinea = sLinea & " TEQU=" & Chr(34) & Trim(Datos_Compe.idTipoEquipo) & Chr(34)		' Tipo de Juego
				sLinea = sLinea & " CORL=" & Chr(34) & ANSI_To_UTF8(Trim(str_Datos_Equipo_Loc.abrEquipo)) & Chr(34)	' Nombre Corto Local
				sLinea = sLinea & " CORV=" & Chr(34) & ANSI_To_UTF8(Trim(str_Datos_Equipo_Vis.abrEquipo)) & Chr(34)	' Nombre Corto Visitante
				sLinea = sLinea & " Est=" & Chr(34) & ANSI_To_UTF8(Trim(rsCal.Fields("nbEstadio").Value)) & Chr(34)		' Nombre Completo del Estadio
				sLinea = sLinea & " NES=" & Chr(34) & Trim(rsCal.Fields("idEstadio").Value) & Chr(34)					' Codigo del Estadio	
				sLinea = sLinea & " EnL=" & Chr(34) & ANSI_To_UTF8(str_Datos_Equipo_Loc.nbEntrenador) & Chr(34)		' Nombre y apellido del entrenador local
				sLinea = sLinea & " EnV=" & Chr(34) & ANSI_To_UTF8(str_Datos_Equipo_Vis.nbEntrenador) & Chr(34)		' Nombre y apellido del entrenador Visitante
				sLinea = sLinea & " CEnL=" & Chr(34) & Trim(str_Datos_Equipo_Loc.idEntrenador) & Chr(34)		' Codigo del entrenador local
				sLinea = sLinea & " CEnV=" & Chr(34) & Trim(str_Datos_Equipo_Vis.idEntrenador) & Chr(34)		' Codigo del entrenador Visitante
				' FN and FG carry the same generated file name.
				sLinea = sLinea & " FN=" & Chr(34) & sFichero_XML & Chr(34)											' Nombre del fichero
				sLinea = sLinea & " FG=" & Chr(34) & sFichero_XML & Chr(34)											' Fichero del grafico del balon
				'
				sLinea = sLinea & " TS=" & Chr(34)																	' Timestamp del fichero
				' TS is the local date and time as 14 digits, yyyyMMddHHmmss. Today and TimeOfDay
				' are read separately, one part at a time.
				sLinea = sLinea & String.Format("{0:0000}", Year(Today))
				sLinea = sLinea & String.Format("{0:00}", Month(Today))
				sLinea = sLinea & String.Format("{0:00}", Day(Today))
				sLinea = sLinea & String.Format("{0:00}", Hour(TimeOfDay))
				sLinea = sLinea & String.Format("{0:00}", Minute(TimeOfDay))
				sLinea = sLinea & String.Format("{0:00}", Second(TimeOfDay))
				sLinea = sLinea & Chr(34)
				'
				sLinea = sLinea & "></DG>"
				' The DG element is complete here; the team sections follow inside Partido.
				streamWriter.WriteLine(Chr(9) & sLinea)
				'
				'Traer los campos de estadisticas del deporte.
				Call PB3_Sacar_Campos_Estadisticas()
				'
				For i As Int16 = 1 To 2	' Genero las etiquetas de estadisticas del partido de cada equipo
					' Pass 1 builds EquipoLocal from idLoc/nbLoc and pass 2 builds EquipoVisitante
					' from idVis/nbVis. Each pass also builds a SELECT whose extra columns come
					' from t_Columnas_Equipos. IFNULL maps NULL to 0, and each column takes its
					' attrPB3 name as alias so it can be read back by that name.
					Select Case i
						Case 1
							sLinea = "<EquipoLocal "
							sLinea = sLinea & " Nb=" & Chr(34) & ANSI_To_UTF8(Trim(rsCal.Fields("nbLoc").Value)) & Chr(34)						' Nombre de Equipo Local
							sLinea = sLinea & " CE=" & Chr(34) & String.Format("{0:00000}", rsCal.Fields("idLoc").Value) & Chr(34)				' Codigo de Equipo Local
							'
							sql = "SELECT idEquipo "
							'
							For k As Int16 = 1 To 99
								' The table is 1-based and ends at the first blank Columna, so at
								' most 99 columns are added.
								If Trim(t_Columnas_Equipos(k).Columna) = "" Then Exit For
								sql = sql & ",  IFNULL(" & Trim(t_Columnas_Equipos(k).Columna) & ", 0) as " & Trim(t_Columnas_Equipos(k).attrPB3)	
							Next
							sql = sql & " FROM Estadisticas_OD_Equipos_Partidos"
							sql = sql & " WHERE idCompe  = " & Datos_Param.iCom.ToString
							sql = sql & "   AND idCal    = " & Datos_Param.idCal.ToString
							sql = sql & "   AND idEquipo = " & rsCal.Fields("idLoc").Value.ToString
							'		
						Case 2
							sLinea = "<EquipoVisitante "
							sLinea = sLinea & " Nb=" & Chr(34) & ANSI_To_UTF8(Trim(rsCal.Fields("nbVis").Value)) & Chr(34)						' Nombre de Equipo Visitante
							sLinea = sLinea & " CE=" & Chr(34) & String.Format("{0:00000}", rsCal.Fields("idVis").Value) & Chr(34)				' Codigo de Equipo Visitante
							'
							sql = "SELECT idEquipo "
							'
							For k As Int16 = 1 To 99
								If Trim(t_Columnas_Equipos(k).Columna) = "" Then Exit For
								sql = sql & ",  IFNULL(" & Trim(t_Columnas_Equipos(k).Columna) & ", 0) as " & Trim(t_Columnas_Equipos(k).attrPB3)	
							Next
							sql = sql & " FROM Estadisticas_OD_Equipos_Partidos"
							sql = sql & " WHERE idCompe  = " & Datos_Param.iCom.ToString
							sql = sql & "   AND idCal    = " & Datos_Param.idCal.ToString
							sql = sql & "   AND idEquipo = " & rsCal.Fields("idVis").Value.ToString
					End Select
					'
					Dim rsTemp As New ADODB.Recordset
					' With no statistics row for the team, the team element keeps only Nb and CE.
					rsTemp.Open(sql, bdMySQL)
					If Not rsTemp.EOF Then
						For j As Int16 = 1 To  99
							If Trim(t_Columnas_Equipos(j).Columna) = "" Then Exit For
							' The value is read by its attrPB3 alias and becomes an attribute of
							' the same name, in the table's attrPB3 order.
							tRecEst = Math.Round(rsTemp.Fields(t_Columnas_Equipos(j).attrPB3).Value)
							sLinea = sLinea & " " & Trim(t_Columnas_Equipos(j).attrPB3) & "="& Chr(34) & Trim(tRecEst) & Chr(34)	
						Next
					End If
					' The team element stays open so that the Jugador lines nest inside it; it is
					' closed after the player loop.
					sLinea = sLinea & ">"
					streamWriter.WriteLine(Chr(9) & sLinea)
					'
					'Genero los registros de estadisticas DE LOS JUGADORES.
					sql = "SELECT EST.idJugador "
					sql = sql & ", IFNULL(nbJugador,'') as nbJugador"
					'
					Select Case Datos_Compe.idDeporte
						Case 3, 103			'Futbol o Futbol-Sala
							' Sports 3 and 103 take the position from idDemarcacion, and other
							' sports take it from idTipoJugador. Both get the alias idTipoJugador,
							' so the Pst attribute reads a single name.
							sql = sql & ", IFNULL(idDemarcacion,0) as idTipoJugador"
						Case Else
							sql = sql & ", IFNULL(idTipoJugador,0) as idTipoJugador"
					End Select
					'
					For j As Int16 = 1 To 99
						If Trim(t_Columnas_Jugadores(j).Columna) = "" Then Exit For
						' The player statistic columns follow the same alias pattern as the team
						' columns, driven by t_Columnas_Jugadores.
						sql = sql & ",  IFNULL(" & Trim(t_Columnas_Jugadores(j).Columna) & ", 0) as " & Trim(t_Columnas_Jugadores(j).attrPB3)
					Next
					sql = sql & " FROM Estadisticas_OD_Jugadores_Partidos EST" 
					' LEFT JOIN keeps statistic rows whose player has no Jugadores entry, with an empty name
					' and position 0.
					sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"
					sql = sql & " WHERE EST.idCompe  = " & Datos_Param.iCom.ToString
					sql = sql & "   AND EST.idCal    = " & Datos_Param.idCal.ToString
					' The team id comes from the match row, because the team may have no statistics row.
					sql = sql & "   AND EST.idEquipo = " & rsCal.Fields(IIf(i = 1, "idLoc", "idVis")).Value.ToString
					' Only rows with a positive player id become Jugador lines.
					sql = sql & "   AND EST.idJugador > 0 "
					'
					Dim rsTemp1 As New ADODB.Recordset
					rsTemp1.Open(sql, bdMySQL)
					' Writes one Jugador line per statistics row, in the order the query returns
					' them.
					Do While Not rsTemp1.EOF()
						'
						sLinea = "<Jugador NID=" & Chr(34) & Trim(rsTemp1.Fields("idJugador").Value) & Chr(34)						' Codigo Unico del Jugador
						sLinea = sLinea & " Nb=" & Chr(34) & ANSI_To_UTF8(Trim(rsTemp1.Fields("nbJugador").Value)) & Chr(34)		' Nombre del Jugador
						sLinea = sLinea & " Pst=" & Chr(34) & Trim(rsTemp1.Fields("idTipoJugador").Value) & Chr(34)				' Demarcacion/Posicion/Tipo de Jugador
						'
						For j As Int16 = 1 To 99
							If Trim(t_Columnas_Jugadores(j).Columna) = "" Then Exit For
							sLinea = sLinea & " " & Trim(t_Columnas_Jugadores(j).attrPB3) & "=" & Chr(34)
							tRecEst = Math.Round(rsTemp1.Fields(t_Columnas_Jugadores(j).attrPB3).Value)
							' A NULL value still writes its attribute, with empty quotes.
							If Not IsDBNull(rsTemp1.Fields(t_Columnas_Jugadores(j).attrPB3).Value) Then
								sLinea = sLinea & Trim(tRecEst)
							End If
							sLinea = sLinea & Chr(34)
						Next
						'
						sLinea = sLinea & "></Jugador>"
						streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)
						'
						rsTemp1.MoveNext()
					Loop
					rsTemp1.Close()
					rsTemp1 = Nothing
					'Cierro la etiqueta del Equipo
					Select Case i
						Case 1
							sLinea = "</EquipoLocal>"
						Case 2
							sLinea = "</EquipoVisitante>"
					End Select
					streamWriter.WriteLine(Chr(9) & sLinea)
					'
					rsTemp.Close()
					rsTemp = Nothing
				Next
				'
				'Genero los rectangulos de goles, unicamente para Futbol o Futbol-Sala.
				Select Case Datos_Compe.idDeporte
					' The RCTOS block appears only for sports 3 and 103; other sports get no RCTOS
					' element.
					Case 3, 103		'Futbol o Futbol-Sala
						sLinea = "<RCTOS>"
						streamWriter.WriteLine(Chr(9) & sLinea)
						'		
						For i As Int16 = 1 To 9
							' Walks the pairs ResL1/ResV1 through ResL9/ResV9 and stops at the
							' first pair where both are 0. For example, ResL1=1, ResV1=0, ResL2=0,
							' ResV2=0 writes only RC ID="1".
							If rsCal.Fields("ResL" & Trim(i)).Value = 0 And rsCal.Fields("ResV" & Trim(i)).Value = 0 Then
								Exit For
							End If
							sLinea = "<RC ID=" & Chr(34) & Trim(i) & Chr(34)
							sLinea = sLinea & " MLC=" &  Chr(34) & Trim(rsCal.Fields("ResL" & Trim(i)).Value) & Chr(34)
							sLinea = sLinea & " MVC=" &  Chr(34) & Trim(rsCal.Fields("ResV" & Trim(i)).Value) & Chr(34)
							sLinea = sLinea & "></RC>"
							streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)
						Next
						sLinea = "</RCTOS>"
						streamWriter.WriteLine(Chr(9) & sLinea)
					Case Else
				End Select
				'
				rsCal.Close()
				rsCal = Nothing
				'
				streamWriter.WriteLine(Chr(9) & "<Leyenda>")
				'
				For i As Int16 = 1 To 99
					' The legend ends at the first blank attrPB3 and pairs each attribute name
					' with its description.
					If Trim(t_Columnas_Leyenda(i).attrPB3) = "" Then Exit For
					sLinea = "<ATTR NOM=" & Chr(34) & Trim(t_Columnas_Leyenda(i).attrPB3) & Chr(34)
					sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(t_Columnas_Leyenda(i).Descripcion)) & Chr(34)
					sLinea = sLinea & "></ATTR>"
					streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)
				Next
				'
				streamWriter.WriteLine(Chr(9) & "</Leyenda>")
				'
				sLinea = "</Partido>"
				streamWriter.WriteLine(sLinea)
				' The file is flushed and closed before the node check and the copy, because both
				' read it back from disk.
				streamWriter.Flush()
				streamWriter.Close()
				streamWriter = Nothing
				'
				'****************************************************************************************************************
				'*** COMPRUEBO SI EL XML TIENE TODOS LOS NODOS PARA CADA TIPO DE EVENTO.						      			*** 
				'****************************************************************************************************************
				sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML, "<MIRARIX>,<DG,<Paises,<PAIS,<Teles,<TELE,<CatAgencia,<CAT,<TimeZones,<TZ")
				' The node check gets the file path and a comma-separated list of tag openings.
				' Any non-empty reply counts as failure, and the file is kept in storage without
				' being copied.
				If sMensaje <> "" Then
					PB3_Generar = -9999
					' Jumps to the salida label at the end, skipping the copy.
					GoTo salida
				Else
					'****************************************************************************************************************
					'*** FIN COMPROBACION																				      	*** 
					'****************************************************************************************************************
					Try
						' Copies the file under the same name to Unidad_OnLine &
						' Directorio_OnLine. On failure the stored file stays and the message
						' names both paths.
						FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML, _
							Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
						'
					Catch ex As Exception
						sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML & _
											 " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
						PB3_Generar = -2003
						GoTo salida
					End Try
				End If
			Catch ex As Exception
				' Releases whatever is still open. After the normal close, rsCal is already
				' Nothing, so only the writer needs checking then.
				If Not streamWriter Is Nothing Then
					streamWriter.Close()
					streamWriter = Nothing
				End If
				If Not rsCal Is Nothing Then rsCal.Close()
				PB3_Generar = -3000
				sMensaje = ex.ToString
			End Try
		End If
		'
salida:
	End Function

	''' <summary>
	''' Loads three 1-based, blank-terminated tables for the current sport. t_Columnas_Equipos takes
	''' idTipoProtagonista 2, t_Columnas_Jugadores takes 6, and t_Columnas_Leyenda takes the
	''' attribute names and descriptions of both. Each table is cleared, and refilled when its query
	''' returns rows.
	''' </summary>
	Public Sub PB3_Sacar_Campos_Estadisticas()
	' Vector para los campos de estadisticas de jugadores y equipos.
		
		sql = "SELECT * FROM ClasificacionesXmlCampos"
		' All three queries share the same filters: the current sport, a non-empty attrPB3 and
		' Columna other than 'C001'. Ordering by attrPB3 sets the order in which attributes appear
		' in the team lines.
		sql = sql & " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
		sql = sql & "   AND idTipoProtagonista = 2"
		sql = sql & "   AND attrPB3 NOT IN('')"
		sql = sql & "   AND Columna NOT IN ('C001')"
		sql = sql & " ORDER BY attrPB3 "
		'
		Dim rsEstClasi As New ADODB.Recordset
		rsEstClasi.Open(sql, bdMySQL)
		'
		Dim i As Int16 = 0
		If Not rsEstClasi.EOF Then
			' ReDim gives slots 0 to 99. Blanking Columna makes the entry after the last row the
			' terminator the generator loops stop at, and rows fill from slot 1.
			ReDim t_Columnas_Equipos(99)
			For j As Int16 = 0 To 99
				t_Columnas_Equipos(j).Columna= ""
			Next
			'
			Do While Not rsEstClasi.EOF
				i = i + 1
				t_Columnas_Equipos(i).Columna = rsEstClasi.Fields("Columna").Value
				t_Columnas_Equipos(i).attrPB3 = rsEstClasi.Fields("attrPB3").Value
				'
				rsEstClasi.MoveNext()
			Loop
			rsEstClasi.Close()
			rsEstClasi = Nothing
		Else
			ReDim t_Columnas_Equipos(99)
			rsEstClasi.Close()
		End If
		
		sql = "SELECT * FROM ClasificacionesXmlCampos"
		sql = sql & " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
		sql = sql & "   AND idTipoProtagonista = 6"
		sql = sql & "   AND attrPB3 NOT IN('')"
		sql = sql & "   AND Columna NOT IN ('C001')"
		sql = sql & " ORDER BY attrPB3 "
		'
		rsEstClasi = New ADODB.Recordset
		rsEstClasi.Open(sql, bdMySQL)
		'
		i = 0
		If Not rsEstClasi.EOF Then
			' Same layout for the player columns; slot 0 stays blank and unused.
			ReDim t_Columnas_Jugadores(99)
			For j As Int16 = 0 To 99
				t_Columnas_Jugadores(j).Columna= ""
			Next
			'
			Do While Not rsEstClasi.EOF
				i = i + 1
				t_Columnas_Jugadores(i).Columna = rsEstClasi.Fields("Columna").Value
				t_Columnas_Jugadores(i).attrPB3 = rsEstClasi.Fields("attrPB3").Value
				'
				rsEstClasi.MoveNext()
			Loop
			rsEstClasi.Close()
			rsEstClasi = Nothing
		Else
			ReDim t_Columnas_Jugadores(99)
			rsEstClasi.Close()
		End If
		
		'Genero recordset con los attributos que constituyen la leyenda.
		sql = "SELECT DISTINCT attrPB3, nbDescri FROM ClasificacionesXmlCampos"
		' DISTINCT works on the pair of attrPB3 and nbDescri, so an attribute that teams and
		' players share is listed once when both rows give the same description. ORDER BY 1 sorts
		' by attrPB3.
		sql = sql & " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
		sql = sql & "   AND idTipoProtagonista IN(2, 6)"
		sql = sql & "   AND attrPB3 NOT IN('')"
		sql = sql & "   AND Columna NOT IN ('C001')"
		sql = sql & " ORDER BY 1 "
		'
		rsEstClasi = New ADODB.Recordset
		rsEstClasi.Open(sql, bdMySQL)
		'
		i = 0
		If Not rsEstClasi.EOF Then
			' The legend is blanked on attrPB3 rather than Columna, because the legend loop tests
			' attrPB3 for its terminator.
			ReDim t_Columnas_Leyenda(99)
			For j As Int16 = 0 To 99
				t_Columnas_Leyenda(j).attrPB3= ""
			Next
			'
			Do While Not rsEstClasi.EOF
				i = i + 1
				t_Columnas_Leyenda(i).attrPB3 = rsEstClasi.Fields("attrPB3").Value
				t_Columnas_Leyenda(i).Descripcion = rsEstClasi.Fields("nbDescri").Value
				'
				rsEstClasi.MoveNext()
			Loop
			rsEstClasi.Close()
			rsEstClasi = Nothing
		Else
			ReDim t_Columnas_Leyenda(99)
			rsEstClasi.Close()
		End If
		'
	End Sub

End Module
