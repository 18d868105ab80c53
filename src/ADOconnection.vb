''' <summary>
''' Builds a connection string with Sacar_String_Conexion from drive, folder, database name and
''' type, opens a new ADO connection with it and returns it.
''' </summary>
Public Class ADOconnection

    Private bdTmp As ADODB.Connection

    Public Function OpenDatabase(ByVal sUnidadDisco As String, ByVal sDirectorioBD As String, ByVal sNombreBD As String, ByVal iTipoConexion As Short) As ADODB.Connection

        bdTmp = New ADODB.Connection

        Dim sConexion As String = Sacar_String_Conexion(sUnidadDisco, sDirectorioBD, sNombreBD, iTipoConexion)
        bdTmp.Open(sConexion)

        Return bdTmp
    End Function

End Class
