/*
 * Appends timestamped, tagged lines to a log file beside the executing assembly. The constructor
 * derives the directory from the assembly path and creates the file if it is absent. Log then
 * opens the file in append mode, writes one line, flushes and closes it for every message. Both
 * steps hold the same static lock, so lines from concurrent callers in this process do not
 * interleave.
 */
using System;
using System.IO;
using System.Reflection;

namespace SolnoVio
{
    class MessageCenter
    {
        private static readonly object _lock = new object();

        private static MessageCenter objMessageCenter = null;

        public static MessageCenter getInstance()
        {
            if (objMessageCenter == null) objMessageCenter = new MessageCenter();
            return objMessageCenter;
        }

        string lastLogFileName = "";

        private string myAssemblyPath = String.Empty;

        public MessageCenter()
        {
            Assembly currentAssembly = Assembly.GetExecutingAssembly();
            // The path is shortened by a fixed number of characters, and the file name is then
            // joined with a backslash.
            myAssemblyPath = currentAssembly.Location; myAssemblyPath = myAssemblyPath.Substring(0, myAssemblyPath.Length - 11);

            lastLogFileName = "Cyvelin-A.log";
            filename = myAssemblyPath + "\\" + lastLogFileName;
            lock (_lock)
            {
                if (!File.Exists(filename))
                {
                    FileStream fileStream;
                    fileStream = File.Create(filename);
                    fileStream.Close();
                }
                
            }
        }

        string filename = "";

        public void Log(string tag, string message)
        {
            lock (_lock)
            {
                StreamWriter logWriter;
                logWriter = new StreamWriter(filename, true);
                logWriter.WriteLine(String.Format("{0:u} {1} {2}", DateTime.Now, tag, message));
                logWriter.Flush();
                logWriter.Close();
            }
            
        }
        
    }
}
