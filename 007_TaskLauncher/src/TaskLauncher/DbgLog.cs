/*
 * Writes a debug log file for a test run and echoes chosen messages to the console. Setup must run
 * first: it takes the console from the TLCore singleton, sets the size limit, location, overwrite
 * mode and verbosity, and opens the file. It then writes a header that lists the installed .NET
 * versions, the applications with status Ok or Old, and the printers, with the default printer in
 * bold. The methods ending in 2 write each message to the file and then to the console.
 */
using System;
using Utils;

namespace TaskLauncher
{
  public class DbgLog : AppLogger
  {
    /// <summary>
    /// Put before each listed application and printer, and also after the two list headings.
    /// </summary>
    private const char CHAR_BULLET = '\uE009';

    /// <summary>
    /// Stays null until Setup assigns it, so calling Error2, Fatal2, Info2 or Warning2 before Setup
    /// dereferences null.
    /// </summary>
    ConsoleBase con;

    public DbgLog() : base("TaskProc integral test") {}

    public bool Setup(string logFilepath)
    {
      var tlc = TLCore.Instance;
      con = tlc.con;

      // Set through the type name, so it changes the default for the logger type rather than for
      // this instance alone; 64*1024*1024 = 67108864.
      AppLogger.Def_SizeLimit = 64*1024*1024;
      this.Loc = FileLogger.Location.JOB_FOLDER;
      DupFilenameMode = FileLogger.DuplicateFilenameMode.OverwriteLocked;
      RemoveAtExit = false;
      VerbosityLevel = IXLogger.Verbosity.Debug;

      string errorDetails, errorFilepath;
      // On failure the error goes only to the console, and no header is written.
      if (!this.Open(logFilepath, out errorDetails, out errorFilepath))
      {
        con.Error("Bad open for \"" + logFilepath + "\":\n" + errorDetails);
        return false;
      }

      var sbHeaderInfo = new System.Text.StringBuilder();

      var dotnetvs = Win32.GetDotNetVersionListAsString();
      // An empty or null list gets a line in span markup with a red background instead of a
      // version list.
      if (dotnetvs.IsNullOrEmpty())
        sbHeaderInfo.Append("\n<<Span Background=\"Red\" Foreground=\"White\">>Any .NET not installed<</Span>>\n");
      else
        sbHeaderInfo.Append("\nInstalled .NET version(s):\n" + dotnetvs + "\n");

      sbHeaderInfo.Append(string.Format("\nInstalled Application(s):{0}\n", CHAR_BULLET));
      // Every AppId value is queried; a null info, or any status other than Ok or Old, adds no
      // line.
      foreach (AppId appId in Enum.GetValues(typeof(AppId)))
      {
        var appInfo = tlc.appInfo.GetAppInfo(appId);
        if (appInfo != null)
        {
          if (appInfo.status == AppStatus.Ok)
            sbHeaderInfo.Append(string.Format("{0} {1}\n", CHAR_BULLET, appInfo.fullname));
          else if (appInfo.status == AppStatus.Old)
            sbHeaderInfo.Append(string.Format("{0} {1}. This version is not supported! Please contact support for detail.\n", CHAR_BULLET, appInfo.fullname));
        }
      }

      var printers = PrinterWrapper.GetInstalledPrinters();
      // A null list and an empty list are treated alike; otherwise the default printer is the
      // entry that equals the printer name under ==.
      if (printers == null || printers.Count == 0)
      {
        sbHeaderInfo.Append("<<Span Background=\"Red\" Foreground=\"White\">>There are no printer(s) installed<</Span>>\n");
      }
      else
      {
        var defaultPrinter = PrinterWrapper.GetDefaultPrinter();
        sbHeaderInfo.Append(string.Format("{0} printer(s) installed:{1}\n", printers.Count, CHAR_BULLET));
        foreach (var printer in printers)
        {
          if (defaultPrinter == printer)
            sbHeaderInfo.Append(string.Format("{0} <<Bold>>\"{1}\" [default]<</Bold>>\n", CHAR_BULLET, printer));
          else
            sbHeaderInfo.Append(string.Format("{0} \"{1}\"\n", CHAR_BULLET, printer));
        }
      }


      this.PrintHeader(sbHeaderInfo.ToString(), null);
      return true;
    }

    /// <summary>
    /// Each of these four methods writes to the log file before the console and adds a newline only
    /// to the console copy.
    /// </summary>
    public void Error2(string text)
    {
      Error(text);
      con.Error(text + "\n");
    }

    public void Fatal2(string text)
    {
      Fatal(text);
      con.Error(text + "\n");
    }

    public void Info2(string text)
    {
      Info(text);
      con.Print(text + "\n", 0xFFFFFFFF, 0xFF000000);
    }

    public void Warning2(string text)
    {
      Warning(text);
      con.Warning(text + "\n");
    }
  }
}
