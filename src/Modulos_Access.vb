''' <summary>
''' Copies Signo, SignoP and idEstado from the bdMySQL Quiniela_Calendario rows of the current
''' competition and round into the matching Calendario rows in bdACCESS. It then sets the round's
''' JornadasQuiniela Estado to 7 once no such row still has idEstado 0. It depends on the shared
''' sql, Datos_Compe, Datos_Param, bdMySQL and bdACCESS being set beforehand.
''' </summary>
Module Modulos_Access

    Public Sub ACTUALIZA_QUI_Actualiza_Estado_Access() 'tabla de quiniela!!

        'Actualiza los estado de los partidos y fechas de estado de partidos
        Dim rst As ADODB.Recordset
        Dim rst1 As ADODB.Recordset

        sql = "SELECT * FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND JornadaQuiniela = " & Trim(Datos_Param.idJor)

        rst = New ADODB.Recordset
        rst.Open(sql, bdMySQL)

        Do Until rst.EOF
            ' Rows whose Signo and SignoP are both blank are skipped, leaving their Calendario row
            ' untouched.
            If Trim(rst.Fields("Signo").Value) = "" And Trim(rst.Fields("SignoP").Value) = "" Then
            Else
                'Actualizamos en el Calendario_MySQL
                sql = "SELECT * FROM Calendario"
                sql = sql & " WHERE JornadaQuiniela = " & Trim(Datos_Param.idJor)
                ' The target row is matched only by round and by OrdenQuiniela equal to this row's
                ' Orden, with no competition filter.
                sql = sql & "   AND OrdenQuiniela = " & Trim(rst!Orden.Value)

                rst1 = New ADODB.Recordset
                ' A dynamic cursor with optimistic locking makes the recordset updatable, so the
                ' assignments below can be written back.
                rst1.Open(sql, bdACCESS, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                If rst1.EOF Then
                Else
                    rst1!Signo.Value = rst.Fields("Signo").Value
                    rst1!SignoP.Value = rst.Fields("SignoP").Value
                    rst1!Estado.Value = rst.Fields("idEstado").Value

                    rst1.Update()
                End If

                rst1.Close()
                rst1 = Nothing

            End If
            rst.MoveNext()
        Loop
        rst.Close()
        rst = Nothing

        'Miramos si están todos los partidos acabados, para pasar la Jornada a Estado 7
        sql = "SELECT * FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND JornadaQuiniela = " & Trim(Datos_Param.idJor)
        sql = sql & "   AND idEstado = 0"

        rst = New ADODB.Recordset
        rst.Open(sql, bdMySQL)

        ' EOF means no row of this round still has idEstado 0. An empty round also passes this
        ' test and gets Estado 7.
        If rst.EOF Then
            sql = "UPDATE JornadasQuiniela SET Estado = 7 "
            sql = sql & " WHERE JornadaQuiniela = " & Trim(Datos_Param.idJor)
            bdACCESS.Execute(sql)
        End If

        rst.Close()
        rst = Nothing

    End Sub

End Module
