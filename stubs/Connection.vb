' Stand-in for the host's connection (ISAFConnect) over PostgreSQL through Npgsql. The connection
' string comes from the setting SAF_CONNECTION (an environment variable); its default is the local
' server. ToPostgres is the one place where the classes' T-SQL becomes PostgreSQL.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.Host

    Public Class SAFConnection
        Implements ISAFConnect, IDisposable

        Public Const SettingName As String = "SAF_CONNECTION"
        Public Const DefaultConnectionString As String = "Host=localhost;Username=saf;Password=saf;Database=saf"

        Private ReadOnly mDb As NpgsqlConnection
        Private ReadOnly mServer As SAFServer
        Private ReadOnly mUserID As Integer
        Private ReadOnly mAttributes As New Dictionary(Of ISAFConnectAttributeEnum, Object)

        Public Sub New(Optional ByVal userID As Integer = 1)
            mUserID = userID
            mDb = New NpgsqlConnection(If(Environment.GetEnvironmentVariable(SettingName), DefaultConnectionString))
            mDb.Open()
            mServer = New SAFServer(Me)
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        ''' <summary>Read by CPReport to choose its UPDATE form; 2 is the joined form ToPostgres rewrites.</summary>
        Public ReadOnly Property DBType As Integer Implements ISAFConnect.DBType
            Get
                Return 2
            End Get
        End Property

        Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Return If(mAttributes.ContainsKey(index), mAttributes(index), Nothing)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFDataObject(Me)
        End Function

        ''' <summary>Runs a statement; raises on SQL errors. Duplicate-key-ignore skips duplicates.</summary>
        Public Function ExecuteSQL(ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Object Implements ISAFConnect.ExecuteSQL
            sql = ToPostgres(sql)
            If options = SQLExecuteEnum.SQLExecuteDuplicateKeyIgnore AndAlso sql.TrimStart().StartsWith("INSERT", StringComparison.OrdinalIgnoreCase) Then
                sql &= " ON CONFLICT DO NOTHING"
            End If
            Return Execute(sql)
        End Function

        ''' <summary>Runs a statement with the values as parameters $1, $2, ...</summary>
        Public Function Execute(ByVal sql As String, ParamArray values() As Object) As Integer
            Using cmd = Command(sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The rows of a query, T-SQL adapted, with the values as parameters $1, $2, ...</summary>
        Public Function Query(ByVal sql As String, ParamArray values() As Object) As DataTable
            Dim table As New DataTable()
            Using cmd = Command(ToPostgres(sql), values), reader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Function

        Public Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
            Using cmd = Command(sql, values)
                Dim result = cmd.ExecuteScalar()
                Return If(result Is DBNull.Value, Nothing, result)
            End Using
        End Function

        Private Function Command(ByVal sql As String, ByVal values() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, mDb)
            For Each v In values
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = If(v, DBNull.Value)})
            Next
            Return cmd
        End Function

        ''' <summary>A table's columns (lower case) with their default expressions, in their order.</summary>
        Public Function ColumnDefaults(ByVal table As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For Each row As DataRow In Query("SELECT column_name, column_default FROM information_schema.columns " &
                    "WHERE table_schema = current_schema() AND table_name = lower($1) ORDER BY ordinal_position", table).Rows
                result(CStr(row(0))) = If(row(1) Is DBNull.Value, Nothing, CStr(row(1)))
            Next
            Return result
        End Function

        ''' <summary>The T-SQL forms PostgreSQL rejects, rewritten.</summary>
        Public Shared Function ToPostgres(ByVal sql As String) As String
            Dim m = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then sql = "SELECT " & m.Groups(2).Value & " LIMIT " & m.Groups(1).Value
            sql = Regex.Replace(sql, "IF\s+OBJECT_ID\s*\(\s*N?'[^']*'\s*,\s*N?'U'\s*\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+", "DROP TABLE IF EXISTS ", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bDateAdd\s*\(\s*(\w+)\s*,", "dateadd('$1',", RegexOptions.IgnoreCase)
            If Regex.IsMatch(sql, "^\s*CREATE\s+TABLE", RegexOptions.IgnoreCase) Then
                sql = Regex.Replace(sql, "\bdatetime\b", "timestamp", RegexOptions.IgnoreCase)
                sql = Regex.Replace(sql, "\bnvarchar\b", "varchar", RegexOptions.IgnoreCase)
                sql = Regex.Replace(sql, "\bmoney\b", "numeric(19,4)", RegexOptions.IgnoreCase)
            End If
            ' UPDATE a SET ... FROM T a, U b / FROM T a INNER JOIN U b ON c: the target table moves up.
            m = Regex.Match(sql, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+(.*?)\s+WHERE\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                Dim target = m.Groups(1).Value, where = m.Groups(4).Value
                Dim join = Regex.Match(m.Groups(3).Value, "^(\w+\s+(\w+))\s+INNER\s+JOIN\s+(.*?)\s+ON\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim tables = m.Groups(3).Value.Split(","c).Select(Function(t) t.Trim()).ToList()
                Dim own = tables.Find(Function(t) Regex.IsMatch(t, "^\w+\s+" & target & "$", RegexOptions.IgnoreCase))
                If join.Success AndAlso join.Groups(2).Value.Equals(target, StringComparison.OrdinalIgnoreCase) Then
                    sql = "UPDATE " & join.Groups(1).Value & " SET " & m.Groups(2).Value & " FROM " & join.Groups(3).Value & " WHERE " & join.Groups(4).Value & " AND " & where
                ElseIf own IsNot Nothing Then
                    tables.Remove(own)
                    sql = "UPDATE " & own & " SET " & m.Groups(2).Value & " FROM " & String.Join(", ", tables) & " WHERE " & where
                End If
            End If
            ' Index names are per schema in PostgreSQL: leave the naming to it.
            sql = Regex.Replace(sql, "^\s*CREATE\s+INDEX\s+\w+\s+ON\s+", "CREATE INDEX ON ", RegexOptions.IgnoreCase)
            Return sql
        End Function

        Public Function GetOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object Implements ISAFConnect.GetOption
            Return If(Scalar("SELECT Value FROM SAF_Option WHERE UserID=$1 AND Section=$2 AND Key=$3", userID, section, key), defaultValue)
        End Function

        Public Sub SetOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, ByVal value As Object, Optional ByVal flag As Boolean = False) Implements ISAFConnect.SetOption
            Execute("INSERT INTO SAF_Option (UserID, Section, Key, Value) VALUES ($1, $2, $3, $4) " &
                    "ON CONFLICT (UserID, Section, Key) DO UPDATE SET Value = EXCLUDED.Value", userID, section, key, CStr(value))
        End Sub

        ''' <summary>The user's option, else the system's (user 0), else the default.</summary>
        Public Function GetUserOption(ByVal userID As Integer, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Return GetOption(userID, section, key, GetOption(0, section, key, defaultValue))
        End Function

        ''' <summary>The audit level stored for the object type, 0 when none.</summary>
        Public Function GetAudit(ByVal userID As Integer, ByVal section As String, ByVal objectType As String, ByVal objectID As Integer, ByVal action As Integer) As Integer Implements ISAFConnect.GetAudit
            Return CInt(If(Scalar("SELECT Level FROM SAF_AuditLevel WHERE Section=$1 AND ObjectType=$2", section, objectType), 0))
        End Function

        Public Sub WriteLog(ByVal action As LogActionEnum, ByVal objectType As String, ByVal objectID As Object, ByVal description As String, ByVal code As Object, ByVal extra As Integer) Implements ISAFConnect.WriteLog
            Execute("INSERT INTO SAF_Log (UserID, Action, ObjectType, ObjectID, Description, Code, Extra) VALUES ($1, $2, $3, $4, $5, $6, $7)",
                    mUserID, CInt(action), objectType, CStr(objectID), description, CStr(code), extra)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mDb.Dispose()
        End Sub
    End Class
End Namespace
