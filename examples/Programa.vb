' The caller's part: opens the MySQL connection named by NORSATRA_MYSQL and asks the DLL for one
' feed. Arguments: TIPO PARAM UNIDAD_SERVIDOR UNIDAD_ALMACEN DIR_ALMACEN UNIDAD_ONLINE DIR_ONLINE
' Example: Ejemplo.exe TTV "COM=7" /srv /datos \Almacen\ /datos \OnLine\
Module Programa

    Function Main(ByVal args() As String) As Integer
        If args.Length < 7 Then
            Console.WriteLine("Uso: Ejemplo TIPO PARAM UNIDAD_SERVIDOR UNIDAD_ALMACEN DIR_ALMACEN UNIDAD_ONLINE DIR_ONLINE")
            Return 1
        End If

        Console.OutputEncoding = New System.Text.UTF8Encoding(False)
        Dim bd As New ADODB.Connection
        bd.Open(Environment.GetEnvironmentVariable("NORSATRA_MYSQL"))

        Dim sMensaje As String = ""
        Dim rdo As Short = New NORSATRA.Generar().Generar_Xml(bd, args(0), args(2), args(3), args(4), args(5), args(6), args(1), sMensaje)
        bd.Close()

        Console.WriteLine(rdo & " " & sMensaje)
        Return If(rdo = 0, 0, 2)
    End Function

End Module
