''' <summary>
''' Refreshes the stored signs of a quiniela round from the match calendar and sets the round's
''' state. ACTUALIZA_QUI_Preparar finds the competition when none is set and calls
''' Sacar_Datos_Competicion. It then hands over to ACTUALIZA_QUI_Actualiza_Estado, which picks the
''' round, calls ACTUALIZA_QUI_Sacar_Signo_Partido once per box and writes its answer back into
''' Quiniela_Calendario. Data passes through the shared Datos_Param, Datos_Compe and Signos_Quiniela
''' and one shared sql string, so each step leaves its results there for the next.
''' </summary>
Module Modulos_QUI

    Public Function ACTUALIZA_QUI_Preparar(ByRef sMensaje As String) As Short

        ' An id of 0 means none was given, so the competition is looked up. A lookup result of -1
        ' stops here with -2007 and a message. A non-zero id is used as given, without any check.
        If Datos_Param.iCom = 0 Then
            Datos_Param.iCom = QUI_Sacar_id_Competicion()

            If Datos_Param.iCom = -1 Then
                sMensaje = "ERROR. NO SE PUEDE IDENTIFICAR EL ID DE LA COMPETICIÓN DE QUINIELA"
                Return -2007
            End If
        End If
        Sacar_Datos_Competicion(Datos_Param.iCom)

        ' Passes on the count of boxes still pending, or 0 when no round is left to process.
        Return ACTUALIZA_QUI_Actualiza_Estado(sMensaje)

    End Function

    Public Function ACTUALIZA_QUI_Actualiza_Estado(ByRef sMensaje As String) As Short

        Dim n_Total As Short
        Dim iNPendientes As Short = 0
        Dim Rs_Quiniela As ADODB.Recordset

        ' With no round given, takes the lowest-numbered round of this competition that still has
        ' a row below state 7. If there is none, returns 0 without writing anything, which is the
        ' same value a fully finished round gives.
        If Datos_Param.idJor = 0 Then

            sql = "SELECT * FROM Quiniela_Calendario"
            sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idEstado < 7"         'Terminado
            sql = sql & " ORDER BY JornadaQuiniela"

            Rs_Quiniela = New ADODB.Recordset
            Rs_Quiniela.Open(sql, bdMySQL)

            If Rs_Quiniela.EOF = False Then
                Datos_Param.idJor = Rs_Quiniela.Fields("JornadaQuiniela").Value
            End If

            Rs_Quiniela.Close()
            Rs_Quiniela = Nothing

            If Datos_Param.idJor = 0 Then
                'No hay ninguna jornada de Quiniela pendiente
                Return 0
            End If
        End If

        sql = "SELECT * FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND JornadaQuiniela = " & Trim(Datos_Param.idJor)
        sql = sql & "   AND NoActualizar = 0"

        Rs_Quiniela = New ADODB.Recordset
        ' A dynamic cursor with optimistic locking lets the field assignments below be written
        ' back row by row with Update. Rows with NoActualizar set are neither counted nor changed.
        Rs_Quiniela.Open(sql, bdMySQL, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        n_Total = 0
        Do While Rs_Quiniela.EOF = False
            n_Total = n_Total + 1

            ' Each call overwrites Signos_Quiniela, so its fields must be copied into this row
            ' before the next box is read. Orden is passed as the box number, which decides the
            ' special format of box 15.
            ACTUALIZA_QUI_Sacar_Signo_Partido(Rs_Quiniela.Fields("idCompe").Value, Rs_Quiniela.Fields("idCal").Value, Rs_Quiniela.Fields("Orden").Value)

            Rs_Quiniela.Fields("ResLoc").Value = Signos_Quiniela.iResLoc
            Rs_Quiniela.Fields("ResVis").Value = Signos_Quiniela.iResVis
            Rs_Quiniela.Fields("Signo").Value = Signos_Quiniela.sSigno_FIN
            Rs_Quiniela.Fields("SignoP").Value = Signos_Quiniela.sSigno_PRO
            Rs_Quiniela.Fields("idEstado").Value = Signos_Quiniela.idEstado

            ' Any state other than 7 counts as pending, including 0 for a match that is missing or
            ' not started.
            Select Case Signos_Quiniela.idEstado

                Case 7                  ' TERMINADO
                    ' No hago nada
                Case Else
                    iNPendientes = iNPendientes + 1

            End Select

            Rs_Quiniela.Update()

            Rs_Quiniela.MoveNext()
        Loop

        Rs_Quiniela.Close()
        Rs_Quiniela = Nothing

        ' Example: 15 boxes with 12 finished give n_Total 15 and iNPendientes 3, so the round gets
        ' state 1. With 15 finished there are 0 pending and the round gets state 7. With 15
        ' pending the round is left unchanged. A round with no updatable rows also has 0 pending
        ' and is marked 7.
        If iNPendientes = 0 Then    'No hay ningún partido pendiente
            'ACTUALIZO LA JORNADA CON ESTADO PENDIENTE = TERMINADA

            sql = "UPDATE Quiniela_Jornadas SET idEstado = 7"
            sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND JornadaQuiniela = " & Trim(Datos_Param.idJor)

            bdMySQL.Execute(sql)

        Else
            If n_Total > iNPendientes Then  'HAY ALGUNO PENDIENTE
                'ACTUALIZO LA JORNADA CON ESTO = PROCESANDO

                sql = "UPDATE Quiniela_Jornadas SET idEstado = 1"
                sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND JornadaQuiniela = " & Trim(Datos_Param.idJor)

                bdMySQL.Execute(sql)
            End If
        End If


        ACTUALIZA_QUI_Actualiza_Estado = iNPendientes

    End Function

    ''' <summary>
    ''' Fills Signos_Quiniela for one Calendario match. The defaults (empty signs, state 0, -1 for
    ''' both scores) stay in place when the match is missing or its state is 0.
    ''' </summary>
    Public Sub ACTUALIZA_QUI_Sacar_Signo_Partido(ByVal iCom As Integer, ByVal idCal As Integer, ByVal iCasilla As Short)

        Dim Rs_Calendario As ADODB.Recordset
        Dim sLocal, sVis As String

        sLocal = ""
        sVis = ""

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(iCom)
        sql = sql & "   AND idCal   = " & Trim(idCal)

        Rs_Calendario = New ADODB.Recordset
        Rs_Calendario.Open(sql, bdMySQL)

        Signos_Quiniela.sSigno_FIN = ""
        Signos_Quiniela.sSigno_PRO = ""
        Signos_Quiniela.idEstado = 0
        Signos_Quiniela.iResLoc = -1
        Signos_Quiniela.iResVis = -1

        If Rs_Calendario.EOF = False Then

            If Rs_Calendario.Fields("idEstado").Value > 0 Then

                Signos_Quiniela.iResLoc = Rs_Calendario.Fields("ResLoc").Value
                Signos_Quiniela.iResVis = Rs_Calendario.Fields("ResVis").Value

                ' Provisional sign from the scores: 2-1 gives 1, 1-1 gives X and 0-2 gives 2.
                Select Case Rs_Calendario.Fields("ResLoc").Value
                    Case Is > Rs_Calendario.Fields("ResVis").Value
                        Signos_Quiniela.sSigno_PRO = "1"
                    Case Rs_Calendario.Fields("ResVis").Value
                        Signos_Quiniela.sSigno_PRO = "X"
                    Case Is < Rs_Calendario.Fields("ResVis").Value
                        Signos_Quiniela.sSigno_PRO = "2"
                End Select
                'COMO EN 2014 PUSO DOS COLUMNAS PARA LOS RESULTADOS LO METO EN EL SIGNO PROVISIONAL
                Select Case iCasilla
                    Case 15     'Es la decimoquinta casilla
                        Select Case Datos_Compe.Temporada

                            Case Is >= 2014
                                sLocal = Trim(Signos_Quiniela.iResLoc)
                                sVis = Trim(Signos_Quiniela.iResVis)

                                If Signos_Quiniela.iResLoc >= 3 Then sLocal = "M"
                                If Signos_Quiniela.iResVis >= 3 Then sVis = "M"

                                Signos_Quiniela.sSigno_PRO = sLocal & "-" & sVis

                        End Select
                End Select

                ' The final sign is set only in state 7. Before that, only the scores and the
                ' provisional sign are filled.
                Select Case Rs_Calendario.Fields("idEstado").Value
                    Case 7                              'Partido Terminado
                        Signos_Quiniela.sSigno_FIN = Signos_Quiniela.sSigno_PRO
                End Select

                Signos_Quiniela.idEstado = Rs_Calendario.Fields("idEstado").Value

            End If
        End If


        Rs_Calendario.Close()
        Rs_Calendario = Nothing

    End Sub

    ''' <summary>
    ''' Returns the idCompe of the first Competiciones row with state 0 and type 10, or -1 if there
    ''' is none. The query has no ORDER BY, so when several rows match, the database decides which
    ''' one comes first.
    ''' </summary>
    Public Function QUI_Sacar_id_Competicion() As Integer
        Dim Rs_Competiciones As ADODB.Recordset

        sql = "SELECT * FROM Competiciones"
        sql = sql & " WHERE idEstado = 0"
        sql = sql & "   AND idTipoCompe = 10"          'Quiniela

        Rs_Competiciones = New ADODB.Recordset
        Rs_Competiciones.Open(sql, bdMySQL)

        If Rs_Competiciones.EOF = False Then
            QUI_Sacar_id_Competicion = Rs_Competiciones.Fields("idCompe").Value
        Else
            QUI_Sacar_id_Competicion = -1
        End If

        Rs_Competiciones.Close()
        Rs_Competiciones = Nothing

    End Function

End Module
