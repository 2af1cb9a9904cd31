/*
 * Runs each stored procedure in a collection, in order, on one shared SQL Server connection,
 * building each command from the procedure's name and parameters. The connection is opened before
 * each procedure and closed after it. It is also closed when any step throws, in which case the
 * exception is swallowed and a fallback value is returned. Only the last procedure's outcome is
 * returned: the rows-affected test, the data set or the scalar.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace braneto.zalnoRia
{
    public class Generics
    {
        SqlConnection Connection;
        SqlDataAdapter sqlDataAdapter;
        DataSet dataSet;

        public Generics(string connectionString)
        {
            Connection = new SqlConnection(connectionString);
        }

        public bool ExecuteNonQuery(StoredProcExecution.StoredProcedureCollection spCollection)
        {
            // This holds only the last procedure's count, and an empty collection leaves it at 0,
            // so the method returns false.
            int RetVal = 0;
            try
            {
                foreach (StoredProcExecution.StoredProcedure sp in spCollection)
                {
                    SqlCommand command = new SqlCommand();
                    int index = 0;

                    // The connection is closed after each procedure and on failure, so each one
                    // opens it again.
                    if (Connection.State != ConnectionState.Open)
                        Connection.Open();

                    command.Connection = Connection;

                    command.CommandType = CommandType.StoredProcedure;
                    command.CommandText = sp.ProcName;

                    // Add appends to the end, so index always points at the parameter that was
                    // just added.
                    foreach (StoredProcExecution.ParamData pData in sp.GetParams())
                    {
                        command.Parameters.Add(pData.pName, pData.pDataType);
                        command.Parameters[index].Value = pData.pValue;
                        index++;
                    }
                    RetVal = command.ExecuteNonQuery();
                    Connection.Close();
                }

                // A procedure that reports -1, for example one that uses SET NOCOUNT ON, also
                // makes this return false.
                if (RetVal > 0)
                    return true;
                else
                    return false;
            }
            catch (Exception)
            {
                // Closes the connection when a procedure fails, and the procedures after it in the
                // collection are not run.
                Connection.Close();
                return false;
            }
        }

        public DataSet ExecuteQuery(StoredProcExecution.StoredProcedureCollection spCollection)
        {
            try
            {
                
                foreach (StoredProcExecution.StoredProcedure sp in spCollection)
                {
                    SqlCommand command = new SqlCommand();
                    // Because each procedure gets a new data set, only the last procedure's tables
                    // are returned.
                    dataSet = new DataSet();
                    int index = 0;

                    if (Connection.State != ConnectionState.Open)
                        Connection.Open();

                    command.Connection = Connection;

                    command.CommandType = CommandType.StoredProcedure;
                    command.CommandText = sp.ProcName;

                    foreach (StoredProcExecution.ParamData pData in sp.GetParams())
                    {
                        command.Parameters.Add(pData.pName, pData.pDataType);
                        command.Parameters[index].Value = pData.pValue;
                        index++;
                    }


                    sqlDataAdapter = new SqlDataAdapter(command);
                    sqlDataAdapter.Fill(dataSet);
                    Connection.Close();
                }
                // With an empty collection, this returns whatever the previous call left in the
                // field, or null on the first call.
                return dataSet;
            }
            catch (Exception)
            {
                Connection.Close();
                // Returns the data set field as it stands, which is usually the failing
                // procedure's empty or partly filled set.
                return dataSet;
            }
        }

        public Object ExecuteScalar(StoredProcExecution.StoredProcedureCollection spCollection)
        {
            Object ret = null;
            try
            {
                
                foreach (StoredProcExecution.StoredProcedure sp in spCollection)
                {
                    SqlCommand command = new SqlCommand();
                    int index = 0;

                    if (Connection.State != ConnectionState.Open)
                        Connection.Open();

                    command.Connection = Connection;

                    command.CommandType = CommandType.StoredProcedure;
                    command.CommandText = sp.ProcName;

                    foreach (StoredProcExecution.ParamData pData in sp.GetParams())
                    {
                        command.Parameters.Add(pData.pName, pData.pDataType);
                        command.Parameters[index].Value = pData.pValue;
                        index++;
                    }
                    // Gives the first column of the first row, or null when there is no row, and
                    // each procedure overwrites the previous result.
                    ret = command.ExecuteScalar();
                    Connection.Close();
                }
                return ret;
            }
            catch (Exception)
            {
                Connection.Close();
                return null;
            }
        }
    }
}
