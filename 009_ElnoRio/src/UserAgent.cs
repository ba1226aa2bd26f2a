/*
 * Reports the running application's name and this assembly's version, plus fixed build and key
 * values.
 */
using System;
using System.Reflection;

namespace ElnoRio
{
  internal static class UserAgent
  {
    public static string Application
    {
      get
      {
        var application = AppDomain.CurrentDomain.FriendlyName;
        // Every occurrence is removed, so "Trader.vshost.exe" becomes "Trader".
        application = application.Replace(".exe", string.Empty);
        return application.Replace(".vshost", string.Empty);
      }
    }

    public static string Version
    {
      get
      {
        var assembly = Assembly.GetExecutingAssembly();
        return assembly.GetName().Version.ToString();
      }
    }
    /// <summary>
    /// Available for future use.
    /// </summary>
    public static ulong Build
    {
      // Always returns zero.
      get { return 0; }
    }

    /// <summary>
    /// Available for future use.
    /// </summary>
    public static string Key
    {
      get { return string.Empty; }
    }
  }
}
