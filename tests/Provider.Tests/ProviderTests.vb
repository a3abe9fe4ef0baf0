' One class, so its tests run one at a time: the host's context is shared. Each test gets a new host.
Public Class ProviderTests
  ''' <summary>
  ''' Each test gets a fresh in-memory database built from pubs.sql, with the triggers of
  ''' PubsTriggers' assembly registered; the Host constructor also points SqlContext.Connection at
  ''' it, so the commands below reach the same database.
  ''' </summary>
  Private ReadOnly host As New Host(File.ReadAllText("pubs.sql"), GetType(PubsTriggers).Assembly)
  Private ReadOnly output As New StringWriter
  Private Const Aborted = "The transaction ended in the trigger. The batch has been aborted."

  Public Sub New()
    ' SqlPipe.Send writes to Console, so redirecting it here captures every message and result row
    ' for Lines().
    Console.SetOut(output)
    Const author = "insert into authors (au_id, address, city, state, zip, contract) values (@p0, @p1, @p2, @p3, @p4, @p5)"
    ' One author in CA and one in UT, so a lookup by state returns exactly one row.
    Insert(author, "172-32-1176", "10 Elm St", "Oakland", "CA", "94609", 1)
    Insert(author, "213-46-8915", "3 Oak Ave", "Provo", "UT", "84604", 1)
  End Sub

  Private Sub Insert(sql As String, ParamArray values As Object())
    Dim command As New SqlCommand With {.CommandText = sql}
    For i = 0 To values.Length - 1
      ' The stub's Add ignores the SqlDbType; names @p0, @p1 and so on follow the order of the
      ' values.
      command.Parameters.Add("@p" & i, SqlDbType.Variant).Value = values(i)
    Next
    command.ExecuteNonQuery()
  End Sub

  Private Function Scalar(sql As String) As Object
    Dim command As New SqlCommand With {.CommandText = sql}
    Return command.ExecuteScalar()
  End Function

  Private Function Lines() As String()
    Return output.ToString().Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries)
  End Function

  <Fact>
  Public Sub AuthorsByStateSendsOnlyThatState()
    PubsProcs.getAuthorsByState("CA")
    ' The header line plus the single CA row.
    Assert.Equal(2, Lines().Length)
    Assert.StartsWith("au_id" & vbTab, Lines()(0))
    Assert.StartsWith("172-32-1176" & vbTab, Lines()(1))
  End Sub

  <Fact>
  Public Sub AuthorInfoJoinsTheAddressColumns()
    Dim info As SqlString
    PubsProcs.getAuthorInfo("172-32-1176", info)
    Assert.Equal("10 Elm St Oakland CA 94609", info.Value)
    ' getAuthorInfo clears the output before reading, so the value left over from the first call
    ' becomes null for an unknown id.
    PubsProcs.getAuthorInfo("999-99-9999", info)
    Assert.True(info.IsNull)
  End Sub

  <Fact>
  Public Sub AuthorMessageSendsTheAddress()
    PubsProcs.getAuthorMessage("172-32-1176")
    PubsProcs.getAuthorMessage("999-99-9999")
    Assert.Equal({"10 Elm St Oakland CA 94609"}, Lines())
  End Sub

  <Fact>
  Public Sub AuthorWithErrorsRaisesForAnUnknownAuthor()
    Dim info As SqlString
    Assert.Equal(0, PubsProcs.getAuthorWithErrors("213-46-8915", info).Value)
    Assert.Equal("3 Oak Ave Provo UT 84604", info.Value)
    ' RAISERROR is reported with the bound id as its argument, as the next assertions check.
    Assert.Equal(-50005, PubsProcs.getAuthorWithErrors("999-99-9999", info).Value)
    Assert.True(info.IsNull)
    Assert.Equal({"Msg 50005, Level 16, State 1: 999-99-9999"}, Lines())
  End Sub

  <Fact>
  Public Sub DeletedJobsMoveToObsoleteJobs()
    Insert("insert into jobs values (@p0, @p1, @p2, @p3)", 2, "Chief Executive Officer", 200, 250)
    host.Execute("delete from jobs where job_id = 2")
    Assert.Equal({0L, 1L}, {Scalar("select count(*) from jobs"), Scalar("select count(*) from obsoletejobs")})
    ' The deleted row was the last in jobs, so no row has job_id 3; this delete sends the Aborted
    ' line and leaves obsoletejobs at 1.
    host.Execute("delete from jobs where job_id = 3")
    Assert.Equal({Aborted}, Lines())
    Assert.Equal(1L, Scalar("select count(*) from obsoletejobs"))
  End Sub

  <Fact>
  Public Sub ContractStaysForAnAuthorWithRoyaltyOver30()
    Insert("insert into titleauthor (au_id, royaltyper) values (@p0, @p1)", "172-32-1176", 40)
    Insert("insert into titleauthor (au_id, royaltyper) values (@p0, @p1)", "213-46-8915", 30)
    host.Execute("update authors set contract = 0 where au_id = '172-32-1176'")
    host.Execute("update authors set contract = 0 where au_id = '213-46-8915'")
    ' Only the first update aborts: its royalty of 40 keeps contract at 1, while 30 lets the
    ' second update commit 0.
    Assert.Equal({Aborted}, Lines())
    Assert.Equal({1L, 0L}, {Scalar("select contract from authors where au_id = '172-32-1176'"),
                            Scalar("select contract from authors where au_id = '213-46-8915'")})
  End Sub
End Class
