Option Strict Off
Option Explicit On
''' <summary>
''' Helpers for the profile card of a player or team. Each builds SQL on the shared sql variable and
''' reads through the shared bdMySQL connection, and several share ARRAY_PUNTOS_JORNADA as a
''' round-indexed buffer.
''' </summary>
Module Modulos_Xml_CSF_MOTOR

    '- Función que devuelve el Número de CARRERAS GANADAS (idPruebaUnico: 1, 20, 21) al sumarlas para TODO el Campeonato,...
    '- de un determinado JUGADOR o de un determinado EQUIPO (Para Sacar la ficha de jugador / equipo con todos sus puntos por jornadas)
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function CSF_Sacar_Numero_Carreras_Ganadas(ByVal idJug As Integer, ByVal idEqu As Integer) As String

        ' This stays "" only when the recordset returns no row at all.
        Dim CSF_Carreras As String = ""


        '- Sacar los datos para la gráfica
        '----------------------------------------------------------------------
        sql = "SELECT Count(*) FROM ClasificacionPruebas"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        ' Wins are counted from rows with idClf = 1 for both players and teams. The points
        ' routines use idClf = 4 for teams.
        sql = sql & "   AND idClf = 1"

        ' An idJug of 0 selects the team query on idEquipo. Any other idJug queries the player and
        ' ignores idEqu.
        Select Case idJug

            'Si es por EQUIPO
            Case 0
                sql = sql & "   AND idEquipo = " & Trim(idEqu)

                'Si es por JUGADOR
            Case Else
                sql = sql & "   AND idJugador = " & Trim(idJug)

        End Select
        '-
        sql = sql & "   AND idPruebaUnico IN(1, 20, 21)"
        '-
        sql = sql & "   AND Puesto = 1"

        '- Crear el objeto RECORDSET
        Dim rsClasificacion As ADODB.Recordset
        rsClasificacion = New ADODB.Recordset
        ' The recordset uses the provider's default cursor, which is enough here because the code
        ' only moves forward.
        rsClasificacion.Open(sql, bdMySQL)

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        If Not rsClasificacion.EOF Then

            '- Si hay alguna carrera ganada 
            If Not IsDBNull(rsClasificacion.Fields(0).Value) Then

                ' Count(*) always returns one row, which holds 0 when nothing matches. So the
                ' result is normally a number, and "" appears only if the recordset is empty.
                CSF_Carreras = Trim(rsClasificacion.Fields(0).Value)

            End If

        End If

        '- Cerrar conexión con la tabla.....
        rsClasificacion.Close()

        '- Destruir todos los objetos......
        rsClasificacion = Nothing

        CSF_Sacar_Numero_Carreras_Ganadas = CSF_Carreras

    End Function

    '- Función que devuelve los Puntos que saca el un JUGADOR/EQUIPO en las CARRERAS por JORNADAS,...
    '- (Asi me devuelve un string con los puntos separados por comas y por "-" las jornadas sin puntos)
    '------------------------------------------------------------------------------------------------------------------------------
    Public Function CSF_Sacar_Puntos_Carreras(ByVal idJug As Integer, ByVal idEqu As Integer) As String

        Dim iJor As Short

        Dim Puntos As String


        Puntos = ""

        '- Sacar los datos para el array de Puntos Carreras por Jornada
        '-------------------------------------------------------------------------------
        For iJor = 1 To Datos_Compe.NJornadas

            Select Case Datos_Compe.Division


                '- Si es para superbikes
                '-----------------------------------
                Case 10

                    '- Me va a traer los puntos de carreras SIN los sumar ninguna CARRERA, VUELTA RAPIDO ... sacando 2 campos (si se han sumado)
                    If iJor > Datos_JOR.idJor Then
                        ' A comma is added only after something is already written, so the list
                        ' has no leading comma. Every round still contributes one entry, and a
                        ' blank result is the only way this can break.
                        If Trim(Puntos) <> "" Then
                            Puntos = Puntos & ","
                        End If
                        Puntos = Puntos & "-;-"
                    Else
                        If Trim(Puntos) <> "" Then
                            Puntos = Puntos & ","
                        End If
                        Puntos = Puntos & CSF_Sacar_Puntos_Carreras_Jornada_SUM(idJug, idEqu, 20, iJor)
                        ' Puntos already holds at least the previous entry here, so the ";" is
                        ' always written between the two values of a round.
                        If Trim(Puntos) <> "" Then
                            Puntos = Puntos & ";"
                        End If
                        Puntos = Puntos & CSF_Sacar_Puntos_Carreras_Jornada_SUM(idJug, idEqu, 21, iJor)
                    End If

                    '- El resto de campeonatos
                    '----------------------------------
                Case Else

                    '- Me va a traer los puntos de carreras SIN los sumar ninguna CARRERA, VUELTA RAPIDO ... sacando 2 campos (si se han sumado)
                    If iJor > Datos_JOR.idJor Then
                        If Trim(Puntos) <> "" Then
                            Puntos = Puntos & ","
                        End If
                        Puntos = Puntos & "-"
                    Else
                        If Trim(Puntos) <> "" Then
                            Puntos = Puntos & ","
                        End If
                        Puntos = Puntos & CSF_Sacar_Puntos_Carreras_Jornada(idJug, idEqu, 1, iJor)
                    End If

            End Select




        Next iJor

        ' This version runs one query per played round (two for superbikes), plus a tramo query
        ' when it applies.
        CSF_Sacar_Puntos_Carreras = Puntos

    End Function

    '- Función que devuelve los Puntos que saca el un JUGADOR/EQUIPO en las CARRERAS por JORNADAS,...
    '- (Me sirve para darme el total de puntos que saca un JUGADOR/EQUIPO en las CARRERAS en la ficha
    '---------------------------------------------------------------------------------------------------
    Public Function CSF_Sacar_Puntos_Carreras_SUM(ByVal idJug As Integer, ByVal idEqu As Integer) As String

        Dim iJor As Short

        Dim Puntos As String


        Puntos = ""

        '- Sacar los datos para el array de Puntos Carreras por Jornada
        '-------------------------------------------------------------------------------
        Select Case Datos_Compe.Division

            '- Si es para superbikes
            '-----------------------------------
            Case 10, 12, 13


                '- Me va a traer los puntos de carreras SIN los sumar ninguna CARRERA, VUELTA RAPIDO ... sacando 2 campos (si se han sumado)
                Call CSF_Sacar_Puntos_Carreras_Jornada_Motor_SBK(idJug, idEqu)

                '- Me montará el ARRAY con todos los PUNTOS de las Carreras
                '---------------------------------------------------------------------
                Puntos = ""
                ' One grouped query fills the whole array first, and then the string is built.
                ' This avoids one query per round as in CSF_Sacar_Puntos_Carreras.
                For iJor = 1 To Datos_Compe.NJornadas
                    If Trim(Puntos) <> "" Then
                        Puntos = Puntos & ","
                    End If

                    ' Rounds after the current one (Datos_JOR.idJor) always show the placeholder,
                    ' even when the array holds a value for them.
                    If iJor > Datos_JOR.idJor Then
                        Puntos = Puntos & "-;-"
                    Else
                        Puntos = Puntos & ARRAY_PUNTOS_JORNADA(iJor, 0)
                        Puntos = Puntos & ";"
                        Puntos = Puntos & ARRAY_PUNTOS_JORNADA(iJor, 1)
                    End If

                Next iJor

                '- Si es resto de DEPORTES ...
                '--------------------------------------
            Case Else

                '- Me va a traer los puntos de carreras SIN los sumar ninguna CARRERA, VUELTA RAPIDO ... sacando 2 campos (si se han sumado)
                Call CSF_Sacar_Puntos_Carreras_Jornada_Motor(idJug, idEqu)

                '- Me montará el ARRAY con todos los PUNTOS de las Carreras
                '---------------------------------------------------------------------
                Puntos = ""
                For iJor = 1 To Datos_Compe.NJornadas
                    If Trim(Puntos) <> "" Then
                        Puntos = Puntos & ","
                    End If

                    If iJor > Datos_JOR.idJor Then
                        Puntos = Puntos & "-"
                    Else
                        Puntos = Puntos & ARRAY_PUNTOS_JORNADA(iJor, 0)
                    End If

                Next iJor

        End Select

        CSF_Sacar_Puntos_Carreras_SUM = Puntos

    End Function
    '- Función que devuelve los Puntos que saca el un JUGADOR/EQUIPO en las CARRERAS de una JORNADA,...
    '- (Me sirve para darme el total de puntos que saca un JUGADOR/EQUIPO en una JORNADA en una carrera - idPruebaUnico)
    '----------------------------------------------------------------------------------------------------------------
    Public Function CSF_Sacar_Puntos_Carreras_Jornada(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal idPruebaUnico As Integer, ByVal iJor As Short) As String




        Dim rsClasificacion As ADODB.Recordset
        Dim Puntos As Integer
        Dim Puntos_Cadena As String

        Dim nPru As Integer
        Dim HayDatos As Boolean


        Puntos_Cadena = ""

        '- Sacar los datos para la gráfica
        '----------------------------------------------------------------------
        sql = "SELECT Puntos FROM ClasificacionPruebas"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        Select Case idJug

            'Si es por EQUIPO
            Case 0
                sql = sql & "   AND idClf = 4"
                sql = sql & "   AND idEquipo = " & Trim(idEqu)

                'Si es por JUGADOR
            Case Else
                sql = sql & "   AND idClf = 1"
                sql = sql & "   AND idJugador = " & Trim(idJug)

        End Select
        '-
        sql = sql & "   AND Jornada = " & Trim(iJor)
        '-
        sql = sql & "   AND idPruebaUnico = " & Trim(idPruebaUnico)

        '- Crear el objeto RECORDSET
        rsClasificacion = New ADODB.Recordset
        rsClasificacion.Open(sql, bdMySQL)

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        Puntos = 0
        ' HayDatos records whether a race row existed at all, and the "-" versus "0" choice below
        ' depends on it.
        HayDatos = False
        If Not rsClasificacion.EOF Then

            '- Cargamos los PUNTOS en la TABLA de las PRUEBAS.....
            Puntos = rsClasificacion.Fields("Puntos").Value
            HayDatos = True

        End If

        '- Cerrar conexión con la tabla.....
        rsClasificacion.Close()

        '- Destruir todos los objetos......
        rsClasificacion = Nothing

        '- Sacar el total de puntos
        '---------------------------------
        ' - Solo si es el CAMPEONATO DEL MUNDO.....
        nPru = 0
        ' The race recordset is already closed before the tramo lookup runs. That lookup
        ' overwrites the shared sql variable and reuses bdMySQL, so keep every query in this
        ' module opened before calling another routine that builds sql.
        Select Case Datos_Compe.idDeporte

            ' - CAMPEONATO DEL MUNDO.....
            Case 111

                ' Tramo points are added only for a player (idJug > 0) when idDeporte is 111. Team
                ' totals never include them.
                If idJug > 0 Then

                    '- Me traerá los PUNTOS DE TRAMOS del propio JUGADOR
                    nPru = CSF_Sacar_Puntos_Carreras_Jornada_Tramos(idJug, idEqu, iJor)

                End If

        End Select
        '- Suma todos los puntos de carreras, sprint ... y Tramos (solo CAMPEONATOS DEL MUNDO de Motor"da
        Puntos = Puntos + nPru
        '-----------------------------------------------------------------------------

        Select Case Puntos

            ' A total of zero has two meanings. "-" means no row existed for that round and race,
            ' so it was not run. "0" means a row existed but scored nothing. When tramo points
            ' exist, the total is non-zero even without a race row.
            Case 0

                'Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
                If HayDatos = False Then
                    Puntos_Cadena = "-"
                Else
                    Puntos_Cadena = "0"
                End If

            Case Else
                ' Points are stored in tenths and shown with at most one decimal. For example, 125
                ' becomes "12.5" and 120 becomes "12", because the ".x" part is added only when
                ' Mod 10 is not zero. The integer division \ keeps the whole part exact.
                Puntos_Cadena = Trim(Puntos \ 10)
                If Puntos Mod 10 <> 0 Then
                    Puntos_Cadena = Puntos_Cadena & "." & Trim(Puntos Mod 10)
                End If

        End Select

        CSF_Sacar_Puntos_Carreras_Jornada = Puntos_Cadena

    End Function

    '- Función que devuelve los Puntos que saca el un JUGADOR/EQUIPO en las CARRERAS de una JORNADA,...
    '- (Me sirve para darme el total de puntos que saca un JUGADOR/EQUIPO en una JORNADA en una carrera - idPruebaUnico)
    '- (Como no me canta las cosas que saca el JUGADOR, le suma todos los puntos de ese JUGADOR en las PRUEBAS)
    '----------------------------------------------------------------------------------------------------------------
    Public Function CSF_Sacar_Puntos_Carreras_Jornada_SUM(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal idPruebaUnico As Integer, ByVal iJor As Short) As String




        Dim rsClasificacion As ADODB.Recordset
        Dim Puntos As Integer
        Dim Puntos_Cadena As String

        Dim nPru As Integer
        Dim HayDatos As Boolean


        Puntos_Cadena = ""

        ' - Primero crear el ARRAY de las carreras
        '------------------------------------------------------------------------
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)


        '- Sacar los datos para la gráfica
        '----------------------------------------------------------------------
        sql = "SELECT Jornada, SUM(Puntos) as Puntos FROM ClasificacionPruebas"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        Select Case idJug

            'Si es por EQUIPO
            Case 0
                sql = sql & "   AND idClf = 4"
                sql = sql & "   AND idEquipo = " & Trim(idEqu)

                'Si es por JUGADOR
            Case Else
                sql = sql & "   AND idClf = 1"
                sql = sql & "   AND idJugador = " & Trim(idJug)

        End Select
        '-
        sql = sql & "   AND idPruebaUnico = " & Trim(idPruebaUnico)
        ' Retired entries (Abandono <> 0) are left out of the per-round sum.
        sql = sql & "   AND Abandono = 0"
        '- 
        sql = sql & " GROUP BY Jornada"

        '- Crear el objeto RECORDSET
        rsClasificacion = New ADODB.Recordset
        rsClasificacion.Open(sql, bdMySQL)

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        Do While Not rsClasificacion.EOF

            '- Cargar el ARRAY de los puntos de las carreras por JORNADAS
            ARRAY_PUNTOS_JORNADA(rsClasificacion.Fields("Jornada").Value, 0) = rsClasificacion.Fields("Puntos").Value

            '- Los PUNTOS de la JORNADA pedida
            If rsClasificacion.Fields("Jornada").Value = iJor Then
                Puntos = rsClasificacion.Fields("Puntos").Value
                HayDatos = True
            End If

            '- Siguiente registro
            rsClasificacion.MoveNext()

        Loop


        '- Cerrar conexión con la tabla.....
        rsClasificacion.Close()

        '- Destruir todos los objetos......
        rsClasificacion = Nothing


        '- Sacar el total de puntos
        '---------------------------------
        ' - Solo si es el CAMPEONATO DEL MUNDO.....
        nPru = 0
        Select Case Datos_Compe.idDeporte

            ' - CAMPEONATO DEL MUNDO.....
            Case 111

                If idJug > 0 Then

                    '- Me traerá los PUNTOS DE TRAMOS del propio JUGADOR
                    nPru = CSF_Sacar_Puntos_Carreras_Jornada_Tramos(idJug, idEqu, iJor)

                End If

        End Select
        '- Suma todos los puntos de carreras, sprint ... y Tramos (solo CAMPEONATOS DEL MUNDO de Motor"da
        Puntos = Puntos + nPru
        '-----------------------------------------------------------------------------


        '- Si no tiene ningún punto es que no hay datos suficientes.....
        Select Case Puntos

            Case 0

                'Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
                If HayDatos = False Then
                    Puntos_Cadena = "-"
                Else
                    Puntos_Cadena = "0"
                End If

            Case Else
                Puntos_Cadena = Trim(Puntos \ 10)
                If Puntos Mod 10 <> 0 Then
                    Puntos_Cadena = Puntos_Cadena & "." & Trim(Puntos Mod 10)
                End If

        End Select

        CSF_Sacar_Puntos_Carreras_Jornada_SUM = Puntos_Cadena

    End Function

    '- Función que me traslada todos los puntos de carreras, sprint, carreras sprint, etc ... de un jugador o equipo en las carreras,...
    '- (Eso lo tengo que poner aquí para poder pillarlo desde la anterior función)
    '-------------------------------------------------------------------------------------------------------------------------------
    Public Sub CSF_Sacar_Puntos_Carreras_Jornada_Motor(ByVal idJug As Integer, ByVal idEqu As Integer)
        Dim iJor As Short

        '- Primero crear el ARRAY de las carreras
        '------------------------------------------------------------------------
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)
        ' Every round starts as "-", so a round with no matching rows keeps the placeholder. Index
        ' 0 of the first dimension is never used because rounds start at 1.
        For iJor = 1 To Datos_Compe.NJornadas
            ARRAY_PUNTOS_JORNADA(iJor, 0) = "-"
            ARRAY_PUNTOS_JORNADA(iJor, 1) = "-"
        Next iJor


        '- Iniciar variables
        '---------------------------
        Dim rsClasificacion As ADODB.Recordset
        Dim Puntos As String


        '- Sacar los datos para la gráfica
        '----------------------------------------------------------------------
        sql = "SELECT Jornada, SUM(Puntos) as Puntos FROM ClasificacionPruebas"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        Select Case idJug

            'Si es por EQUIPO
            Case 0
                sql = sql & "   AND idClf = 4"
                sql = sql & "   AND idEquipo = " & Trim(idEqu)

                'Si es por JUGADOR
            Case Else
                sql = sql & "   AND idClf = 1"
                sql = sql & "   AND idJugador = " & Trim(idJug)

        End Select

        '- Según sea el deporte me hará una cosa u otra
        '------------------------------------------------------
        Select Case Datos_Compe.idDeporte

            '- Si es el EUROCUP de MOTO
            '---------------------------------
            Case 111
                ' For idDeporte 111, a round's total combines race 1 with every prueba id from 40
                ' to 70 inclusive. Other sports combine pruebas 0 and 1. Both exclude retirements.
                sql = sql & "   AND (idPruebaUnico = 1 OR (idPruebaUnico >= 40 AND idPruebaUnico <= 70)) "
                sql = sql & "   AND Abandono = 0"

                '- El resto
                '------------------
            Case Else
                sql = sql & "   AND idPruebaUnico IN(0, 1) "
                sql = sql & "   AND Abandono = 0"

        End Select

        '- 
        sql = sql & " GROUP BY Jornada"

        '- Crear el objeto RECORDSET
        rsClasificacion = New ADODB.Recordset
        rsClasificacion.Open(sql, bdMySQL)

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        Do While Not rsClasificacion.EOF

            '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
            Puntos = Trim(rsClasificacion.Fields("Puntos").Value \ 10)
            If rsClasificacion.Fields("Puntos").Value Mod 10 <> 0 Then
                Puntos = Puntos & "." & Trim(rsClasificacion.Fields("Puntos").Value Mod 10)
            End If

            '- Cargar el Array de los puntos de las carreras por JORNADAS
            ARRAY_PUNTOS_JORNADA(rsClasificacion.Fields("Jornada").Value, 0) = Puntos


            '- Siguiente registro
            rsClasificacion.MoveNext()

        Loop


        '- Cerrar conexión con la tabla.....
        rsClasificacion.Close()

        '- Destruir todos los objetos......
        rsClasificacion = Nothing

    End Sub
    '- Función que me traslada todos los puntos de carreras, sprint, carreras sprint, etc ... de un jugador o equipo en las carreras,...
    '- (Eso lo tengo que poner aquí para poder pillarlo desde la anterior función)
    '-------------------------------------------------------------------------------------------------------------------------------
    Public Sub CSF_Sacar_Puntos_Carreras_Jornada_Motor_SBK(ByVal idJug As Integer, ByVal idEqu As Integer)
        Dim iJor As Short

        '- Primero crear el ARRAY de las carreras
        '------------------------------------------------------------------------
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)
        For iJor = 1 To Datos_Compe.NJornadas
            ARRAY_PUNTOS_JORNADA(iJor, 0) = "-"
            ARRAY_PUNTOS_JORNADA(iJor, 1) = "-" 'Esto lo voy a usar para las VUELTAS RAPIDAS
        Next iJor


        '- Iniciar variables
        '---------------------------
        Dim rsClasificacion As ADODB.Recordset
        Dim Puntos As String


        '- Sacar los datos para la gráfica
        '----------------------------------------------------------------------
        sql = "SELECT Jornada, SUM(Puntos + PuntosVR) as Puntos FROM ClasificacionPruebas"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        Select Case idJug

            'Si es por EQUIPO
            Case 0
                sql = sql & "   AND idClf = 4"
                sql = sql & "   AND idEquipo = " & Trim(idEqu)

                'Si es por JUGADOR
            Case Else
                sql = sql & "   AND idClf = 1"
                sql = sql & "   AND idJugador = " & Trim(idJug)

        End Select


        sql = sql & "   AND idPruebaUnico IN(5, 20) "

        '- 
        sql = sql & " GROUP BY Jornada"

        '- Crear el objeto RECORDSET
        rsClasificacion = New ADODB.Recordset
        rsClasificacion.Open(sql, bdMySQL)

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        Do While Not rsClasificacion.EOF

            '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
            Puntos = Trim(rsClasificacion.Fields("Puntos").Value \ 10)
            If rsClasificacion.Fields("Puntos").Value Mod 10 <> 0 Then
                Puntos = Puntos & "." & Trim(rsClasificacion.Fields("Puntos").Value Mod 10)
            End If

            '- Cargar el ARRAY de los puntos de las carreras por JORNADAS
            ARRAY_PUNTOS_JORNADA(rsClasificacion.Fields("Jornada").Value, 0) = Puntos


            '- Siguiente registro
            rsClasificacion.MoveNext()

        Loop

        '- Cerrar conexión con la tabla.....
        rsClasificacion.Close()

        '- Destruir todos los objetos......
        rsClasificacion = Nothing


        '- VUELTAS RAPIDAS (No tengo género de pilotos para ponerlas en SPRINT)
        '--------------------------------------------------------------------------
        sql = "SELECT Jornada, SUM(Puntos + PuntosVR) as Puntos FROM ClasificacionPruebas"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        Select Case idJug

            'Si es por EQUIPO
            Case 0
                sql = sql & "   AND idClf = 4"
                sql = sql & "   AND idEquipo = " & Trim(idEqu)

                'Si es por JUGADOR
            Case Else
                sql = sql & "   AND idClf = 1"
                sql = sql & "   AND idJugador = " & Trim(idJug)

        End Select


        sql = sql & "   AND idPruebaUnico IN(21) "

        '- 
        sql = sql & " GROUP BY Jornada"

        '- Crear el objeto RECORDSET
        rsClasificacion = New ADODB.Recordset
        rsClasificacion.Open(sql, bdMySQL)

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        Do While Not rsClasificacion.EOF

            '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
            Puntos = Trim(rsClasificacion.Fields("Puntos").Value \ 10)
            If rsClasificacion.Fields("Puntos").Value Mod 10 <> 0 Then
                Puntos = Puntos & "." & Trim(rsClasificacion.Fields("Puntos").Value Mod 10)
            End If

            '- Cargar el ARRAY de los puntos de las carreras por JORNADAS
            ARRAY_PUNTOS_JORNADA(rsClasificacion.Fields("Jornada").Value, 1) = Puntos


            '- Siguiente registro
            rsClasificacion.MoveNext()

        Loop

        '- Cerrar conexión con la tabla.....
        rsClasificacion.Close()

        '- Destruir todos los objetos......
        rsClasificacion = Nothing

    End Sub

    '- Función que nos saca los TRAMOS ganados en los CAMPEONATOS DEL MUNDO de MOTO
    '-------------------------------------------------------------------------------------
    Public Function CSF_Sacar_Puntos_Carreras_Jornada_Tramos(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal iJor As Short) As Integer

        Dim rsClasificacion As ADODB.Recordset
        Dim Puntos As Integer



        '- Sacar los datos para la gráfica
        '----------------------------------------------------------------------
        sql = "SELECT Puntos FROM ClasificacionPruebas"

        ' The tramo query always filters by player with idClf = 1. idEqu is not used.
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idClf = 1"
        sql = sql & "   AND idJugador = " & Trim(idJug)
        '-
        sql = sql & "   AND idPruebaUnico = 0"
        '-
        sql = sql & "   AND Jornada = " & Trim(iJor)

        '- Crear el objeto RECORDSET
        rsClasificacion = New ADODB.Recordset
        rsClasificacion.Open(sql, bdMySQL)

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        Puntos = 0
        ' Every tramo row (idPruebaUnico = 0) for the round is added up. The total stays in raw
        ' tenths because the caller formats it after adding.
        Do While Not rsClasificacion.EOF

            '- Cargamos los PUNTOS en la TABLA de las PRUEBAS.....
            Puntos = Puntos + rsClasificacion.Fields("Puntos").Value

            '- Siguiente
            rsClasificacion.MoveNext()
        Loop

        '- Cerrar conexión con la tabla.....
        rsClasificacion.Close()

        '- Destruir todos los objetos......
        rsClasificacion = Nothing


        'Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        CSF_Sacar_Puntos_Carreras_Jornada_Tramos = Puntos

    End Function

    '- Función que devuelve los PUESTOS de un JUGADOR/EQUIPO en una PRUEBA,...
    '-----------------------------------------------------------------------------------------
    Public Function CSF_Sacar_Puestos_General(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal idPruebaUnico As Integer) As String

        Dim rsClasificacion As ADODB.Recordset

        Dim iJor As Short
        Dim Puestos As String

        Puestos = ""


        '- Sacar los datos para la gráfica
        '----------------------------------------------------------------------
        For iJor = 1 To Datos_Compe.NJornadas


            '- Sacar los datos para la gráfica
            '----------------------------------------------------------------------
            sql = "SELECT * FROM ClasificacionPruebas"

            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            ' Finishing positions come from rows with idClf = 99, not from the points
            ' classifications.
            sql = sql & "   AND idClf = 99"

            Select Case idJug

                'Si es por EQUIPO
                Case 0
                    sql = sql & "   AND idEquipo = " & Trim(idEqu)

                    'Si es por JUGADOR
                Case Else
                    sql = sql & "   AND idJugador = " & Trim(idJug)

            End Select
            '-
            sql = sql & "   AND idPruebaUnico = " & Trim(idPruebaUnico)
            '-
            sql = sql & "   AND Jornada = " & Trim(iJor)

            '- Crear el objeto RECORDSET
            rsClasificacion = New ADODB.Recordset
            rsClasificacion.Open(sql, bdMySQL)

            '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
            If Not rsClasificacion.EOF Then
                ' All rows for a round are appended as separate entries. A round with several rows
                ' therefore adds several commas, and the list can hold more entries than there are
                ' rounds.
                Do While Not rsClasificacion.EOF

                    '- Cargamos los PUNTOS en la TABLA de las PRUEBAS.....
                    If Trim(Puestos) <> "" Then
                        Puestos = Puestos & ","
                    End If
                    Puestos = Puestos & Trim(rsClasificacion.Fields("Puesto").Value)

                    '- Siguiente registro
                    rsClasificacion.MoveNext()

                Loop

                '- Cerrar conexión con la tabla.....
                rsClasificacion.Close()

                '- Destruir todos los objetos......
                rsClasificacion = Nothing

            Else

                '- Cerrar conexión con la tabla.....
                rsClasificacion.Close()

                'Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
                If Trim(Puestos) <> "" Then
                    Puestos = Puestos & ","
                End If
                ' A round with no rows shows "-", which keeps one entry per round in that case.
                Puestos = Puestos & "-"

            End If

        Next iJor

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        CSF_Sacar_Puestos_General = Puestos

    End Function

    '- Función que devuelve los PUESTOS de un JUGADOR/EQUIPO en una PRUEBA,...
    '-----------------------------------------------------------------------------------------
    Public Function CSF_Sacar_Puestos_General_SUM(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal idPruebaUnico As Integer) As String

        Dim rsClasificacion As ADODB.Recordset

        Dim iJor As Short
        Dim Puestos As String

        Puestos = ""


        '- Primero si se ha corrido o ha abandonado.....
        '------------------------------------------------------------------------------------------
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)
        ' Prefilling with "-" marks rounds with no classification row. Column 1 is filled here but
        ' never read in this routine.
        For iJor = 1 To Datos_Compe.NJornadas
            ARRAY_PUNTOS_JORNADA(iJor, 0) = "-"
            ARRAY_PUNTOS_JORNADA(iJor, 1) = "-" 'Esto lo voy a usar para las VUELTAS RAPIDAS
        Next iJor


        '- Sacar los datos para la gráfica
        '-------------------------------------------
        sql = "SELECT * FROM ClasificacionPruebas"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idClf = 99"

        Select Case idJug

            'Si es por EQUIPO
            Case 0
                sql = sql & "   AND idEquipo = " & Trim(idEqu)

                'Si es por JUGADOR
            Case Else
                sql = sql & "   AND idJugador = " & Trim(idJug)

        End Select
        '-
        sql = sql & "   AND idPruebaUnico = " & Trim(idPruebaUnico)

        '- Crear el objeto RECORDSET
        rsClasificacion = New ADODB.Recordset
        ' One query returns all rounds for this prueba. Positions are placed by round instead of
        ' being queried round by round.
        rsClasificacion.Open(sql, bdMySQL)

        '- Poner en el FORMULARIO, si es por PUNTOS en la tabla o es el NUMERO DE VICTORIAS (Según la config de la competición)
        Do While Not rsClasificacion.EOF


            '- Cargamos los PUNTOS en la TABLA de las PRUEBAS.....
            ARRAY_PUNTOS_JORNADA(rsClasificacion.Fields("Jornada").Value, 0) = rsClasificacion.Fields("Puesto").Value

            '- Siguiente registro
            rsClasificacion.MoveNext()

        Loop

        '- Cerrar conexión con la tabla.....
        rsClasificacion.Close()

        '- Destruir todos los objetos......
        rsClasificacion = Nothing


        '- Montar la cadena de las jornadas
        '---------------------------------------------
        Puestos = ""
        ' The result always has exactly NJornadas entries, and unlike the points routines it does
        ' not hide rounds after Datos_JOR.idJor.
        For iJor = 1 To Datos_Compe.NJornadas

            If Trim(Puestos) <> "" Then
                Puestos = Puestos & ","
            End If

            Puestos = Puestos & ARRAY_PUNTOS_JORNADA(iJor, 0)

        Next iJor

        CSF_Sacar_Puestos_General_SUM = Puestos

    End Function

End Module
