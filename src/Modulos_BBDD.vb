Module Modulos_BBDD

    ''' <summary>
    ''' Connection string for ADOconnection.OpenDatabase. Type 5 is the Access file
    ''' sUnidad &amp; sDirectorio &amp; sNombre &amp; ".mdb" through Jet.
    ''' </summary>
    Public Function Sacar_String_Conexion(ByVal sUnidad As String, ByVal sDirectorio As String, ByVal sNombre As String, ByVal iTipo As Short) As String
        Sacar_String_Conexion = ""
        Select Case iTipo
            Case 5 : Sacar_String_Conexion = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sUnidad & sDirectorio & sNombre & ".mdb"
        End Select
    End Function

    ''' <summary>
    ''' Creates sTabla through ADOX on bdTmp unless a table of that name exists. Returns False when
    ''' the table already existed or could not be created, and True otherwise.
    ''' </summary>
    Public Function Crear_Tabla_Zamora_Access(ByVal bdTmp As ADODB.Connection, ByVal sTabla As String) As Boolean
        Dim cat As ADOX.Catalog = Nothing
        Dim t As ADOX.Table
        Dim C As ADOX.Column
        Dim bTablaExiste As Boolean = False
        Dim I As Short
        Dim bReturn As Boolean = False

        ' If the catalog cannot be read, the error is dropped and the table is treated as missing,
        ' so creation is still attempted.
        Try
            cat = New ADOX.Catalog
            cat.ActiveConnection = bdTmp

            'Comprobamos si la tabla existe
            For Each t In cat.Tables
                ' Names are compared in upper case, so a table differing only in letter case
                ' counts as existing.
                If UCase(t.Name) = UCase(sTabla) Then
                    bTablaExiste = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        ' An existing table is left as it is; its columns are not compared with the ones defined
        ' below.
        If bTablaExiste Then
        Else
            Try
                t = New ADOX.Table
                t.Name = sTabla

                C = New ADOX.Column
                C.Name = "Coeficiente"
                C.Type = ADOX.DataTypeEnum.adInteger
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                C = New ADOX.Column
                C.Name = "NPartidos60Min"
                C.Type = ADOX.DataTypeEnum.adInteger
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                C = New ADOX.Column
                C.Name = "CodigoEquipo"
                C.Type = ADOX.DataTypeEnum.adInteger
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                C = New ADOX.Column
                C.Name = "NombreEquipo"
                C.Type = ADOX.DataTypeEnum.adVarWChar
                ' 255 characters is the largest size an Access text column allows.
                C.DefinedSize = 255
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                C = New ADOX.Column
                C.Name = "NidJugador"
                C.Type = ADOX.DataTypeEnum.adInteger
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                C = New ADOX.Column
                C.Name = "NombreJugador"
                C.Type = ADOX.DataTypeEnum.adVarWChar
                C.DefinedSize = 255
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                C = New ADOX.Column
                C.Name = "NMinutosJugados"
                C.Type = ADOX.DataTypeEnum.adInteger
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                C = New ADOX.Column
                C.Name = "NPartidosJugados"
                C.Type = ADOX.DataTypeEnum.adInteger
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                C = New ADOX.Column
                C.Name = "NGolesEncajados"
                C.Type = ADOX.DataTypeEnum.adInteger
                C.ParentCatalog = cat
                t.Columns.Append(C)
                C = Nothing

                'Ahora vamos a crear los 30 campos Campox
                For I = 1 To 30
                    C = New ADOX.Column
                    ' The names run from Campo1 to Campo30; for example, I = 7 gives "Campo7".
                    C.Name = "Campo" & Trim(CStr(I))
                    C.Type = ADOX.DataTypeEnum.adInteger
                    C.ParentCatalog = cat
                    t.Columns.Append(C)
                    C = Nothing
                Next I

                'Anyadimos esta tabla a la BBDD
                ' have to add the table to the DB
                cat.Tables.Append(t)

                t = Nothing
                cat = Nothing
            Catch ex As Exception
                ' The table was not created, so the caller is told so.
                Return False
            End Try
            bReturn = True
        End If
        Crear_Tabla_Zamora_Access = bReturn
    End Function

End Module
