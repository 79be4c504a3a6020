/*
 * Keeps the task-processing log as an XML file at TPPath and deletes any existing file when it
 * opens. Each Ok, Warning, Error, Debug and Info call is mirrored to con, so con must be assigned
 * before logging. A helper writes a separate log at HelperLogPath; TryAppendFromTPHelperLog merges
 * it into the current entry and always deletes it. Callers set TPPath, call Setup, and call
 * ClearTPHelperLog before each helper call and TryAppendFromTPHelperLog after it.
 */
using System;
using System.IO;
using Utils;

namespace TaskLauncher
{
  // Manage TaskProc log
  internal class TPLog : XmlLogger
  {
    // See TPLog.Setup() and TaskProc.cs
    internal string TPPath { get; set; }

    /// <summary>
    /// Read and then deleted on every append attempt, so each file is merged at most once.
    /// </summary>
    internal string HelperLogPath { get; set; }

    /// <summary>
    /// Assigned from outside; every override below writes through it.
    /// </summary>
    internal ConsoleBase con;
    private readonly TLCore tlc;

    internal TPLog(TLCore tlc)
    {
      this.tlc = tlc;
      LogLocation = LogLocationKind.CustomFile;
      ExistingFileAction = ExistingFileActionKind.Delete;
    }

    internal bool Setup(out string errorDetails, out string errorFilepath)
    {
      return Open(TPPath, out errorDetails, out errorFilepath);
    }

    internal void Cleanup()
    {
      Close();
    }

    internal bool TryAppendFromTPHelperLog_IfVerbose(RC rc, bool tpLogMustExists = true)
    {
      // Below Debug2 it returns true without reading, and the helper log file is then not deleted.
      return Level < Verbosity.Debug2 || TryAppendFromTPHelperLog(rc, tpLogMustExists);
    }

    internal bool TryAppendFromTPHelperLog(RC rc, bool tpLogMustExists = true, string titleText = null)
    {
      bool appenedWell = false;

      // When the log isn't open nothing is read, but the helper file is still deleted and false is
      // returned.
      if (IsOpened)
      {
        string sXmlBody, sError;
        if (appenedWell = TryReadRecords(HelperLogPath, out sXmlBody, out sError))
        {
          // A null titleText concatenates as "", so the title starts with " From:".
          var sLogTitle = titleText + " From: \"" + FSExtensions.ToTempVariablePath(HelperLogPath) + "\"";

          // The entry kind depends only on whether rc is RC.Ok.
          var rec = PushEntry(NewEntry(sLogTitle, rc == RC.Ok ? "exo" : "exe"));

          // Above Debug2 the body is stored as raw code. Otherwise it is wrapped in a <Log> root
          // and added as a sub-log, and any failure while doing so falls back to the raw code.
          if (Level > Verbosity.Debug2)
            rec.AddChildWithCode(sXmlBody);
          else
          {
            try
            {
              using (var ms = new MemoryStream(("<?xml version=\"1.0\" encoding=\"utf-8\"?><Log>\n" + sXmlBody + "</Log>").ToUtf8Bytes()))
                rec.AddSubLogStream(ms);
            }
            catch
            {
              rec.AddChildWithCode(sXmlBody);
            }
          }

          PopEntry(rec);

          // In standalone mode, the text between each '<' and '>' pair is stripped and the rest
          // printed, tinted green for Ok and red otherwise; any exception here is ignored.
          if (tlc.IsStandalone)
          {
            try
            {
              sXmlBody = sXmlBody.RemoveDelimitedSections('<', '>', "");
              if (rc == RC.Ok) con.Print(sXmlBody + "\n", 0xFFEEFFEE, 0xFF000000);
              else con.Print(sXmlBody + "\n", 0xFFFFEEEE, 0xFF000000);
            }
            catch { }
          }
        }
        else if (tpLogMustExists)
          Warning(sError);
      }

      // Runs on every path, so a file that can't be read is also removed.
      ClearTPHelperLog();
      return appenedWell;
    }

    internal void ClearTPHelperLog()
    {
      // It should be always removed by TP
      FSExtensions.TryDeleteFile(HelperLogPath);
    }

    public override void Ok(string text)
    {
      base.Ok(text);
      con.Ok(LF(text));
    }

    public override void Warning(string text)
    {
      base.Warning(text);
      con.Warning(LF(text));
    }

    public override void Error(string text)
    {
      base.Error(text);
      con.Error(LF(text));
    }

    public override void Debug(string text)
    {
      base.Debug(text);
      con.Debug(LF(text));
    }

    public override void Info(string text)
    {
      base.Info(text);
      con.Info(LF(text));
    }

    // 2014-08-25
    private string LF(string txt)
    {
      // Makes console output end with one newline: "done" becomes "done\n", and "done\n" is left
      // as is.
      if (!txt.EndsWithChar('\n')) return txt + '\n';
      return txt;
    }

    internal void OpenShutdownLog()
    {
      // The current log is closed before the fixed shutdown file is opened; the notice below also
      // goes to the console through the Info override.
      Cleanup();
      string err, errFilepath;
      Open("c:/out/ShutdownLog.xml", out err, out errFilepath);
      Info("TL.Shutdown command recieved");
    }
  }
}
