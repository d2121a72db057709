' Stand-in for ODP.NET (Oracle.DataAccess) and the Oracle server: a data source NAME is the SQLite file NAME.db
' in the folder that TNS_ADMIN names. Statements go to SQLite as written, but for the Oracle statements it lacks.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports Mono.Data.Sqlite
Imports Oracle.DataAccess.Types

Namespace Oracle.DataAccess.Client

    Public Enum OracleDbType
        [Object] = 129
    End Enum

    Public Class OracleException
        Inherits Common.DbException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class OracleConnection
        Public Property ConnectionString As String
        Friend Sqlite As SqliteConnection

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>Opens TNS_ADMIN/NAME.db; no such file is ORA-12154.</summary>
        Public Sub Open()
            Dim source = ConnectionString.Split(";"c).Select(Function(p) p.Split("="c)).
                FirstOrDefault(Function(kv) kv(0).Trim.Equals("Data Source", StringComparison.OrdinalIgnoreCase))
            Dim file = Path.Combine(If(Environment.GetEnvironmentVariable("TNS_ADMIN"), "."), If(source Is Nothing, "", source(1).Trim) & ".db")
            If Not IO.File.Exists(file) Then Throw New OracleException("ORA-12154: TNS:could not resolve the connect identifier specified")
            Sqlite = New SqliteConnection("Data Source=" & file)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite?.Close()
        End Sub
    End Class

    Public Class OracleParameter
        Public Property ParameterName As String
        Public Property Value As Object
        Public Property OracleDbType As OracleDbType
        Public Property UdtTypeName As String
        Public Sub New(parameterName As String, obj As Object)
            Me.ParameterName = parameterName : Value = obj
        End Sub
    End Class

    Public Class OracleDataReader
        Implements IDisposable
        Private ReadOnly reader As SqliteDataReader
        Friend Sub New(reader As SqliteDataReader)
            Me.reader = reader
        End Sub
        Public ReadOnly Property FieldCount As Integer
            Get
                Return reader.FieldCount
            End Get
        End Property
        Public Function GetName(i As Integer) As String
            Return reader.GetName(i)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            reader.Dispose()
        End Sub
    End Class

    Public Class OracleCommand
        Implements IDisposable
        Public Property CommandText As String
        Public Property Connection As OracleConnection
        ''' <summary>
        ''' BindByName is never read in this stub: every parameter is bound by name, with ':' added
        ''' when missing, whereas ODP.NET binds parameters by position unless BindByName is True.
        ''' </summary>
        Public Property BindByName As Boolean
        Public ReadOnly Property Parameters As New List(Of OracleParameter)

        Public Sub New(cmdText As String, conn As OracleConnection)
            CommandText = cmdText : Connection = conn
        End Sub

        ''' <summary>
        ''' TRUNCATE TABLE becomes DELETE FROM; ALTER SESSION, ALTER TABLE ... MODIFY and COMMIT change nothing
        ''' (Nothing is returned), as every statement commits on its own.
        ''' </summary>
        Private Function ToSqlite() As SqliteCommand
            If Connection?.Sqlite Is Nothing Then Throw New InvalidOperationException("Connection must be open for this operation")
            Dim sql = CommandText.Trim, upper = Text.RegularExpressions.Regex.Replace(sql.ToUpperInvariant, "\s+", " ")
            If upper.StartsWith("ALTER SESSION ") OrElse upper = "COMMIT" OrElse (upper.StartsWith("ALTER TABLE ") AndAlso upper.Contains(" MODIFY ")) Then Return Nothing
            If upper.StartsWith("TRUNCATE TABLE ") Then sql = "DELETE FROM " & sql.Trim.Substring(sql.IndexOf("table", StringComparison.OrdinalIgnoreCase) + 5)
            Dim cmd As New SqliteCommand(sql, Connection.Sqlite)
            For Each p In Parameters
                Dim v = p.Value
                If TypeOf v Is IOracleCustomType Then v = OracleUdt.ToText(p.UdtTypeName, DirectCast(v, IOracleCustomType), Connection)
                cmd.Parameters.Add(New SqliteParameter(If(p.ParameterName.StartsWith(":"), "", ":") & p.ParameterName, If(v, DBNull.Value)))
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd = ToSqlite()
                Return If(cmd Is Nothing, 0, cmd.ExecuteNonQuery())
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd = ToSqlite()
                Return If(cmd Is Nothing, Nothing, cmd.ExecuteScalar())
            End Using
        End Function

        Public Function ExecuteReader() As OracleDataReader
            Return New OracleDataReader(ToSqlite().ExecuteReader())
        End Function

        ''' <summary>
        ''' An empty body in this stub, unlike ODP.NET, where disposing a command releases its
        ''' resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Oracle.DataAccess.Types

    ''' <summary>A class that hands its attributes to an Oracle object type.</summary>
    Public Interface IOracleCustomType
        Sub FromCustomObject(con As Client.OracleConnection, pUdt As IntPtr)
    End Interface

    ''' <summary>The object is stored as text: TYPE(attr1,(a,b),...), in the order the attributes were set.</summary>
    Public NotInheritable Class OracleUdt
        Private Shared ReadOnly pending As New Dictionary(Of IntPtr, List(Of String))
        Private Shared nextKey As Integer

        ''' <summary>
        ''' This stub ignores con and attrName and keeps only the order of the calls, whereas
        ''' ODP.NET writes the value into the named attribute of the native object at pUdt.
        ''' </summary>
        Public Shared Sub SetValue(con As Client.OracleConnection, pUdt As IntPtr, attrName As String, value As Object)
            pending(pUdt).Add(Format(value))
        End Sub

        Private Shared Function Format(value As Object) As String
            If value Is Nothing Then Return "NULL"
            If TypeOf value Is Array Then Return "(" & String.Join(",", DirectCast(value, Array).Cast(Of Object).Select(AddressOf Format)) & ")"
            If TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return "'" & value.ToString.Replace("'", "''") & "'"
        End Function

        Friend Shared Function ToText(typeName As String, obj As IOracleCustomType, con As Client.OracleConnection) As String
            nextKey += 1
            Dim key = New IntPtr(nextKey)
            pending(key) = New List(Of String)
            obj.FromCustomObject(con, key)
            Dim text = typeName & "(" & String.Join(",", pending(key)) & ")"
            pending.Remove(key)
            Return text
        End Function
    End Class
End Namespace
