''' <summary>
''' Collects per-round result and schedule data from the tables ClasificacionPruebas, Jugadores and
''' CalendarioPruebas through ADODB recordsets on the shared connection bdMySQL. CNC_Ganador_Pruebas
''' looks up one round and position for the competition in Datos_Compe and returns the answer as a
''' ready-made attribute fragment. CNC_Rellenar_Array_GANADOR_MOTOS walks the three competitions
''' held in T_COMPE_MOTOS and puts its results in module-level arrays instead of returning them.
''' Each array cell joins the values of all three competitions with "#" or "," separators, so a
''' value's position in the cell matches its competition's position in T_COMPE_MOTOS.
''' </summary>
Module Modulos_Xml_CNC_MOTOR

    ''' <summary>
    ''' Builds an attribute pair for one position of one round. For example, iPuesto 2 with player
    ''' name N and id 17 gives ` PTO2="N" IDPTO2="17"`. When no classification row exists, both
    ''' values stay empty. For sport ids 9 and 109 a second value follows a "#", so when nothing is
    ''' found the result is PTO2="#" IDPTO2="#".
    ''' </summary>
    Function CNC_Ganador_Pruebas(ByVal iJor As Int32, ByVal iPuesto As Short) As String
        '
        Dim tbXmClf As ADODB.Recordset
        Dim sSQL As String
        '
        Dim nc As String
        Dim id As String
        '
        nc = ""
        id = ""
        '
        '--- Busco el ganador de las PRUEBAS..
        '
        sSQL = "SELECT CLF.*"
        ' IFNULL together with the LEFT JOIN gives an empty name rather than NULL when the player
        ' row is missing, so Trim and ANSI_To_UTF8 always receive a string.
        sSQL = sSQL & ", IFNULL(JUG.ncJugador,'')       as ncJugador"
        sSQL = sSQL & " FROM ClasificacionPruebas CLF"
        sSQL = sSQL & " LEFT OUTER JOIN Jugadores JUG ON CLF.idJugador = JUG.idJugador"
        sSQL = sSQL & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sSQL = sSQL & "   AND idClf = 1"
        sSQL = sSQL & "   AND Jornada = " & iJor.ToString
        sSQL = sSQL & "   AND Puesto  = " & iPuesto.ToString
        sSQL = sSQL & "   AND idPruebaUnico = 1"
        tbXmClf = New ADODB.Recordset
        tbXmClf.Open(sSQL, bdMySQL)
        ' Only the first matching row is read; any further rows for the same round and position
        ' are ignored.
        If tbXmClf.EOF = False Then
            nc = ANSI_To_UTF8(Trim(tbXmClf.Fields("ncJugador").Value))
            id = Trim(tbXmClf.Fields("idJugador").Value)
        End If
        tbXmClf.Close()
        '
        Select Case Datos_Compe.idDeporte
            Case 9, 109 ' PORTES O ARCO A TRES BANDAS
                '
                '--- Busco el ganador del UNICO..
                '
                sSQL = "SELECT CLF.*"
                sSQL = sSQL & ", IFNULL(JUG.ncJugador,'')       as ncJugador"
                sSQL = sSQL & " FROM ClasificacionPruebas CLF"
                sSQL = sSQL & " LEFT OUTER JOIN Jugadores JUG ON CLF.idJugador = JUG.idJugador"
                sSQL = sSQL & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
                ' The second lookup uses the same round and position, but classification 99 and
                ' test 101 instead of 1 and 1.
                sSQL = sSQL & "   AND idClf = 99"
                sSQL = sSQL & "   AND Jornada = " & iJor.ToString
                sSQL = sSQL & "   AND Puesto = " & iPuesto.ToString
                sSQL = sSQL & "   AND idPruebaUnico = 101"
                tbXmClf = New ADODB.Recordset
                tbXmClf.Open(sSQL, bdMySQL)
                ' The separator is added before EOF is checked, so for these sports the result
                ' always has two slots, even when either lookup finds nothing.
                nc = nc & "#"
                id = id & "#"
                If tbXmClf.EOF = False Then
                    nc = nc & ANSI_To_UTF8(Trim(tbXmClf.Fields("ncJugador").Value))
                    id = id & Trim(tbXmClf.Fields("idJugador").Value)
                End If
                tbXmClf.Close()
        End Select
        '
        CNC_Ganador_Pruebas = " PTO" & Trim(iPuesto) & _
                           "=""" & nc & """" & _
                           " IDPTO" & Trim(iPuesto) & _
                           "=""" & id & """"
        '
    End Function

    ''' <summary>
    ''' Fills the module arrays from the competitions in T_COMPE_MOTOS(1..3). For each round and
    ''' position it stores the top-three names and ids. For each round and test number it stores the
    ''' time, the date and the UTC value.
    ''' </summary>
    Sub CNC_Rellenar_Array_GANADOR_MOTOS()
        '
        Dim iHora As Short
        Dim wCat As Short
        Dim iJor As Short
        Dim tbXmClf As ADODB.Recordset
        Dim sSQL As String
        ' ReDim without Preserve discards any earlier contents, so every call rebuilds all five
        ' arrays from the database.
        ReDim T_COMPE_MOTOS_GANADOR(999, 3)
        ReDim T_COMPE_MOTOS_ID_GANADOR(999, 3)
        ReDim T_COMPE_MOTOS_HORARIO(999, 30)
        ReDim T_COMPE_MOTOS_FECHAS(999, 30)
        ReDim T_COMPE_MOTOS_UTC(999, 30)
        '
        For iJor = 1 To 999
            For wCat = 1 To 3
                T_COMPE_MOTOS_GANADOR(iJor, wCat) = ""
                T_COMPE_MOTOS_ID_GANADOR(iJor, wCat) = ""
            Next
            For wCat = 1 To 10
                T_COMPE_MOTOS_HORARIO(iJor, wCat) = ""
                T_COMPE_MOTOS_FECHAS(iJor, wCat) = ""
                T_COMPE_MOTOS_UTC(iJor, wCat) = ""
            Next
        Next
        '
        For wCat = 1 To 3
            '- Clasificaciones
            sSQL = "SELECT CLF.*"
            sSQL = sSQL & ", IFNULL(JUG.ncJugador,'')       as ncJugador"
            sSQL = sSQL & " FROM ClasificacionPruebas CLF"
            sSQL = sSQL & " LEFT OUTER JOIN Jugadores JUG ON CLF.idJugador = JUG.idJugador"
            sSQL = sSQL & " WHERE idCompe = " & T_COMPE_MOTOS(wCat).ToString
            sSQL = sSQL & "   AND idClf = 1"
            ' Keeping the position below 4 keeps the Puesto column within the array's upper bound
            ' of 3. Jornada is used directly as the row index.
            sSQL = sSQL & "   AND Puesto < 4 "
            sSQL = sSQL & "   AND idPruebaUnico = 1"
            tbXmClf = New ADODB.Recordset
            tbXmClf.Open(sSQL, bdMySQL)
            While tbXmClf.EOF = False
                ' A "#" is added for each earlier championship not yet separated, so a championship with
                ' no row for this round and position leaves an empty slot between the separators.
                If wCat > 1 Then
                    ' Worked example: on competition 3, an empty cell splits into one element with
                    ' UBound 0, so 3-1-0 = 2 "#" are added and the name follows "##". A cell
                    ' holding "A#B" has UBound 1 and gets one "#".
                    T_COMPE_MOTOS_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value) = T_COMPE_MOTOS_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value) & StrDup(wCat - 1 - UBound(Split(T_COMPE_MOTOS_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value), "#")), "#")
                    T_COMPE_MOTOS_ID_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value) = T_COMPE_MOTOS_ID_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value) & StrDup(wCat - 1 - UBound(Split(T_COMPE_MOTOS_ID_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value), "#")), "#")
                End If
                ' Name and id are appended as read here, whereas CNC_Ganador_Pruebas passes the
                ' name through ANSI_To_UTF8.
                T_COMPE_MOTOS_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value) = T_COMPE_MOTOS_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value) & Trim(tbXmClf.Fields("ncJugador").Value)
                T_COMPE_MOTOS_ID_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value) = T_COMPE_MOTOS_ID_GANADOR(tbXmClf.Fields("Jornada").Value, tbXmClf.Fields("Puesto").Value) & Trim(tbXmClf.Fields("idJugador").Value)
                '
                tbXmClf.MoveNext()
                '
            End While
            tbXmClf.Close()
            '
            sSQL = "SELECT * FROM CalendarioPruebas"
            sSQL = sSQL & " WHERE idCompe = " & T_COMPE_MOTOS(wCat).ToString
            ' Only tests whose absolute number is below 100 are read. The sign is dropped below,
            ' so a negative id shares its column with the matching positive one.
            sSQL = sSQL & "   AND ABS(idPruebaUnico) < 100"
            tbXmClf = New ADODB.Recordset
            tbXmClf.Open(sSQL, bdMySQL)
            While tbXmClf.EOF = False
                '
                iHora = Math.Abs(tbXmClf.Fields("idPruebaUnico").Value)
                '
                If wCat > 1 Then
                    ' Uses the same padding as the winner arrays, but with commas, giving one slot
                    ' per competition.
                    T_COMPE_MOTOS_HORARIO(tbXmClf.Fields("Jornada").Value, iHora) = T_COMPE_MOTOS_HORARIO(tbXmClf.Fields("Jornada").Value, iHora) & StrDup(wCat - 1 - UBound(Split(T_COMPE_MOTOS_HORARIO(tbXmClf.Fields("Jornada").Value, iHora), ",")), ",")
                    T_COMPE_MOTOS_FECHAS(tbXmClf.Fields("Jornada").Value, iHora) = T_COMPE_MOTOS_FECHAS(tbXmClf.Fields("Jornada").Value, iHora) & StrDup(wCat - 1 - UBound(Split(T_COMPE_MOTOS_FECHAS(tbXmClf.Fields("Jornada").Value, iHora), ",")), ",")
                    T_COMPE_MOTOS_UTC(tbXmClf.Fields("Jornada").Value, iHora) = T_COMPE_MOTOS_UTC(tbXmClf.Fields("Jornada").Value, iHora) & StrDup(wCat - 1 - UBound(Split(T_COMPE_MOTOS_UTC(tbXmClf.Fields("Jornada").Value, iHora), ",")), ",")
                End If
                T_COMPE_MOTOS_HORARIO(tbXmClf.Fields("Jornada").Value, iHora) = T_COMPE_MOTOS_HORARIO(tbXmClf.Fields("Jornada").Value, iHora) & Trim(tbXmClf.Fields("Hora").Value)
                ' Fecha is read as a yyyyMMdd string and rewritten as dd-MM-yyyy by taking
                ' characters 7-8, 5-6 and 1-4.
                T_COMPE_MOTOS_FECHAS(tbXmClf.Fields("Jornada").Value, iHora) = T_COMPE_MOTOS_FECHAS(tbXmClf.Fields("Jornada").Value, iHora) & Mid(tbXmClf.Fields("Fecha").Value, 7, 2) & "-" & Mid(tbXmClf.Fields("Fecha").Value, 5, 2) & "-" & Mid(tbXmClf.Fields("Fecha").Value, 1, 4)
                ' The UTC value is appended as stored, without any reformatting.
                T_COMPE_MOTOS_UTC(tbXmClf.Fields("Jornada").Value, iHora) = T_COMPE_MOTOS_UTC(tbXmClf.Fields("Jornada").Value, iHora) + tbXmClf.Fields("FechaUTC").Value
                '
                tbXmClf.MoveNext()
                '
            End While
            tbXmClf.Close()
            '
        Next
        '
    End Sub


End Module
