' The tests share the DLL's global state, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A MariaDB database of the tests' own, NORSATRA_TEST_DB (norsatra_test), made anew from
''' db/mysql.sql. The server comes from NORSATRA_TEST_MYSQL, by default the local one.
''' </summary>
Public Class BaseDatos
    Implements IDisposable

    Public ReadOnly Conexion As New ADODB.Connection

    Public Sub New()
        Dim sServidor As String = If(Environment.GetEnvironmentVariable("NORSATRA_TEST_MYSQL"), "Server=localhost;User ID=norsatra;Password=norsatra")
        Dim sBase As String = If(Environment.GetEnvironmentVariable("NORSATRA_TEST_DB"), "norsatra_test")
        Dim bd As New ADODB.Connection
        bd.Open(sServidor)
        bd.Execute("DROP DATABASE IF EXISTS " & sBase)
        bd.Execute("CREATE DATABASE " & sBase)
        bd.Close()
        Conexion.Open(sServidor & ";Database=" & sBase)
        Conexion.Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mysql.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conexion.Close()
    End Sub
End Class

''' <summary>
''' Calls Generar_Xml as a caller does, with the server, storage and on-line folders under a new
''' temporary folder.
''' </summary>
Public Class Salida
    Public ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "norsatra_" & Guid.NewGuid().ToString("N"))
    Public Mensaje As String = ""

    Public Function Generar(ByVal bd As ADODB.Connection, ByVal sTipo As String, ByVal sParam As String, Optional ByVal sAlmacen As String = "\Almacen\") As Short
        Return New NORSATRA.Generar().Generar_Xml(bd, sTipo, Raiz, Raiz, sAlmacen, Raiz, "\OnLine\", sParam, Mensaje)
    End Function

    Public Function Almacen(ByVal iCom As Integer, ByVal sFichero As String) As String
        Return Path.Combine(Raiz, "Almacen", iCom.ToString("00000"), sFichero)
    End Function

    Public Function OnLine(ByVal sFichero As String) As String
        Return Path.Combine(Raiz, "OnLine", sFichero)
    End Function

    ' Makes the Access file Raiz\sFichero (an SQLite file standing in for it) from
    ' db/access/sEsquema.sql and the given rows.
    Public Sub Access(ByVal sFichero As String, ByVal sEsquema As String, ByVal ParamArray sFilas() As String)
        sFichero = Path.Combine(Raiz, sFichero)
        Directory.CreateDirectory(Path.GetDirectoryName(sFichero))
        Using sqlite As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sFichero)
            sqlite.Open()
            Using cmd = sqlite.CreateCommand()
                cmd.CommandText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "access", sEsquema & ".sql")) & ";" & String.Join(";", sFilas)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
