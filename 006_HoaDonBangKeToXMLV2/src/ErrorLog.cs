using System;
using System.IO;

namespace CommonLog
{
    /// <summary>
    /// File log of the service: each entry is appended to the given file, which is started anew past 10 MB.
    /// </summary>
    public static class ErrorLog
    {
        public static void WriteToErrorLog(string path, string strMSG, string strTrace, string strTitleFunction)
        {
            FileInfo f = new FileInfo(path);
            if (f.Exists && f.Length > 10000000) // 10MB
                f.Delete();
            using (StreamWriter stwOUT = new StreamWriter(path, true))
            {
                stwOUT.Write("#Title: " + strTitleFunction + "\r\n");
                stwOUT.Write("#Message: " + strMSG + "\r\n");
                stwOUT.Write("#StackTrace: " + strTrace + "\r\n");
                stwOUT.Write("#Date/Time: " + DateTime.Now.ToString() + "\r\n");
                stwOUT.Write("================================================\r\n");
            }
        }
    }
}
