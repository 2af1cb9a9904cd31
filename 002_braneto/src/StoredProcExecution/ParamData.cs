/*
 * Holds one stored procedure parameter as its name, its SQL type and a string value that is later
 * assigned to the command parameter.
 */
using System.Data;

namespace braneto.StoredProcExecution
{
    public struct ParamData
    {
        public string pName;
        public string pValue;
        public SqlDbType pDataType;

        public ParamData(string pName, SqlDbType pDataType, string pValue)
        {
            this.pName = pName;
            this.pDataType = pDataType;
            this.pValue = pValue;
        }
    }
}
