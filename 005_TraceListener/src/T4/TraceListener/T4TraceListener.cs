/*
 * Collects trace calls from any thread into a lock-free queue and writes them out in batches from
 * a 100 ms timer. Each batch gets local times and rising sequence numbers and is sorted by
 * category. It goes to a trace file, to an error file for error and warning categories, and to a
 * streaming connection when one is configured. BuildPath turns the configured path and the init
 * data into a log folder and file prefix before the timer starts. Close stops the timer and runs
 * one last flush that waits for the lock and then disposes every output.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Security.Permissions;
using System.Configuration;
using System.Linq;
using System.Xml;

namespace T4.TraceListener
{
    static class modShared
    {
        internal const string gcsDefaultCatagory = "Data";
        internal const string gcsFailCatagory = "FAIL";
        internal const string gcsErrorCatagory = "ERROR";
        internal const string gcsWarningCatagory = "WARNING";
        internal const string gcsSystemCatagory = "System";
        internal const string gcsTimingCatagory = "TIMING";
        internal const string gcsSQLErrorCatagory = "SQLERROR";
        internal const string gcsSQLWarningCatagory = "SQLWARNING";
        internal const string gcsEMAILCatagory = "EMAIL";
        internal const string gcsSupportCatagory = "SUPPORT";
        internal const string gcsTxtMsgCatagory = "TXTMSG";

        internal const string gcsCatagory = "Trace";

        /// <summary>
        /// Returns the named attribute's value, or psDefault when the attribute is absent; any
        /// exception, such as a null node or a node with no attribute collection, also yields
        /// psDefault.
        /// </summary>
        internal static string GetAttribute(XmlNode poNode, string psName, string psDefault)
        {
            string sRet;

            try
            {
                if (poNode.Attributes[psName] != null)
                    sRet = poNode.Attributes[psName].Value;
                else
                    sRet = psDefault;
            }
            catch (Exception err)
            {
                sRet = psDefault;
            }

            return sRet;
        }
    }

    public partial class T4TraceListener : System.Diagnostics.TraceListener
    {
        /// <summary>
        /// Log folder set by BuildPath, always ending in a backslash; file names are formed by
        /// appending msFile to it.
        /// </summary>
        private string msPath;
        /// <summary>
        /// File name prefix: the second part of a relative configured path, the part after the last
        /// backslash of an absolute one, or the executable's name when that is empty.
        /// </summary>
        private string msFile;
        private bool mbTiming;
        private bool mbClosed;

        private LockFreeQueue moQueue;
        /// <summary>
        /// Next sequence number, starting at 1000; it is read and advanced only inside OnTimer
        /// while moTimerSyncRoot is held.
        /// </summary>
        private int miSequence;
        private Timer moTimer;
        /// <summary>
        /// Static, so all listener instances in the process share one flush lock; while one
        /// instance flushes, another instance's tick is skipped.
        /// </summary>
        private static readonly object moTimerSyncRoot = new Object();
        private TraceConfiguration moConfig;

        /// <summary>
        /// Output files are created on first write and set back to null when they grow past
        /// MaxFileSize, so the next batch starts a new file.
        /// </summary>
        private TraceFile moTraceFile;
        private TraceFile moErrorFile;
        private TimingFile moTimingFile;
        private TraceConnection moTraceConnection;

        /// <summary>
        /// Set to false in both constructors and read nowhere.
        /// </summary>
        private bool mbDeleteOldFilesRunning;

        public T4TraceListener()
        {
            mbTiming = false;
            mbClosed = false;
            moQueue = new LockFreeQueue();
            miSequence = 1000;
            mbDeleteOldFilesRunning = false;
            CreateListener("");
        }

        public T4TraceListener(string psInitData)
        {
            mbTiming = false;
            mbClosed = false;
            moQueue = new LockFreeQueue();
            miSequence = 1000;
            mbDeleteOldFilesRunning = false;
            CreateListener(psInitData);
        }

        private void CreateListener(String psInitData)
        {
            // With the global lock off and IsThreadSafe returning true, Trace calls this listener
            // without locking; concurrent writers only meet in the lock-free queue.
            Trace.UseGlobalLock = false;
            
            try
            {
                // A missing or unreadable section leaves moConfig null, and the listener falls
                // back to a configuration built from the init data alone.
                moConfig = (TraceConfiguration)ConfigurationManager.GetSection("T4TraceListener");
            }
            catch (Exception err)
            {
            }

            // When the section exists, the init data still replaces its Instance value.
            if (moConfig != null)
                moConfig.Instance = psInitData;
            else
                moConfig = new TraceConfiguration(psInitData);

            // BuildPath must run before anything is written, since msPath and msFile are only set
            // there.
            BuildPath(psInitData);

            if (moConfig.Streaming)
            {
                moTraceConnection = new TraceConnection(moConfig.Path, moConfig.Instance, moConfig);
                moTraceConnection.ReadyForMessages = true;
            }

            // The first tick comes after 100 ms and then every 100 ms; each tick drains the queue.
            moTimer = new Timer(new TimerCallback(OnTimer), null, 100, 100);
            // Prunes old log files matching the file prefix at start-up; WriteToTraceFile repeats
            // this after each rollover.
            FileUtil.DeleteOldFiles(msPath, msFile + "*.T4Trace*Log*", 0, new decimal(1000000000));
        }

        protected override void Dispose(bool disposing)
        {
            Close();
        }

        /// <summary>
        /// Null objects are dropped; others are converted with Visual Basic rules and logged under
        /// the Data category.
        /// </summary>
        public override void Write(object o)
        {
            if (o != null)
                Write(Conversions.ToString(o), modShared.gcsDefaultCatagory);
        }

        public override void Write(object o, string category)
        {
            if (o != null)
                Write(Conversions.ToString(o), category);
        }

        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        public override void WriteLine(String message, String category)
        {
            WriteLineImp(message, category);
        }
        
        public override void Write(String message)
        {
            Write(message, modShared.gcsDefaultCatagory);
        }

        public override void WriteLine(String message)
        {
            WriteLine(message, modShared.gcsDefaultCatagory);
        }

        /// <summary>
        /// Write does not hold text back until a newline; each Write call becomes its own message.
        /// </summary>
        public override void Write(String message, String category)
        {
            WriteLine(message, category);
        }

        public override void WriteLine(object o)
        {
            if (o != null)
                WriteLine(Conversions.ToString(o), modShared.gcsDefaultCatagory);
        }

        public override void WriteLine(object o, String category)
        {
            if (o != null)
                WriteLine(Conversions.ToString(o), category);
        }

        /// <summary>
        /// Fail messages go under FAIL, which OnTimer treats as an error, so they also reach the
        /// error file and the stream.
        /// </summary>
        public override void Fail(String message)
        {
            WriteLine(message, modShared.gcsFailCatagory);
        }

        public override void Fail(String message, String detailMessage)
        {
            WriteLine(message + ", " + detailMessage, modShared.gcsFailCatagory);
        }

        /// <summary>
        /// Only builds and enqueues a message; all file and stream work happens later on the timer
        /// thread, so callers never wait on I/O.
        /// </summary>
        private void WriteLineImp(string message, string category)
        {
            try
            {
                // Once Close has set mbClosed or disposed the timer, new messages are dropped
                // rather than queued where nothing would drain them.
                if (!mbClosed && (moTimer != null))
                {
                    MsgTraceMessage oMessage;

                    oMessage = new MsgTraceMessage();

                    oMessage.Category = category;
                    oMessage.Message = message;
                    // The caller's thread id is captured here because the message is written later
                    // from the timer thread.
                    oMessage.Thread = Thread.CurrentThread.ManagedThreadId.ToString();
                    // Stored as UTC and converted to local time only when OnTimer writes the
                    // batch.
                    oMessage.Time = DateTime.UtcNow;
                    moQueue.Enqueue(oMessage);
                }
            }
            catch (Exception err)
            {
            }
        }

        /// <summary>
        /// Timer callback, also called directly by Close for a final flush. A tick returns at once
        /// if another flush holds the lock, so that tick's messages wait for the next one; once
        /// closed, it waits for the lock instead.
        /// </summary>
        private void OnTimer(System.Object state)
        {
            // Ticks use a zero timeout so a slow flush does not pile up waiting timer threads; the
            // final call from Close waits without limit, so it runs after any flush already in
            // progress.
            if (Monitor.TryEnter(moTimerSyncRoot, mbClosed ? Timeout.Infinite : 0))
            {
                try
                {
                    List<MsgTraceMessage> oErrorList;
                    ICollection oList;
                    List<MsgTraceMessage> oTimingList;
                    bool bNewError;

                    oErrorList = new List<MsgTraceMessage>();
                    oTimingList = new List<MsgTraceMessage>();

                    // Takes every queued message at once, so each batch holds whatever arrived
                    // since the previous flush.
                    oList = moQueue.DequeueAll();
                    if ((oList != null) && (oList.Count > 0))
                    {
                        bNewError = false;
                        foreach (MsgTraceMessage oMsg in oList)
                        {
                            oMsg.Time = oMsg.Time.ToLocalTime();
                            // Numbers follow dequeue order and carry on across batches, e.g. a
                            // first batch of three messages gets 1000, 1001 and 1002.
                            oMsg.Sequence = miSequence;
                            miSequence = miSequence + 1;

                            // Categories are upper-cased before matching, so "error" and "Error"
                            // both count as errors; other categories, such as Data, go only to the
                            // trace file.
                            switch (Strings.UCase(oMsg.Category))
                            {
                                case modShared.gcsErrorCatagory:
                                case modShared.gcsFailCatagory:
                                case modShared.gcsSQLErrorCatagory:
                                case modShared.gcsEMAILCatagory:
                                case modShared.gcsSupportCatagory:
                                case modShared.gcsTxtMsgCatagory:

                                    // These categories mark a new error, which triggers the beep
                                    // below.
                                    oErrorList.Add(oMsg);
                                    bNewError = true;
                                    break;

                                case modShared.gcsWarningCatagory:
                                case modShared.gcsSQLWarningCatagory:

                                    // Warnings go to the error file and the stream but do not set
                                    // bNewError.
                                    oErrorList.Add(oMsg);
                                    break;

                                case modShared.gcsTimingCatagory:

                                    oTimingList.Add(oMsg);
                                    break;
                            }
                        }

                        // always log to the trace log if there is anything
                        if (moConfig.Saving && (oList.Count > 0))
                            moTraceFile = WriteToTraceFile(moTraceFile, false, oList);

                        // The error file receives both error and warning categories; the stream
                        // below receives the same list.
                        if (moConfig.Saving && (oErrorList.Count > 0))
                            moErrorFile = WriteToTraceFile(moErrorFile, true, oErrorList);

                        // Streaming does not check Saving, so errors can be streamed even when
                        // nothing is saved to disk.
                        if (moTraceConnection != null && oErrorList.Count > 0 )
                            moTraceConnection.WriteLine(oErrorList );

                        // mbTiming is set to false in the constructors and nothing sets it true,
                        // so timing messages are not written to a timing file.
                        if (mbTiming && (oTimingList.Count > 0))
                            moTimingFile = WriteToTimingFile(moTimingFile, oTimingList);

                        // Audible cue for new errors, given only while a debugger is attached.
                        if (bNewError && Debugger.IsAttached)
                            Console.Beep(1000, 150);
                    }

                    // Reached only after Close, once the last batch is written, so nothing queued
                    // before closing is lost; fields are nulled so a repeated Close does not
                    // dispose them twice.
                    if (mbClosed)
                    {
                        try
                        {
                            if (moTraceConnection != null)
                            {
                                moTraceConnection.Dispose();
                                moTraceConnection = null;
                            }
                            if (moTraceFile != null)
                            {
                                moTraceFile.Dispose();
                                moTraceFile = null;
                            }
                            if (moErrorFile != null)
                            {
                                moErrorFile.Dispose();
                                moErrorFile = null;
                            }
                            if (moTimingFile != null)
                            {
                                moTimingFile.Dispose();
                                moTimingFile = null;
                            }
                        }
                        catch (Exception err)
                        {
                        }
                    }
                }
                catch (Exception err)
                {
                    try
                    {

                        // Flush failures are reported to the Windows Application event log under
                        // the source "T4", which is created on first use; any failure while doing
                        // that is ignored.
                        if (!(EventLog.SourceExists("T4")))
                            EventLog.CreateEventSource("T4", "Application");

                        EventLog.WriteEntry("T4", "T4TraceListener::OnTimer Error: " + err.ToString(), EventLogEntryType.Error);
                    }
                    catch (Exception err2)
                    {
                    }
                }
                finally
                {
                    // Released in finally so an exception during a flush cannot lock out later
                    // ticks.
                    Monitor.Exit(moTimerSyncRoot);
                }
            }
        }

        /// <summary>
        /// Appends a batch to poFile, creating the file first when it is null, and returns the file
        /// to keep using, or null once it has passed MaxFileSize.
        /// </summary>
        private TraceFile WriteToTraceFile(TraceFile poFile, bool pbErrorLog, ICollection poList)
        {
            TraceFile oFile;
            ArrayList oHeaderList;

            oFile = poFile;
            oHeaderList = new ArrayList();

            if (oFile == null)
            {
                oFile = new TraceFile(msPath + msFile, moConfig.Instance, pbErrorLog);
                // A new file starts with the TraceInitData lines, written ahead of the batch in
                // the same call.
                oHeaderList.AddRange(TraceInitData());
            }

            oHeaderList.AddRange(poList);
            oFile.WriteLine(oHeaderList);

            // The size is checked after writing, so a file can exceed MaxFileSize by up to one
            // batch before it is closed.
            if (oFile.FileSize > moConfig.MaxFileSize)
            {
                // Close the existing file and create a new one
                oFile.Dispose();
                oFile = null;

                // Same pruning as at start-up, now that a finished file has been added.
                FileUtil.DeleteOldFiles(msPath, msFile + "*.T4Trace*Log*", 0, new decimal(1000000000));
            }

            return oFile;
        }
        
        /// <summary>
        /// Compares dotted versions by major, then minor, then build, ignoring any fourth part; for
        /// example "2.1.0" against "2.0.9" returns true at the minor step. Strings with fewer than
        /// three parts throw IndexOutOfRangeException, and non-numeric parts throw FormatException.
        /// </summary>
        private bool IsNewerVersion(string psNewer, string psOlder)
        {
            int iMajorNew;
            int iMinorNew;
            int iBuildNew;
            int iMajorOld;
            int iMinorOld;
            int iBuildOld;
            string[] laVersion;

            laVersion = Strings.Split(psNewer, ".");
            iMajorNew = System.Convert.ToInt32(laVersion[0]);
            iMinorNew = System.Convert.ToInt32(laVersion[1]);
            iBuildNew = System.Convert.ToInt32(laVersion[2]);

            laVersion = Strings.Split(psOlder, ".");
            iMajorOld = System.Convert.ToInt32(laVersion[0]);
            iMinorOld = System.Convert.ToInt32(laVersion[1]);
            iBuildOld = System.Convert.ToInt32(laVersion[2]);

            if (iMajorNew > iMajorOld)
                return true;
            if (iMajorNew == iMajorOld && iMinorNew > iMinorOld)
                return true;
            if (iMajorNew == iMajorOld && iMinorNew == iMinorOld && iBuildNew > iBuildOld)
                return true;

            return false;
        }

        /// <summary>
        /// Follows the same pattern as WriteToTraceFile for timing batches, without header lines or
        /// pruning of old files.
        /// </summary>
        private TimingFile WriteToTimingFile(TimingFile poFile, ICollection poList)
        {
            TimingFile oFile;

            oFile = poFile;

            if (oFile == null)
                oFile = new TimingFile(msPath + msFile, moConfig.Instance);

            oFile.WriteLine(poList);

            if (oFile.FileSize > moConfig.MaxFileSize)
            {
                // Close the existing file and create a new one
                oFile.Dispose();
                oFile = null;
            }

            return oFile;
        }
        
        /// <summary>
        /// Sets msPath and msFile from moConfig.Path and the init data, then makes sure the folder
        /// exists.
        /// </summary>
        private void BuildPath(string psInitData)
        {
            bool bDriveOK;
            string sAppPath;
            string[] laPath;
            int liPointer;

            // Check if the trace listener is configured with a drive and file for trace logs
            if (Strings.InStr(moConfig.Path, ":\\") == 0 && !moConfig.Path.StartsWith("/"))
            {
                // No drive specified so, system will save to the application folder (without the bin) under \Trace\

                sAppPath = System.Windows.Forms.Application.StartupPath;  // returns path including the bin
                // With a relative path the root is the startup folder without a trailing bin, e.g.
                // C:\App\bin\ becomes C:\App.
                if (Strings.Right(sAppPath, 1) == "\\")
                    sAppPath = Strings.Left(sAppPath, (Strings.Len(sAppPath) - 1));

                if (Strings.UCase(Strings.Right(sAppPath, 3)) == "BIN")
                {
                    // Remove the bin
                    sAppPath = Strings.Left(sAppPath, (Strings.Len(sAppPath) - 3)); // removes the bin
                }

                // Remove the traling backslash
                if (Strings.Right(sAppPath, 1) == "\\")
                    sAppPath = Strings.Left(sAppPath, (Strings.Len(sAppPath) - 1));

                // Only the first two backslash-separated parts of a relative path are used, as the
                // folder under Trace and the file prefix; "Logs\Svc" under C:\App gives msPath
                // C:\App\Trace\Logs\ and msFile Svc.
                laPath = Strings.Split(moConfig.Path, "\\");
                if (laPath.Length > 1)
                {
                    msPath = laPath[0];
                    msFile = laPath[1];
                }
                else
                {
                    msPath = laPath[0];
                    msFile = "";
                }

                msPath = sAppPath + "\\Trace\\" + msPath + "\\";
            }
            else
            {
                // For an absolute path everything after the last backslash is the file prefix; Mid
                // is 1-based, so liPointer + 2 starts just after the backslash, and "D:\Logs\Svc"
                // gives msPath D:\Logs\ and msFile Svc.
                liPointer = moConfig.Path.LastIndexOf("\\");
                if (liPointer > 0)
                {
                    msPath = Strings.Left(moConfig.Path, liPointer);
                    msFile = Strings.Mid(moConfig.Path, liPointer + 2);
                }
                else
                {
                    msPath = moConfig.Path;
                    msFile = "";
                }
                if (Strings.Right(msPath, 1) != "\\")
                    msPath += "\\";
            }

            // Init data without a comma is taken as an instance name and becomes a subfolder, e.g.
            // "Main" turns D:\Logs\ into D:\Logs\Main\.
            if (string.IsNullOrWhiteSpace(psInitData) == false && (psInitData.Contains(",") == false))
            {
                msPath = msPath + psInitData + "\\";
            }

            // An empty prefix falls back to the executable's name without its extension.
            if (msFile == "")
                msFile = Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath);

            // Compares the start of the path with the logical drive roots; an unknown drive is
            // replaced by C so logging can still go ahead.
            bDriveOK = false;
            foreach (String driveName in Directory.GetLogicalDrives())
            {
                if (msPath.StartsWith(driveName, StringComparison.OrdinalIgnoreCase))
                {
                    bDriveOK = true;
                    break;
                }
            }

            // Only the first character is replaced, e.g. Q:\Logs\ becomes C:\Logs\.
            if (bDriveOK == false)
            {
                // Changes the drive to be the C drive
                msPath = "C" + msPath.Substring(1);
            }

            try
            {
                // Failures to create the folder are ignored here.
                if (!Directory.Exists(msPath))
                    Directory.CreateDirectory(msPath);
            }
            catch (Exception err)
            {
            }
        }

        /// <summary>
        /// Sets mbClosed before stopping the timer so WriteLineImp stops queuing, then flushes what
        /// is left and disposes every output through OnTimer.
        /// </summary>
        public override void Close()
        {
            mbClosed = true;
            if (moTimer != null)
            {
                // Disposing the timer does not wait for a callback that is already running;
                // OnTimer's unlimited wait on the lock covers that case.
                moTimer.Dispose();
                moTimer = null;
            }
            OnTimer(null);
        }

        /// <summary>
        /// Flushes only the trace and error files, and does so without taking the flush lock; the
        /// timing file and the stream are left alone.
        /// </summary>
        public override void Flush()
        {
            if (moTraceFile != null)
                moTraceFile.Flush();
            if (moErrorFile != null)
                moErrorFile.Flush();
        }

        /// <summary>
        /// Left empty so that indentation never reaches the log.
        /// </summary>
        protected override void WriteIndent()
        {
            // For v4.0, we can't write a number of tabs for the trace log
        }

        /// <summary>
        /// Not called, since WriteIndent writes nothing.
        /// </summary>
        private string GetIndent()
        {
            return new string(' ', IndentLevel * IndentSize);
        }

        public override string Name
        {
            get
            {
                return base.Name;
            }
            set
            {
                base.Name = value;
            }
        }

        /// <summary>
        /// Returning true, with UseGlobalLock set to false in CreateListener, lets Trace call this
        /// listener from many threads at once.
        /// </summary>
        public override bool IsThreadSafe
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Names the OS from Platform and the major and minor version, e.g. Win32NT 6.1 gives
        /// "Windows 7". An unlisted minor under major 5 or 6 keeps "Unrecognised", and other majors
        /// fall back to the version string. The result is the OperatingSystem text, a dash and the
        /// name.
        /// </summary>
        public string GetOSVersion()
        {
            System.OperatingSystem osInfo;
            string osVersion = "Unrecognised";

            osInfo = System.Environment.OSVersion;

            switch (osInfo.Platform)
            {
                case PlatformID.Win32Windows:
                    switch (osInfo.Version.Minor)
                    {
                        case 0:
                            osVersion = "Windows 95";
                            break;
                        case 10:
                            if (osInfo.Version.Revision.ToString() == "2222A")
                                osVersion = "Windows 98SE";
                            else
                                osVersion = "Windows 98";
                            break;
                        case 90:
                            osVersion = "Windows Me";
                            break;
                        default:
                            osVersion = osInfo.Version.ToString();
                            break;
                    }
                    break;

                case PlatformID.Win32NT:
                    switch (osInfo.Version.Major)
                    {
                        case 3:
                            osVersion = "Windows NT 3.51";
                            break;
                        case 4:
                            osVersion = "Windows NT 4.0";
                            break;
                        case 5:
                            switch (osInfo.Version.Minor)
                            {
                                case 0:
                                    osVersion = "Windows 2000";
                                    break;
                                case 1:
                                    osVersion = "Windows XP";
                                    break;
                                case 2:
                                    osVersion = "Windows Server 2003";
                                    break;
                            }
                            break;
                        case 6:
                            switch (osInfo.Version.Minor)
                            {
                                case 0:
                                    osVersion = "Windows Vista/Server 2008";
                                    break;
                                case 1:
                                    osVersion = "Windows 7";
                                    break;
                                case 2:
                                    osVersion = "Windows 8/Server 2012";
                                    break;
                            }
                            break;
                        default:
                            osVersion = osInfo.Version.ToString();
                            break;
                    }
                    break;
            }

            return string.Format("{0} - {1}", osInfo.ToString(), osVersion);
        }

        /// <summary>
        /// Reads processor details from Windows environment variables; a missing variable is
        /// formatted as an empty string.
        /// </summary>
        public string GetCPUVersion()
        {
            string sCores;
            string sArchitecture;
            string sIdentifer;
            string sLevel;
            string sRevision;

            sCores = Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS");
            sArchitecture = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE");
            sIdentifer = Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER");
            sLevel = Environment.GetEnvironmentVariable("PROCESSOR_LEVEL");
            sRevision = Environment.GetEnvironmentVariable("PROCESSOR_REVISION");

            return string.Format("Architecture: {0}, Level: {1}, Revision: {2}, Identifier: {3}, Cores: {4}", sArchitecture, sLevel, sRevision, sIdentifer, sCores);
        }

        /// <summary>
        /// Returns the log folder of the first listener in Trace.Listeners whose type is exactly
        /// T4TraceListener, so subclasses are passed over; when there is none, a fixed default
        /// folder is used.
        /// </summary>
        public static string GetPath()
        {
            string sPath;
            string sDrive;
            bool bDriveOK;

            sPath = "d:\\t4\\trace\\";
            foreach (System.Diagnostics.TraceListener oListener in System.Diagnostics.Trace.Listeners)
            {
                if (oListener.GetType() == typeof(T4TraceListener))
                {
                    sPath = ((T4TraceListener)oListener).msPath;
                    break;
                }
            }

            // Compares the first three characters, such as "D:\", with each drive root; when
            // nothing matches, the first letter becomes C, and the folder is created if it is
            // missing.
            sDrive = Strings.Left(sPath, 3).ToUpper();
            bDriveOK = false;
            foreach (String driveName in Directory.GetLogicalDrives())
            {
                if (Strings.UCase(sDrive) == Strings.UCase(driveName))
                {
                    bDriveOK = true;
                    break;
                }
            }

            if (bDriveOK == false)
            {
                // Changes the drive to be the C drive
                sPath = "C" + sPath.Substring(1);
            }

            try
            {
                if (!Directory.Exists(sPath))
                    Directory.CreateDirectory(sPath);
            }
            catch (Exception err)
            {
            }

            return sPath;
        }

    }
}
