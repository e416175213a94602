' Stand-in for SQL Server: the System.Data.SqlClient members that dbInteraction calls, handed to
' PostgreSQL through Npgsql. The T-SQL given is turned into PostgreSQL as it runs; the connection
' string is Npgsql's, and the database is loaded from VisualFarm.pg.sql beside this file.
Imports System.Collections.Generic
Imports System.Data
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace System.Data.SqlClient

    Public Class SqlConnection
        Implements IDisposable

        Friend ReadOnly Inner As NpgsqlConnection

        Public Sub New(ByVal connectionString As String)
            Inner = New NpgsqlConnection(connectionString)
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlParameter
        Friend ReadOnly Inner As NpgsqlParameter
        Private ReadOnly _Type As SqlDbType

        Friend Sub New(ByVal name As String, ByVal type As SqlDbType)
            _Type = type
            Inner = New NpgsqlParameter(name, ToNpgsqlType(type))
        End Sub

        ''' <summary>
        ''' The value is converted to the parameter's type as SqlClient does: a Bit takes 0 and 1, a
        ''' Float takes an Integer.
        ''' </summary>
        Public Property Value() As Object
            Get
                Return Inner.Value
            End Get
            Set(ByVal value As Object)
                ' SqlClient keeps the object as it was set and converts it only when the command
                ' runs, but this stub converts it at once. Value therefore reads back the
                ' converted object (True after setting 1), and a value that can't be converted
                ' throws here.
                If value IsNot Nothing AndAlso Not TypeOf value Is DBNull Then
                    Select Case _Type
                        Case SqlDbType.Bit : value = Convert.ToBoolean(value)
                        Case SqlDbType.Float : value = Convert.ToDouble(value)
                        Case SqlDbType.Int : value = Convert.ToInt32(value)
                    End Select
                End If
                Inner.Value = value
            End Set
        End Property

        Private Shared Function ToNpgsqlType(ByVal type As SqlDbType) As NpgsqlDbType
            Select Case type
                Case SqlDbType.UniqueIdentifier : Return NpgsqlDbType.Uuid
                Case SqlDbType.VarChar : Return NpgsqlDbType.Text
                Case SqlDbType.Float : Return NpgsqlDbType.Double
                Case SqlDbType.Int : Return NpgsqlDbType.Integer
                Case SqlDbType.Bit : Return NpgsqlDbType.Boolean
                Case SqlDbType.Date : Return NpgsqlDbType.Date
                Case SqlDbType.DateTime : Return NpgsqlDbType.Timestamp
                ' Any other SqlDbType throws NotSupportedException as soon as the parameter is
                ' added, while SqlClient accepts every SqlDbType.
                Case Else : Throw New NotSupportedException("SqlDbType " & type.ToString)
            End Select
        End Function
    End Class

    Public Class SqlParameterCollection
        Friend ReadOnly Items As New List(Of SqlParameter)

        Public Function Add(ByVal parameterName As String, ByVal sqlDbType As SqlDbType) As SqlParameter
            Dim p As New SqlParameter(parameterName, sqlDbType)
            Items.Add(p)
            Return p
        End Function
    End Class

    Public Class SqlCommand
        Private ReadOnly _Text As String
        Private ReadOnly _Connection As SqlConnection

        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New SqlParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As SqlConnection)
            _Text = cmdText
            _Connection = connection
        End Sub

        Public Function ExecuteReader() As SqlDataReader
            Return New SqlDataReader(ToNpgsql().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return ToNpgsql().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return SqlDataReader.AsSqlServerValue(ToNpgsql().ExecuteScalar())
        End Function

        ''' <summary>
        ''' The command for PostgreSQL: a stored procedure becomes a select from the function of
        ''' that name, its parameters in the order they were added.
        ''' </summary>
        Friend Function ToNpgsql() As NpgsqlCommand
            Dim sql As String
            If CommandType = CommandType.StoredProcedure Then
                Dim names As New List(Of String)
                For Each p As SqlParameter In Parameters.Items
                    names.Add(p.Inner.ParameterName)
                Next
                ' Arguments reach the function by position, so parameters added in an order other
                ' than the one the function declares bind to the wrong arguments; SqlClient
                ' matches procedure parameters by name.
                sql = "SELECT * FROM " & _Text & "(" & String.Join(", ", names) & ")"
            Else
                sql = TranslateSql(_Text)
            End If
            Dim command As New NpgsqlCommand(sql, _Connection.Inner)
            For Each p As SqlParameter In Parameters.Items
                command.Parameters.Add(p.Inner.Clone())
            Next
            Return command
        End Function

        ''' <summary>
        ''' T-SQL into PostgreSQL: [name] into name, a quoted column alias into a quoted identifier,
        ''' and SELECT TOP n into a LIMIT at the end.
        ''' </summary>
        Private Shared Function TranslateSql(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\[(\w+)\]", "$1")
            sql = Regex.Replace(sql, "\bas\s+'(\w+)'", "as ""$1""", RegexOptions.IgnoreCase)
            Dim top As Match = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then
                sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            End If
            Return sql
        End Function
    End Class

    Public Class SqlDataReader
        Private ReadOnly _Inner As NpgsqlDataReader

        Friend Sub New(ByVal inner As NpgsqlDataReader)
            _Inner = inner
        End Sub

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return _Inner.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return _Inner.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return AsSqlServerValue(_Inner(i))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return AsSqlServerValue(_Inner(name))
            End Get
        End Property

        ''' <summary>
        ''' A date comes back as a DateTime, as SQL Server's does, not as Npgsql's DateOnly.
        ''' </summary>
        Friend Shared Function AsSqlServerValue(ByVal value As Object) As Object
            If TypeOf value Is DateOnly Then Return CType(value, DateOnly).ToDateTime(TimeOnly.MinValue)
            Return value
        End Function
    End Class

    Public Class SqlDataAdapter
        Private ReadOnly _Command As SqlCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As SqlConnection)
            _Command = New SqlCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Using adapter As New NpgsqlDataAdapter(_Command.ToNpgsql())
                Return adapter.Fill(dataSet, srcTable)
            End Using
        End Function
    End Class

End Namespace
