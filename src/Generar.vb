Public Class Generar

    ''' <summary>
    ''' Builds the feed named by sTipoXml and returns its result code. Parameter and lookup errors
    ''' return negative codes and set sMensaje; a folder error sets sMensaje and returns -4000.
    ''' </summary>
    Public Function Generar_Xml(ByVal bbdd As ADODB.Connection, ByVal sTipoXml As String, ByVal sUnidad_Servidor As String, ByVal sUnidad_Almacen As String, ByVal sDirectorio_Almacen As String, ByVal sUnidad_OnLine As String, ByVal sDirectorio_OnLine As String, ByVal sParam As String, ByRef sMensaje As String) As Short

        Dim rdo As Short = 0

        Dim s_separador() As String
        Dim i As Integer

        Maquina = Leer_Nombre_Maquina()

        'Limpiamos variables de ámbito de conexión.
        bdMySQL = bbdd

        'Limpiamos constantes de ámbito de modo de trabajo (espera, consulta o actualización de datos)
        'INICIO (Estas constantes en un futuro se sacarán de una tabla)
        Unidad_Servidor = sUnidad_Servidor
        ' Drive letter is compared case-insensitively. "c:" gives mode 1, and any other drive
        ' gives mode 2.
        If UCase(Unidad_Servidor) = "C:" Then iModoTrabajo = 1 Else iModoTrabajo = 2
        'FIN (Estas constantes en un futuro se sacarán de una tabla)

        'Limpiamos cadenas del método de almacenamiento (directorios, unidades..)
        With Datos_DLL
            .TipoXml = sTipoXml
            .Unidad_Servidor = sUnidad_Servidor
            .Unidad_Almacen = sUnidad_Almacen
            .Unidad_OnLine = sUnidad_OnLine
            .Directorio_Almacen = sDirectorio_Almacen
            .Directorio_OnLine = sDirectorio_OnLine
            ' sParam is a list of KEY=value pairs joined by "&", for example "COM=42&JOR=5".
            .array_PARAM = Split(sParam, "&")
        End With

        'Limpiamos las variables que nos vienen por PARAM
        With Datos_Param
            ' -1 marks COM as not given, and the check after the loop relies on it. Fields not
            ' reset here, such as idCal or iCli, keep whatever value they held before.
            .iCom = -1
            .sFecIni = ""
            .sFecFin = ""

            .iTabla = 0
            .iEqu = 0

            .sFecCrr = ""
            .idFas = 0
            .idJor = 0

        End With

        With Datos_DLL
            For i = 0 To .array_PARAM.Length - 1
                ' Keys are matched case-insensitively and unknown keys are ignored. A repeated key
                ' keeps its last value. A known key with no "=", or a value CInt/CShort/CBool
                ' cannot convert, throws.
                s_separador = Split(.array_PARAM(i), "=")

                Select Case UCase(s_separador(0))
                    Case "COM" : Datos_Param.iCom = CInt(s_separador(1))
                    Case "FECHAINI" : Datos_Param.sFecIni = Trim(s_separador(1))
                    Case "FECHAFIN" : Datos_Param.sFecFin = Trim(s_separador(1))
                    Case "IDCAL" : Datos_Param.idCal = CInt(Trim(s_separador(1)))

                    Case "FAS" : Datos_Param.idFas = CShort(Trim(s_separador(1)))
                    Case "JOR" : Datos_Param.idJor = CShort(Trim(s_separador(1)))
                    Case "FEC" : Datos_Param.sFecCrr = Trim(s_separador(1))

                    Case "CLI" : Datos_Param.iCli = CInt(Trim(s_separador(1)))
                    Case "DIRECTO" : Datos_Param.iDTO = CShort(Trim(s_separador(1)))
                    Case "URL" : Datos_Param.iURL = CShort(Trim(s_separador(1)))

                    Case "ITEM" : Datos_Param.iITEM = CShort(Trim(s_separador(1)))

                    Case "TABLA" : Datos_Param.iTabla = CInt(Trim(s_separador(1)))
                    Case "EQU" : Datos_Param.iEqu = CInt(Trim(s_separador(1)))
                    Case "SIGLAS" : Datos_Param.sSiglas = Trim(s_separador(1))
                    Case "LISTA" : Datos_Param.idLista = CInt(Trim(s_separador(1)))
                    Case "DES" : Datos_Param.sDes = Trim(s_separador(1))
                    Case "DURACION" : Datos_Param.bDuracion = CBool(Trim(s_separador(1)))
                End Select
            Next i
        End With
        'FIN: LIMPIAMOS PARÁMETROS

        'Comprobamos parámetros obligatorios
        If Datos_Param.iCom = -1 Then
            sMensaje = "FALTA EL PARÁMETRO DE COMPETICIÓN (COM)"
            Return -2000 'Parámetro obligatorio
        End If

        'Comprobar directorios de almacenamiento
        With Datos_DLL
            ' Both drive and folder must be non-blank before any folder is created.
            If Trim(.Unidad_Almacen) = "" Or Trim(.Directorio_Almacen) = "" Then
                sMensaje = "DIRECTORIO DE ALMACENAMIENTO INCORRECTO: " & sUnidad_Almacen & sDirectorio_Almacen
                Return -4000 '4xxx objeto inexistente
            End If
        End With

        With Datos_Param
            ' A COM of zero or less is replaced only for pool types QUC and QUJ. Other types pass
            ' it on unchanged.
            If .iCom <= 0 Then
                Select Case UCase(sTipoXml)
                    Case "QUC", "QUJ"
                        'ESTAMOS EN EL CASO DE UNA QUINIELA DE COMPETICIÓN: El id de competición hay que sacarlo a mano de las tablas de datos_futbol
                        .iCom = QUI_Sacar_id_Competicion()

                        If .iCom = -1 Then
                            sMensaje = "ERROR. NO SE PUEDE IDENTIFICAR EL ID DE LA COMPETICIÓN DE QUINIELA"
                            Return -2007 'Error en parámetro
                        End If
                End Select
            End If
        End With

        'Miramos si existe el directorio, sino lo creamos
        Dim respuestaDirectorio As String = Crear_Directorios(Datos_DLL.Unidad_Almacen, Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\")

        ' The storage folder pads the competition id to five digits, so 42 becomes "00042\". A
        ' non-empty answer from Crear_Directorios is the error text.
        If respuestaDirectorio <> "" Then
            sMensaje = respuestaDirectorio
            Return -4000 '4xxx objeto inexistente
        End If

        respuestaDirectorio = Crear_Directorios(Datos_DLL.Unidad_OnLine, Datos_DLL.Directorio_OnLine)

        If respuestaDirectorio <> "" Then
            sMensaje = respuestaDirectorio
            Return -4000 '4xxx objeto inexistente
        End If

        'Sacamos los datos de la competición NECESARIO PARA USAR idTemporada
        Select Case UCase(sTipoXml)
            ' These types do not load competition data. Every other type needs it loaded here,
            ' before dispatch, so idTemporada is available.
            Case "ACTUALIZA_QUI"
            Case "QUC", "QUJ"
            Case Else
                Sacar_Datos_Competicion(Datos_Param.iCom)
        End Select

        '--------------------------------------------------------------------------
        '                   LLAMADAS EN FUNCIÓN DEL TIPO DE XML A GENERAR
        '--------------------------------------------------------------------------
        'Generamos en función del tipo de xml a generar
        Select Case UCase(sTipoXml)

            Case "CAL", "CNC", "CNF", "CDV", "CND" : rdo = CNC_Preparar(sMensaje)
            Case "CSF" : rdo = CSF_Preparar(sMensaje)
            Case "CMP", "CMJ" : rdo = CMP_Preparar(sMensaje)
            Case "TPA" : rdo = TPA_Preparar(sMensaje)
            Case "TTV" : rdo = TTV_Preparar(sMensaje)
            Case "PB3" : rdo = PB3_Preparar(sMensaje)

            Case "CRF", "CRR" : rdo = CRR_Preparar(sMensaje)
            Case "CR3" : rdo = CR3_Preparar(sMensaje)
            Case "ALI" : rdo = ALI_Preparar(sMensaje)
            Case "U01" : rdo = URL_Preparar(sMensaje)

            Case "ACTUALIZA_QUI" : rdo = ACTUALIZA_QUI_Preparar(sMensaje)
            Case "QUC", "QUJ" : rdo = QUI_Preparar(sMensaje)
            Case "DCG" : rdo = DCG_Preparar(sMensaje)
            Case "DCO" : rdo = DCO_Preparar(sMensaje)

            Case "PRF" : rdo = PRF_Preparar(sMensaje)
            Case "POP" : rdo = POP_Preparar(sMensaje)
            Case "POB" : rdo = POB_Preparar(sMensaje)

            Case "TCM", "TC1" : rdo = TCM_Preparar(sMensaje)

            Case "RKG" : rdo = RKG_Preparar(sMensaje)
            Case "CCO" : rdo = CCO_Preparar(sMensaje)

            Case "TX1" : rdo = TX1_Preparar(sMensaje)

            ' An unknown type code returns -2001 with the code in the message.
            Case Else : sMensaje = "No están contempladas las siglas en esta DLL " & UCase(Datos_DLL.TipoXml) : rdo = -2001 'Error, objeto no existe! 

        End Select

        'Devolvemos resultado.
        Return rdo
    End Function

End Class
