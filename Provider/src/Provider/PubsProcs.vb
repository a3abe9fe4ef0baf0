' SQL CLR stored procedures that look up authors by a parameter over the in-process context
' connection. Each procedure opens its own context connection, binds the parameter as varchar and
' runs a select against authors. They differ in how the result reaches the caller: the whole
' rowset is streamed through the pipe, or one row's address columns are joined into an output
' parameter or a message. The last procedure instead raises a user-defined error with a matching
' return code when no row matches.
Imports Microsoft.SqlServer.Server
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace Provider
  Public Class PubsProcs

    <SqlProcedure()> _
    Public Shared Sub getAuthorsByState(ByVal state As SqlString)

      Dim connection As SqlConnection
      Dim command As SqlCommand

      '建立上下文连接，并打开连接
      connection = New SqlConnection("Context Connection=true")
      command = New SqlCommand()
      connection.Open()

      '建立命令对象，指定查询语句
      command.Connection = connection
      command.CommandText = "select * from authors where state = @state"

      '为命令对象设定参数
      command.Parameters.Add("@state", SqlDbType.VarChar)
      ' The SqlString is assigned as the value as it is, and the parameter travels to the server
      ' as varchar.
      command.Parameters(0).Value = state

      '获取当前的SqlPipe对象，并执行查询语句
      Dim pipe As SqlPipe = SqlContext.Pipe
      ' ExecuteAndSend runs the query and streams its result set straight to the calling client,
      ' so the procedure itself returns nothing.
      pipe.ExecuteAndSend(command)
    End Sub

    <SqlProcedure()> _
    Public Shared Sub getAuthorInfo(ByVal au_id As SqlString, _
                                    ByRef au_info As SqlString)

      Dim connection As SqlConnection
      Dim command As SqlCommand
      Dim reader As SqlDataReader

      '建立上下文连接，并打开连接
      connection = New SqlConnection("Context Connection=true")
      command = New SqlCommand()
      connection.Open()

      '建立命令对象，指定查询语句
      command.Connection = connection
      command.CommandText = _
        "select address, city, state, zip from authors where au_id = @au_id"

      '为命令对象设定参数
      command.Parameters.Add("@au_id", SqlDbType.VarChar)
      command.Parameters(0).Value = au_id

      '执行查询命令，得到结果集
      '结果集只有一行，使用SqlDataReader的Item()方法取得各列的值
      '赋值给输出参数，将一行中的多列，合并为一个输出参数
      reader = command.ExecuteReader()
      ' Cleared before reading so the output parameter stays null when no author has this id.
      au_info = Nothing
      If reader.Read() Then
        ' Only the first row is read, and its four columns are joined with single spaces in the
        ' order address, city, state, zip.
        au_info = String.Format("{0} {1} {2} {3}", _
                                reader.Item("address"), _
                                reader.Item("city"), _
                                reader.Item("state"), _
                                reader.Item("zip"))
      End If
    End Sub

    <SqlProcedure()> _
    Public Shared Sub getAuthorMessage(ByVal au_id As SqlString)

      Dim connection As SqlConnection
      Dim command As SqlCommand
      Dim reader As SqlDataReader
      Dim pipe As SqlPipe

      '建立上下文连接，并打开连接
      connection = New SqlConnection("Context Connection=true")
      command = New SqlCommand()
      connection.Open()

      '建立命令对象，指定查询语句
      command.Connection = connection
      command.CommandText = _
        "select address, city, state, zip from authors where au_id = @au_id"

      '为命令对象设定参数
      command.Parameters.Add("@au_id", SqlDbType.VarChar)
      command.Parameters(0).Value = au_id

      '执行查询命令，得到结果集
      '结果集只有一行，使用SqlDataReader的Item()方法取得各列的值
      '发送消息时，将一行中的多列，合并为一条消息返回
      reader = command.ExecuteReader()
      pipe = SqlContext.Pipe
      ' When no row matches, nothing is sent and the caller receives no message at all.
      If reader.Read() Then
        ' Send with a string delivers it as an informational message, not as a result set.
        pipe.Send( _
          String.Format("{0} {1} {2} {3}", _
          reader.Item("address"), _
          reader.Item("city"), _
          reader.Item("state"), _
          reader.Item("zip")))
      End If
    End Sub

    <SqlProcedure()> _
    Public Shared Function getAuthorWithErrors(ByVal au_id As SqlString, _
                                               ByRef au_info As SqlString) As SqlInt32

      Dim connection As SqlConnection
      Dim command As SqlCommand
      Dim reader As SqlDataReader
      Dim bCanRead As Boolean

      '建立上下文连接，并打开连接
      connection = New SqlConnection("Context Connection=true")
      command = New SqlCommand()
      connection.Open()

      '建立命令对象，指定查询语句
      command.Connection = connection
      command.CommandText = _
        "select address, city, state, zip from authors where au_id = @au_id"

      '为命令对象设定参数
      command.Parameters.Add("@au_id", SqlDbType.VarChar)
      command.Parameters(0).Value = au_id

      '执行查询命令，得到结果集
      '调用SqlDataReader的Read()，查看结果集是否有数据
      '结果集只有一行，使用SqlDataReader的Item()方法取得各列的值
      '赋值给输出参数，将一行中的多列，合并为一个输出参数
      reader = command.ExecuteReader()
      ' The Read result is kept because the reader has to be closed before the same command can
      ' run again.
      bCanRead = reader.Read()
      au_info = Nothing
      If bCanRead = False Then
        '查找不到数据，关闭结果集，引发错误
        reader.Close()
        ' The command is reused, so @au_id is still bound and fills the message's argument;
        ' message 50005 has to exist in sys.messages, severity 16 makes it an error, and WITH
        ' SETERROR sets @@ERROR.
        command.CommandText = "Raiserror (50005, 16, 1, @au_id) with seterror"
        SqlContext.Pipe.ExecuteAndSend(command)
        ' The return value mirrors the error number, against 0 on success.
        Return -50005
      Else
        '查找到数据，赋值给输出参数
        au_info = String.Format("{0} {1} {2} {3}", _
                                reader.Item("address"), _
                                reader.Item("city"), _
                                reader.Item("state"), _
                                reader.Item("zip"))
        '关闭结果集
        reader.Close()
        Return 0
      End If
    End Function

  End Class
End Namespace
