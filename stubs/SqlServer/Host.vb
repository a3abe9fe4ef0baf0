' Stand-in for SQL Server itself, the host that loads the registered assemblies: it holds the session's
' SQLite connection, runs statements on it and fires the triggers that those assemblies declare.
Namespace SqlServer

  Public Class Host
    Private ReadOnly db As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly types As Type()
    Private ReadOnly triggers As MethodInfo()

    Public Sub New(script As String, ParamArray assemblies As Assembly())
      db.Open()
      SqlContext.Connection = db
      Run(script)
      types = assemblies.SelectMany(Function(a) a.GetExportedTypes()).ToArray()
      triggers = types.SelectMany(Function(t) t.GetMethods()).Where(Function(m) m.IsDefined(GetType(SqlTriggerAttribute))).ToArray()
    End Sub

    ''' <summary>
    ''' Runs a statement; a DELETE or UPDATE on a table with a trigger for it fires that trigger, and
    ''' "exec Name arg1 arg2 …" calls a registered method or aggregate.
    ''' </summary>
    Public Sub Execute(statement As String)
      Try
        Dim procedure = Regex.Match(statement, "^\s*exec\s+(\S+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If procedure.Success Then
          Exec(procedure.Groups(1).Value, procedure.Groups(2).Value.Split(" "c, StringSplitOptions.RemoveEmptyEntries))
          Return
        End If
        Dim dml = Regex.Match(statement, "^\s*(delete|update)\s+(?:from\s+)?(\w+).*?(\swhere\s.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim trigger = (From m In triggers Let attribute = m.GetCustomAttribute(Of SqlTriggerAttribute)()
                       Where dml.Success AndAlso attribute.Target.Equals(dml.Groups(2).Value, StringComparison.OrdinalIgnoreCase) AndAlso
                         attribute.Event.Contains(dml.Groups(1).Value, StringComparison.OrdinalIgnoreCase)
                       Select m).FirstOrDefault()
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
          Invoke(trigger, Nothing)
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

    ' Name is a method, alone or after its class, or an aggregate, whose Init, Accumulate, Merge and
    ' Terminate run as a parallel plan runs them, on two instances.
    Private Sub Exec(name As String, args As String())
      Dim pipe = SqlContext.Pipe
      Dim aggregate = types.FirstOrDefault(Function(t) t.Name.Equals(name, StringComparison.OrdinalIgnoreCase) AndAlso
        t.IsDefined(GetType(SqlUserDefinedAggregateAttribute)))
      If aggregate IsNot Nothing Then
        Dim parts = {Activator.CreateInstance(aggregate), Activator.CreateInstance(aggregate)}
        Dim accumulate = aggregate.GetMethod("Accumulate")
        For Each part In parts
          Invoke(aggregate.GetMethod("Init"), part)
        Next
        For i = 0 To args.Length - 1
          Invoke(accumulate, parts(i Mod 2), Value(args(i), accumulate.GetParameters()(0).ParameterType))
        Next
        Invoke(aggregate.GetMethod("Merge"), parts(0), parts(1))
        pipe.Send($"return: {Invoke(aggregate.GetMethod("Terminate"), parts(0))}")
        Return
      End If

      Dim names = name.Split("."c)
      Dim method = types.Where(Function(t) names.Length = 1 OrElse t.Name.Equals(names(0), StringComparison.OrdinalIgnoreCase)).
        SelectMany(Function(t) t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)).
        FirstOrDefault(Function(m) m.Name.Equals(names.Last(), StringComparison.OrdinalIgnoreCase))
      If method Is Nothing Then Throw New MissingMethodException($"Could not find stored procedure '{name}'.")
      ' An instance method belongs to a user-defined type: its first argument is the instance, held
      ' as INullable so that the call changes this box and not a copy.
      Dim instance As INullable = If(method.IsStatic, Nothing, Value(args.FirstOrDefault(), method.DeclaringType))
      If Not method.IsStatic Then args = args.Skip(1).ToArray()
      Dim parameters = method.GetParameters()
      Dim values = parameters.Select(Function(p, i) Value(If(i < args.Length, args(i), Nothing),
        If(p.ParameterType.IsByRef, p.ParameterType.GetElementType(), p.ParameterType))).ToArray()
      Dim result = method.Invoke(instance, BindingFlags.DoNotWrapExceptions, Nothing, values, Nothing)
      If method.ReturnType IsNot GetType(Void) Then pipe.Send($"return: {result}")
      For i = 0 To parameters.Length - 1
        If parameters(i).ParameterType.IsByRef Then pipe.Send($"{parameters(i).Name}: {values(i)}")
      Next
      If Not method.IsStatic Then pipe.Send($"this: {instance}")
    End Sub

    ' NULL or a missing argument is the type's null; a user-defined type is parsed from a SqlString.
    Private Shared Function Value(text As String, type As Type) As Object
      If type Is GetType(Object) Then type = GetType(SqlString)
      If text Is Nothing OrElse text.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
        Return If(type.GetField("Null")?.GetValue(Nothing), type.GetProperty("Null")?.GetValue(Nothing))
      End If
      text = text.Trim("'"c)
      Dim parse = type.GetMethod("Parse", {GetType(SqlString)})
      If parse IsNot Nothing Then Return Invoke(parse, Nothing, New SqlString(text))
      Return CTypeDynamic(If(type.Namespace = GetType(SqlString).Namespace, New SqlString(text), CObj(text)), type)
    End Function

    Private Shared Function Invoke(method As MethodInfo, target As Object, ParamArray args As Object()) As Object
      Return method.Invoke(target, BindingFlags.DoNotWrapExceptions, Nothing, args, Nothing)
    End Function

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
