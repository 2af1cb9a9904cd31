/*
 * Appends one timestamped message line to a text file named by the caller, opening and closing the
 * file on each call.
 */
using System;
using System.IO;

namespace braneto.ErrorHandlerHelper
{
    public class ErrorLog
    {
        public ErrorLog()
        {
        }

        public void LogWriter(string sPathName, string sErrMsg)
        {
            // Each line carries the time it is written.
            string sLogFormat = DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToLongTimeString() + " ==> ";
            // The true argument makes the writer append, and it creates the file if it does not
            // exist.
            StreamWriter sw = new StreamWriter(sPathName, true);
            sw.WriteLine(sLogFormat + sErrMsg);
            sw.Flush();
            sw.Close();
        }
    }
}
