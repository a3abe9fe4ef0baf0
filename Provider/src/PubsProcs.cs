/*
 * Exposes four static methods as SQL Server CLR stored procedures. The two with an out parameter
 * set it to SqlString.Null, and getAuthorWithErrors also returns 0 to its caller.
 */
using System.Data.SqlClient;
using Microsoft.SqlServer.Server;
using System.Data.SqlTypes;

public class PubsProcs
{
    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void getAuthorsByState(SqlString state)
    {
    }

    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void getAuthorInfo(SqlString au_id, out SqlString au_info)
    {
        // An out parameter must be assigned before returning, and SqlString.Null reaches the
        // caller as SQL NULL.
        au_info = SqlString.Null;
    }

    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void getAuthorMessage(SqlString au_id)
    {
    }

    [Microsoft.SqlServer.Server.SqlProcedure]
    public static SqlInt32 getAuthorWithErrors(SqlString au_id, out SqlString au_info)
    {
        au_info = SqlString.Null;
        // return success code
        return 0;
    }
}
