' SQL CLR triggers running over the context connection. One copies rows deleted from Jobs into
' obsoletejobs, and rolls back the delete when nothing was copied. The other rejects updates to
' authors that switch contract from 1 to 0 for authors holding a royalty share above 30. Each
' checks TriggerContext.TriggerAction first, so its body runs only for the event it is registered
' for.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Transactions
Imports Microsoft.SqlServer.Server

Namespace Provider
  Public Class PubsTriggers
    <SqlTrigger(Name:="AddToObsolete", Target:="Jobs", Event:="FOR DELETE")>
    Public Shared Sub AddToObsolete()
      Dim triggerContext As SqlTriggerContext = SqlContext.TriggerContext

      If triggerContext.TriggerAction = TriggerAction.Delete Then
        Dim connection As New SqlConnection("Context Connection=true")
        Dim command As New SqlCommand
        Dim recordsAffected As Integer
        command.Connection = connection
        ' The deleted pseudo-table holds the removed rows; select * needs obsoletejobs to have the
        ' same column layout as Jobs.
        command.CommandText = "insert into obsoletejobs select * from deleted"
        connection.Open()
        recordsAffected = command.ExecuteNonQuery()

        ' A delete that removed no rows also yields zero, so it takes this path too.
        If recordsAffected = 0 Then
          System.Transactions.Transaction.Current.Rollback()
        End If
      End If
    End Sub

    <SqlTrigger(Name:="AuthorCheckContract", Target:="authors", Event:="FOR UPDATE")>
    Public Shared Sub AuthorCheckContract()
      Dim triggerContext As SqlTriggerContext = SqlContext.TriggerContext
      If triggerContext.TriggerAction = TriggerAction.Update Then
        Dim connection As New SqlConnection("Context Connection=true")
        Dim command As New SqlCommand
        command.Connection = connection
        ' Counts updated authors whose contract went from 1 to 0 and who have a titleauthor row
        ' with royaltyper over 30. One author may be counted once per such title, but only a count
        ' above zero matters.
        command.CommandText = "select count(i.contract) from inserted i join " & "deleted d on i.au_id = d.au_id  " & "join titleauthor ta on i.au_id = ta.au_id  " & "where i.contract = 0 and d.contract = 1  " & "and ta.royaltyper > 30 "
        Try
          connection.Open()
          Dim intViolations As Integer = CInt(command.ExecuteScalar())

          If intViolations > 0 Then
            command.CommandText = "rollback transaction"
            command.ExecuteNonQuery()
          End If
        Catch e As Exception
          ' The rollback statement is refused inside a trigger, and a failed check must not let
          ' the update stand: the transaction itself is rolled back.
          System.Transactions.Transaction.Current.Rollback()
        End Try
      End If
    End Sub
  End Class
End Namespace
