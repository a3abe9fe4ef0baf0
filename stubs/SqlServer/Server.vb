' Stand-in for SQL Server's in-process API, which only SQL Server itself provides: the pipe and the
' trigger context of the calling session, and the attributes that register procedures and triggers.
Namespace Microsoft.SqlServer.Server

  <AttributeUsage(AttributeTargets.Method)>
  Public Class SqlProcedureAttribute
    Inherits Attribute
  End Class

  <AttributeUsage(AttributeTargets.Method)>
  Public Class SqlTriggerAttribute
    Inherits Attribute
    Public Property Name As String
    Public Property Target As String
    Public Property [Event] As String
  End Class

  Public Enum TriggerAction
    Delete
    Update
  End Enum

  Public Class SqlTriggerContext
    Public Property TriggerAction As TriggerAction
  End Class

  Public NotInheritable Class SqlContext
    ' The caller's session: the one SQLite connection that the host holds, and the readers opened on it.
    Friend Shared Connection As SqliteConnection
    Friend Shared ReadOnly Readers As New List(Of SqlDataReader)

    Public Shared ReadOnly Property Pipe As New SqlPipe
    Public Shared Property TriggerContext As SqlTriggerContext
  End Class

  ''' <summary>Sends messages and result sets to the client, here standard output.</summary>
  Public Class SqlPipe
    Public Sub Send(message As String)
      Console.WriteLine(message)
    End Sub

    ''' <summary>
    ''' Writes a header of column names, then a line per row, values tab-separated. A RAISERROR is
    ''' not run on SQLite: its message is sent with the bound argument.
    ''' </summary>
    Public Sub ExecuteAndSend(command As SqlCommand)
      Dim raise = Regex.Match(command.CommandText, "raiserror\s*\(\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(@\w+)", RegexOptions.IgnoreCase)
      If raise.Success Then
        Dim argument = command.Parameters.Find(Function(p) p.ParameterName = raise.Groups(4).Value)
        Send($"Msg {raise.Groups(1)}, Level {raise.Groups(2)}, State {raise.Groups(3)}: {argument.PlainValue()}")
        Return
      End If
      Using reader = command.ToSqlite().ExecuteReader()
        If reader.FieldCount = 0 Then Return
        Send(String.Join(vbTab, Enumerable.Range(0, reader.FieldCount).Select(AddressOf reader.GetName)))
        Dim values(reader.FieldCount - 1) As Object
        While reader.Read()
          reader.GetValues(values)
          Send(String.Join(vbTab, values))
        End While
      End Using
    End Sub
  End Class

End Namespace
