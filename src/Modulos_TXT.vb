' Builds a sectioned text file for a competition and copies it to the on-line folder: the season,
' the title, one round's results and standings, and the next round's fixtures. TX1_Preparar
' chooses the round in the shared Datos_JOR. TX1_Generar writes each section header and calls a
' helper that adds numbered key=value lines through the shared streamWriter and sLinea. Call order
' matters: results and standings read the chosen round from Datos_JOR, and then the two-argument
' SacarProximaJornada replaces it with the next pending round, whose fixtures the one-argument
' overload writes.
Imports System.IO
Imports System.Text

Module Modulos_Txt

	''' <summary>
	''' Alias type id passed to every alias lookup here, for the team names and for the competition
	''' title.
	''' </summary>
	Public Const ALIAS_ZENNOREL As Short = 67

	''' <summary>
	''' Datos_JOR takes the phase and round of Datos_Param; when it gives neither, the latest
	''' finished round.
	''' </summary>
	Public Function TX1_Preparar(ByRef sMensaje As String) As Short

		Datos_JOR.idFas = Datos_Param.idFas
		Datos_JOR.idJor = Datos_Param.idJor
		' Both values must be 0 for the lookup to run; a given phase with round 0, or the reverse,
		' is used as is. When no match is finished, the lookup sets both to -1, so the results and
		' standings sections come out empty.
		If Datos_Param.idFas = 0 And Datos_Param.idJor = 0 Then
			SacarUltimaJornadaJugada(Datos_Compe.idCompe)
		End If

		Return TX1_Generar(sMensaje)

	End Function

	''' <summary>
	''' Writes the file TipoXml_00042.txt for iCom 42 into the folder ...\00042\, in UTF-16,
	''' replacing any earlier copy, and copies it to the on-line folder. Returns 0, -2003 when the
	''' copy fails, or -3000 with the exception text. The writer is opened before the Try, so a
	''' failure to create the file is not turned into -3000.
	''' </summary>
	Public Function TX1_Generar(ByRef sMensaje As String) As Short

		Dim sDirectorio As String
		Dim iRet As Short = 0

		sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".txt"
		sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

		streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, False, Encoding.Unicode)
		Try

			streamWriter.WriteLine("[TEMPORADA]")
			streamWriter.WriteLine("1=TEMPORADA " + GetTextoTemporada(Datos_Compe.Temporada))

			streamWriter.WriteLine("[TITULO]")
			sLinea = "1=" & UCase(ALI_Get_Alias_Competicion(ALIAS_ZENNOREL, Datos_Compe.idCompe, Trim(Datos_Compe.nbCompe)))
			streamWriter.WriteLine(sLinea)

			streamWriter.WriteLine("[RESULTADOS]")
			' Reads the round from Datos_JOR, which still holds the round chosen by TX1_Preparar
			' at this point.
			SacarResultadosUltimaJornada(Datos_Compe.idCompe)

			streamWriter.WriteLine("[CLASIFICACION]")
			SacarClasificacion(Datos_Compe.idCompe, Datos_JOR.idFas, Datos_JOR.idJor)

			streamWriter.WriteLine("[JORNADA]")
			' Only the round number is passed, so the search skips every round with that number,
			' in any phase. This call overwrites Datos_JOR, so nothing after it can use the played
			' round.
			SacarProximaJornada(Datos_Compe.idCompe, Datos_JOR.idJor)

			' Writes the fixtures of the round just found. If none was found, Datos_JOR holds -1
			' and the section has no lines.
			SacarProximaJornada(Datos_Compe.idCompe)

			' The writer is closed before the copy, so the copied file is complete and no longer
			' held open.
			streamWriter.Flush()
			streamWriter.Close()
			streamWriter = Nothing

			' A copy failure is caught here and returns -2003 without reaching the outer handler,
			' and the written file stays in the store folder.
			Try
				FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
			Catch ex As Exception
				sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
				iRet = -2003
			End Try

		Catch ex As Exception
			If Not streamWriter Is Nothing Then
				streamWriter.Close()
				streamWriter = Nothing
			End If
			iRet = -3000
			sMensaje = ex.ToString
		End Try

		Return iRet

	End Function

	''' <summary>
	''' Writes one line per match of the round in Datos_JOR, in idCal order, with a key counted from
	''' 1. A finished match gives 1=A - B;2 - 1, and any other state gives 1=A - B;  -  with blanks
	''' in place of the scores.
	''' </summary>
	Public Sub SacarResultadosUltimaJornada(ByVal idCompe As Integer)

		Dim sql As String
		Dim Rst_Calendario As ADODB.Recordset
		Dim Orden As Short

		sql = "SELECT * "
		sql = sql & " FROM Calendario "
		sql = sql & " WHERE idCompe = " & Trim(idCompe)
		sql = sql & " AND CodFase = " & Trim(Datos_JOR.idFas)
		sql = sql & " AND Jornada = " & Trim(Datos_JOR.idJor)
		sql = sql & " ORDER BY idCal"

		Rst_Calendario = New ADODB.Recordset()
		Rst_Calendario.Open(sql, bdMySQL)

		Orden = 1
		Do While Not Rst_Calendario.EOF

			sLinea = Trim(Orden) & "="

			sLinea = sLinea & SacarAliasEquipo(Rst_Calendario.Fields("idLoc").Value, ALIAS_ZENNOREL, Trim(Rst_Calendario.Fields("nbLoc").Value))
			sLinea = sLinea & " - "
			sLinea = sLinea & SacarAliasEquipo(Rst_Calendario.Fields("idVis").Value, ALIAS_ZENNOREL, Trim(Rst_Calendario.Fields("nbVis").Value))
			sLinea = sLinea & ";"

			If Rst_Calendario.Fields("idEstado").Value <> 7 Then   'TERMINADO
				'SI AUN NO TIENE RESULTADO CONSIDERO QUE NO SE HA JUGADO TODAVIA
				sLinea = sLinea & " "
				sLinea = sLinea & " - "
				sLinea = sLinea & " "
			Else
				sLinea = sLinea & Trim(Rst_Calendario.Fields("resLoc").Value)
				sLinea = sLinea & " - "
				sLinea = sLinea & Trim(Rst_Calendario.Fields("resVis").Value)
			End If

			streamWriter.WriteLine(sLinea)

			Orden = Orden + 1

			Rst_Calendario.MoveNext()
		Loop

		Rst_Calendario.Close()
		Rst_Calendario = Nothing

	End Sub

	''' <summary>
	''' Writes the fixtures of the round in Datos_JOR as numbered lines such as 1=A-B, with no
	''' spaces and no scores.
	''' </summary>
	Public Sub SacarProximaJornada(ByVal idCompe As Integer)

		Dim sql As String
		Dim Rst_Calendario As ADODB.Recordset
		Dim Orden As Short

		sql = "SELECT * "
		sql = sql & " FROM Calendario "
		sql = sql & " WHERE idCompe = " & Trim(idCompe)
		sql = sql & " AND CodFase = " & Trim(Datos_JOR.idFas)
		sql = sql & " AND Jornada = " & Trim(Datos_JOR.idJor)
		sql = sql & " ORDER BY idCal"

		Rst_Calendario = New ADODB.Recordset()
		Rst_Calendario.Open(sql, bdMySQL)

		Orden = 1
		Do While Not Rst_Calendario.EOF

			sLinea = Trim(Orden) & "="

			sLinea = sLinea & SacarAliasEquipo(Rst_Calendario.Fields("idLoc").Value, ALIAS_ZENNOREL, Trim(Rst_Calendario.Fields("nbLoc").Value))
			sLinea = sLinea & "-"
			sLinea = sLinea & SacarAliasEquipo(Rst_Calendario.Fields("idVis").Value, ALIAS_ZENNOREL, Trim(Rst_Calendario.Fields("nbVis").Value))

			streamWriter.WriteLine(sLinea)

			Orden = Orden + 1

			Rst_Calendario.MoveNext()
		Loop

		Rst_Calendario.Close()
		Rst_Calendario = Nothing

	End Sub

	''' <summary>
	''' Sets Datos_JOR to the phase and round of the finished match with the latest Fecha, breaking
	''' ties by the higher Jornada. Only the first of up to 10 rows is read; if there are no rows,
	''' both values are set to -1.
	''' </summary>
	Public Sub SacarUltimaJornadaJugada(ByVal idCompe As Integer)

		Dim sql As String
		Dim Rs_Calendario As ADODB.Recordset

		sql = "SELECT CodFase, Jornada FROM Calendario "
		sql = sql & " WHERE idCompe = " & Trim(idCompe)
		sql = sql & " AND idEstado= 7"      'TERMINADO
		sql = sql & " ORDER BY Fecha DESC, Jornada DESC LIMIT 10"

		Rs_Calendario = New ADODB.Recordset
		Rs_Calendario.Open(sql, bdMySQL)

		If Rs_Calendario.EOF = False Then
			Datos_JOR.idFas = Rs_Calendario.Fields("CodFase").Value
			Datos_JOR.idJor = Rs_Calendario.Fields("Jornada").Value
		Else
			Datos_JOR.idFas = -1
			Datos_JOR.idJor = -1
		End If

		Rs_Calendario.Close()
		Rs_Calendario = Nothing

	End Sub

	Public Sub SacarProximaJornada(ByVal idCompe As Integer, ByVal UltimaJornadaJugada As Short)

		Dim sql As String
		Dim sFecha As String
		Dim Rs_Calendario As ADODB.Recordset

		' Today's local date as a four-digit year followed by a two-digit month and day, with no
		' separators, compared as quoted text against Fecha.
		sFecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

		' Takes the phase and round of the earliest pending match dated today or later whose round
		' number differs from UltimaJornadaJugada. If there is no such match, both are set to -1.
		sql = "SELECT CodFase, Jornada FROM Calendario "
		sql = sql & " WHERE idCompe = " & Trim(idCompe)
		sql = sql & " AND idEstado= 0"      'PENDIENTES
		sql = sql & " AND Fecha >= '" & sFecha & "'"
		sql = sql & " AND Jornada <> " & Trim(UltimaJornadaJugada)
		sql = sql & " ORDER BY Fecha, Jornada LIMIT 10"

		Rs_Calendario = New ADODB.Recordset
		Rs_Calendario.Open(sql, bdMySQL)

		If Rs_Calendario.EOF = False Then
			Datos_JOR.idFas = Rs_Calendario.Fields("CodFase").Value
			Datos_JOR.idJor = Rs_Calendario.Fields("Jornada").Value
		Else
			Datos_JOR.idFas = -1
			Datos_JOR.idJor = -1
		End If

		Rs_Calendario.Close()
		Rs_Calendario = Nothing

	End Sub

	''' <summary>
	''' Returns the trimmed first alias of type idAlias for item idEquipo of item type 2. If no
	''' alias exists, returns nbEquipo unchanged.
	''' </summary>
	Public Function SacarAliasEquipo(ByVal idEquipo As Integer, ByVal idAlias As Integer, ByVal nbEquipo As String) As String

		Dim sql As String
		Dim Rs_Alias As ADODB.Recordset

		SacarAliasEquipo = nbEquipo

		sql = "SELECT nbAlias FROM Alias"
		sql = sql & " WHERE idTipoItem = 2"
		sql = sql & "  AND idItem = " & Trim(idEquipo)
		sql = sql & "  AND idAlias = " & Trim(idAlias)

		Rs_Alias = New ADODB.Recordset()
		Rs_Alias.Open(sql, bdMySQL)

		If Rs_Alias.EOF = False Then
			SacarAliasEquipo = Trim(Rs_Alias.Fields("nbAlias").Value)
		End If

		Rs_Alias.Close()
		Rs_Alias = Nothing

	End Function

	''' <summary>
	''' Writes the standings of one phase and round in Puesto order, as Puesto=Puesto. name followed
	''' by the seven fields NPartidosJugados to NPuntos, separated by semicolons, e.g. 1=1.
	''' A;10;7;2;1;20;8;23. Because Puesto is both the key and the shown rank, two teams sharing a
	''' place produce the same key twice.
	''' </summary>
	Public Sub SacarClasificacion(ByVal idCompe As Integer, ByVal CodFase As Integer, ByVal Jornada As Integer)
		Dim sql As String
		Dim Rs_Classi As ADODB.Recordset

		sql = "SELECT CLA.*, EQU.nbEquipo FROM ClasificacionFin CLA, Equipos EQU"
		sql = sql & " WHERE idCompe = " & Trim(idCompe)
		sql = sql & " AND CodFase = " & Trim(CodFase)
		sql = sql & " AND Jornada = " & Trim(Jornada)
		sql = sql & " AND CLA.idEquipo = EQU.idEquipo"
		sql = sql & " ORDER BY Puesto"

		Rs_Classi = New ADODB.Recordset
		Rs_Classi.Open(sql, bdMySQL)

		Do While Rs_Classi.EOF = False

			sLinea = Trim(Rs_Classi.Fields("Puesto").Value) & "=" & Trim(Rs_Classi.Fields("Puesto").Value) & ". "
			sLinea = sLinea & SacarAliasEquipo(Rs_Classi.Fields("idEquipo").Value, ALIAS_ZENNOREL, Trim(Rs_Classi.Fields("nbEquipo").Value))
			sLinea = sLinea & ";"

			sLinea = sLinea & Trim(Rs_Classi.Fields("NPartidosJugados").Value) & ";"
			sLinea = sLinea & Trim(Rs_Classi.Fields("NPartidosGanados").Value) & ";"
			sLinea = sLinea & Trim(Rs_Classi.Fields("NPartidosEmpatados").Value) & ";"
			sLinea = sLinea & Trim(Rs_Classi.Fields("NPartidosPerdidos").Value) & ";"
			sLinea = sLinea & Trim(Rs_Classi.Fields("NGolesAFavor").Value) & ";"
			sLinea = sLinea & Trim(Rs_Classi.Fields("NGolesEnContra").Value) & ";"

			sLinea = sLinea & Trim(Rs_Classi.Fields("NPuntos").Value)

			streamWriter.WriteLine(sLinea)

			Rs_Classi.MoveNext()
		Loop

		Rs_Classi.Close()
		Rs_Classi = Nothing

	End Sub

	''' <summary>
	''' Season text as the year and the year after: 2014 gives 2014-2015.
	''' </summary>
	Public Function GetTextoTemporada(ByVal Temporada As Integer)
		GetTextoTemporada = Trim(Temporada) & "-" & Trim(Temporada + 1)
	End Function

End Module
