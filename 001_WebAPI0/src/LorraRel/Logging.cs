/*
 * Appends timestamped lines to a log file opened once in the constructor, emptying the file first
 * when it already exceeds the size cap. The overloads prefix the stored info text and managed
 * thread id, and every write is flushed at once. After a failed open or Shutdown, logging calls do
 * nothing.
 */
using System;
using System.Linq;
using System.IO;
using System.Threading;

namespace LorraRel {
  public class Logging {
    #region Class variables
    protected TextWriter debugFile = null;
    protected string infoText;
    #endregion

    #region Constructor
    public Logging(string logPath, string fileName, string initMsg, string info) {
      infoText = info;
      // Cap in bytes: 30 * 1024 * 1024 = 31,457,280.
      int MaxLogFileSize = 30 * 1024 * 1024; // 30 MB
      try {        
        if (!Directory.Exists(logPath)) {
          Directory.CreateDirectory(logPath);
        }

        // FileShare.ReadWrite lets other handles read or write the file while it stays open here.
        FileStream fs = File.Open(logPath + "\\" + fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
        if (fs.Length > MaxLogFileSize) {
          fs.Close();
          // Reopening with Truncate starts the oversized file from zero length.
          fs = File.Open(logPath + "\\" + fileName, FileMode.Truncate, FileAccess.Write, FileShare.ReadWrite);
        }
        // The synchronized wrapper serializes writes arriving from several threads.
        debugFile = TextWriter.Synchronized(new StreamWriter(fs));
        debugFile.WriteLine(initMsg);
        debugFile.Flush();
      } catch (Exception) {
        // A null writer disables logging rather than throwing.
        debugFile = null;
      }
    }
    #endregion

    public void Shutdown() {
      if (debugFile != null) {
        debugFile.Close();
        // Clearing the field makes a second Shutdown do nothing.
        debugFile = null;
      }
    }

    public void LogMessage(string msg) {
      if (debugFile != null) {
        debugFile.WriteLine(String.Format("{0:yyyy/MM/dd HH:mm:ss:fff}", DateTime.Now) + ": " + msg);
        debugFile.Flush();
      }
    }

    // Log with current message thread Id and direction marker
    public void LogMessage(string direction, string msg) {
      if (direction != "") {
        LogMessage(infoText + ": Id=" + Thread.CurrentThread.ManagedThreadId + " " + direction + " " + msg);
      }
      else {
        LogMessage(infoText + ": Id=" + Thread.CurrentThread.ManagedThreadId + " " + msg);        
      }
    }
    
    public void LogMessage(string direction, string msg, string subInfoText) {
      // Empty infoText yields subInfoText alone; "A" with "B" yields "A:B".
      string infoText2 = infoText == "" ? subInfoText : infoText + ":" + subInfoText;
      if (direction != "") {
        LogMessage(infoText2 + ": Id=" + Thread.CurrentThread.ManagedThreadId + " " + direction + " " + msg);
      }
      else {
        LogMessage(infoText2 + ": Id=" + Thread.CurrentThread.ManagedThreadId + " " + msg);
      }
    }

  }    
}
