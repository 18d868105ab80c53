' Writes ranking statistics as tab-indented XML through the shared streamWriter, for teams,
' players and referees. Each statistic becomes a CON element whose ID comes from T_SEC and whose
' value comes from the query column aliased Col plus its index. Queries are built into the shared
' sql string from the T_COL expressions, and T_FLOW marks each index as read from the general
' database ("0") or the flow database ("1"). Football players are routed to a general, flow or
' Zamora listing, while other sports read MySQL accumulated tables. Most listings wrap their
' output between RKG_Abrir_Fichero and RKG_Cerrar_Fichero, and long player lists are split across
' numbered files.
Imports ADODB


Module Modulos_Xml_Ranking_DCF
    ''' <summary>
    ''' Writes one file with an EQU element per team from Equipos in bdEst_Gral, sorted by name and
    ''' optionally limited to the codes in sWhereEQU. Each team gets its general statistics with
    ''' averages. When bExiste_Flow is set, its flow statistics follow, looked up by team code.
    ''' </summary>
    Public Sub DCF_Generar_Equipos_FUT()
        Dim rsTmp As Recordset
        Dim sWhere As String = ""

        RKG_Abrir_Fichero(-1, 0)
        streamWriter.WriteLine(vbTab & "<Equipos>")

        '-----------------------------------------------------------
        sql = "SELECT NombreEquipo as nbEquipo"
        sql = sql & ", CodigoEquipo as idEquipo"
        ' Only T_FLOW "0" expressions are selected here. DCF_Generar_Equipos_Detalle reads back
        ' the same Col indexes with chkFlow "0", so each alias it asks for is present in the
        ' recordset.
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "0" Then
                sql = sql & ", " & T_COL(i) & " as Col" & Trim(i)    'Columnas constantes
            End If
        Next
        sql = sql & ", NPartidosJugados as PJ"
        sql = sql & " FROM Equipos "
        If Datos_CLF_XML.sWhereEQU <> "" Then
            sql = sql & " WHERE CodigoEquipo IN (" & Trim(Datos_CLF_XML.sWhereEQU) & ")"
        End If
        sql = sql & " ORDER BY NombreEquipo"

        ' The nested detail and flow calls overwrite the shared sql, so the team query must
        ' already be open on rsTmp before the loop hands rsTmp to them.
        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Gral)
        Do While Not rsTmp.EOF
            ' CE pads the team code to four digits, so code 7 becomes "0007". NE is the trimmed
            ' name passed through ANSI_To_UTF8.
            sLinea = "<EQU CE=""" & String.Format("{0:0000}", rsTmp.Fields("idEquipo").Value) & """"
            sLinea = sLinea & " NE=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
            sLinea = sLinea & ">"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            ' The EQU element stays open while its CON children are written, general columns first
            ' and then flow columns. It is closed only after both.
            DCF_Generar_Equipos_Detalle(rsTmp, True, "0")
            If bExiste_Flow Then DCF_Generar_Equipos_FLOW(rsTmp.Fields("idEquipo").Value)

            streamWriter.WriteLine(vbTab & vbTab & "</EQU>")

            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing

        streamWriter.WriteLine(vbTab & "</Equipos>")

        RKG_Cerrar_Fichero("")
    End Sub

    ''' <summary>
    ''' Adds the flow statistics of one team by reading EquiposFlow in bdEst_Flow for the T_FLOW "1"
    ''' columns. With no row for the team nothing is written, so the EQU element carries only its
    ''' general columns. PJ for these averages is taken from the flow table.
    ''' </summary>
    Public Sub DCF_Generar_Equipos_FLOW(ByVal iEqu As Integer)
        Dim rsTmp As Recordset
        Dim sWhere As String = ""

        sql = "SELECT NPartidosJugados as PJ"
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "1" Then
                sql = sql & ", " & T_COL(i) & " as Col" & Trim(i)    'Columnas constantes
            End If
        Next
        sql = sql & " FROM EquiposFlow "
        sql = sql & " WHERE CodigoEquipo = " & Trim(iEqu)

        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Flow)
        If Not rsTmp.EOF Then
            DCF_Generar_Equipos_Detalle(rsTmp, True, "1")
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Sub

    ''' <summary>
    ''' Other-sport counterpart of the team listing. It reads the accumulated team table in MySQL
    ''' for the current competition, with C001 as PJ and team names joined in (empty text when the
    ''' team is missing). No averages are written here.
    ''' </summary>
    Public Sub DCF_Generar_Equipos_OD()
        Dim rsTmp As Recordset

        RKG_Abrir_Fichero(-1, 0)
        streamWriter.WriteLine(vbTab & "<Equipos>")

        '-----------------------------------------------------------
        sql = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
        sql = sql & ", EST.idEquipo"
        ' Every T_COL expression is selected regardless of T_FLOW, but the detail call uses
        ' chkFlow "0", so only indexes flagged "0" reach the XML.
        For i As Short = 0 To T_COL.Length - 1
            sql = sql & ", " & T_COL(i) & " as Col" & Trim(i)    'Columnas constantes
        Next
        sql = sql & ", C001 as PJ"
        sql = sql & " FROM Estadisticas_OD_Equipos_Acumuladas EST"
        sql = sql & " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = EST.idEquipo"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' With idTipoOrden 2, the caller-supplied sOrderBy decides the order and idEquipo breaks
        ' ties. Any other value lists teams by code.
        Select Case Datos_CLF_XML.idTipoOrden
            Case 2
                sql = sql & " ORDER BY " & Datos_CLF_XML.sOrderBy & ", idEquipo"
            Case Else
                sql = sql & " ORDER BY idEquipo"
        End Select
        rsTmp = New Recordset
        rsTmp.Open(sql, bdMySQL)
        Do While Not rsTmp.EOF
            sLinea = "<EQU CE=""" & String.Format("{0:0000}", rsTmp.Fields("idEquipo").Value) & """"
            sLinea = sLinea & " NE=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
            sLinea = sLinea & ">"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            DCF_Generar_Equipos_Detalle(rsTmp, False, "0")
            streamWriter.WriteLine(vbTab & vbTab & "</EQU>")

            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing

        streamWriter.WriteLine(vbTab & "</Equipos>")

        RKG_Cerrar_Fichero("")
    End Sub

    ''' <summary>
    ''' Writes one CON line for each index whose T_FLOW equals chkFlow, reading column Col plus that
    ''' index and using PJ for the average. The loop bound is T_SEC.Length, so T_SEC, T_FLOW and
    ''' T_COL must be index-aligned, and the query must hold every matching alias. It overwrites the
    ''' shared sLinea and writes three tabs deep, inside the caller's open element.
    ''' </summary>
    Public Sub DCF_Generar_Equipos_Detalle(ByVal rsTmp As Recordset,
                                           ByVal bMedia As Boolean,
                                           ByVal chkFlow As String)
        Dim nTotal As Decimal
        Dim nMedia As Decimal

        sLinea = ""

        '-----------------------------------------------------------
        For i As Short = 0 To T_SEC.Length - 1
            If T_FLOW(i) = chkFlow Then
                ' Math.Round with no digits rounds halves to even, so 2.5 becomes 2 and 3.5
                ' becomes 4. The TO value is therefore a whole number.
                nTotal = Math.Round(rsTmp.Fields("Col" & Trim(i)).Value)     '<-- No quitar. Es así para evitar errores en Quick Report 
                nTotal = CDec(nTotal)                                         '<-- No quitar. Es así para evitar errores en Quick Report

                nMedia = 0
                ' The average needs both a positive total and a positive PJ, otherwise it stays 0
                ' and prints 0.00. For a total of 7 over PJ 3 it is 7/3 rounded to 2.33.
                If nTotal > 0 AndAlso rsTmp.Fields("PJ").Value > 0 Then
                    nMedia = Math.Round(nTotal / rsTmp.Fields("PJ").Value, 2)
                End If

                sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """"
                sLinea = sLinea & " TO=""" & Trim(nTotal) & """"
                If bMedia Then
                    ' The Replace turns a comma decimal separator from the current culture into a
                    ' point, so ME reads "2.33" under either culture.
                    sLinea = sLinea & " ME=""" & Replace(String.Format("{0:0.00}", nMedia), ",", ".") & """"
                End If
                sLinea = sLinea & "></CON>"
                streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Runs the player listing team by team for the current competition, taking teams from
    ''' EquiposTemporadas and optionally limiting them by sWhereEQU. Football (idDeporte 1 or 101)
    ''' goes through DCF_Generar_Jugadores_FUT, and other sports go through
    ''' DCF_Generar_Jugadores_OD.
    ''' </summary>
    Public Sub DCF_Preparar_Jugadores()
        Dim rsTmp As Recordset

        ' With idProta 9, one file is opened here for all teams and closed after the loop. The
        ' general football listing then writes into it without opening files of its own.
        Select Case Datos_CLF_XML.idProta
            Case 9
                RKG_Abrir_Fichero(-1, 1)
            Case Else
        End Select


        '-----------------------------------------------------------
        sql = "SELECT * FROM EquiposTemporadas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        If Datos_CLF_XML.sWhereEQU <> "" Then
            sql = sql & " AND idEquipo IN(" & Trim(Datos_CLF_XML.sWhereEQU) & ")"
        End If
        sql = sql & " ORDER BY idEquipo"
        rsTmp = New Recordset
        rsTmp.Open(sql, bdMySQL)
        Do While Not rsTmp.EOF
            ' Datos_CLF_XML.idEquipo is shared state, set before each call so the per-team work
            ' runs with the current team code in place.
            Datos_CLF_XML.idEquipo = rsTmp.Fields("idEquipo").Value

            Select Case Datos_Compe.idDeporte
                Case 1, 101
                    DCF_Generar_Jugadores_FUT(rsTmp.Fields("idEquipo").Value)
                Case Else
                    DCF_Generar_Jugadores_OD(rsTmp.Fields("idEquipo").Value)
            End Select
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing


        Select Case Datos_CLF_XML.idProta
            Case 9
                RKG_Cerrar_Fichero("")
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Lists the players of one team, or of all teams when iEqu is 0, from the MySQL accumulated
    ''' player table, splitting output into files of 100 players. The row cap is iNroItems when set.
    ''' Otherwise it is the count from DCF_Jugadores_Numero_Registros_OD, which uses the same
    ''' competition, player and team filters.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_OD(ByVal iEqu As Integer)
        Dim rsTmp As Recordset
        Dim iFich As Short = 1
        Dim iTotRegistros As Short
        Dim iContador As Short = 0
        Dim iContadorTotal As Short = 0

        iTotRegistros = 0
        If Datos_CLF_XML.iNroItems = 0 Then
            iTotRegistros = DCF_Jugadores_Numero_Registros_OD(iEqu)
        Else
            iTotRegistros = Datos_CLF_XML.iNroItems
        End If

        '-----------------------------------------------------------
        RKG_Abrir_Fichero(-1, iFich)
        streamWriter.WriteLine(vbTab & "<Jugadores>")


        sql = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
        sql = sql & ", IFNULL(abrEquipo, '') as abrEquipo"
        sql = sql & ", EST.idEquipo"
        sql = sql & ", IFNULL(nbJugador, '') as nbJugador"
        sql = sql & ", EST.idJugador"
        sql = sql & ", EST.idTipoJugador"
        ' IFNULL turns missing statistics into 0, so the detail's Math.Round and its divisions
        ' receive numbers.
        For i As Short = 0 To T_COL.Length - 1
            sql = sql & ",  IFNULL(" & T_COL(i) & ", 0) as Col" & Trim(i)    'Columnas constantes
        Next
        sql = sql & ", C001 as PJ"
        sql = sql & " FROM Estadisticas_OD_Jugadores_Acumuladas EST"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo = EST.idEquipo"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' Rows with idJugador 0 are excluded here and also in the matching count.
        sql = sql & "   AND EST.idJugador > 0 "

        If iEqu > 0 Then
            sql = sql & " AND EST.idEquipo = " & Trim(iEqu)
        End If

        Select Case Datos_CLF_XML.idTipoOrden
            Case 2

                '-- Pichichi
                'C024	0	0	NumeroGolesHorario1
                'C025	0	0	NumeroPartidosIn1
                'C032	0	0	NumeroTiradosHorario1
                'C033	0	0	NumeroPartidosIn1
                '-- Mejor Portero

                Select Case Datos_CLF_XML.sOrderBy
                    ' Only these two exact sOrderBy strings narrow the listing to idTipoJugador 1.
                    ' The match is on the whole string, so any change in spacing or case skips the
                    ' filter.
                    Case "(C024*100)/(C025) DESC", "(C032*100)/(C033) DESC"
                        sql = sql & " AND EST.idTipoJugador = 1"
                End Select

                sql = sql & " ORDER BY " & Datos_CLF_XML.sOrderBy & ", idJugador"
            Case Else
                sql = sql & " ORDER BY idJugador"
        End Select
        rsTmp = New Recordset
        rsTmp.Open(sql, bdMySQL)
        iContador = 1
        iContadorTotal = 1
        Do While Not rsTmp.EOF
            ' Once 100 players are in the current file, the wrapper is closed and the next
            ' numbered file is opened with the row total. A list of 250 therefore fills files 1, 2
            ' and 3 with 100, 100 and 50 players.
            If iContador > 100 Then
                streamWriter.WriteLine(vbTab & "</Jugadores>")
                RKG_Cerrar_Fichero("")

                iFich = iFich + 1
                RKG_Abrir_Fichero(iTotRegistros, iFich)
                streamWriter.WriteLine(vbTab & "<Jugadores>")
                iContador = 1
            End If

            ' Each player is written as header, detail and footer, in that order, because the
            ' header leaves the JUG element open.
            DCF_Generar_Jugadores_Cabeceras(rsTmp, False)
            DCF_Generar_Jugadores_Detalle(rsTmp, "0", True)
            DCF_Generar_Jugadores_Pie()

            ' iContador restarts in each file, iContadorTotal counts every row for the cap.
            iContador = iContador + 1
            iContadorTotal = iContadorTotal + 1
            ' Both counters start at 1 and rise after each write. With a cap of 5, the fifth row
            ' lifts iContadorTotal to 6 and ends the loop after exactly five players.
            If iContadorTotal > iTotRegistros Then Exit Do

            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing

        ' The last open file is closed here, whether the loop ended on the cap or at EOF.
        streamWriter.WriteLine(vbTab & "</Jugadores>")
        RKG_Cerrar_Fichero("")
    End Sub

    ''' <summary>
    ''' Opens a JUG element with the player id, name, four-digit team code and team name, and leaves
    ''' it open for the CON lines until DCF_Generar_Jugadores_Pie closes it. The recordset must
    ''' expose idJugador, nbJugador, idEquipo, nbEquipo and idTipoJugador. It also needs abrEquipo
    ''' for other sports and Coeficiente when bZamora is set.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_Cabeceras(ByVal rsTmp As Recordset,
                                               ByVal bZamora As Boolean)
        Dim tEqu As tEqu
        Dim nCOEF As Decimal

        sLinea = "<JUG ID=""" & Trim(rsTmp.Fields("idJugador").Value) & """"
        sLinea = sLinea & " NJ=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbJugador").Value)) & """"
        sLinea = sLinea & " CE=""" & String.Format("{0:0000}", rsTmp.Fields("idEquipo").Value) & """"
        sLinea = sLinea & " NE=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"

        Select Case Datos_Compe.idDeporte
            Case 1, 101
                '-- Datos XML para FUTBOL
                tEqu = Get_Datos_Equipos(rsTmp.Fields("idEquipo").Value)
                sLinea = sLinea & " NC=""" & ANSI_To_UTF8(tEqu.abrEquipo) & """"
                sLinea = sLinea & " TJ=""" & Trim(rsTmp.Fields("idTipoJugador").Value) & """"
            Case Else
                '-- Datos XML para OTROS DEPORTES
                sLinea = sLinea & " NC=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("abrEquipo").Value)) & """"
                sLinea = sLinea & " TJ=""" & Trim(rsTmp.Fields("idTipoJugador").Value) & """"
        End Select

        If bZamora Then
            ' CO divides the stored coefficient by 1000 and rounds to two places, so a stored 600
            ' is written as 0.6.
            nCOEF = Math.Round(rsTmp.Fields("Coeficiente").Value / 1000, 2)
            sLinea = sLinea & " CO=""" & Trim(nCOEF) & """"
        End If
        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)
    End Sub

    Public Sub DCF_Generar_Jugadores_Pie()
        streamWriter.WriteLine(vbTab & vbTab & "</JUG>")
    End Sub

    ''' <summary>
    ''' Player counterpart of the team detail, writing one CON line per index whose T_FLOW equals
    ''' chkFlow from column Col plus that index. It also adds each rounded total into T_TOTAL_TEMP.
    ''' Within this module, only DCF_Generar_Temporadas_FUT resets and reads that array, for its
    ''' summary element.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_Detalle(ByVal rsTmp As Recordset,
                                             ByVal chkFlow As String,
                                             ByVal bMedia As Boolean)
        Dim nTotal As Decimal
        Dim nMedia As Decimal

        sLinea = ""

        '-----------------------------------------------------------
        For i As Short = 0 To T_SEC.Length - 1
            If T_FLOW(i) = chkFlow Then
                nTotal = Math.Round(rsTmp.Fields("Col" & Trim(i)).Value)     '<-- No quitar. Es así para evitar errores en Quick Report
                T_TOTAL_TEMP(i) = T_TOTAL_TEMP(i) + nTotal

                nMedia = 0
                If nTotal > 0 Then
                    Select Case Datos_Compe.idDeporte
                        ' Football averages are based on MJ, so every football query that reaches
                        ' this method must select MJ. Other sports divide by PJ instead.
                        Case 1, 101
                            If rsTmp.Fields("MJ").Value > 0 Then
                                Select Case chkFlow
                                    Case "0"    '-- Media siempre por PARTIDOS JUGADOS
                                        ' For chkFlow "0" the value is MJ divided by the total, so
                                        ' MJ 900 with a total of 3 gives 300.00. For "1", MJ is
                                        ' first divided by 60, which gives 5.00 for the same
                                        ' numbers.
                                        nMedia = Math.Round(rsTmp.Fields("MJ").Value / nTotal, 2)
                                    Case "1"    '-- Media siempre por MINUTOS JUGADOS
                                        nMedia = Math.Round(rsTmp.Fields("MJ").Value / 60 / nTotal, 2)
                                End Select
                            End If
                        Case Else
                            If rsTmp.Fields("PJ").Value > 0 Then
                                nMedia = Math.Round(nTotal / rsTmp.Fields("PJ").Value, 2)
                            End If
                    End Select

                End If

                sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """"
                ' With idProta 9 the attribute is named TOT, the same name
                ' DCF_Generar_Temporada_Totales uses, so zero-filled and real season lines share
                ' one shape. Otherwise it is TO.
                Select Case Datos_CLF_XML.idProta
                    Case 9
                        sLinea = sLinea & " TOT=""" & Trim(nTotal) & """"
                    Case Else
                        sLinea = sLinea & " TO=""" & Trim(nTotal) & """"
                End Select
                If bMedia Then
                    sLinea = sLinea & " ME=""" & Replace(String.Format("{0:0.00}", nMedia), ",", ".") & """"
                End If
                sLinea = sLinea & "></CON>"
                streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
            End If
        Next
    End Sub

    '***********************************************************************************
    '
    '           JUGADORES FUTBOL
    '
    '
    '
    '-----------------------------------------------------------------------------------


    Public Sub DCF_Generar_Jugadores_FUT(ByVal iEqu As Integer)
        ' Chooses the football player listing: iOptFUT 0 is the general database, 1 the flow
        ' database and 2 the Zamora goalkeeper table. Only idTipoOrden 2 can move the choice away
        ' from 0.
        Dim iOptFUT As Short = 0
        Dim sOrderBy As String = ""
        Dim sWhereColumna As String = ""
        Dim i As Short

        If Datos_CLF_XML.idTipoOrden = 2 Then
            ' Any sOrderBy that contains NGolesEnContra selects the Zamora listing, whatever else
            ' it contains, and no extra filter is taken.
            If InStr(Datos_CLF_XML.sOrderBy, "NGolesEnContra") > 0 Then
                iOptFUT = 2
            Else
                sOrderBy = Datos_CLF_XML.sOrderBy
                ' The direction words are stripped so the bare column can be matched against T_COL
                ' without case, so "X DESC" becomes "X". The matching T_WHE entry becomes an extra
                ' WHERE condition, and a T_FLOW of "1" sends the listing to the flow database.
                ' With no match, the general listing runs without a filter.
                sOrderBy = Trim(sOrderBy.Replace(" DESC", ""))
                sOrderBy = Trim(sOrderBy.Replace(" ASC", ""))
                For i = 0 To T_COL.Length - 1
                    If UCase(T_COL(i)) = UCase(sOrderBy) Then
                        sWhereColumna = T_WHE(i)
                        If T_FLOW(i) = "1" Then iOptFUT = 1
                        Exit For
                    End If
                Next
            End If
        End If

        Select Case iOptFUT
            Case 0
                DCF_Generar_Jugadores_FUT_GRAL(iEqu, sWhereColumna)
            Case 1
                DCF_Generar_Jugadores_FUT_FLOW(iEqu, sWhereColumna)
            Case 2
                DCF_Preparar_Jugadores_FUT_ZAMORA(iEqu)
        End Select
    End Sub

    ''' <summary>
    ''' Counts the players a football listing will cover, using the same NidJugador, team and extra
    ''' WHERE conditions as the listing. It reads Jugadores in bdEst_Gral or, with bFlow,
    ''' JugadoresFlow in bdEst_Flow. A NULL or missing count gives 0.
    ''' </summary>
    Public Function DCF_Jugadores_Numero_Registros_FUT(ByVal iEqu As Integer,
                                                       ByVal sWhere As String,
                                                       Optional ByVal bFlow As Boolean = False) As Short
        Dim rsTmp As Recordset
        Dim Total_Registros As Short = 0

        sql = "SELECT Count(*) FROM Jugadores"
        ' The flow listing reads JugadoresFlow in the flow database, so its count does too.
        If bFlow Then sql = "SELECT Count(*) FROM JugadoresFlow"
        sql = sql & " WHERE NidJugador > 0 "

        If iEqu > 0 Then
            sql = sql & " AND CodigoEquipo = " & Trim(iEqu)
        End If
        If Trim(sWhere) <> "" Then
            sql = sql & " AND " & sWhere
        End If

        rsTmp = New Recordset
        If bFlow Then
            rsTmp.Open(sql, bdEst_Flow)
        Else
            rsTmp.Open(sql, bdEst_Gral)
        End If
        Total_Registros = 0
        If Not rsTmp.EOF Then
            If Not IsDBNull(rsTmp.Fields(0).Value) Then Total_Registros = rsTmp.Fields(0).Value
        End If
        rsTmp.Close()
        rsTmp = Nothing

        DCF_Jugadores_Numero_Registros_FUT = Total_Registros
    End Function

    ''' <summary>
    ''' Counts the accumulated player rows for the current competition, excluding idJugador 0 and
    ''' optionally limited to one team. The OD listing uses this count as its cap.
    ''' </summary>
    Public Function DCF_Jugadores_Numero_Registros_OD(ByVal iEqu As Integer) As Short
        Dim rsTmp As Recordset
        Dim Total_Registros As Short = 0

        sql = "SELECT Count(*) FROM Estadisticas_OD_Jugadores_Acumuladas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idJugador > 0 "

        If iEqu > 0 Then
            sql = sql & " AND idEquipo = " & Trim(iEqu)
        End If

        rsTmp = New Recordset
        rsTmp.Open(sql, bdMySQL)
        Total_Registros = 0
        If Not rsTmp.EOF Then
            If Not IsDBNull(rsTmp.Fields(0).Value) Then Total_Registros = rsTmp.Fields(0).Value
        End If
        rsTmp.Close()
        rsTmp = Nothing
        DCF_Jugadores_Numero_Registros_OD = Total_Registros
    End Function

    ''' <summary>
    ''' General-database football player listing for one team, or all teams when iEqu is 0. The cap
    ''' is iNroItems when set, else the counted rows. A cap of 0, which includes the case where
    ''' bExiste_Gral is off, ends the method before any file is opened. With idProta 9 it writes
    ''' into the file opened by DCF_Preparar_Jugadores and replaces the statistics with per-season
    ''' blocks.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_FUT_GRAL(ByVal iEqu As Integer,
                                              ByVal sWhere As String)
        Dim rsTmp As Recordset
        Dim iFich As Short = 0
        Dim iContador As Short = 0
        Dim iContadorTotal As Short = 0
        Dim iTotRegistros As Short
        '----------------------------------------------------
        iTotRegistros = 0
        If Datos_CLF_XML.iNroItems = 0 Then
            If bExiste_Gral Then
                iTotRegistros = DCF_Jugadores_Numero_Registros_FUT(iEqu, sWhere)
            Else
                iTotRegistros = 0
            End If
        Else
            iTotRegistros = Datos_CLF_XML.iNroItems
        End If
        If iTotRegistros = 0 Then Exit Sub

        '---- Opcion para sacar SIEMPRE 30 jugadores por equipo.
        Select Case iEqu
            ' With iEqu 0, all teams share one list, split into files of 30 players. For a
            ' single team the split size equals the row total, which gives one file. The flow
            ' path sets it the same way; the Zamora path reads it but does not set it.
            Case 0
                iNroItems_Maximo = 30
            Case Else
                iNroItems_Maximo = iTotRegistros
        End Select

        ' iFich starts at 0 here, while the flow and OD listings start at 1. With 30 players per
        ' file and 75 players, the files are numbered 0, 1 and 2 and hold 30, 30 and 15.
        If Datos_CLF_XML.idProta <> 9 Then
            '-----------------------------------------------------------
            RKG_Abrir_Fichero(-1, iFich)
            streamWriter.WriteLine(vbTab & "<Jugadores>")
        End If

        sql = "SELECT NMinutosJugados as MJ"
        sql = sql & ", NPartidosJugados as PJ"
        sql = sql & ", NombreEquipo   as nbEquipo"
        sql = sql & ", NombreJugador  as nbJugador"
        sql = sql & ", NidJugador     as idJugador"
        sql = sql & ", CodigoEquipo   as idEquipo"
        sql = sql & ", CodDemarcacion as idTipoJugador"
        ' IIF(ISNULL(...)) is the Access form of the null check, so missing values reach the
        ' detail as 0.
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "0" Then
                'Columnas constantes
                sql = sql & ", IIF(ISNULL(" & T_COL(i) & "),0," & T_COL(i) & ") as Col" & Trim(i)   'Sin Quick Report
            End If
        Next
        sql = sql & " FROM Jugadores "
        sql = sql & " WHERE NidJugador > 0 "

        If iEqu > 0 Then
            sql = sql & " AND CodigoEquipo = " & Trim(iEqu)
        End If
        If Trim(sWhere) <> "" Then
            sql = sql & " AND " & sWhere
        End If

        Select Case Datos_CLF_XML.idTipoOrden
            Case 2
                ' Ties in the requested order are broken by minutes played. The default order is
                ' player id, then minutes.
                sql = sql & " ORDER BY " & Datos_CLF_XML.sOrderBy & ", NMinutosJugados"
            Case Else
                sql = sql & " ORDER BY nidJugador, NMinutosJugados"
        End Select
        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Gral)

        iContador = 1
        iContadorTotal = 1
        Do While Not rsTmp.EOF
            Select Case Datos_CLF_XML.idProta
                Case 9
                Case Else
                    ' File splitting is skipped for idProta 9, because that output goes into a
                    ' single file owned by the caller.
                    If iContador > iNroItems_Maximo Then
                        streamWriter.WriteLine(vbTab & "</Jugadores>")
                        RKG_Cerrar_Fichero("")
                        '-----------------------------------------------------------
                        iFich = iFich + 1
                        RKG_Abrir_Fichero(iTotRegistros, iFich)
                        streamWriter.WriteLine(vbTab & "<Jugadores>")
                        iContador = 1
                    End If
            End Select

            DCF_Generar_Jugadores_Cabeceras(rsTmp, False)

            Select Case Datos_CLF_XML.idProta
                Case 9
                    ' With idProta 9, one COM block per competition in T_COM is written under the
                    ' JUG element instead of the current-season CON lines.
                    DCF_Generar_Temporadas_FUT(rsTmp.Fields("idJugador").Value, rsTmp.Fields("idEquipo").Value)
                Case Else
                    DCF_Generar_Jugadores_Detalle(rsTmp, "0", True)
                    ' Flow columns are appended after the general ones by looking up the same
                    ' player and team in bdEst_Flow. With bExiste_Flow off, the player carries
                    ' only general columns.
                    If bExiste_Flow Then DCF_Generar_Jugadores_GRAL_Columnas_FLOW(bdEst_Flow, rsTmp.Fields("idJugador").Value, rsTmp.Fields("idEquipo").Value, True)
            End Select

            DCF_Generar_Jugadores_Pie()

            iContador = iContador + 1
            iContadorTotal = iContadorTotal + 1
            If iContadorTotal > iTotRegistros Then Exit Do
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing

        Select Case Datos_CLF_XML.idProta
            Case 9
            Case Else
                streamWriter.WriteLine(vbTab & "</Jugadores>")
                RKG_Cerrar_Fichero("")
        End Select
    End Sub

    ''' <summary>
    ''' Appends one player's flow columns, read from JugadoresFlow on the connection passed in, so
    ''' the same code serves both the current flow database and a past season's one. No row for that
    ''' player and team means no lines. MJ is selected because football averages need it.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_GRAL_Columnas_FLOW(ByVal bdFlow As ADODB.Connection,
                                                        ByVal iJug As Integer,
                                                        ByVal iEqu As Integer,
                                                        bMedia As Boolean)
        Dim rsTmp As Recordset

        sql = "SELECT NMinutosJugados as MJ"
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "1" Then
                'Columnas constantes
                sql = sql & ", IIF(ISNULL(" & T_COL(i) & "),0," & T_COL(i) & ") as Col" & Trim(i)   'Sin Quick Report
            End If
        Next
        sql = sql & " FROM JugadoresFlow "
        sql = sql & " WHERE NidJugador = " & Trim(iJug)
        sql = sql & "   AND CodigoEquipo = " & Trim(iEqu)
        rsTmp = New Recordset
        rsTmp.Open(sql, bdFlow)
        If Not rsTmp.EOF Then
            DCF_Generar_Jugadores_Detalle(rsTmp, "1", bMedia)
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Sub

    ''' <summary>
    ''' Flow-database football listing, used when the sort column is flagged "1" in T_FLOW. Rows
    ''' come from JugadoresFlow with the player type fixed at 0. Flow columns are written first,
    ''' then the general columns of the same player when bExiste_Gral is set.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_FUT_FLOW(ByVal iEqu As Integer,
                                              ByVal sWhere As String)
        Dim rsTmp As Recordset
        Dim iFich As Short = 1
        Dim iContador As Short = 0
        Dim iContadorTotal As Short = 0
        Dim iTotRegistros As Short
        '----------------------------------------------------
        iTotRegistros = 0
        If Datos_CLF_XML.iNroItems = 0 Then
            iTotRegistros = DCF_Jugadores_Numero_Registros_FUT(iEqu, sWhere, True)
        Else
            iTotRegistros = Datos_CLF_XML.iNroItems
        End If

        Select Case iEqu
            Case 0
                iNroItems_Maximo = 30
            Case Else
                iNroItems_Maximo = iTotRegistros
        End Select

        '-----------------------------------------------------------
        RKG_Abrir_Fichero(-1, iFich)
        streamWriter.WriteLine(vbTab & "<Jugadores>")

        sql = "SELECT NMinutosJugados as MJ"
        sql = sql & ", NPartidosJugados as PJ"
        sql = sql & ", NombreEquipo   as nbEquipo"
        sql = sql & ", Nombre         as nbJugador"
        sql = sql & ", NidJugador     as idJugador"
        sql = sql & ", CodigoEquipo   as idEquipo"
        sql = sql & ", 0              as idTipoJugador"
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "1" Then
                'Columnas constantes
                sql = sql & ", IIF(ISNULL(" & T_COL(i) & "),0," & T_COL(i) & ") as Col" & Trim(i)   'Sin Quick Report
            End If
        Next
        sql = sql & " FROM JugadoresFlow "
        sql = sql & " WHERE NidJugador > 0 "
        If iEqu > 0 Then sql = sql & " AND CodigoEquipo = " & Trim(iEqu)
        If Trim(sWhere) <> "" Then sql = sql & " AND " & sWhere
        Select Case Datos_CLF_XML.idTipoOrden
            Case 2
                sql = sql & " ORDER BY " & Datos_CLF_XML.sOrderBy & ", NMinutosJugados"
            Case Else
                sql = sql & " ORDER BY nidJugador, NMinutosJugados"
        End Select
        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Flow)
        iContador = 1
        iContadorTotal = 1
        Do While Not rsTmp.EOF
            ' File numbers start at 1 here, and each new file is opened with the row total, as in
            ' the OD listing.
            If iContador > iNroItems_Maximo Then
                streamWriter.WriteLine(vbTab & "</Jugadores>")
                RKG_Cerrar_Fichero("")
                '-----------------------------------------------------------
                iFich = iFich + 1
                RKG_Abrir_Fichero(iTotRegistros, iFich)
                streamWriter.WriteLine(vbTab & "<Jugadores>")
                iContador = 1
            End If

            DCF_Generar_Jugadores_Cabeceras(rsTmp, False)
            DCF_Generar_Jugadores_Detalle(rsTmp, "1", True)
            If bExiste_Gral Then DCF_Generar_Jugadores_FLOW_Columnas_GRAL(rsTmp.Fields("idJugador").Value, rsTmp.Fields("idEquipo").Value)
            DCF_Generar_Jugadores_Pie()

            iContador = iContador + 1
            iContadorTotal = iContadorTotal + 1
            If iContadorTotal > iTotRegistros Then Exit Do
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing
        streamWriter.WriteLine(vbTab & "</Jugadores>")
        RKG_Cerrar_Fichero("")
    End Sub

    ''' <summary>
    ''' Adds one player's general columns, with averages, from Jugadores in bdEst_Gral, after the
    ''' flow columns already written. Nothing is written when the player has no general row for that
    ''' team.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_FLOW_Columnas_GRAL(ByVal iJug As Integer,
                                                        ByVal iEqu As Integer)
        Dim rsTmp As Recordset

        sql = "SELECT NMinutosJugados as MJ"
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "0" Then
                'Columnas constantes
                sql = sql & ", IIF(ISNULL(" & T_COL(i) & "),0," & T_COL(i) & ") as Col" & Trim(i)   'Sin Quick Report
            End If
        Next
        sql = sql & " FROM Jugadores "
        sql = sql & " WHERE NidJugador = " & Trim(iJug)
        sql = sql & "   AND CodigoEquipo = " & Trim(iEqu)
        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Gral)
        If Not rsTmp.EOF Then
            DCF_Generar_Jugadores_Detalle(rsTmp, "0", True)
        End If
        rsTmp.Close()
        rsTmp = Nothing
    End Sub

    ''' <summary>
    ''' Goalkeeper ranking. It rebuilds the Zamora table in bdEst_Gral, fills and scores it through
    ''' DCF_Preparar_Jugadores_FUT_ZAMORA_Preparar_Tablas, then lists the scored rows with a CO
    ''' attribute. The steps must run in this order, because the listing reads only rows whose
    ''' Coeficiente was changed from the sentinel set during the fill.
    ''' </summary>
    Public Sub DCF_Preparar_Jugadores_FUT_ZAMORA(ByVal iEqu As Integer)
        Dim rsTmp As Recordset
        Dim iFich As Short = 1
        Dim iContador As Short = 0
        Dim iContadorTotal As Short = 0

        If bExiste_Gral = False Then Exit Sub

        '-------------------------------------------------------------
        '-- Borrar / Crear tabla ZAMORA en base de datos temporales
        Crear_Tabla_Zamora_Access(bdEst_Gral, "Zamora")

        '---------------------------------------------------------------------------------
        '-- Preparar tablas necesarias para sacar las estadística ZAMORA
        '---------------------------------------------------------------------------------
        DCF_Preparar_Jugadores_FUT_ZAMORA_Preparar_Tablas()

        '---------------------------------------------------------------------------------
        '-- Generar datos de los coeficientes correctos finales
        '---------------------------------------------------------------------------------
        RKG_Abrir_Fichero(-1, iFich)
        streamWriter.WriteLine(vbTab & "<Jugadores>")


        sql = "SELECT NMinutosJugados as MJ"
        sql = sql & ", NPartidosJugados as PJ"
        sql = sql & ", NombreEquipo   as nbEquipo"
        sql = sql & ", NombreJugador  as nbJugador"
        sql = sql & ", NidJugador     as idJugador"
        sql = sql & ", CodigoEquipo   as idEquipo"
        sql = sql & ", 1              as idTipoJugador"
        sql = sql & ", Coeficiente"
        ' The Zamora table stores statistics as Campo1 onward, one higher than the index, so
        ' Campo(i+1) is read back as Col(i) to keep the detail's numbering.
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "0" Then
                'Columnas constantes
                sql = sql & ", IIF(ISNULL(Campo" & Trim(i + 1) & "),0,Campo" & Trim(i + 1) & ") as Col" & Trim(i)   'Sin Quick Report
            End If
        Next
        sql = sql & " FROM Zamora "
        ' 999999 marks keepers that were never scored. Ordering by Coeficiente ascending puts the
        ' fewest goals per game first, then fewer goals conceded, then more games over 60 minutes,
        ' then fewer minutes.
        sql = sql & " WHERE Coeficiente <> 999999"
        If iEqu > 0 Then sql = sql & " AND CodigoEquipo = " & Trim(iEqu)
        sql = sql & " ORDER BY Coeficiente, NGolesEncajados, NPartidos60Min DESC, NMinutosJugados"
        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Gral)
        iContador = 1
        iContadorTotal = 1
        Do While Not rsTmp.EOF
            ' Files split at iNroItems_Maximo, whatever value the last general or flow listing
            ' left in it. Later files open with -1, where the other listings pass the row total.
            If iContador > iNroItems_Maximo Then
                streamWriter.WriteLine(vbTab & "</Jugadores>")
                RKG_Cerrar_Fichero("")
                '-----------------------------------------------------------
                iFich = iFich + 1
                RKG_Abrir_Fichero(-1, iFich)
                streamWriter.WriteLine(vbTab & "<Jugadores>")
                iContador = 1
            End If

            DCF_Generar_Jugadores_Cabeceras(rsTmp, True)
            DCF_Generar_Jugadores_Detalle(rsTmp, "0", True)

            DCF_Generar_Jugadores_Pie()

            iContador = iContador + 1
            iContadorTotal = iContadorTotal + 1
            ' An iNroItems of 0 means every goalkeeper.
            If Datos_CLF_XML.iNroItems > 0 And iContadorTotal > Datos_CLF_XML.iNroItems Then Exit Do
            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing

        streamWriter.WriteLine(vbTab & "</Jugadores>")
        RKG_Cerrar_Fichero("")
    End Sub

    ''' <summary>
    ''' Fills and scores the Zamora table in three passes. First it copies goalkeepers with minutes
    ''' from Jugadores. Then it counts their games over 60 minutes in each match database listed in
    ''' BasePartidos. Finally it computes Coeficiente for those above 75 percent of the team maximum
    ''' of games. All writes go to bdEst_Gral.
    ''' </summary>
    Public Sub DCF_Preparar_Jugadores_FUT_ZAMORA_Preparar_Tablas()
        Dim rsTmp As Recordset
        Dim rsTmpImp As Recordset
        Dim rsTmpZam As Recordset
        Dim sTemporada As String
        Dim sDir As String
        Dim sTmp() As String
        Dim iPartidosEquipos As Short
        Dim iPartidosJugador As Short
        Dim bdZamora As Connection
        Dim nPartidosLimite As Short

        ' The season folder name is BE plus the competition id padded to five digits, so id 42
        ' gives BE00042.
        sTemporada = "BE" & String.Format("{0:00000}", Datos_Compe.idCompe)

        '-- Averiguamos el maximo de partidos jugados por los equipos
        '--------------------------------------------------------------
        sql = "SELECT MAX(NPartidosJugados) FROM Equipos"
        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Gral)
        iPartidosEquipos = 0
        If Not rsTmp.EOF Then
            If Not IsDBNull(rsTmp.Fields(0).Value) Then iPartidosEquipos = rsTmp.Fields(0).Value
        End If
        rsTmp.Close()

        ' iPartidosJugador holds the games a player could have played. It is the team maximum for
        ' idTipoCompe 2, otherwise (teams − 1) × 2, so 20 teams give 38.
        iPartidosJugador = iPartidosEquipos

        Select Case Datos_Compe.idTipoCompe
            Case 2
                '-- No pasa nada
            Case Else
                sql = "SELECT Count(*) FROM Equipos"
                rsTmp = New Recordset
                rsTmp.Open(sql, bdEst_Gral)
                iPartidosJugador = 0
                If Not rsTmp.EOF Then
                    If Not IsDBNull(rsTmp.Fields(0).Value) Then iPartidosJugador = (rsTmp.Fields(0).Value - 1) * 2
                End If
                rsTmp.Close()
        End Select

        '-- Preparar la tabla ZAMORA
        sql = "DELETE * FROM Zamora"
        ' The table is emptied before the fill, so a rerun does not duplicate keepers.
        bdEst_Gral.Execute(sql)

        'Insertar los datos que existen en los temporales
        ' - idJugador
        ' - idEquipo
        ' - Todas las columnas capturadas del FOX (TEMP_TABLA_Columnas.xlsx) con WHERE 
        sql = "SELECT NombreEquipo"
        sql = sql & ", NombreJugador"
        sql = sql & ", NidJugador"
        sql = sql & ", CodigoEquipo "
        sql = sql & ", NMinutosJugados "
        sql = sql & ", NPartidosJugados "
        sql = sql & ", NGolesEnContra "
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "0" Then
                'Columnas constantes
                sql = sql & ", IIF(ISNULL(" & T_COL(i) & "),0," & T_COL(i) & ") as Col" & Trim(i)   'Sin Quick Report
            End If
        Next
        sql = sql & " FROM Jugadores"
        ' CodDemarcacion 1 with NMinutosJugados above 0 picks the keepers who played, and only
        ' they can gain a coefficient later.
        sql = sql & " WHERE CodDemarcacion = 1 AND NMinutosJugados > 0"
        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Gral)

        sql = "SELECT * FROM Zamora"
        rsTmpZam = New Recordset
        rsTmpZam.Open(sql, bdEst_Gral, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        Do While Not rsTmp.EOF
            rsTmpZam.AddNew()
            ' Each keeper starts with 0 games over 60 minutes and a Coeficiente of 999999. The
            ' counts are raised in the next pass.
            rsTmpZam.Fields("NPartidos60Min").Value = 0
            rsTmpZam.Fields("NGolesEncajados").Value = rsTmp.Fields("NGolesEnContra").Value
            rsTmpZam.Fields("NombreJugador").Value = Trim(rsTmp.Fields("NombreJugador").Value)
            rsTmpZam.Fields("NidJugador").Value = Trim(rsTmp.Fields("NidJugador").Value)
            rsTmpZam.Fields("NombreEquipo").Value = Trim(rsTmp.Fields("NombreEquipo").Value)
            rsTmpZam.Fields("CodigoEquipo").Value = Trim(rsTmp.Fields("CodigoEquipo").Value)
            rsTmpZam.Fields("NMinutosJugados").Value = Trim(rsTmp.Fields("NMinutosJugados").Value)
            For i As Short = 0 To T_COL.Length - 1
                If T_FLOW(i) = "0" Then rsTmpZam.Fields("Campo" & Trim(i + 1)).Value = Trim(rsTmp.Fields("Col" & Trim(i)).Value)
            Next
            ' Campo columns above the selected ones, up to Campo30, are set to 0, so the table
            ' must have at least 30 Campo columns. With 30 or more T_COL entries this loop does
            ' nothing.
            For i As Short = T_COL.Length To 29
                rsTmpZam.Fields("Campo" & Trim(i + 1)).Value = 0
            Next
            rsTmpZam.Fields("NPartidosJugados").Value = Trim(rsTmp.Fields("NPartidosJugados").Value)
            rsTmpZam.Fields("Coeficiente").Value = 999999
            rsTmpZam.Update()

            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmpZam.Close()

        sql = "SELECT * FROM BasePartidos"
        sql = sql & " ORDER BY BDPartido"
        rsTmpImp = New Recordset
        rsTmpImp.Open(sql, bdEst_Gral)
        Do While Not rsTmpImp.EOF
            sDir = "\Drasara\Estadisticas\" & sTemporada & "\"
            ' Only match files present in the season folder are read. A missing file is skipped
            ' and adds no games.
            If My.Computer.FileSystem.FileExists(Datos_DLL.Unidad_Servidor & sDir & Trim(rsTmpImp.Fields("BDPartido").Value)) Then
                sTmp = Split(rsTmpImp.Fields("BDPartido").Value, ".")
                bdADO = New ADOconnection
                bdZamora = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, sDir, sTmp(0), 5)
                bdADO = Nothing

                sql = "SELECT NMinutosJugados"
                sql = sql & ", NomEquipo"
                sql = sql & ", NombreJugador"
                sql = sql & ", NIDJugador"
                sql = sql & ", CodigoEquipo "
                sql = sql & "  FROM " & Trim(rsTmpImp.Fields("TablaPartido").Value)
                sql = sql & " WHERE NumeroJugador <> 333"
                ' Each row of the match table with CodDemarcacion 1 and more than 60 minutes
                ' counts as one game for that team and player. Rows with NumeroJugador 333 are
                ' left out.
                sql = sql & "   AND CodDemarcacion = 1 " & " AND NMinutosJugados > 60 "
                rsTmp = New Recordset
                rsTmp.Open(sql, bdZamora)
                Do While Not rsTmp.EOF
                    sql = "SELECT * FROM Zamora"
                    sql = sql & " WHERE CodigoEquipo = " & Trim(rsTmp.Fields("CodigoEquipo").Value)
                    sql = sql & "   AND NidJugador   = " & Trim(rsTmp.Fields("NidJugador").Value)

                    rsTmpZam = New Recordset
                    rsTmpZam.Open(sql, bdEst_Gral, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                    ' A keeper found in a match but absent from Zamora, because he had no minutes
                    ' in Jugadores, adds nothing.
                    If Not rsTmpZam.EOF Then
                        rsTmpZam.Fields("NPartidos60Min").Value = rsTmpZam.Fields("NPartidos60Min").Value + 1
                        rsTmpZam.Update()
                    End If
                    rsTmpZam.Close()

                    rsTmp.MoveNext()
                Loop
                rsTmp.Close()

                bdZamora.Close()
            End If

            rsTmpImp.MoveNext()
        Loop
        rsTmpImp.Close()


        '-------------------------------------------------------------------
        nPartidosLimite = iPartidosEquipos * 75 \ 100

        ' The limit is 75 percent of the team maximum using integer division, so 38 games give
        ' 38*75\100 = 28, and a keeper needs at least 29 games over 60 minutes.
        sql = "SELECT * FROM Zamora"
        sql = sql & " WHERE NPartidos60Min > 0"
        rsTmpZam = New Recordset
        rsTmpZam.Open(sql, bdEst_Gral, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        Do While Not rsTmpZam.EOF
            Select Case rsTmpZam.Fields("NidJugador").Value
                Case 20210, 24890       'Los dos que NO jugaran Por ser decisión del DT
            End Select

            ' Coeficiente is goals conceded per 60-minute game times 1000. For example, 12 goals
            ' in 30 games give 400, which is written later as CO 0.4.
            If rsTmpZam.Fields("NPartidos60Min").Value > nPartidosLimite Then
                rsTmpZam.Fields("Coeficiente").Value = (rsTmpZam.Fields("NGolesEncajados").Value / rsTmpZam.Fields("NPartidos60Min").Value) * 1000
                rsTmpZam.Update()
            Else
                ' When the team maximum differs from iPartidosJugador, a keeper short of the limit
                ' can still be scored by NPartidosJugados, as goals × 10000 / games. For example,
                ' 10 goals in 29 games give about 3448.
                If iPartidosEquipos <> iPartidosJugador Then
                    If rsTmpZam.Fields("NPartidosJugados").Value > nPartidosLimite Then
                        rsTmpZam.Fields("Coeficiente").Value = (rsTmpZam.Fields("NGolesEncajados").Value * 10000) / rsTmpZam.Fields("NPartidosJugados").Value
                        rsTmpZam.Update()
                    End If
                End If
            End If
            rsTmpZam.MoveNext()
        Loop
        rsTmpZam.Close()
    End Sub

    '*************************************************************************
    ' ARBITROS FUTBOL
    '*************************************************************************

    Public Sub DCF_Generar_Arbitros_FUT()
        ' Writes the referee listing as one file, with an ARB element per referee from Arbitros in
        ' bdEst_Gral, sorted by name, and a five-digit CE. Its CON lines follow the team detail's
        ' rules inline, with ME always present and NPartidos as the divisor.
        Dim rsTmp As Recordset
        Dim sWhere As String = ""

        RKG_Abrir_Fichero(-1, 0)
        streamWriter.WriteLine(vbTab & "<Arbitros>")

        '-----------------------------------------------------------
        sql = "SELECT NombreArbitro as nbArbitro"
        sql = sql & ", ID as idArbitro"
        For i As Short = 0 To T_COL.Length - 1
            If T_FLOW(i) = "0" Then
                sql = sql & ", " & T_COL(i) & " as Col" & Trim(i)    'Columnas constantes
            End If
        Next
        sql = sql & ", NPartidos as PJ"
        sql = sql & " FROM Arbitros "
        sql = sql & " ORDER BY NombreArbitro"

        rsTmp = New Recordset
        rsTmp.Open(sql, bdEst_Gral)
        Do While Not rsTmp.EOF
            sLinea = "<ARB CE=""" & String.Format("{0:00000}", rsTmp.Fields("idArbitro").Value) & """"
            sLinea = sLinea & " NA=""" & ANSI_To_UTF8(Trim(rsTmp.Fields("nbArbitro").Value)) & """"
            sLinea = sLinea & ">"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            '-----------------------------------------------------------
            Dim nTotal As Decimal
            Dim nMedia As Decimal

            sLinea = ""

            For i As Short = 0 To T_SEC.Length - 1
                If T_FLOW(i) = "0" Then
                    nTotal = Math.Round(rsTmp.Fields("Col" & Trim(i)).Value)     '<-- No quitar. Es así para evitar errores en Quick Report 
                    nTotal = CDec(nTotal)                                         '<-- No quitar. Es así para evitar errores en Quick Report


                    nMedia = 0
                    ' Same guard as the team detail: a zero total or zero NPartidos leaves ME at
                    ' 0.00.
                    If nTotal > 0 AndAlso rsTmp.Fields("PJ").Value > 0 Then
                        nMedia = Math.Round(nTotal / rsTmp.Fields("PJ").Value, 2)
                    End If

                    sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """"
                    sLinea = sLinea & " TO=""" & Trim(nTotal) & """"
                    sLinea = sLinea & " ME=""" & Replace(String.Format("{0:0.00}", nMedia), ",", ".") & """"
                    sLinea = sLinea & "></CON>"
                    streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
                End If
            Next

            '-----------------------------------------------------------

            streamWriter.WriteLine(vbTab & vbTab & "</ARB>")

            rsTmp.MoveNext()
        Loop
        rsTmp.Close()
        rsTmp = Nothing

        streamWriter.WriteLine(vbTab & "</Arbitros>")

        RKG_Cerrar_Fichero("")
    End Sub

    '************************************************************************************************
    '
    '           ESTADISTICAS TEMPORADAS HISTORICAS JUGADORES
    '
    '
    '------------------------------------------------------------------------------------------------
    Public Sub DCF_Generar_Temporadas_FUT(ByVal iJug As Integer,
                                          ByVal iEqu As Integer)
        ' For one player, writes a COM block for each entry of T_COM, holding that season's
        ' general and flow totals, plus a summary block when there is more than one entry. The
        ' totals come through DCF_Generar_Jugadores_Detalle, which adds into T_TOTAL_TEMP, so the
        ' array is reset first and then summed across seasons.
        Dim rsTmp As Recordset
        Dim bdTemporada As ADODB.Connection
        Dim i As Short
        Dim idCompe As Integer
        Dim sNomCompe As String
        Dim sTemporada As String
        Dim sDir As String
        Dim j As Short
        Dim k As Short
        Dim l As Short
        Dim m As Short
        Dim n As Short
        Dim o As Short

        For i = 0 To T_SEC.Length - 1
            T_TOTAL_TEMP(i) = 0
        Next

        For j = 0 To T_COM.Length - 1

            sql = "SELECT * FROM Competiciones"

            idCompe = 0
            sNomCompe = ""
            ' Sacar_Nombre_Competicion fills idCompe and sNomCompe by reference. If it leaves them
            ' unchanged, the block reads ID 0000 with an empty name.
            Sacar_Nombre_Competicion(T_COM(j), idCompe, sNomCompe)

            sLinea = "<COM ID=""" & String.Format("{0:0000}", idCompe) & """ DES=""" & ANSI_To_UTF8(sNomCompe) & """>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

            sTemporada = "BE" & String.Format("{0:00000}", idCompe)
            sDir = "\Drasara\Estadisticas\" & sTemporada & "\"
            ' A season is read only when its BE folder and its .mdb file both exist. For example,
            ' idCompe 42 needs BE00042\BE00042.mdb under the server drive path.
            If My.Computer.FileSystem.DirectoryExists(Datos_DLL.Unidad_Servidor & "\Drasara\Estadisticas\" & sTemporada) And
                My.Computer.FileSystem.FileExists(Datos_DLL.Unidad_Servidor & sDir & sTemporada & ".mdb") Then
                bdADO = New ADOconnection
                bdTemporada = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, sDir, sTemporada, 5)
                bdADO = Nothing


                sql = "SELECT NMinutosJugados as MJ"
                sql = sql & ", NPartidosJugados as PJ"
                sql = sql & ", NombreEquipo   as nbEquipo"
                sql = sql & ", NombreJugador  as nbJugador"
                sql = sql & ", NidJugador     as idJugador"
                sql = sql & ", CodigoEquipo   as idEquipo"
                sql = sql & ", CodDemarcacion as idTipoJugador"
                For k = 0 To T_COL.Length - 1
                    If T_FLOW(k) = "0" Then
                        'Columnas constantes
                        sql = sql & ", IIF(ISNULL(" & T_COL(k) & "),0," & T_COL(k) & ") as Col" & Trim(k)   'Sin Quick Report
                    End If
                Next
                sql = sql & " FROM Jugadores "
                sql = sql & " WHERE NidJugador = " & Trim(iJug)
                sql = sql & "   AND CodigoEquipo = " & Trim(iEqu)
                rsTmp = New Recordset
                rsTmp.Open(sql, bdTemporada)
                If Not rsTmp.EOF Then
                    ' Averages are off for seasons, so only totals are written, under TOT because
                    ' idProta is 9 on this path.
                    DCF_Generar_Jugadores_Detalle(rsTmp, "0", False)
                Else
                    ' A player absent from that season still gets a zero line for each general
                    ' column, so every COM block lists the same IDs.
                    For k = 0 To T_SEC.Length - 1
                        If T_FLOW(k) = "0" Then
                            ' -- Generar datos a 0 para el jugador
                            DCF_Generar_Temporada_Totales(T_SEC(k), 0)
                        End If
                    Next
                End If
                rsTmp.Close()
                rsTmp = Nothing

                bdTemporada.Close()


                '------------------------------------------------------------------
                ' BASE DE DATOS DE FLOW DE LA TEMPORADA
                '------------------------------------------------------------------
                sTemporada = "BF" & String.Format("{0:00000}", idCompe)
                ' The flow database sits in its own BF folder with the same five-digit id. When
                ' its file is missing, the flow columns are zero-filled.
                sDir = "\Drasara\Estadisticas\" & sTemporada & "\"
                If Dir(Datos_DLL.Unidad_Servidor & sDir & sTemporada & ".mdb") <> "" Then
                    bdADO = New ADOconnection
                    bdTemporada = bdADO.OpenDatabase(Datos_DLL.Unidad_Servidor, sDir, sTemporada, 5)
                    bdADO = Nothing

                    ' Passing the season connection lets the shared flow lookup read that season.
                    ' Averages are off here as well.
                    DCF_Generar_Jugadores_GRAL_Columnas_FLOW(bdTemporada, iJug, iEqu, False)
                    bdTemporada.Close()
                Else
                    For k = 0 To T_SEC.Length - 1
                        If T_FLOW(k) = "1" Then
                            ' -- Generar datos a 0 para el jugador
                            DCF_Generar_Temporada_Totales(T_SEC(k), 0)
                        End If
                    Next
                End If
            Else
                '------------------------------------------------------------------
                ' NO EXISTE BASES DE LA TEMPORADA
                '------------------------------------------------------------------
                For l = 0 To T_SEC.Length - 1
                    If T_FLOW(l) = "0" Then
                        ' -- Generar datos a 0 para el jugador
                        DCF_Generar_Temporada_Totales(T_SEC(l), 0)
                    End If
                Next
                For m = 0 To T_SEC.Length - 1
                    If T_FLOW(m) = "1" Then
                        ' -- Generar datos a 0 para el jugador
                        DCF_Generar_Temporada_Totales(T_SEC(m), 0)
                    End If
                Next
            End If


            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</COM>")
        Next

        '------------------------------------------------------------------
        If T_COM.Length > 1 Then
            ' The summary block uses ID 0000 and writes T_TOTAL_TEMP per index in the same
            ' general-then-flow order as the seasons. For example, 3 and 5 in two seasons give 8.
            sLinea = "<COM ID=""0000"" DES="" "">"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

            For n = 0 To T_SEC.Length - 1
                If T_FLOW(n) = "0" Then
                    DCF_Generar_Temporada_Totales(T_SEC(n), T_TOTAL_TEMP(n))
                End If
            Next
            For o = 0 To T_SEC.Length - 1
                If T_FLOW(o) = "1" Then
                    DCF_Generar_Temporada_Totales(T_SEC(o), T_TOTAL_TEMP(o))
                End If
            Next

            streamWriter.WriteLine(vbTab & vbTab & vbTab & "</COM>")
        End If
    End Sub

    ''' <summary>
    ''' Writes one CON line with a TOT attribute. It is used for zero-filled columns and for the
    ''' cross-season sums.
    ''' </summary>
    Public Sub DCF_Generar_Temporada_Totales(ByVal sSEC As String,
                                             ByVal iTotal As Integer)
        sLinea = "<CON ID=""" & Trim(sSEC) & """"
        sLinea = sLinea & " TOT=""" & Trim(iTotal) & """"
        sLinea = sLinea & "></CON>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
    End Sub
End Module
