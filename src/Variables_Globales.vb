''' <summary>
''' Holds all the DLL's working state as public module fields: the request (Datos_DLL, Datos_Param),
''' the competition, matchday and fixture in hand, shared connections, one StreamWriter with its
''' current line and file names, and many arrays and counters. Routines pass data through these
''' fields instead of arguments, so one routine fills a structure and a later one reads it.
''' URL_Preparar, for example, reads the Datos_DLL paths, Datos_Param.iCom, iURL and iITEM, and
''' Datos_Compe.idDeporte and Temporada, and it sets sFichero_XML, sLinea and streamWriter. The
''' values live for the whole process, so whatever one feed leaves here is still present when the
''' next one starts.
''' </summary>
Module Variables_Globales

    'Estado compartido por todos los módulos de la DLL

    Public Structure tDatos_DLL
        Dim TipoXml As String
        Dim Unidad_Servidor As String
        Dim Unidad_Almacen As String
        Dim Unidad_OnLine As String
        Dim Directorio_Almacen As String
        Dim Directorio_OnLine As String
        Dim array_PARAM() As String
    End Structure

    ''' <summary>
    ''' iURL and iITEM are Shorts written through Trim, which turns them into their decimal text for
    ''' the URL and ITEM attributes.
    ''' </summary>
    Public Structure tDatos_Param
        ''' <summary>
        ''' Formatted with {0:00000} in file and folder names: 7 gives 00007, a value of 100000 or
        ''' more keeps all its digits, and a negative one gets a leading minus sign, as in -00007.
        ''' </summary>
        Dim iCom As Integer
        Dim sFecIni As String
        Dim sFecFin As String
        Dim idCal As Integer
        Dim idFas As Short
        Dim idJor As Short
        Dim sFecCrr As String
        Dim iCli As Integer
        Dim iDTO As Short
        Dim iURL As Short
        Dim iITEM As Short
        Dim iTabla As Integer
        Dim iEqu As Integer
        Dim sSiglas As String
        Dim idLista As Integer
        Dim sDes As String
        Dim bDuracion As Boolean
    End Structure

    ''' <summary>
    ''' idDeporte and Temporada become the DEP and TEMP attributes of the URL feed's DG element.
    ''' </summary>
    Public Structure tDatos_Compe
        Dim idDeporte As Integer
        Dim idCompe As Integer
        Dim nbCompe As String
        Dim nbCompeOficial As String
        Dim Temporada As Integer
        Dim idTipoCompe As Integer
        Dim idTipoEquipo As Integer
        Dim Division As Integer
        Dim NJornadas As Integer
        Dim idTipoClasificacion As Integer
        Dim idCompeUnico As Integer
        Dim idCompeOpta As Integer
        Dim idSeasonOpta As Integer
        Dim idDirectosOpta As Integer
        Dim idTipoEstadio As Integer
        Dim PuntosGanar As Integer
        Dim PuntosEmpatar As Integer
        Dim PuntosPerder As Integer
        Dim idEstado As Integer
        Dim idCompeSDAPI As String
        Dim iNivelCompe As Integer
    End Structure

    Public Structure tDatos_JOR
        Dim idFas As Short
        Dim idJor As Short
        Dim idTipoFas As Integer
        Dim iNroCLF As Integer
        Dim NGrupos As Integer
        Dim NVictorias As Integer
        Dim nbFase As String
        Dim sEtapa As String
        Dim sFec As String
        Dim sFecAyer As String
    End Structure

    Public Structure tDatos_Jornada
        Dim iFas As Integer
        Dim iFasDto As Integer
        Dim iFasProx As Integer
        Dim iJor As Integer
        Dim iJorProx As Integer
        Dim sFecProx As String
    End Structure

    Public Structure tDatos_PAR
        Dim idEstado As Integer
        Dim iResLoc As Integer
        Dim iResVis As Integer
        Dim idCal As Integer
        Dim idFas As Short
        Dim idJor As Short
        Dim Grupo As String
        Dim idLoc As Integer
        Dim idVis As Integer
        Dim nbLoc As String
        Dim nbVis As String
        Dim sPaisL As String
        Dim sPaisV As String
        Dim sFec As String
        Dim sHor As String
        Dim idEstadio As Integer
        Dim nbEstadio As String
        Dim sCapaEstadio As String
        Dim iGSDirecto As Integer
        Dim sListaTV As String
        Dim iPuestoFinal As Integer
        Dim idLoc2 As Integer
        Dim idVis2 As Integer
        Dim nbLoc2 As String
        Dim nbVis2 As String
        Dim sPaisL2 As String
        Dim sPaisV2 As String
        Dim idEquipoLoc As Integer
        Dim idEquipoVis As Integer
        Dim idCalOpta As Integer
    End Structure

    Public Structure tDatos_QUI
        Dim idJorIni As Short
        Dim idJorFin As Short
        Dim sFecIni As String
        Dim sFecFin As String
    End Structure

    Public Structure tDatos_CLF_XML
        Dim idTabla As Integer
        Dim idEquipo As Integer
        Dim sWhereEQU As String
        Dim sSiglas As String
        Dim nbTabla As String
        Dim sPrefijo As String
        Dim iNroItems As Integer
        Dim idProta As Integer
        Dim idTipoOrden As Integer
        Dim sOrderBy As String
        Dim bdCompe As String
        Dim LstEquipos As String
        Dim idDep As Integer
        Dim idListaAttr As Integer
        Dim idTipoXml As Integer
        Dim sColumnas As String
        Dim sSecciones As String
        Dim sWhere As String
        Dim sMedias As String
        Dim sChkFlow As String
        Dim sColumnasAttr As String
        Dim sSeccionesAttr As String
    End Structure

    Public Structure tSignos_Quiniela
        Dim iResLoc As Integer
        Dim iResVis As Integer
        Dim idEstado As Integer
        Dim sSigno_FIN As String
        Dim sSigno_PRO As String
    End Structure

    Public Structure tColumnas
        Dim Columna As String
        Dim attrPB3 As String
        Dim Descripcion As String
    End Structure

    Public Structure tEqu
        Dim nbEquipo As String
        Dim abrEquipo As String
        Dim Pais As String
        Dim PaisCOI As String
        Dim idEntrenador As Integer
        Dim nbEntrenador As String
    End Structure

    Public Structure tArbitros
        Dim idArbitro As Integer
        Dim nbArbitro As String
    End Structure

    ''' <summary>
    ''' A class, not a structure like tEqu, so items taken from Array_Equipos are references and
    ''' changes made through them stay in the list.
    ''' </summary>
    Public Class claseEqu
        Public idEquipo As Integer
        Public nbEquipo As String
        Public abrEquipo As String
        Public Pais As String
        Public PaisCOI As String
    End Class

    'Valores de Carrusel.idAccion
    Public Enum eAcciones
        ''' <summary>
        ''' The members hold the stored idAccion numbers themselves, so renumbering them would
        ''' change which rows match; only 1 and 4 are named.
        ''' </summary>
        enGol = 1
        enGolPenalti = 4
    End Enum

    ''' <summary>
    ''' One double-quote character, for wrapping attribute values when a line is built by
    ''' concatenation.
    ''' </summary>
    Public Const QU As String = """"

    Public sql As String
    ''' <summary>
    ''' One XML line under construction; URL_Preparar builds the DG element here piece by piece and
    ''' writes it with a leading tab.
    ''' </summary>
    Public sLinea As String
    ''' <summary>
    ''' One writer for the whole DLL: URL_Preparar opens it on the new file, then closes it and sets
    ''' it to Nothing before the node check reads that file back from disk.
    ''' </summary>
    Public streamWriter As System.IO.StreamWriter
    ''' <summary>
    ''' Bare file name without a folder, used both as the FN attribute and as the last part of the
    ''' store and on-line paths.
    ''' </summary>
    Public sFichero_XML As String
    Public sFichero_XML_FG As String
    Public sFichero_CNC As String
    Public sFichero_CNF As String
    Public sDirectorio As String
    Public sVictorias_PlayOff As String
    Public FicheroLog As String
    Public Maquina As String
    Public Unidad_Servidor As String
    Public iModoTrabajo As Short

    Public bdMySQL As ADODB.Connection
    Public bdACCESS As ADODB.Connection
    Public bdHIS As ADODB.Connection
    Public bdTorneos As ADODB.Connection
    Public bdEst_Gral As ADODB.Connection
    Public bdEst_Flow As ADODB.Connection
    Public bdADO As ADOconnection
    Public rsMySQL As ADODB.Recordset
    Public bExiste_Gral As Boolean
    Public bExiste_Flow As Boolean
    Public iNroItems_Maximo As Integer

    ''' <summary>
    ''' These structures are value types, so a routine that copies one into a local variable and
    ''' changes the copy leaves the shared field as it was; changes must go through the field
    ''' itself.
    ''' </summary>
    Public Datos_DLL As tDatos_DLL
    Public Datos_Param As tDatos_Param
    Public Datos_Compe As tDatos_Compe
    Public Datos_JOR As tDatos_JOR
    Public Datos_Jornada As tDatos_Jornada
    Public Datos_PAR As tDatos_PAR
    Public Datos_QUI As tDatos_QUI
    Public Datos_CLF_XML As tDatos_CLF_XML
    Public Datos_Arbitros() As tArbitros
    Public Signos_Quiniela As tSignos_Quiniela

    Public str_Datos_Equipo_Loc As tEqu
    Public str_Datos_Equipo_Vis As tEqu
    Public Array_Equipos As New List(Of claseEqu)
    ''' <summary>
    ''' VB array bounds are inclusive: this holds 11 strings, indices 0 to 10, and T_COMPE_MOTOS(3)
    ''' below holds 4.
    ''' </summary>
    Public Array_Titulos_Fases(10) As String
    Public array_Equipacion() As String
    Public Datos_Equipo_idSistema As Integer
    Public Datos_Equipo_idEquipacion As Integer
    Public Datos_Equipo_Convocatoria As Integer
    Public ARRAY_PUNTOS_JORNADA(,) As String

    Public CMJ_Jornada As Integer
    Public CMJ_idEstadio As Integer
    Public CMJ_nbEstadio As String

    Public T_COMPE_MOTOS(3) As Integer
    Public T_COMPE_MOTOS_FECHAS(,) As String
    Public T_COMPE_MOTOS_GANADOR(,) As String
    Public T_COMPE_MOTOS_HORARIO(,) As String
    Public T_COMPE_MOTOS_ID_GANADOR(,) As String
    Public T_COMPE_MOTOS_UTC(,) As String

    ''' <summary>
    ''' Arrays declared with empty parentheses, here and above, are Nothing until a routine ReDims
    ''' them, so asking for their bound or length before that throws.
    ''' </summary>
    Public T_COL() As String
    Public T_COL_ATTR() As String
    Public T_COM() As String
    Public T_FLOW() As String
    Public T_MED() As String
    Public T_SEC() As String
    Public T_SEC_ATTR() As String
    Public T_WHE() As String
    Public T_TOTAL_TEMP() As Double

    Public t_Columnas_Equipos() As tColumnas
    Public t_Columnas_Jugadores() As tColumnas
    Public t_Columnas_Leyenda() As tColumnas

    Public t_TE() As Integer
    Public t_JO() As Integer
    Public t_FA() As String
    Public t_DI() As String
    Public t_FEC() As String
    Public t_GL() As String
    Public t_GV() As String
    Public t_PL() As Integer
    Public t_PV() As Integer
    Public t_PuL() As String
    Public t_PuV() As String

    ''' <summary>
    ''' Counters and totals start at zero once per process, and nothing here resets them; the
    ''' l-prefixed ones are 64-bit Long.
    ''' </summary>
    Public iGOL_CON As Integer, iGOL_FAV As Integer
    Public iNPE As Integer, iNPG As Integer, iNPP As Integer
    Public iUPE As Integer, iUPG_L As Integer, iUPG_V As Integer
    Public iPosi As Integer, iPtos As Integer

    Public lPU As Long, lPT As Long, lPTC As Long, lPTF As Long
    Public lPJ As Long, lPJC As Long, lPJF As Long
    Public lPG As Long, lPGC As Long, lPGF As Long
    Public lPE As Long, lPEC As Long, lPEF As Long
    Public lPP As Long, lPPC As Long, lPPF As Long
    Public lGF As Long, lGFC As Long, lGFF As Long
    Public lGC As Long, lGCC As Long, lGCF As Long

End Module
