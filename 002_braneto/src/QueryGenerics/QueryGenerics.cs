/*
 * Runs raw SQL text against one SQL Server connection that is created once and opened only for the
 * span of each call. A finally block closes it even when the command throws. Each method builds a
 * fresh command, so calls share only the connection and whatever command, adapter and data set the
 * last call left in the fields. The caller must supply a complete query string.
 */
using System;
using System.Data.SqlClient;
using System.Data;

namespace braneto.QueryGenerics
{
    public class QueryGenerics
    {
        SqlCommand command;
        SqlConnection connection;
        SqlDataAdapter sqlDataAdapter;
        DataSet dataSet;

        public QueryGenerics(string connectionString)
        {
            connection = new SqlConnection(connectionString);
        }

        public int ExecuteNonQuery(string query)
        {
            int RetVal = 0;
            command = new SqlCommand();

            command.Connection = connection;
            
            command.CommandType = CommandType.Text;
            command.CommandText = query;

            connection.Open();
            try
            {
                // This is the rows-affected count for INSERT, UPDATE or DELETE, and -1 for other
                // statements.
                RetVal=command.ExecuteNonQuery();
            }
            finally
            {
                connection.Close();
            }

            return RetVal;
        }

        public DataSet ExecuteQuery(string query)
        {
            
            dataSet = new DataSet();
            command = new SqlCommand();

            command.Connection = connection ;
            command.CommandText = query;

            connection.Open();
            try
            {
                sqlDataAdapter = new SqlDataAdapter(command);
                // Fill adds one table to the data set for each result set that the query returns.
                sqlDataAdapter.Fill(dataSet);
            }
            finally
            {
                connection.Close();
            }
            
            return dataSet;
        }
        public Object ExecuteScalar(string query)
        {
            command = new SqlCommand();

            command.Connection = connection;
            command.CommandType = CommandType.Text;
            command.CommandText = query;

            connection.Open();
            Object ret;
            try
            {
                ret = command.ExecuteScalar();
            }
            finally
            {
                connection.Close();
            }

            return ret;
        }
        public SqlDataAdapter SQLDataAdapter()
        {
            // The adapter gets an empty select text and the connection, which is not opened here,
            // so the caller sets its commands before using it.
            sqlDataAdapter = new SqlDataAdapter("", connection);
            return sqlDataAdapter;
        }
    }
}
