' Stand-in for ADO (ADODB) for this project: only the members the project calls, handing the work on to MySqlConnector (MySQL) and Mono.Data.Sqlite (the Access .mdb files, kept as SQLite files).
Imports System.Text.RegularExpressions

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum DataTypeEnum
        adInteger = 3
        adVarChar = 200
        adVarWChar = 202
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    ' Jet's IsNull(x) for SQL run on the SQLite files: True (-1, as in Jet) when x is NULL, else 0. ISNULL is an
    ' SQLite keyword (x ISNULL), so Connection.Jet renames the calls to JETISNULL(x).
    <SqliteFunction(Name:="JETISNULL", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetIsNull
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return If(args(0) Is Nothing OrElse TypeOf args(0) Is DBNull, -1, 0)
        End Function
    End Class

    Public Class Connection
        Private Shared registered As Boolean

        ' The open MySqlConnection or SqliteConnection.
        Public Property Db As DbConnection

        Public ReadOnly Property IsSqlite As Boolean
            Get
                Return TypeOf Db Is SqliteConnection
            End Get
        End Property

        ' A Jet/ACE string opens its Data Source as an SQLite file, which must exist; anything else is a MySqlConnector string.
        Public Sub Open(ByVal ConnectionString As String)
            If Regex.IsMatch(ConnectionString, "Microsoft\.(Jet|ACE)\.OLEDB", RegexOptions.IgnoreCase) Then
                Dim b As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
                Dim file = CStr(b("Data Source"))
                If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("Could not find file '" & file & "'.", file)
                SyncLock GetType(JetIsNull)
                    If Not registered Then SqliteFunction.RegisterFunction(GetType(JetIsNull)) : registered = True
                End SyncLock
                Db = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file}.ToString())
            Else
                ' ADO over ODBC gives tinyint(1) as a number, not a Boolean.
                Dim b As New MySqlConnectionStringBuilder(ConnectionString)
                If Not Regex.IsMatch(ConnectionString, "treat\s*tiny\s*as\s*boolean", RegexOptions.IgnoreCase) Then b.TreatTinyAsBoolean = False
                Db = New MySqlConnection(b.ConnectionString)
            End If
            Db.Open()
        End Sub

        ''' <summary>
        ''' Returns nothing, whereas ADO's Connection.Execute returns a Recordset, so rows from a
        ''' SELECT sent here are lost.
        ''' </summary>
        Public Sub Execute(ByVal CommandText As String)
            Using cmd = Db.CreateCommand()
                cmd.CommandText = Jet(CommandText)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
        End Sub

        Friend Function Jet(ByVal sql As String) As String
            If Not IsSqlite Then Return sql
            ' Jet's DELETE * FROM is SQLite's DELETE FROM.
            sql = Regex.Replace(sql, "^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "\bISNULL\s*\(", "JETISNULL(", RegexOptions.IgnoreCase)
        End Function

        Friend Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using cmd = Db.CreateCommand()
                cmd.CommandText = sql
                For i = 0 To values.Length - 1
                    Dim p = cmd.CreateParameter()
                    p.ParameterName = "@p" & i : p.Value = values(i) : cmd.Parameters.Add(p)
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Friend Function Quote(ByVal name As String) As String
            Return If(IsSqlite, "[" & name & "]", "`" & name & "`")
        End Function

        Friend Function NewAdapter(ByVal cmd As DbCommand) As DbDataAdapter
            If IsSqlite Then Return New SqliteDataAdapter(DirectCast(cmd, SqliteCommand))
            Return New MySqlDataAdapter(DirectCast(cmd, MySqlCommand))
        End Function

        Friend Function NewBuilder(ByVal adapter As DbDataAdapter) As DbCommandBuilder
            If IsSqlite Then Return New SqliteCommandBuilder(DirectCast(adapter, SqliteDataAdapter))
            Return New MySqlCommandBuilder(DirectCast(adapter, MySqlDataAdapter))
        End Function
    End Class

    Public Class Field
        Private ReadOnly rs As Recordset
        Private ReadOnly col As DataColumn

        Friend Sub New(ByVal rs As Recordset, ByVal col As DataColumn)
            Me.rs = rs : Me.col = col
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return col.ColumnName
            End Get
        End Property

        ' NULL reads as DBNull.Value; Nothing is stored as NULL.
        Public Property Value As Object
            Get
                Return rs.Row(col)
            End Get
            Set(ByVal v As Object)
                rs.Row(col) = If(v, DBNull.Value)
            End Set
        End Property

        ' Lets rs!x stand for its value where a String is wanted: Trim(rs!x), s = rs!x.
        Public Shared Widening Operator CType(ByVal f As Field) As String
            Return CStr(f.Value)
        End Operator
    End Class

    Public Class Fields
        Implements IEnumerable(Of Field)
        Private ReadOnly list As New List(Of Field)

        Friend Sub New(ByVal rs As Recordset, ByVal table As DataTable)
            For Each c As DataColumn In table.Columns
                If c.ColumnName <> Recordset.RowId Then list.Add(New Field(rs, c))
            Next
        End Sub

        ' By name (case-insensitive) or by 0-based ordinal.
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    Dim f = list.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If f Is Nothing Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
                    Return f
                End If
                Return list(CInt(Index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Field) Implements IEnumerable(Of Field).GetEnumerator
            Return list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    ' All rows are read into a DataTable at Open; Update writes added and changed rows back through a command builder.
    Public Class Recordset
        ' Hidden column holding SQLite's rowid, the key for Update on a table without a primary key.
        Friend Const RowId As String = "__rowid"
        Private conn As Connection
        Private adapter As DbDataAdapter
        Private builder As DbCommandBuilder
        Private table As DataTable
        Private pos As Integer
        Private flds As Fields

        ''' <summary>
        ''' CursorType and Options are ignored and all rows are fetched at once. LockType only
        ''' decides whether SQLite's rowid is added, so AddNew and Update also work on a read-only
        ''' recordset, which ADO refuses.
        ''' </summary>
        Public Sub Open(ByVal Source As Object, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
            Dim cmd As DbCommand
            If TypeOf Source Is Command Then
                conn = DirectCast(Source, Command).ActiveConnection
                cmd = DirectCast(Source, Command).Build()
            Else
                conn = DirectCast(ActiveConnection, Connection)
                Dim sql = CStr(Source)
                If conn.IsSqlite AndAlso LockType > LockTypeEnum.adLockReadOnly Then
                    Dim m = Regex.Match(sql, "^\s*SELECT\s+\*\s+FROM\s+\[?(\w+)\]?\s*(WHERE\b|ORDER\b|;|$)", RegexOptions.IgnoreCase)
                    If m.Success AndAlso CLng(conn.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE AND NOT EXISTS (SELECT 1 FROM pragma_table_info(@p0) WHERE pk > 0)", m.Groups(1).Value)) > 0 Then
                        sql = Regex.Replace(sql, "^\s*SELECT\s", "SELECT rowid AS " & RowId & ", ", RegexOptions.IgnoreCase)
                    End If
                End If
                cmd = conn.Db.CreateCommand()
                cmd.CommandText = conn.Jet(sql)
            End If
            adapter = conn.NewAdapter(cmd)
            builder = Nothing
            table = New DataTable()
            adapter.Fill(table)
            pos = 0
            flds = New Fields(Me, table)
        End Sub

        Friend ReadOnly Property Row As DataRow
            Get
                If table Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
                If BOF OrElse EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
                Return table.Rows(pos)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return table Is Nothing OrElse pos >= table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return table Is Nothing OrElse pos < 0 OrElse table.Rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return flds
            End Get
        End Property

        ' rs!name
        Default Public ReadOnly Property Item(ByVal Name As String) As Field
            Get
                Return flds(Name)
            End Get
        End Property

        ' rs(0): the field by its 0-based ordinal
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Field
            Get
                Return flds(Index)
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            pos += 1
        End Sub

        Public Sub MoveFirst()
            pos = 0
        End Sub

        ''' <summary>
        ''' The row is saved only by Update; moving to another record does not save it, unlike ADO,
        ''' which calls Update itself when the cursor leaves a record being added or edited.
        ''' </summary>
        Public Sub AddNew()
            table.Rows.Add(table.NewRow())
            pos = table.Rows.Count - 1
        End Sub

        ''' <summary>
        ''' Sends every added or changed row of the table at once, where ADO's Update saves the
        ''' current record.
        ''' </summary>
        Public Sub Update()
            If table.GetChanges() Is Nothing Then Return
            If builder Is Nothing Then builder = conn.NewBuilder(adapter)
            adapter.Update(table)
            table.AcceptChanges()
        End Sub

        ''' <summary>
        ''' Unsaved changes are dropped without an error, whereas ADO's Close raises one while an
        ''' edit is pending in immediate update mode; closing twice is also allowed here.
        ''' </summary>
        Public Sub Close()
            If builder IsNot Nothing Then builder.Dispose()
            If adapter IsNot Nothing Then adapter.Dispose()
            table = Nothing : adapter = Nothing : builder = Nothing : flds = Nothing
        End Sub
    End Class

    Public Class Parameter
        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property Direction As ParameterDirectionEnum
        Public Property Size As Integer
        Public Property Value As Object
    End Class

    Public Class Parameters
        Inherits List(Of Parameter)
        Public Sub Append(ByVal p As Parameter)
            Add(p)
        End Sub
    End Class

    ' The ? placeholders (outside quotes) are bound in order, as @p0, @p1...
    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As DataTypeEnum = DataTypeEnum.adVarChar, Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
            Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function

        ''' <summary>
        ''' Binds parameters by position and passes only their Value; Name, Type, Size and Direction
        ''' are ignored, whereas ADO hands them to the provider.
        ''' </summary>
        Friend Function Build() As DbCommand
            Dim sb As New Text.StringBuilder, quote = ChrW(0), n = 0
            For Each ch In CommandText
                If quote <> ChrW(0) Then
                    If ch = quote Then quote = ChrW(0)
                ElseIf ch = "'"c OrElse ch = """"c OrElse ch = "`"c Then
                    quote = ch
                ElseIf ch = "?"c Then
                    sb.Append("@p" & n) : n += 1 : Continue For
                End If
                sb.Append(ch)
            Next
            Dim cmd = ActiveConnection.Db.CreateCommand()
            cmd.CommandText = ActiveConnection.Jet(sb.ToString())
            For i = 0 To Parameters.Count - 1
                Dim p = cmd.CreateParameter()
                p.ParameterName = "@p" & i : p.Value = If(Parameters(i).Value, DBNull.Value)
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function
    End Class

End Namespace
