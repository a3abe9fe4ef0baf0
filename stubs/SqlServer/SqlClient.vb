' Stand-in for the context connection of SQL Server's in-process provider: every command runs on the
' one SQLite connection that the host holds, as the context connection is the caller's own session.
Namespace System.Data.SqlClient

  Public Class SqlConnection
    Public Sub New(connectionString As String)
    End Sub

    Public Sub Open()
      ' The context connection is the host's session, which is open already.
    End Sub
  End Class

  Public Class SqlParameter
    Public Property ParameterName As String
    Public Property Value As Object

    ''' <summary>SqlTypes values go to SQLite as their plain values, nulls as DBNull.</summary>
    Friend Function PlainValue() As Object
      If TypeOf Value Is INullable Then Return If(DirectCast(Value, INullable).IsNull, DBNull.Value, Value.Value)
      Return If(Value, DBNull.Value)
    End Function
  End Class

  Public Class SqlParameterCollection
    Inherits List(Of SqlParameter)

    Public Overloads Function Add(parameterName As String, dbType As SqlDbType) As SqlParameter
      Dim parameter As New SqlParameter With {.ParameterName = parameterName}
      Add(parameter)
      Return parameter
    End Function
  End Class

  Public Class SqlCommand
    Public Property Connection As SqlConnection
    Public Property CommandText As String
    Public ReadOnly Property Parameters As New SqlParameterCollection

    Friend Function ToSqlite() As SqliteCommand
      ' Inside a trigger the statement's transaction was not started at this level: a rollback
      ' statement is refused, and only Transaction.Current.Rollback() ends it.
      If Transaction.Current IsNot Nothing AndAlso Regex.IsMatch(CommandText, "^\s*rollback\b", RegexOptions.IgnoreCase) Then
        Throw New InvalidOperationException("Transaction is not allowed to roll back inside a trigger.")
      End If
      Dim command = SqlContext.Connection.CreateCommand()
      command.CommandText = CommandText
      For Each parameter In Parameters
        command.Parameters.AddWithValue(parameter.ParameterName, parameter.PlainValue())
      Next
      Return command
    End Function

    Public Function ExecuteReader() As SqlDataReader
      Return New SqlDataReader(ToSqlite().ExecuteReader())
    End Function

    Public Function ExecuteNonQuery() As Integer
      Return ToSqlite().ExecuteNonQuery()
    End Function

    Public Function ExecuteScalar() As Object
      Return ToSqlite().ExecuteScalar()
    End Function
  End Class

  Public Class SqlDataReader
    Private ReadOnly reader As SqliteDataReader

    Friend Sub New(reader As SqliteDataReader)
      Me.reader = reader
      SqlContext.Readers.Add(Me)
    End Sub

    Public Function Read() As Boolean
      Return reader.Read()
    End Function

    Default Public ReadOnly Property Item(name As String) As Object
      Get
        Return reader(name)
      End Get
    End Property

    Public Sub Close()
      reader.Close()
    End Sub
  End Class

End Namespace
