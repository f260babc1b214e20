' Stand-in for System.Data.SqlClient: there is no SQL Server here, so this small replacement, compiled
' into the engine (a type in the assembly's own source wins over the framework's), hands the engine's
' statements on to the local PostgreSQL server through Npgsql. The connection string's database is
' opened over the local socket as the OS user (Integrated Security); the T-SQL forms that the engine
' sends (EXEC name args, dbo.name) are carried over to PostgreSQL function calls.
Option Strict Off
Option Explicit On

Namespace Global.System.Data.SqlClient

    Public Class SqlConnection
        Friend connection As Npgsql.NpgsqlConnection

        Public Sub New(ByVal connectionString As String)
            Dim settings As New Common.DbConnectionStringBuilder
            settings.ConnectionString = connectionString
            connection = New Npgsql.NpgsqlConnection("Host=/var/run/postgresql;Database=" & settings("database") & ";Username=" & Environment.UserName)
        End Sub

        Public Sub Open()
            connection.Open()
        End Sub

        Public Sub Close()
            connection.Close()
        End Sub
    End Class

    Public Class SqlCommand
        Private command As Npgsql.NpgsqlCommand
        Public ReadOnly Parameters As SqlParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As SqlConnection)
            Dim statement As String = commandText.Replace("dbo.", "")
            statement = Text.RegularExpressions.Regex.Replace(statement, "^\s*EXEC\s+(\w+)\s*(.*?)\s*;?\s*$", "SELECT * FROM $1($2);")
            command = New Npgsql.NpgsqlCommand(statement, connection.connection)
            Parameters = New SqlParameterCollection(command.Parameters)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return command.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return command.ExecuteScalar()
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As SqlDataReader
            Return New SqlDataReader(command.ExecuteReader(behavior))
        End Function
    End Class

    Public Class SqlParameterCollection
        Private parameters As Npgsql.NpgsqlParameterCollection

        Friend Sub New(ByVal parameters As Npgsql.NpgsqlParameterCollection)
            Me.parameters = parameters
        End Sub

        Public Sub Add(ByVal parameterName As String, ByVal value As Object)
            parameters.AddWithValue(parameterName, If(value, DBNull.Value))
        End Sub
    End Class

    Public Class SqlDataReader
        Private reader As Npgsql.NpgsqlDataReader

        Friend Sub New(ByVal reader As Npgsql.NpgsqlDataReader)
            Me.reader = reader
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Public Sub Close()
            reader.Close()
        End Sub
    End Class

End Namespace
