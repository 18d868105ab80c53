' Builds XML attribute text for one match, as name="value" pairs that each start with a space,
' from a match recordset row or from lookups against the shared bdMySQL connection. The output
' covers the result, the round's date range and match count, play-off win tallies, TV ids,
' countries, set scores and the qualified side. Each function branches on the global Datos_Compe
' (sport and competition type), and one also reads Datos_JOR, so these must be loaded before any
' call. Get_Atributos_Resultado gets its play-off PL/PV from Get_Atributos_NVISTORAS and also
' leaves that text in the shared sVictorias_PlayOff. Get_Arbitros_Partido fills the shared
' Datos_Arbitros array instead of returning text.
Imports ADODB

Module Modulos_Xml_CNC_Funciones


  ''' <summary>
  ''' Emits GL/GV, plus PL/PV as either raw penalty/point fields or play-off win tallies, chosen by
  ''' competition type and phase type.
  ''' </summary>
  Public Function Get_Atributos_Resultado(ByVal rsTmp As ADODB.Recordset, sTipoXml As String) As String
    Dim ResL, ResV, PenL, PenV As String
    Dim sRet As String
    ResL = "0" 'Goles Local
    ResV = "0" 'Goles Visitante
    PenL = "0" 'Pén/Sets/Partículas Locales o Local 1 en el Pickle
    PenV = "0" 'Pén/Sets/Partículas Visitantes o Local 2 en el Pickle
    sRet = ""
    ResL = Trim(rsTmp.Fields("ResLoc").Value)
    ResV = Trim(rsTmp.Fields("ResVis").Value)
    PenL = Trim(rsTmp.Fields("PenLoc").Value)
    PenV = Trim(rsTmp.Fields("PenVis").Value)
    ' Cleared on each call so tallies from an earlier match stay only when this match is a
    ' play-off one.
    sVictorias_PlayOff = ""
    Select Case Datos_Compe.idDeporte
      Case 12, 112, 212, 19, 119, 219, 72, 172, 272
        Select Case sTipoXml
          Case "CNC", "CNF"
            ' For this sport group in CNC/CNF output, only states 7 and 8 keep their stored
            ' figures. Any other state reports 0 in all four.
            Select Case rsTmp.Fields("idEstado").Value
              Case 7, 8
              Case Else
                ResL = "0"
                ResV = "0"
                PenL = "0"
                PenV = "0"
            End Select
        End Select
    End Select

    Select Case Datos_Compe.idTipoCompe
      Case 6 '25/08/2023
        Select Case Datos_Compe.idDeporte
          Case 2, 102
            ' For sports 2 and 102 the penalty field is added to the score, e.g. ResL "2" and PenL
            ' "1" give GL="3". Both fields must hold numbers for CShort to convert them.
            sRet = sRet & " GL=" & Chr(34) & Trim(CShort(ResL) + CShort(PenL)) & Chr(34)
            sRet = sRet & " GV=" & Chr(34) & Trim(CShort(ResV) + CShort(PenV)) & Chr(34)
          Case Else
            sRet = sRet & " GL=" & Chr(34) & ResL & Chr(34)
            sRet = sRet & " GV=" & Chr(34) & ResV & Chr(34)
        End Select
        ' PL/PV here are the local team's play-off win counts up to this round, not the penalty
        ' fields.
        sVictorias_PlayOff = Get_Atributos_NVISTORAS(CShort(rsTmp.Fields("CodFase").Value), CShort(rsTmp.Fields("Jornada").Value), CInt(rsTmp.Fields("idLoc").Value))
        sRet = sRet & sVictorias_PlayOff

      Case 2
        Select Case Datos_JOR.idTipoFas
          Case 6
            sRet = sRet & " GL=" & Chr(34) & ResL & Chr(34)
            sRet = sRet & " GV=" & Chr(34) & ResV & Chr(34)
            'PL => Puntos para el equipo local.
            sVictorias_PlayOff = Get_Atributos_NVISTORAS(CShort(rsTmp.Fields("CodFase").Value), CShort(rsTmp.Fields("Jornada").Value), CInt(rsTmp.Fields("idLoc").Value))
            sRet = sRet & sVictorias_PlayOff
          Case Else
            sRet = sRet & " GL=" & Chr(34) & ResL & Chr(34)
            sRet = sRet & " GV=" & Chr(34) & ResV & Chr(34)
            ' Outside play-offs PL/PV carry PenLoc/PenVis unchanged, as trimmed text.
            sRet = sRet & " PL=" & Chr(34) & PenL & Chr(34)  'Puntos Local
            sRet = sRet & " PV=" & Chr(34) & PenV & Chr(34)  'Puntos Visitante
        End Select

      Case Else
        sRet = sRet & " GL=" & Chr(34) & ResL & Chr(34)
        sRet = sRet & " GV=" & Chr(34) & ResV & Chr(34)
        sRet = sRet & " PL=" & Chr(34) & PenL & Chr(34)  'Puntos Local
        sRet = sRet & " PV=" & Chr(34) & PenV & Chr(34)  'Puntos Visitante
    End Select
    '
    Get_Atributos_Resultado = sRet
  End Function

  '
  Public Function Get_Atributos_FEC_PAR(ByVal iJor As Short, ByVal iFas As Short, ByVal sGru As String, ByVal sFec As String) As String
    ' Returns FEC with the earliest and latest date of the matches in this phase, round and group,
    ' and PAR with the number of those matches.
    Dim rsEst As ADODB.Recordset
    Dim iPOC As Short
    Dim sFEC_C, sFEC_M, sFEC_T As String
    Dim sRet As String
    '
    sFEC_M = "99999999" 'Minima
    ' Sentinels lie outside the range of real dates, so the first real date replaces each of them.
    ' Comparisons are on text, which orders correctly only for fixed-width year-month-day strings.
    sFEC_C = "00000000" 'Maxima
    iPOC = 0
    sFEC_T = ""
    Select Case Datos_Compe.idTipoCompe '25/08/2023
      Case 7
        ' Competition type 7 skips the query and reports the given date with a single match.
        sRet = " FEC=" & Chr(34) & Formatear_Fechas(sFec, "AMD", "D.M.A") & Chr(34) & " PAR=" & Chr(34) & "1" & Chr(34)
      Case Else
        sql = "SELECT * FROM Calendario "
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString()
        sql = sql & "   AND CodFase = " & iFas.ToString()
        sql = sql & "   AND Jornada = " & iJor.ToString()
        ' Backslashes and single quotes are doubled so the group stays inside the MySQL string
        ' literal.
        sql = sql & "   AND Grupo = '" & Replace(Replace(Trim(sGru), "\", "\\"), "'", "''") & "'"
        rsEst = New ADODB.Recordset
        rsEst.Open(sql, bdMySQL)
        Do While rsEst.EOF = False
          ' A row with a blank date is left out of the range but is still counted in PAR below.
          If Trim(rsEst.Fields("Fecha").Value) <> "" Then
            If rsEst.Fields("Fecha").Value < sFEC_M Then
              sFEC_M = rsEst.Fields("Fecha").Value
            End If
            If rsEst.Fields("Fecha").Value > sFEC_C Then
              sFEC_C = rsEst.Fields("Fecha").Value
            End If
          End If
          iPOC = iPOC + 1 'Partidos en Grupo.
          rsEst.MoveNext()
        Loop
        ' A sentinel that was never replaced means no row had a date, so the value becomes empty
        ' instead of the sentinel text.
        If sFEC_M = "99999999" Then
          sFEC_M = ""
        End If
        If sFEC_C = "00000000" Then
          sFEC_C = ""
        End If
        If sFEC_M <> "" Then
          sFEC_M = Formatear_Fechas(sFEC_M, "AMD", "D.M.A")
        End If
        If sFEC_C <> "" Then
          sFEC_C = Formatear_Fechas(sFEC_C, "AMD", "D.M.A")
        End If
        ' The two values differ only when at least two distinct dates exist, giving "min - max".
        ' With one date, or none, both are equal and a single value (or empty) is emitted.
        If sFEC_M <> sFEC_C Then
          sFEC_T = ""
          If Trim(sFEC_M) <> "" Then
            sFEC_T = sFEC_T & sFEC_M
          End If
          If Trim(sFEC_C) <> "" Then
            If Trim(sFEC_T) <> "" Then
              sFEC_T = sFEC_T & " - "
            End If
            sFEC_T = sFEC_T & sFEC_C
          End If
          '
          sRet = " FEC=" & Chr(34) & sFEC_T & Chr(34) & " PAR=" & Chr(34) & iPOC.ToString() & Chr(34)
        Else
          sRet = " FEC=" & Chr(34) & sFEC_M & Chr(34) & " PAR=" & Chr(34) & iPOC.ToString() & Chr(34)
        End If
        rsEst.Close()
        rsEst = Nothing
    End Select
    Get_Atributos_FEC_PAR = sRet
  End Function

  ''' <summary>
  ''' Counts finished matches (state 7) in phase iFas up to round iJor in which team iEqu played on
  ''' either side. PL counts iEqu's wins and PV counts everything else. A draw goes to PV when iEqu
  ''' is local and to PL when iEqu is visitor. Example: iEqu wins 3-1 at home, then loses 0-2 away,
  ''' giving PL="1" PV="1".
  ''' </summary>
  Public Function Get_Atributos_NVISTORAS(ByVal iFas As Short, ByVal iJor As Short, ByVal iEqu As Integer) As String
    Dim ResL, ResV, PenL, PenV As Short
    Dim sql As String
    Dim rsTmp As Recordset
    '
    Dim iPOC_L, iPOC_V As Short
    '
    sql = "SELECT * FROM Calendario "
    sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString()
    sql = sql & "   AND CodFase = " & iFas.ToString()
    sql = sql & "   AND Jornada <= " & iJor.ToString()
    sql = sql & "   AND (idLoc = " & iEqu.ToString() & " OR idVis = " & iEqu.ToString() & ")"
    rsTmp = New ADODB.Recordset
    rsTmp.Open(sql, bdMySQL)
    iPOC_L = 0
    iPOC_V = 0
    Do While rsTmp.EOF = False
      ' Only state 7 counts. State 8 rows, which Get_Atributos_Resultado treats as having a
      ' result, add nothing here.
      If rsTmp.Fields("idEstado").Value = 7 Then
        PenL = CShort(rsTmp.Fields("PenLoc").Value)
        PenV = CShort(rsTmp.Fields("PenVis").Value)
        ResL = CShort(rsTmp.Fields("ResLoc").Value)
        ResV = CShort(rsTmp.Fields("ResVis").Value)
        Select Case Datos_Compe.idDeporte
          ' Penalties decide the winner for these sports, e.g. 1+0 against 1+1 is a visitor win.
          Case 2, 102
            ResL = ResL + PenL
            ResV = ResV + PenV
        End Select
        If rsTmp.Fields("idLoc").Value = iEqu Then
          If ResL > ResV Then
            iPOC_L = iPOC_L + 1  'El equipo Local es el buscado.
          Else
            iPOC_V = iPOC_V + 1  'El equipo Visitante es el buscado.
          End If
        End If
        If rsTmp.Fields("idVis").Value = iEqu Then
          If ResL > ResV Then
            iPOC_V = iPOC_V + 1  'El equipo Visitante es el buscado.
          Else
            iPOC_L = iPOC_L + 1  'El equipo Local es el buscado.
          End If
        End If
      End If
      rsTmp.MoveNext()
    Loop
    rsTmp.Close()
    rsTmp = Nothing

    Get_Atributos_NVISTORAS = " PL=" & Chr(34) & iPOC_L.ToString() & Chr(34) & " PV=" & Chr(34) & iPOC_V.ToString() & Chr(34)
  End Function
  ''' <summary>
  ''' Rebuilds the shared Datos_Arbitros with four slots (indices 0 to 3) and fills them in idOrden
  ''' order. Slots with no matching row keep id 0 and an empty name.
  ''' </summary>
  Public Sub Get_Arbitros_Partido(idCal As Integer)
    Datos_Arbitros = New tArbitros(3) {}
    Dim iINV As Short 'Indice para controlar en que posicion del vector se guarda la informacion.
    Dim rsARB As Recordset
    '
    For iINV = 0 To 3
      Datos_Arbitros(iINV).idArbitro = 0
      Datos_Arbitros(iINV).nbArbitro = ""
    Next
    '
    sql = "SELECT CAL.idArbitro as idArbitro"   'Arbitro principal/Auxiliar
    ' The LEFT JOIN keeps referees with no Arbitros row, and IFNULL then gives them an empty name.
    sql = sql & ", IFNULL(ARB.nbArbitro,'') as nbArbitro"
    sql = sql & "  FROM CalendarioArbitros CAL"
    sql = sql & " LEFT OUTER JOIN Arbitros  ARB ON CAL.idArbitro = ARB.idArbitro"
    sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString()
    sql = sql & "   AND idCal   = " & idCal.ToString()
    sql = sql & " ORDER BY idOrden"
    rsARB = New ADODB.Recordset
    rsARB.Open(sql, bdMySQL)
    ' Starts at -1 so the first increment stores the first row in slot 0.
    iINV = -1
    Do While rsARB.EOF = False
      iINV = iINV + 1
      Datos_Arbitros(iINV).idArbitro = rsARB.Fields("idArbitro").Value
      Datos_Arbitros(iINV).nbArbitro = rsARB.Fields("nbArbitro").Value
      rsARB.MoveNext()
    Loop
    rsARB.Close()
    rsARB = Nothing
  End Sub

  ''' <summary>
  ''' Returns CTVS with the TV id list for idTV, or "0" when idTV is 0 or no class-1, category-1 row
  ''' exists.
  ''' </summary>
  Public Function Get_Atributos_CTVS(ByVal idTV As Integer) As String '14/10/2023
    Dim rsTV As ADODB.Recordset
    Dim sIDS As String
    Dim sRet As String
    '
    sIDS = ""
    If idTV = 0 Then
      sRet = " CTVS=" & Chr(34) & "0" & Chr(34)
    Else
      Dim sql As String = "SELECT * FROM Televisiones"
      sql = sql & " WHERE idClase     = 1"
      sql = sql & "   AND idCategoria = 1"
      sql = sql & "   AND idTv        = " & idTV.ToString()
      rsTV = New ADODB.Recordset
      rsTV.Open(sql, bdMySQL)
      If rsTV.EOF = False Then
        ' Drops the first and last characters of the stored list, e.g. ";3;5;" becomes "3;5".
        ' Math.Max stops the length going negative for values under two characters.
        sIDS = Mid(Trim(rsTV.Fields("idsTelevisiones").Value), 2, Math.Max(Len(rsTV.Fields("idsTelevisiones").Value) - 2, 0))
      Else
        sIDS = "0"
      End If
      rsTV.Close()
      rsTV = Nothing
      sRet = " CTVS=" & Chr(34) & sIDS & Chr(34)
    End If
    Get_Atributos_CTVS = sRet
  End Function


  ''' <summary>
  ''' Emits PAISL/PAISV. For the paired-sport group with a non-zero team id, the first country is
  ''' padded to three characters before the second, e.g. "ES" and "FRA" become "ES FRA".
  ''' </summary>
  Public Function Get_Atributos_PAISL_PAISV(ByVal rsTmp As ADODB.Recordset) As String
    Dim sPais, sPais2, sRet As String
    sPais = ""
    sPais2 = ""
    sRet = ""
    '

    Select Case Datos_Compe.idDeporte
      Case 12, 112, 212, 19, 119, 219, 72, 172, 272
        ' A team id of 0 means one country, and a null field gives an empty attribute.
        If rsTmp.Fields("idEquipoLoc").Value = 0 Then
          If IsDBNull(rsTmp.Fields("PaisLoc").Value) = False Then
            sRet = sRet & " PAISL=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisLoc").Value)) & Chr(34)
          Else
            sRet = sRet & " PAISL=" & Chr(34) & "" & Chr(34)
          End If
        Else
          sPais = ANSI_To_UTF8(Trim(rsTmp.Fields("PaisLoc").Value))
          sPais2 = ANSI_To_UTF8(Trim(rsTmp.Fields("PaisLoc2").Value))

          sRet = sRet & " PAISL=" & Chr(34) & sPais & Space(3 - Len(sPais)) & sPais2 & Chr(34)

        End If
        '
        If rsTmp.Fields("idEquipoVis").Value = 0 Then
          If IsDBNull(rsTmp.Fields("PaisVis").Value) = False Then
            sRet = sRet & " PAISV=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisVis").Value)) & Chr(34)
          Else
            sRet = sRet & " PAISV=" & Chr(34) & "" & Chr(34)
          End If
        Else
          sPais = ANSI_To_UTF8(Trim(rsTmp.Fields("PaisVis").Value))
          sPais2 = ANSI_To_UTF8(Trim(rsTmp.Fields("PaisVis2").Value))
          sRet = sRet & " PAISV=" & Chr(34) & sPais & Space(3 - Len(sPais)) & sPais2 & Chr(34)
        End If
      Case Else
        ' Outside that sport group a single country per side is used, and null becomes an empty
        ' value.
        If IsDBNull(rsTmp.Fields("PaisLoc").Value) = False Then ' 25/04/2024 => OJO puede que no quede espacio FISICO
          sRet = sRet & " PAISL=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisLoc").Value)) & Chr(34)
        Else
          sRet = sRet & " PAISL=" & Chr(34) & "" & Chr(34)
        End If
        '
        If IsDBNull(rsTmp.Fields("PaisVis").Value) = False Then
          sRet = sRet & " PAISV=" & Chr(34) & ANSI_To_UTF8(Trim(rsTmp.Fields("PaisVis").Value)) & Chr(34)
        Else
          sRet = sRet & " PAISV=" & Chr(34) & "" & Chr(34)
        End If
    End Select
    Get_Atributos_PAISL_PAISV = sRet
  End Function

  ''' <summary>
  ''' Emits CON3/CON4 as joined COI codes. For pairs the second codes are appended with no
  ''' separator. Both second codes depend on idEquipoLoc alone.
  ''' </summary>
  Public Function Get_Atributos_CON3_CON4(ByVal rsTmp As ADODB.Recordset) As String
    Dim PaisLOC, PaisLOC2, PaisVIS, PaisVIS2 As String

    PaisLOC = ""
    PaisVIS = ""
    PaisLOC2 = ""
    PaisVIS2 = ""
    '
    Select Case Datos_Compe.idDeporte
      Case 12, 112, 212, 19, 119, 219, 72, 172, 272
        PaisLOC = Get_Pais_COI(rsTmp.Fields("PaisLoc").Value)
        PaisVIS = Get_Pais_COI(rsTmp.Fields("PaisVis").Value)
        If rsTmp.Fields("idEquipoLoc").Value <> 0 Then
          PaisLOC2 = Get_Pais_COI(rsTmp.Fields("PaisLoc2").Value)
          PaisVIS2 = Get_Pais_COI(rsTmp.Fields("PaisVis2").Value)
        End If
      ' These sports fill only the local code, so CON4 is empty.
      Case 11, 10, 111
        PaisLOC = Get_Pais_COI(rsTmp.Fields("PaisLoc").Value)
      Case Else
        ' Uses the globals str_Datos_Equipo_Loc and str_Datos_Equipo_Vis, which must be loaded for
        ' the current match.
        PaisLOC = str_Datos_Equipo_Loc.PaisCOI
        PaisVIS = str_Datos_Equipo_Vis.PaisCOI
    End Select
    Get_Atributos_CON3_CON4 = " CON3=" & Chr(34) & ANSI_To_UTF8(PaisLOC & PaisLOC2) & Chr(34) & " CON4=" & Chr(34) & ANSI_To_UTF8(PaisVIS & PaisVIS2) & Chr(34)
  End Function

  ''' <summary>
  ''' Emits CONP as "l-v" pairs from ResL1/ResV1 onward, joined by ";". It stops at the first null,
  ''' blank or 0-0 pair, checking at most nine pairs.
  ''' </summary>
  Public Function Get_Atributos_CONP(ByVal rsTmp As ADODB.Recordset) As String
    Dim sRet As String
    Dim iINV As Short
    sRet = ""
    '
    Select Case Datos_Compe.idDeporte
      Case 12, 112, 212, 19, 119, 219, 72, 172, 272, 105, 5, 118, 18
        ' These sports report an empty CONP whatever the row holds.
        Get_Atributos_CONP = " CONP=" & Chr(34) & "" & Chr(34)
      Case Else
        For iINV = 1 To 9
          If IsDBNull(rsTmp.Fields("RESL" & Trim(iINV)).Value) Then Exit For
          If IsDBNull(rsTmp.Fields("RESV" & Trim(iINV)).Value) Then Exit For
          If Trim(rsTmp.Fields("RESL" & Trim(iINV)).Value) = "" Or Trim(rsTmp.Fields("RESV" & Trim(iINV)).Value) = "" Then Exit For
          ' Example: 6-4, 3-6, 0-0 gives CONP="6-4;3-6", and later pairs are ignored.
          If rsTmp.Fields("RESL" & Trim(iINV)).Value = "0" And rsTmp.Fields("RESV" & Trim(iINV)).Value = 0 Then Exit For
          If Trim(sRet) <> "" Then sRet = sRet & ";"
          sRet = sRet & Trim(rsTmp.Fields("ResL" & iINV.ToString()).Value)
          sRet = sRet & "-"
          sRet = sRet & Trim(rsTmp.Fields("ResV" & iINV.ToString()).Value)
        Next
        Get_Atributos_CONP = " CONP=" & Chr(34) & sRet & Chr(34)
    End Select
    '
  End Function

  ''' <summary>
  ''' Emits CON2/CODG for the qualified side named by Clf ("L" or "V"). For pairs (idEquipoLoc
  ''' non-zero) the second name is appended after " # " and the pair's team id replaces the single
  ''' id.
  ''' </summary>
  Public Function Get_Atributos_CON2_CONG(ByVal rsTmp As ADODB.Recordset) As String
    Dim sCon2, sCodG, sClf As String
    sCon2 = ""
    sCodG = ""
    '
    sClf = Trim(rsTmp.Fields("Clf").Value)
    '
    If sClf = "L" Then 'Si esta informado el Clasificado como Local para partidos de eliminatoria.
      sCon2 = Trim(rsTmp.Fields("nbLoc").Value)
      sCodG = Trim(rsTmp.Fields("idLoc").Value)
      If rsTmp.Fields("idEquipoLoc").Value <> 0 Then
        sCon2 = sCon2 & " # " & Trim(rsTmp.Fields("nbLoc2").Value)
        sCodG = Trim(rsTmp.Fields("idEquipoLoc").Value)
      End If
    ElseIf sClf = "V" Then 'Si esta informado el Clasificado como Visitante para partidos de eliminatoria.
      sCon2 = Trim(rsTmp.Fields("nbVis").Value)
      sCodG = Trim(rsTmp.Fields("idVis").Value)
      ' The visitor branch also tests idEquipoLoc to decide whether the match is a pairs match.
      If rsTmp.Fields("idEquipoLoc").Value <> 0 Then
        sCon2 = sCon2 & " # " & Trim(rsTmp.Fields("nbVis2").Value)
        sCodG = Trim(rsTmp.Fields("idEquipoVis").Value)
      End If
    Else
      ' Any other Clf text is passed through as CON2, with an empty CODG.
      sCon2 = Trim(rsTmp.Fields("Clf").Value)
      sCodG = ""
    End If
    Get_Atributos_CON2_CONG = " CON2=" & Chr(34) & ANSI_To_UTF8(sCon2) & Chr(34) & " CODG=" & Chr(34) & Trim(sCodG) & Chr(34)
  End Function

  Public Function Get_Atributos_CON1(ByVal rsTmp As ADODB.Recordset, ByVal sTipoXml As String) As String
    ' Returns an empty CON1 unless a branch below replaces it. An early Exit Function keeps that
    ' empty value.
    Dim iABA As Short
    Dim sCon1 As String
    '
    Get_Atributos_CON1 = " CON1=" & Chr(34) & "" & Chr(34)
    '
    Select Case Datos_Compe.idTipoCompe
      Case 6  '25/08/2023
        Select Case Datos_Compe.idCompeUnico
          Case 6219
            '19/09/2023 => Se comprueba que esta en segunda fase
            If rsTmp.Fields("CodFase").Value <> 1 Then
              sCon1 = Ver_Conferencia(rsTmp.Fields("idLoc").Value)
              Get_Atributos_CON1 = " CON1=" & Chr(34) & sCon1 & Chr(34)
            End If
        End Select
      Case 2, 11
        Select Case Datos_Compe.idDeporte
          Case 12, 112, 212, 19, 119, 219, 72, 172, 272, 105, 5, 118, 18
            Select Case sTipoXml
              Case "CNC", "CNF", "CDV"
                ' For CNC/CNF/CDV output, unfinished matches (not state 7 or 8) keep CON1 empty.
                If rsTmp.Fields("idEstado").Value <> 7 And rsTmp.Fields("idEstado").Value <> 8 Then
                  Exit Function
                End If
            End Select
            Dim sPL As String
            Dim sPV As String
            sCon1 = ""
            If IsDBNull(rsTmp.Fields("Abandono").Value) Then
              iABA = 0
            Else
              iABA = rsTmp.Fields("Abandono").Value
            End If
            Dim iP As Short
            Dim iUP As Short
            'Se busca cual es el ultimo par partidas/sets que se ha jugado.
            iUP = -1
            ' Scans from pair 5 down for the last pair that is not 0-0. iUP stays -1 when every
            ' pair is 0-0, so no pairs are listed.
            For iP = 5 To 1 Step -1
              If rsTmp.Fields("ResL" & iP.ToString()).Value = 0 And rsTmp.Fields("ResV" & iP.ToString()).Value = 0 Then
              Else
                iUP = iP
                Exit For
              End If
            Next
            '
            For iP = 1 To iUP
              sPL = rsTmp.Fields("ResL" & iP.ToString()).Value.ToString()   'Partidas Local
              sPV = rsTmp.Fields("ResV" & iP.ToString()).Value.ToString()   'Partidas Visitante
              ' When the fifth pair was played and Abandono is set, the side opposite Clf shows
              ' "ab" in that pair.
              If iP = 5 And iABA <> 0 Then
                Select Case rsTmp.Fields("Clf").Value
                  Case "L"
                    sPV = "ab"
                  Case "V"
                    sPL = "ab"
                End Select
              End If
              If sCon1 <> "" Then sCon1 = sCon1 & ";"
              sCon1 = sCon1 & sPL & "-" & sPV
            Next
            ' With fewer than five pairs and an abandon, a marker pair is appended, e.g. 11-7,
            ' 9-11 with Clf "L" gives "11-7;9-11;-ab". If no pairs were played the result is just
            ' "-ab".
            If iUP < 5 And iABA <> 0 Then
              If sCon1 <> "" Then sCon1 = sCon1 & ";"
              Select Case rsTmp.Fields("Clf").Value
                Case "L"
                  sCon1 = sCon1 & "-ab"
                Case "V"
                  sCon1 = sCon1 & "ab-"
              End Select
            End If
            Get_Atributos_CON1 = " CON1=" & Chr(34) & sCon1 & Chr(34)
        End Select

    End Select
  End Function

  '
End Module
