' Writes ranking XML for teams, players and referees. Each generator opens the output with
' RKG_Abrir_Fichero and writes a root element. For each statistic index i, it runs one query
' ordered by column T_COL(i) and emits a CON section named T_SEC(i), holding at most
' Datos_CLF_XML.iNroItems ranked rows, then closes the file with RKG_Cerrar_Fichero. The _FUT
' generators read bdEst_Gral and, for flow passes, bdEst_Flow, and turn nulls into 0 with
' IIF/ISNULL; the _OD generators read bdMySQL with IFNULL and filter by competition. Team and
' player rows go through the shared _Detalle methods, referee rows are formatted inline, and all
' of them share the module-level sql, sLinea and streamWriter, so one generator must finish before
' another starts.
Imports ADODB

Module Modulos_Xml_Ranking_OCF

    ''' <summary>
    ''' Makes two passes, general (con 0) and then flow (con 1), so every general section is written
    ''' before any flow section. A statistic appears in a pass only if that pass's bExiste flag is
    ''' set and T_FLOW(i) holds the pass number as text. A statistic whose T_FLOW is neither "0" nor
    ''' "1" is skipped in both passes.
    ''' </summary>
    Public Sub OCF_Generar_Equipos_FUT()

        '-----------------------
        'GENERAR ESTADÍSTICAS
        '-----------------------
        Dim i As Int16
        Dim con As Int16
        Dim rsTmp As ADODB.Recordset
        Dim bExiste As Boolean
        Dim sTabla As String = ""
        Dim j As Int16

        RKG_Abrir_Fichero(-1, 0)

        streamWriter.WriteLine(vbTab & "<Equipos>")
        For con = 0 To 1
            For i = 0 To T_SEC.Length - 1
                Select Case con
                    Case 0
                        bExiste = bExiste_Gral
                    Case 1
                        bExiste = bExiste_Flow
                End Select
                ' T_FLOW(i) is compared as a string, so "0" belongs to the general pass and "1" to
                ' the flow pass; the same i still picks T_SEC, T_COL and T_MED.
                If T_FLOW(i) <> Trim(CStr(con)) Then
                    bExiste = False
                End If
                If bExiste = True Then
                    Select Case con
                        Case 0
                            sTabla = "Equipos"
                        Case 1
                            sTabla = "EquiposFlow"
                    End Select

                    sql = "SELECT CodigoEquipo as idEquipo"
                    sql = sql & ", NPartidosJugados as PJ"
                    sql = sql & ", NombreEquipo as nbEquipo"
                    ' T_COL(i) is spliced into the SQL as a column expression and aliased Total,
                    ' the field name that OCF_Generar_Equipos_Detalle reads.
                    sql = sql & ", " & T_COL(i) & " as Total"

                    'OTRAS COLUMNAS DE VALORES DE LA TABLA
                    If Datos_CLF_XML.idListaAttr > 0 Then
                        ' Extra columns are aliased Col0, Col1 and so on in array order, with
                        ' nulls turned into 0, because the detail method rounds each one and pairs
                        ' Col j with T_SEC_ATTR(j).
                        For j = 0 To T_COL_ATTR.Length - 1
                            sql = sql & ", IIF(ISNULL(" & T_COL_ATTR(j) & "),0," & T_COL_ATTR(j) & ") as Col" & Trim(CStr(j))
                        Next
                    End If
                    sql = sql & " FROM " & sTabla
                    ' Equal totals rank the team with fewer matches played first.
                    sql = sql & " ORDER BY " & T_COL(i) & " DESC, NPartidosJugados"

                    rsTmp = New ADODB.Recordset
                    Select Case con
                        Case 0
                            rsTmp.Open(sql, bdEst_Gral)
                        Case 1
                            rsTmp.Open(sql, bdEst_Flow)
                    End Select

                    ' Positions start at 1, and the limit is checked only after a row is written.
                    ' With iNroItems = 10, rows 1 to 10 are output; with iNroItems of 0 or less,
                    ' the first row is still written. An empty recordset yields an empty CON
                    ' element.
                    Dim idPos As Int16 = 1
                    sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """>"
                    streamWriter.WriteLine(vbTab & vbTab & sLinea)

                    Do While Not rsTmp.EOF()
                        OCF_Generar_Equipos_Detalle(rsTmp, idPos, T_MED(i))
                        idPos = idPos + 1
                        If idPos > Datos_CLF_XML.iNroItems Then Exit Do
                        rsTmp.MoveNext()
                    Loop
                    rsTmp.Close()
                    rsTmp = Nothing

                    streamWriter.WriteLine(vbTab & vbTab & "</CON>")
                End If
            Next
        Next
        streamWriter.WriteLine(vbTab & "</Equipos>")
        RKG_Cerrar_Fichero("")

    End Sub

    ''' <summary>
    ''' Writes one EQU line for the current record without moving the cursor; the caller advances
    ''' it. The record must carry idEquipo, PJ, nbEquipo and Total, plus Col0..ColN when an
    ''' attribute list is set.
    ''' </summary>
    Public Sub OCF_Generar_Equipos_Detalle(ByVal rsTmp As ADODB.Recordset, ByVal iPuesto As Int16, ByVal sMedia As String)

        Dim valor As Decimal
        Dim media As Decimal
        Dim i As Int16
        media = 0
        ' Math.Round without a mode rounds halves to even, so a total of 2.5 becomes 2 and 3.5
        ' becomes 4. The average is taken from this rounded total: 17 over 6 matches gives 2.83. A
        ' total of zero or less, or no matches, leaves it at 0.
        valor = Math.Round(rsTmp.Fields("Total").Value)
        If valor > 0 Then
            If rsTmp.Fields("PJ").Value > 0 Then media = Math.Round(valor / rsTmp.Fields("PJ").Value, 2)
        End If

        sLinea = "<EQU ID=""" & Trim(CStr(iPuesto)) & """"
        ' The team code is zero-padded to four digits, so 7 becomes 0007.
        sLinea = sLinea & " CE=""" & String.Format("{0:0000}", rsTmp.Fields("idEquipo").Value) & """"
        sLinea = sLinea & " NE=""" & Modulos_UTF8.ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
        sLinea = sLinea & " TO=""" & Trim(CStr(valor)) & """"
        If sMedia = "1" Then
            ' String.Format uses the current culture, so a comma separator is replaced to keep a
            ' dot in the XML, turning 2,83 into 2.83. When T_MED is not "1", ME is still written
            ' but left empty.
            sLinea = sLinea & " ME=""" & Replace(String.Format("{0:0.00}", media), ",", ".") & """"
        Else
            sLinea = sLinea & " ME="""""
        End If

        'OTRAS COLUMNAS DE VALORES DE LA TABLA
        If Datos_CLF_XML.idListaAttr > 0 Then
            For i = 0 To T_COL_ATTR.Length - 1
                ' This requires columns Col0..ColN in the recordset, one per T_COL_ATTR entry, as
                ' every query here builds them. TO and ME must already be in sLinea, because this
                ' loop reuses valor.
                valor = Math.Round(rsTmp.Fields("Col" & Trim(CStr(i))).Value)
                ' T_SEC_ATTR is read with the same index as T_COL_ATTR, so it needs at least as
                ' many entries.
                sLinea = sLinea & " " & Trim(T_SEC_ATTR(i)) & "=""" & Trim(CStr(valor)) & """"
            Next
        End If
        ' Rows are closed with an explicit end tag rather than a self-closing one.
        sLinea = sLinea & "></EQU>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Runs a single pass over the MySQL accumulated statistics for Datos_Compe.idCompe. Unlike the
    ''' FUT version, it ignores T_FLOW and the bExiste flags, and rows with equal totals get no
    ''' secondary order.
    ''' </summary>
    Public Sub OCF_Generar_Equipos_OD()

        '-----------------------
        'GENERAR ESTADÍSTICAS
        '-----------------------
        Dim i As Int16
        Dim rsTmp As ADODB.Recordset
        Dim j As Int16

        RKG_Abrir_Fichero(-1, 0)

        streamWriter.WriteLine(vbTab & "<Equipos>")
        For i = 0 To T_SEC.Length - 1

            sql = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
            sql = sql & ", EST.idEquipo"
            sql = sql & ", " & T_COL(i) & " as Total"
            ' The aliases match the field names OCF_Generar_Equipos_Detalle reads, with column
            ' C001 standing in as the match count PJ.
            sql = sql & ", C001 as PJ"

            'OTRAS COLUMNAS DE VALORES DE LA TABLA
            If Datos_CLF_XML.idListaAttr > 0 Then
                For j = 0 To T_COL_ATTR.Length - 1
                    sql = sql & ",  IFNULL(" & T_COL_ATTR(j) & ", 0) as Col" & Trim(CStr(j))
                Next
            End If

            sql = sql & " FROM Estadisticas_OD_Equipos_Acumuladas EST"
            ' The outer join keeps statistics rows whose team is absent from Equipos. Their name
            ' is then NULL, which IFNULL turns into ''.
            sql = sql & " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = EST.idEquipo"
            sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
            ' A non-blank T_WHE(i) is joined with AND, so it has to be a bare condition.
            If Trim(T_WHE(i)) <> "" Then
                sql = sql & " AND " & T_WHE(i)
            End If
            sql = sql & " ORDER BY " & T_COL(i) & " DESC"

            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdMySQL)
            ' Same position rule as the FUT generator: the first row is always written if the
            ' query returns any.
            Dim idPos As Int16 = 1
            sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            Do While Not rsTmp.EOF()
                OCF_Generar_Equipos_Detalle(rsTmp, idPos, T_MED(i))
                idPos = idPos + 1
                If idPos > Datos_CLF_XML.iNroItems Then Exit Do
                rsTmp.MoveNext()
            Loop
            rsTmp.Close()
            rsTmp = Nothing
            streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        Next
        streamWriter.WriteLine(vbTab & "</Equipos>")
        RKG_Cerrar_Fichero("")
    End Sub

    ''' <summary>
    ''' Uses the same two-pass scheme as the team generator. The player name column differs per
    ''' table (NombreJugador in the general table, Nombre in the flow table), so colNombre is chosen
    ''' per pass and aliased nbJugador. T_FLOW(i) is passed to the detail method, which uses it to
    ''' scale minutes.
    ''' </summary>
    Public Sub OCF_Generar_Jugadores_FUT()

        '-----------------------
        'GENERAR ESTADÍSTICAS
        '-----------------------
        Dim i As Int16
        Dim con As Int16
        Dim rsTmp As ADODB.Recordset
        Dim bExiste As Boolean
        Dim colNombre As String = ""
        Dim sTabla As String = ""
        Dim j As Int16

        RKG_Abrir_Fichero(-1, 0)

        streamWriter.WriteLine(vbTab & "<Jugadores>")
        For con = 0 To 1
            For i = 0 To T_SEC.Length - 1
                Select Case con
                    Case 0
                        bExiste = bExiste_Gral
                    Case 1
                        bExiste = bExiste_Flow
                End Select
                If T_FLOW(i) <> Trim(CStr(con)) Then
                    bExiste = False
                End If
                If bExiste = True Then
                    Select Case con
                        Case 0
                            sTabla = "Jugadores"
                            colNombre = "NombreJugador"
                        Case 1
                            sTabla = "JugadoresFlow"
                            colNombre = "Nombre"
                    End Select

                    sql = "SELECT NidJugador as idJugador"
                    sql = sql & ", CodigoEquipo as idEquipo"
                    sql = sql & ", NMinutosJugados as MJ"
                    sql = sql & ", NombreEquipo as nbEquipo"
                    sql = sql & ", " & colNombre & " as nbJugador"
                    sql = sql & ", " & T_COL(i) & " as Total"
                    sql = sql & ", NPartidosJugados as PJ"

                    'OTRAS COLUMNAS DE VALORES DE LA TABLA
                    If Datos_CLF_XML.idListaAttr > 0 Then
                        For j = 0 To T_COL_ATTR.Length - 1
                            sql = sql & ", IIF(ISNULL(" & T_COL_ATTR(j) & "),0," & T_COL_ATTR(j) & ") as Col" & Trim(CStr(j))
                        Next
                    End If
                    sql = sql & " FROM " & sTabla
                    ' Equal totals rank the player with fewer minutes played first.
                    sql = sql & " ORDER BY " & T_COL(i) & " DESC, NMinutosJugados"

                    rsTmp = New ADODB.Recordset
                    Select Case con
                        Case 0
                            rsTmp.Open(sql, bdEst_Gral)
                        Case 1
                            rsTmp.Open(sql, bdEst_Flow)
                    End Select

                    Dim idPos As Int16 = 1
                    sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """>"
                    streamWriter.WriteLine(vbTab & vbTab & sLinea)

                    Do While Not rsTmp.EOF()
                        OCF_Generar_Jugadores_Detalle(rsTmp, idPos, T_MED(i), T_FLOW(i))
                        idPos = idPos + 1
                        If idPos > Datos_CLF_XML.iNroItems Then Exit Do
                        rsTmp.MoveNext()
                    Loop
                    rsTmp.Close()
                    rsTmp = Nothing

                    streamWriter.WriteLine(vbTab & vbTab & "</CON>")
                End If
            Next
        Next
        streamWriter.WriteLine(vbTab & "</Jugadores>")
        RKG_Cerrar_Fichero("")

    End Sub

    ''' <summary>
    ''' For sports 1 and 101, the average is minutes per unit of total rather than total per match:
    ''' MJ 900 with total 3 gives 300.00. With chkFlow "1" the minutes are divided by 60 first, so
    ''' MJ 5400 with total 3 gives 30.00. A chkFlow other than "0" or "1" leaves the average at 0.
    ''' Other sports use total divided by PJ, as for teams.
    ''' </summary>
    Public Sub OCF_Generar_Jugadores_Detalle(ByVal rsTmp As ADODB.Recordset, ByVal iPuesto As Int16, ByVal sMedia As String, ByVal chkFlow As String)

        Dim valor As Decimal
        Dim media As Decimal
        Dim i As Int16
        media = 0
        valor = Math.Round(rsTmp.Fields("Total").Value)
        If valor > 0 Then
            Select Case Datos_Compe.idDeporte
                Case 1, 101
                    If rsTmp.Fields("MJ").Value > 0 Then
                        Select Case chkFlow
                            Case "0"
                                media = Math.Round(rsTmp.Fields("MJ").Value / valor, 2)
                            Case "1"
                                media = Math.Round((rsTmp.Fields("MJ").Value / 60) / valor, 2)
                        End Select
                    End If
                Case Else
                    If rsTmp.Fields("PJ").Value > 0 Then media = Math.Round(valor / rsTmp.Fields("PJ").Value, 2)
            End Select
        End If

        sLinea = "<JUG ID=""" & Trim(CStr(iPuesto)) & """"
        sLinea = sLinea & " CJ=""" & Trim(CStr(rsTmp.Fields("idJugador").Value)) & """"
        sLinea = sLinea & " NJ=""" & Modulos_UTF8.ANSI_To_UTF8(Trim(rsTmp.Fields("nbJugador").Value)) & """"
        sLinea = sLinea & " CE=""" & String.Format("{0:0000}", rsTmp.Fields("idEquipo").Value) & """"
        sLinea = sLinea & " NE=""" & Modulos_UTF8.ANSI_To_UTF8(Trim(rsTmp.Fields("nbEquipo").Value)) & """"
        ' PJ is written exactly as stored, without rounding.
        sLinea = sLinea & " PJ=""" & Trim(CStr(rsTmp.Fields("PJ").Value)) & """"
        sLinea = sLinea & " TO=""" & Trim(CStr(valor)) & """"
        If sMedia = "1" Then
            sLinea = sLinea & " ME=""" & Replace(String.Format("{0:0.00}", media), ",", ".") & """"
        Else
            sLinea = sLinea & " ME="""""
        End If

        'OTRAS COLUMNAS DE VALORES DE LA TABLA
        If Datos_CLF_XML.idListaAttr > 0 Then
            For i = 0 To T_COL_ATTR.Length - 1
                valor = Math.Round(rsTmp.Fields("Col" & Trim(CStr(i))).Value)
                sLinea = sLinea & " " & Trim(T_SEC_ATTR(i)) & "=""" & Trim(CStr(valor)) & """"
            Next
        End If
        sLinea = sLinea & "></JUG>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Ranks players of the current competition from the accumulated MySQL table. Only rows with a
    ''' positive idJugador are kept, and when Datos_CLF_XML.sWhereEQU is set, only the teams it
    ''' lists. Both joins are outer joins, so a player or team missing from its table keeps its row,
    ''' with an empty name.
    ''' </summary>
    Public Sub OCF_Generar_Jugadores_OD()

        '-----------------------
        'GENERAR ESTADÍSTICAS
        '-----------------------
        Dim i As Int16
        Dim rsTmp As ADODB.Recordset
        Dim iPuesto As Int16
        Dim j As Int16

        RKG_Abrir_Fichero(-1, 0)

        streamWriter.WriteLine(vbTab & "<Jugadores>")
        For i = 0 To T_SEC.Length - 1

            sql = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
            sql = sql & ", IFNULL(abrEquipo, '') as abrEquipo"
            sql = sql & ", EST.idEquipo"
            sql = sql & ", IFNULL(nbJugador, '') as nbJugador"
            sql = sql & ", EST.idJugador"
            sql = sql & ", EST.idTipoJugador"
            sql = sql & ", " & T_COL(i) & " as Total"
            sql = sql & ", C001 as PJ"

            'OTRAS COLUMNAS DE VALORES DE LA TABLA
            If Datos_CLF_XML.idListaAttr > 0 Then
                For j = 0 To T_COL_ATTR.Length - 1
                    sql = sql & ",  IFNULL(" & T_COL_ATTR(j) & ", 0) as Col" & Trim(CStr(j))
                Next
            End If

            sql = sql & " FROM Estadisticas_OD_Jugadores_Acumuladas EST"
            sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo = EST.idEquipo"
            sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"
            sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))
            sql = sql & "   AND EST.idJugador > 0 "
            If Trim(T_WHE(i)) <> "" Then
                ' T_WHE(i) is appended trimmed, straight after the player filter and with no
                ' connective added, so it must begin with its own AND.
                sql = sql & Trim(T_WHE(i))
            End If
            ' sWhereEQU is placed inside IN( ), so it must be a comma-separated list such as
            ' 3,7,12.
            If Datos_CLF_XML.sWhereEQU <> "" Then sql = sql & " AND EST.idEquipo IN(" & Trim(Datos_CLF_XML.sWhereEQU) & ")"
            sql = sql & " ORDER BY " & T_COL(i) & " DESC"

            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdMySQL)

            sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            iPuesto = 1
            Do While Not rsTmp.EOF()
                ' chkFlow is fixed to "0" because this data has no flow pass.
                OCF_Generar_Jugadores_Detalle(rsTmp, iPuesto, T_MED(i), "0")
                iPuesto = iPuesto + 1
                If iPuesto > Datos_CLF_XML.iNroItems Then Exit Do
                rsTmp.MoveNext()
            Loop
            rsTmp.Close()
            rsTmp = Nothing

            streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        Next
        streamWriter.WriteLine(vbTab & "</Jugadores>")
        RKG_Cerrar_Fichero("")
    End Sub

    ''' <summary>
    ''' Ranks referees from the Arbitros table of bdEst_Gral only, with one section per statistic
    ''' and no flow pass or bExiste check. Rows are formatted inline with the same total, average
    ''' and attribute rules as OCF_Generar_Equipos_Detalle, but as ARB elements. Their NID code is
    ''' padded to five digits, so 42 becomes 00042.
    ''' </summary>
    Public Sub OCF_Generar_Arbitros_FUT()

        '-----------------------
        'GENERAR ESTADÍSTICAS
        '-----------------------
        Dim i As Int16
        Dim rsTmp As ADODB.Recordset
        Dim iPuesto As Int16
        Dim valor As Decimal
        Dim media As Decimal
        Dim j As Int16

        RKG_Abrir_Fichero(-1, 0)

        streamWriter.WriteLine(vbTab & "<Arbitros>")

        For i = 0 To T_SEC.Length - 1

            sql = "SELECT ID as idArbitro"
            sql = sql & ", NPartidos as PJ"
            sql = sql & ", NombreArbitro as nbArbitro"
            sql = sql & ", " & T_COL(i) & " as Total"

            'OTRAS COLUMNAS DE VALORES DE LA TABLA
            If Datos_CLF_XML.idListaAttr > 0 Then
                For j = 0 To T_COL_ATTR.Length - 1
                    sql = sql & ", IIF(ISNULL(" & T_COL_ATTR(j) & "),0," & T_COL_ATTR(j) & ") as Col" & Trim(CStr(j))
                Next
            End If
            sql = sql & " FROM Arbitros "
            ' Equal totals rank the referee with fewer matches first.
            sql = sql & " ORDER BY " & T_COL(i) & " DESC, NPartidos"

            rsTmp = New ADODB.Recordset
            rsTmp.Open(sql, bdEst_Gral)
            iPuesto = 1

            sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            Do While Not rsTmp.EOF()
                media = 0
                valor = Math.Round(rsTmp.Fields("Total").Value)
                If valor > 0 Then
                    If rsTmp.Fields("PJ").Value > 0 Then media = Math.Round(valor / rsTmp.Fields("PJ").Value, 2)
                End If

                sLinea = "<ARB ID=""" & Trim(CStr(iPuesto)) & """"
                sLinea = sLinea & " NID=""" & String.Format("{0:00000}", rsTmp.Fields("idArbitro").Value) & """"
                sLinea = sLinea & " NE=""" & Modulos_UTF8.ANSI_To_UTF8(Trim(rsTmp.Fields("nbArbitro").Value)) & """"
                sLinea = sLinea & " TO=""" & Trim(CStr(valor)) & """"
                If T_MED(i) = "1" Then
                    sLinea = sLinea & " ME=""" & Replace(String.Format("{0:0.00}", media), ",", ".") & """"
                Else
                    sLinea = sLinea & " ME="""""
                End If

                'OTRAS COLUMNAS DE VALORES DE LA TABLA
                If Datos_CLF_XML.idListaAttr > 0 Then
                    ' valor is overwritten by each attribute, which is why TO and ME are written
                    ' before this loop.
                    For j = 0 To T_COL_ATTR.Length - 1
                        valor = Math.Round(rsTmp.Fields("Col" & Trim(CStr(j))).Value)
                        sLinea = sLinea & " " & Trim(T_SEC_ATTR(j)) & "=""" & Trim(CStr(valor)) & """"
                    Next
                End If

                sLinea = sLinea & "></ARB>"
                streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

                ' The row is written before the limit check, so at least one referee appears
                ' whenever the query returns any.
                iPuesto = iPuesto + 1
                If iPuesto > Datos_CLF_XML.iNroItems Then Exit Do
                rsTmp.MoveNext()
            Loop
            rsTmp.Close()
            rsTmp = Nothing

            streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        Next

        streamWriter.WriteLine(vbTab & "</Arbitros>")
        RKG_Cerrar_Fichero("")

    End Sub
End Module
