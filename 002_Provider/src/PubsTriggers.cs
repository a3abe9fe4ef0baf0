using System;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Microsoft.SqlServer.Server;

public class PubsTriggers
{
    public static void AddToObsolete()
    {
    }

    public static void AuthorCheckContract()
    {
        SqlCommand command = null;

        try
        {
            // The cast requires the first column of the first row to be a non-null int.
            int result = (int)command.ExecuteScalar();

            // Only a positive count takes this branch; zero or negative counts fall through.
            if (result > 0)
            {
            }
        }
        catch (Exception)
        {
        }
    }
}
