/*
 * Builds the header lines for a new trace or error file. They give the process name, id and start
 * time, the entry assembly's full name, and the machine, user and CLR version, then the OS and CPU
 * text from helper methods.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Reflection;

namespace T4.TraceListener
{
    public partial class T4TraceListener
    {
        /// <summary>
        /// Header lines written at the top of each new trace and error file.
        /// </summary>
        private ICollection TraceInitData()
        {
            ArrayList oLines;
            Process oProcess;
            Assembly oEntry;

            oLines = new ArrayList();
            // Any exception stops collection but keeps the lines already added, so the header may
            // be partial or empty.
            try
            {
                oProcess = Process.GetCurrentProcess();
                oEntry = Assembly.GetEntryAssembly();

                oLines.Add(string.Format("Process: {0} ({1}), Started: {2:yyyy/MM/dd HH:mm:ss}", oProcess.ProcessName, oProcess.Id, oProcess.StartTime));
                // GetEntryAssembly can return null, and the Application line is then left out.
                if (oEntry != null)
                    oLines.Add(string.Format("Application: {0}", oEntry.GetName().FullName));
                oLines.Add(string.Format("Machine: {0}, User: {1}, CLR: {2}", Environment.MachineName, Environment.UserName, Environment.Version));
                oLines.Add(string.Format("OS: {0}", GetOSVersion()));
                oLines.Add(string.Format("CPU: {0}", GetCPUVersion()));
            }
            catch (Exception err)
            {
            }

            return oLines;
        }
    }
}
