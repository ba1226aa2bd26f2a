/*
 * Writes timing messages as comma-separated lines to a file named from the path prefix, the
 * instance, the process id, and the creation date and time, ending in _Timing.csv. Each WriteLine
 * opens the file in append mode with ASCII encoding, writes the batch and closes it, so no handle
 * is held between calls and Dispose has nothing to release. Errors are swallowed.
 */
using System;
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections;
using System.Text;

namespace T4.TraceListener
{
    class TimingFile: IDisposable
    {
        private string msFilename;
        private long mlFileSize;

        public TimingFile(string psPathFile, string psInstance)
        {
            string lsProcessID;
            string lsInstance;

            try
            {
                lsProcessID = System.Diagnostics.Process.GetCurrentProcess().Id.ToString();

                lsInstance = "";
                // An empty instance adds nothing to the name, so no extra underscore appears.
                if (psInstance != "")
                    lsInstance = psInstance + "_";

                msFilename = string.Format("{0}_{1}{2}_{3:yyyyMMdd}_{4:HHmmss}_Timing.csv", psPathFile, lsInstance, lsProcessID, DateAndTime.Now, DateAndTime.Now);
                
                // Starts at zero and is not changed anywhere in this class.
                mlFileSize = 0;
            }
            catch (Exception err)
            {
            }
        }

        public void Dispose()
        {
            
        }

        public void WriteLine(ICollection poList)
        {
            StreamWriter oWriter;

            try
            {
                oWriter = new StreamWriter(msFilename, true, Encoding.ASCII);
                foreach (MsgTraceMessage oMessage in poList)
                {
                    oWriter.Write(string.Format("{0:dd MMM yyyy HH:mm:ss.fff}", oMessage.Time));
                    oWriter.Write(",");
                    oWriter.Write(oMessage.Thread);
                    oWriter.Write(",");
                    oWriter.Write(oMessage.Category);
                    oWriter.Write(",");
                    // Spaces inside the trimmed message become commas so each word gets its own
                    // column, e.g. "Load 120 ms" becomes Load,120,ms.
                    oWriter.Write(Strings.Replace(Strings.Trim(oMessage.Message), " ", ",", 1, -1, CompareMethod.Binary));
                    oWriter.Write(oWriter.NewLine);
                }
                oWriter.Flush();
                oWriter.Close();
            }
            catch (Exception err)
            {
            }
        }

        public long FileSize
        {
            get
            {
                return mlFileSize;
            }
        }
    }
}
