' Stand-in for ADOX for this project: lists and creates tables on an ADODB.Connection of this stand-in, handing the work on to MySqlConnector / Mono.Data.Sqlite.

Namespace ADOX

    Public Enum DataTypeEnum
        adInteger = 3
        adVarWChar = 202
    End Enum

    Public Class Catalog
        Public Property ActiveConnection As ADODB.Connection

        ' Read afresh from the database on each call.
        Public ReadOnly Property Tables As Tables
            Get
                ' On SQLite the internal sqlite_ tables are left out, whereas ADOX's Tables also
                ' lists system tables, marked by their Type.
                Dim sql = If(ActiveConnection.IsSqlite,
                    "SELECT name FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite\_%' ESCAPE '\'",
                    "SELECT table_name FROM information_schema.tables WHERE table_schema = DATABASE()")
                Dim result As New Tables(Me)
                Using cmd = ActiveConnection.Db.CreateCommand()
                    cmd.CommandText = sql
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            result.Add(New Table With {.Name = r.GetString(0)})
                        End While
                    End Using
                End Using
                Return result
            End Get
        End Property
    End Class

    Public Class Tables
        Inherits List(Of Table)
        Private ReadOnly cat As Catalog

        Friend Sub New(ByVal cat As Catalog)
            Me.cat = cat
        End Sub

        ' CREATE TABLE with the table's columns and no key (SQLite's rowid serves Recordset.Update).
        Public Sub Append(ByVal t As Table)
            Dim conn = cat.ActiveConnection
            Dim cols = t.Columns.Select(Function(c) conn.Quote(c.Name) & " " &
                If(c.Type = DataTypeEnum.adInteger, "INTEGER", "VARCHAR(" & If(c.DefinedSize > 0, c.DefinedSize, 255) & ")"))
            conn.Execute("CREATE TABLE " & conn.Quote(t.Name) & " (" & String.Join(", ", cols) & ")")
            Add(t)
        End Sub
    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property Columns As New Columns
    End Class

    Public Class Columns
        Inherits List(Of Column)
        Public Sub Append(ByVal c As Column)
            Add(c)
        End Sub
    End Class

    Public Class Column
        Public Property Name As String
        Public Property [Type] As DataTypeEnum = DataTypeEnum.adVarWChar
        Public Property DefinedSize As Integer
        Public Property ParentCatalog As Catalog
    End Class

End Namespace
