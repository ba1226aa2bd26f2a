/*
 * Appends batches of trace lines to a log file that the constructor opens and that stays open
 * until Dispose. The constructor builds a name from the path, the optional instance, the process
 * id and the start time. It opens that name for append with read and write sharing and caches its
 * length. WriteLine formats and flushes each batch, then refreshes the cached length that FileSize
 * returns. Every member catches its own exceptions, so if the open fails the writer stays null and
 * later calls do nothing.
 */
using System;
using System.IO;
using System.Collections;
using System.Text;

namespace T4.TraceListener
{
    /// <summary>
    /// Trace or error log file, held open between batches. The name is
    /// &lt;path&gt;_&lt;instance_&gt;&lt;pid&gt;_&lt;yyyyMMdd&gt;_&lt;HHmmss&gt;.T4TraceLog (or .T4TraceErrorLog), which the
    /// listener's pruning pattern *.T4Trace*Log* finds.
    /// </summary>
    class TraceFile : IDisposable
    {
        private string msFilename;
        private StreamWriter moWriter;
        private long mlFileSize;

        public TraceFile(string psPathFile, string psInstance, bool pbErrorLog)
        {
            string lsInstance;

            try
            {
                lsInstance = "";
                if (!string.IsNullOrEmpty(psInstance))
                    lsInstance = psInstance + "_";

                // For example, path C:\logs\App, instance A, process 4242 and a start of 3 Dec
                // 2012 10:05:07 give C:\logs\App_A_4242_20121203_100507.T4TraceLog.
                msFilename = string.Format("{0}_{1}{2}_{3:yyyyMMdd}_{3:HHmmss}.{4}", psPathFile, lsInstance, System.Diagnostics.Process.GetCurrentProcess().Id, DateTime.Now, pbErrorLog ? "T4TraceErrorLog" : "T4TraceLog");
                // The encoding is UTF-8 without a byte order mark. Append mode continues a file
                // that already has this name.
                moWriter = new StreamWriter(new FileStream(msFilename, FileMode.Append, FileAccess.Write, FileShare.ReadWrite), new UTF8Encoding(false));
                // When an existing file is appended to, the size starts at that file's length, not
                // at zero.
                mlFileSize = moWriter.BaseStream.Length;
            }
            catch (Exception err)
            {
            }
        }

        public void Dispose()
        {
            try
            {
                // The writer is set to null after closing, so a second Dispose does nothing.
                if (moWriter != null)
                {
                    moWriter.Flush();
                    moWriter.Close();
                    moWriter = null;
                }
            }
            catch (Exception err)
            {
            }
        }

        /// <summary>
        /// Trace messages are written as "time sequence thread category message", tab separated;
        /// anything else (the header lines) as its text.
        /// </summary>
        public void WriteLine(ICollection poList)
        {
            try
            {
                if (moWriter == null)
                    return;

                foreach (object oItem in poList)
                {
                    // Time to the millisecond, sequence, thread, category and message, in that
                    // column order.
                    if (oItem is MsgTraceMessage oMessage)
                        moWriter.WriteLine(string.Format("{0:yyyy/MM/dd HH:mm:ss.fff}\t{1}\t{2}\t{3}\t{4}", oMessage.Time, oMessage.Sequence, oMessage.Thread, oMessage.Category, oMessage.Message));
                    else
                        moWriter.WriteLine(Convert.ToString(oItem));
                }
                // The flush comes before the length is read, so the size includes the lines just
                // written.
                moWriter.Flush();
                mlFileSize = moWriter.BaseStream.Length;
            }
            catch (Exception err)
            {
            }
        }

        public void Flush()
        {
            try
            {
                if (moWriter != null)
                    moWriter.Flush();
            }
            catch (Exception err)
            {
            }
        }

        /// <summary>
        /// FileSize is refreshed only by the constructor and WriteLine, not by Flush.
        /// </summary>
        public long FileSize
        {
            get
            {
                return mlFileSize;
            }
        }
    }
}
