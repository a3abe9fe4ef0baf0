/*
 * Guards author updates from trigger context by querying the inserted and deleted tables over the
 * in-process context connection, rolling back the ambient transaction on a match or on any
 * exception.
 */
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
        SqlConnection connection = new SqlConnection("Context Connection=true");
        SqlCommand command = new SqlCommand();
        command.Connection = connection;
        // Matches authors whose contract went from 1 to 0 and who hold over 30 percent royalty; an
        // author on two such titles counts 2.
        command.CommandText = "select count(i.contract) from inserted i join " + "deleted d on i.au_id = d.au_id  " + "join titleauthor ta on i.au_id = ta.au_id  " + "where i.contract = 0 and d.contract = 1  " + "and ta.royaltyper > 30 ";

        try
        {
            connection.Open();
            int result = (int)command.ExecuteScalar();

            if (result > 0)
            {
                System.Transactions.Transaction.Current.Rollback();
            }
        }
        catch (Exception)
        {
            // A failed check must not let the update stand.
            System.Transactions.Transaction.Current.Rollback();
        }
    }
}
