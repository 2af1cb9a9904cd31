/*
 * Describes one stored procedure call as a procedure name plus an ordered list of parameters,
 * which are appended one at a time and read back for execution.
 */
using System.Collections;
using System.Data;

namespace braneto.StoredProcExecution
{
    public class StoredProcedure
    {
        string sProcName;
        ArrayList sParams=new ArrayList();

        public StoredProcedure()
        {
        }

        public void SetParam(string pName, SqlDbType pDataType, string pValue) 
        {
            ParamData data = new ParamData(pName, pDataType, pValue);
            // Parameters keep the order of the SetParam calls, and duplicate names are not
            // checked.
            sParams.Add(data);
        }

        public ArrayList GetParams() 
        {
            if (sParams != null)
                return sParams;
            else
                return null;
        }

        public string ProcName
        {
            get { return sProcName; }
            set { sProcName = value; }
        }

    }
    
}
