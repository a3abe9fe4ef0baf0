' Stand-in for SQL Server itself, the host that loads the registered assemblies: it holds the session's
' SQLite connection, runs statements on it and fires the triggers that those assemblies declare.
Namespace SqlServer

  Public Class Host
    Private ReadOnly db As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly triggers As MethodInfo()

    Public Sub New(script As String, ParamArray assemblies As Assembly())
      db.Open()
      SqlContext.Connection = db
      Run(script)
      triggers = assemblies.SelectMany(Function(a) a.GetExportedTypes()).SelectMany(Function(t) t.GetMethods()).
        Where(Function(m) m.IsDefined(GetType(SqlTriggerAttribute))).ToArray()
    End Sub

    ''' <summary>Runs a statement; a DELETE or UPDATE on a table with a trigger for it fires that trigger.</summary>
    Public Sub Execute(statement As String)
      Try
        Dim dml = Regex.Match(statement, "^\s*(delete|update)\s+(?:from\s+)?(\w+).*?(\swhere\s.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim trigger = triggers.FirstOrDefault(Function(m) dml.Success AndAlso
          m.GetCustomAttribute(Of SqlTriggerAttribute)().Target.Equals(dml.Groups(2).Value, StringComparison.OrdinalIgnoreCase) AndAlso
          m.GetCustomAttribute(Of SqlTriggerAttribute)().Event.Contains(dml.Groups(1).Value, StringComparison.OrdinalIgnoreCase))
        If trigger Is Nothing Then
          SqlContext.Pipe.ExecuteAndSend(New SqlCommand With {.CommandText = statement})
        Else
          Fire(trigger, dml.Groups(1).Value, dml.Groups(2).Value, dml.Groups(3).Value, statement)
        End If
      Finally
        SqlContext.Readers.ForEach(Sub(r) r.Close())
        SqlContext.Readers.Clear()
      End Try
    End Sub

    ' The statement runs in a transaction, with temporary tables deleted and inserted holding the
    ' affected rows before and after it; the trigger runs inside a TransactionScope.
    Private Sub Fire(trigger As MethodInfo, verb As String, table As String, where As String, statement As String)
      Run("begin")
      Try
        Run($"create temp table ids as select rowid as id from {table} {where};
              create temp table deleted as select * from {table} where rowid in (select id from ids)")
        Run(statement)
        Run($"create temp table inserted as select * from {table} where rowid in (select id from ids)")
        SqlContext.TriggerContext = New SqlTriggerContext With {
          .TriggerAction = If(verb.Equals("delete", StringComparison.OrdinalIgnoreCase), TriggerAction.Delete, TriggerAction.Update)}
        Using scope As New TransactionScope()
          trigger.Invoke(Nothing, BindingFlags.DoNotWrapExceptions, Nothing, Nothing, Nothing)
          If InTransaction() AndAlso Transaction.Current.TransactionInformation.Status <> TransactionStatus.Aborted Then
            scope.Complete()
            Run("commit")
            Return
          End If
        End Using
        SqlContext.Pipe.Send("The transaction ended in the trigger. The batch has been aborted.")
      Finally
        If InTransaction() Then Run("rollback")
        Run("drop table if exists temp.ids; drop table if exists temp.deleted; drop table if exists temp.inserted")
      End Try
    End Sub

    Private Function InTransaction() As Boolean
      Return SQLitePCL.raw.sqlite3_get_autocommit(db.Handle) = 0
    End Function

    Private Sub Run(sql As String)
      Using command = db.CreateCommand()
        command.CommandText = sql
        command.ExecuteNonQuery()
      End Using
    End Sub
  End Class

End Namespace
