/*
 * Writes a log file of nested XML "R" records, each carrying an encoded timestamp in T and a
 * record code in A. A record goes straight to the file through PrintRecord, unless an embracing
 * entry is open through PushEntry. In that case it is added as a child of that entry, and the
 * whole tree is written when PopEntry closes the outermost entry. A successful Open schedules a
 * trim that removes a trailing </Log>, so new records land inside the root element. Entries can
 * also copy in other logs or parsed sublogs, and stored byte ranges can be extracted to a new file
 * or blanked out in place.
 */
namespace Logging {
  using System;
  using System.Collections.Generic;
  using System.IO;
  using System.Linq;
  using System.Text;

  /// <summary>
  /// Log file as one tree of records.
  /// A record is stored when it is printed.
  /// </summary>
  public class XmlLogWriter : FileLogger {
    /// <summary>
    /// Top of a stack of open entries linked through Parent; while it is null, PrintRecord writes
    /// records straight to the file.
    /// </summary>
    private LogEntry topEntry;                            // Open embracing record

    /// <summary>
    /// Codes go into the A attribute; the sublog reader treats any code starting with "r" as trace.
    /// </summary>
    public const string TraceCode = "r";
    public const string DetailsCode = "t";
    public const string InfoCode = "i";
    public const string OkCode = "io";
    public const string WarningCode = "w";
    public const string ErrorCode = "e";
    public const string FatalCode = "f";
    public const string DebugCode = "d";
    public const string ExOutCode = "exo";
    public const string ExceptionCode = "exe";
    public const string OkDataCode = "iod";
    public const string ErrorDataCode = "ed";
    public const string RawCode = "raw";
    /// <summary>
    /// Suffixes are appended to a code, as in AddRawXml, where DetailsCode + AppendSuffix gives
    /// "t.+".
    /// </summary>
    public const string PartSuffix = ".p";
    public const string AppendSuffix = ".+";
    public const string DetailSuffix = ".dtl";
    public const char LeftMarkerChar = '\uE009';
    public const char RightMarkerChar = '\uE00A';

    // New records, not yet stored
    public LogEntry NewEntry(string text, string code) {
      // Text is XML-escaped once here; the entry is not attached or stored until it is pushed,
      // added as a child or printed.
      return new LogEntry() { Owner = this, Text = XmlEscaping.XmlEscape(text), Code = code };
    }
    public LogEntry CreateInfo(string text) { return NewEntry(text, "i"); }
    public LogEntry CreateOk(string text) { return NewEntry(text, OkCode); }
    public LogEntry CreateDetails(string text) { return NewEntry(text, "t"); }
    public LogEntry CreateTrace(string text) { return NewEntry(text, "r"); }
    public LogEntry CreateWarning(string text) { return NewEntry(text, "w"); }
    public LogEntry CreateError(string text) { return NewEntry(text, "e"); }
    public LogEntry CreateFatal(string text) { return NewEntry(text, "f"); }
    public LogEntry CreateDebug(string text) { return NewEntry(text, "d"); }

    // Open embracing record: following records become its children
    public LogEntry PushEntry(LogEntry entry) {
      // The new entry keeps the previous top as its Parent, which forms the stack; pushing null
      // sets topEntry to null, so later records print directly.
      lock( sync ) {
        if( entry != null ) entry.Parent = topEntry;
        topEntry = entry;
      }
      return entry;
    }

    // Close embracing record; null closes all and prints the root
    public void PopEntry(LogEntry entry, string code = null) {
      lock( sync ) {
        // For a stack A, B, C with C on top, C is added to B's Children, then B to A's, and all
        // Parent links are cleared. A is then printed with the whole tree, using code in place of
        // its own code if one is given.
        if( entry == null ) {
          if( topEntry != null ) {
            while( topEntry.Parent != null ) {
              topEntry.Parent.Children.Add(topEntry);
              LogEntry parent = topEntry.Parent;
              topEntry.Parent = null;
              topEntry = parent;
            }
            if( code != null ) topEntry.Code = code;
            topEntry.Print();
          }
          topEntry = null;
          return;
        }
        // Only the current top is closed; any other entry passes without effect, and code is not
        // applied on this path. A nested entry becomes a child of its parent, while the outermost
        // one is printed under the lock.
        if( entry == topEntry ) {
          topEntry = entry.Parent;
          if( topEntry == null ) {
            entry.Print();
            return;
          }
          topEntry.Children.Add(entry);
        }
      }
    }

    // This logger if trace level is on, else null
    public XmlLogWriter TraceTarget {
      get {
        // Trace level is Debug2 and above; callers can use the result to skip building trace text.
        if( Level < Verbosity.Debug2 ) return null;
        return this;
      }
    }

    /// <summary>
    /// Info, Ok and Warning need a level above Minimal, Details above Normal, and Trace Debug2 or
    /// higher; Error, Fatal and Debug are written at every level.
    /// </summary>
    public override void Info(string text) { if( Level > Verbosity.Minimal ) PrintRecord(text, "i"); }
    public override void Ok(string text) { if( Level > Verbosity.Minimal ) PrintRecord(text, OkCode); }
    public override void Details(string text) { if( Level > Verbosity.Normal ) PrintRecord(text, "t"); }
    public override void Trace(string text) { if( Level >= Verbosity.Debug2 ) PrintRecord(text, "r"); }
    public override void Warning(string text) { if( Level > Verbosity.Minimal ) PrintRecord(text, "w"); }
    public override void Error(string text) { PrintRecord(text, "e"); }
    public override void Fatal(string text) { PrintRecord(text, "f"); }
    public override void Debug(string text) { PrintRecord(text, "d"); }

    // Synchronized records printing
    public virtual void PrintRecord(string text, string code) {
      // The check is repeated under the lock, so a push or pop on another thread cannot change
      // topEntry between the check and the add; with no open record the lock is not taken.
      if( topEntry != null ) {
        lock( sync ) {
          if( topEntry != null ) { topEntry.AddChild(text, code); return; }
        }
      }
      {
        // Same layout as LogEntry.writeTree, with no indentation and the timestamp taken now.
        string rec = "<R T=\"" + BinaryTimeEncoder.EncodeLong(DateTime.Now.ToBinary()) + "\" A=\"" + code + "\">\n" + XmlEscaping.XmlEscape(text) + "</R>\n";
        RawPrint(rec);
      }
    }

    // Open new log file
    public override bool Open(string pathFileName, out string error, out string attemptedPath) {
      bool opened = base.Open(pathFileName, out error, out attemptedPath);
      // The trim runs through RunLocked and only after the base class reports a successful open.
      if( opened ) ScheduleTrim();
      return opened;
    }
    public void ScheduleTrim() { RunLocked(new Action(trimFile)); }

    // Write </Log> and close file
    public override void Close() {
      try {
        // Writes </Log> again only when the file is open with AutoFlush, matching the header
        // condition in prepareForAppend. If closing throws, the stream is dropped.
        if( IsOpened && AutoFlush ) RawPrint("</Log>");
        base.Close();
      } catch {
        OutputStream = null;
      }
    }

    // Append records from other log
    public override bool AppendFrom(string pathFileName) {
      // A read failure is logged through Error, so it may land inside an open entry rather than
      // directly in the file.
      if( IsOpened ) {
        string str, reason;
        if( TryReadRecords(pathFileName, out str, out reason) ) {
          RawPrint(str);
          return true;
        } else Error(reason);
      }
      return false;
    }

    // Read all from log file, if success filled string else error string
    public static bool TryReadRecords(string pathFileName, out string str, out string reason) {
      str = null;
      reason = null;
      try {
        str = FileHelper.ReadUtf8Text(pathFileName);
        // A leading byte-order mark is removed before the header test.
        if( StringExtensions.StartsWithChar(str, '\uFEFF') ) str = str.Substring(1);
        // For XML logs, the text from the first "<R " on is kept, trailing CR/LF are dropped, and
        // a closing "</Log>" (6 characters) is cut. Files without the declaration, or with no
        // record, are returned whole.
        if( str.StartsWith("<?xml") ) {
          int p = str.IndexOf("<R ");
          if( p != -1 ) {
            str = str.Substring(p).TrimEnd(new char[] { '\r', '\n' });
            if( str.EndsWith("</Log>") ) str = str.Substring(0, str.Length - 6);
          }
        }
        return true;
      } catch( Exception e ) {
        reason = "Append from \"" + pathFileName + "\" failed: " + e.Message;
      }
      return false;
    }

    // Store part of the log into a new file
    public override ErrorCode GetPart(long begin, long end, long dataId, string pathFileName) {
      // Copies bytes begin to end of the current log into a standalone XML file with its own
      // header and </Log>. dataId must equal the log's creation time as a file time, which is the
      // value WriteToFile returns; otherwise a note replaces the data.
      global::Logging.ErrorCode res = global::Logging.ErrorCode.FileIoError;
      RunLocked(new Action(() => {
      StreamWriter tw = null;
      long sp = -1;
      try {
        // The stream position is saved here and restored in finally, so later writes still
        // continue where they left off.
        sp = OutputStream.Position;
        Stream fs = OutputStream;
        tw = new StreamWriter(pathFileName, false, Encoding.UTF8);
        tw.Write("<?xml version=\"1.0\" encoding=\"utf-8\"?><Log>\n");
        long fct = File.GetCreationTime(FilePath).ToFileTime();
        if( dataId != fct ) {
          tw.Write("Specified logfile was removed/renamed\n");
        } else {
          byte[] b = new byte[1024];
          fs.Position = begin;
          int r = (int)(end - begin);
          while( true ) {
            int rn = Math.Min(r, b.Length);
            int rb = fs.Read(b, 0, rn);
            if( rb == 0 ) break;
            r -= rn;
            tw.Write(Encoding.UTF8.GetString(b, 0, rb));
          }
        }
        tw.Write("</Log>");
        res = global::Logging.ErrorCode.Ok;
      } catch {
        res = global::Logging.ErrorCode.FileIoError;
      } finally {
        if( tw != null ) tw.Close();
        if( sp != -1 ) OutputStream.Position = sp;
      }
      }));
      return res;
    }

    /// <summary>
    /// Guards topEntry and the changes PushEntry, PopEntry and PrintRecord make to the open
    /// entries.
    /// </summary>
    readonly object sync = new object();

    public XmlLogWriter() { }

    void trimFile() { prepareForAppend(); }

    // Drop trailing </Log>; write header into an empty file
    void prepareForAppend() {
      // If the file is longer than 6 bytes and ends with "</Log>", those bytes are cut so the next
      // record lands inside the root element; a file of 6 bytes or fewer is emptied.
      if( OutputStream.Length > 6 ) {
        byte[] end = new byte[6];
        OutputStream.Seek(-6, SeekOrigin.End);
        if( 6 == OutputStream.Read(end, 0, 6) && ByteArrayHelper.AreEqual(end, StringExtensions.ToUtf8Bytes("</Log>")) )
          OutputStream.SetLength(OutputStream.Length - 6);
      } else OutputStream.SetLength(0);
      // An empty file gets the UTF-8 BOM, the XML declaration and the opening <Log version="1.0">
      // tag, but only with AutoFlush.
      if( OutputStream.Length == 0 && AutoFlush ) {
        // write BOM
        OutputStream.WriteByte(0xEF);
        OutputStream.WriteByte(0xBB);
        OutputStream.WriteByte(0xBF);
        byte[] BaseContent = StringExtensions.ToUtf8Bytes(string.Format("<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<Log version=\"{0}.{1}\">\n", 1, 0));
        OutputStream.Write(BaseContent, 0, BaseContent.Length);
      }
    }

    /// <summary>
    /// A node of a record tree; its Children are written nested inside its own R element.
    /// </summary>
    public class LogEntry {                               // Child record
      public string Text;                                 // Text
      public string Code;                                 // Attributes

      internal XmlLogWriter Owner;
      internal List<LogEntry> Children = new List<LogEntry>();  // Children records
      internal LogEntry Parent;                           // Embraicing record to close
      /// <summary>
      /// Set at construction; the sublog reader replaces it with the timestamp parsed from the
      /// file.
      /// </summary>
      private DateTime created = DateTime.Now;            // Time of creation
      /// <summary>
      /// Set by the parent in writeTree before each child is written: one more than the parent's.
      /// </summary>
      private int indent;                                 // Indent level

      public LogEntry() { }

      // Introduce attr. methods
      public LogEntry SetText(string text, string code) { Text = XmlEscaping.XmlEscape(text); Code = code; return this; }
      /// <summary>
      /// Any status other than Ok maps to "e"; SetStatusWithData maps to "iod" or "ed" the same
      /// way.
      /// </summary>
      public LogEntry SetStatus(ErrorCode status) { Code = status == global::Logging.ErrorCode.Ok ? OkCode : "e"; return this; }
      public LogEntry SetStatusWithData(ErrorCode status) { Code = status == global::Logging.ErrorCode.Ok ? OkDataCode : ErrorDataCode; return this; }
      public LogEntry AddChild(string text, string code) {               // Child Record
        LogEntry w = new LogEntry { Owner = Owner, Text = XmlEscaping.XmlEscape(text), Code = code };
        Children.Add(w);
        return w;
      }
      public LogEntry AddChildWithCode(string text) {                    // Embraicing Record
        // Copies this entry's code and, unlike AddChild, stores the text unescaped.
        LogEntry w = new LogEntry { Owner = Owner, Text = text, Code = Code };
        Children.Add(w);
        return w;
      }
      public void AddRawXml(string filename, string prefix = null) {     // Include raw log file
        try {
          if( !FileHelpers.FileExists(filename) ) { AddChild("RawXml sublog file not found: \"" + FileHelpers.ToTempVariablePath(filename) + "\"", "w"); return; }
          // The file's content is put into Text unescaped, so its markup sits directly inside the
          // record; only the displayed file name is escaped.
          LogEntry p = new LogEntry() { Owner = Owner,
            Text = StringExtensions.IsNullOrEmpty(prefix) ? "AddRawXML (" + XmlEscaping.XmlEscape(FileHelpers.ToTempVariablePath(filename)) + "): " + FileHelper.ReadUtf8Text(filename) : prefix + FileHelper.ReadUtf8Text(filename),
            Code = DetailsCode + AppendSuffix
          };
          Children.Add(p);
        } catch( Exception e ) {
          AddChild("Read raw logfile failed: " + e.ToString(), "e");
        }
      }
      public LogEntry AddSubLogFile(string sublogFile, ReportWriter.Verbosity? limLevel = null) {   // Include .sublog file
        FileStream sublogStream = null;
        try {
          if( !FileHelpers.FileExists(sublogFile) ) { AddChild("Sublog file not found: \"" + FileHelpers.ToTempVariablePath(sublogFile) + "\"", "w"); return this; }
          // FileShare.ReadWrite lets the sublog be read while another writer still has it open;
          // the stream is closed in finally even after the return.
          sublogStream = new FileStream(sublogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
          return AddSubLogStream(sublogStream, limLevel);
        } catch( Exception e1 ) {
          AddChild("Read sublog file failed: " + e1.ToString(), "e");
        } finally {
          if( sublogStream != null ) sublogStream.Close();
        }
        return this;
      }
      public LogEntry AddSubLogStream(Stream sublogStream, ReportWriter.Verbosity? limLevel = null) {       // Include sublog stream
        try {
          if( sublogStream == null ) return this;
          // The parser calls OnElement for each top-level element; readTopRecord takes only "R"
          // elements and attaches them to this entry.
          XmlStreamParser rd = new XmlStreamParser(sublogStream) { OnElement = new Action<XmlStreamParser>(readTopRecord) };  // universal sublog chain-reader
          rd.ReadDocument();                              // read log from begin
          return this;
          //-----------------------
          void readTopRecord(XmlStreamParser x) { if( x.TagName == "R" ) readRecord(x, null); }
          //-----------------------
          // Read record tree
          LogEntry readRecord(XmlStreamParser xr, LogEntry parentRec) {
            string atr = xr.GetAttribute("A");
            // Trace records ("r...") are dropped below Debug2. limLevel, when given, takes the
            // place of the owner's level.
            if( (limLevel ?? Owner.Level) < Verbosity.Debug2 && atr.StartsWith("r") )
              return null;
            // Text is unescaped and escaped again after trimming newlines and spaces; a record
            // left blank gets "*" so it still shows.
            LogEntry rec = new LogEntry() { Owner = Owner, Text = XmlEscaping.XmlEscape(XmlEscaping.XmlUnescape(xr.Text.Trim(new char[] { '\n', '\r', ' ' }))), Code = atr, created = xr.GetTimestamp() }; // store read binary time to record
            if( String.IsNullOrWhiteSpace(rec.Text) ) rec.Text = "*";
            if( parentRec == null ) {
              Children.Add(rec);
            } else {
              if( parentRec.Children == null ) parentRec.Children = new List<LogEntry>();
              parentRec.Children.Add(rec);
            }
            // A dropped trace record returns before this point, so none of its children are read
            // here.
            if( xr.HasChildren ) {
              // Save handler, read children level
              Action<XmlStreamParser> savedHandler = xr.OnElement;
              // The handler is swapped for one bound to rec, so ReplayContent attaches nested
              // records to rec. The saved handler is restored afterwards so later siblings attach
              // to the previous parent again.
              xr.OnElement = new Action<XmlStreamParser>(x => readRecord(x, rec));
              xr.ReplayContent();
              xr.OnElement = savedHandler;
            }
            return rec;
          }
        } catch( Exception e ) {
          AddChild("Read sublog file failed: " + e.ToString(), "e");
        }
        return this;
      }
      /// <summary>
      /// Writes the serialized tree straight to the stream and flushes it. It returns the start
      /// offset, the byte length and the file's creation time, which GetPart and PadRecordOnFile
      /// take as position, length and dataId.
      /// </summary>
      public void WriteToFile(out long position, out long length, out long dataId) {      // Store record to log
        position = 0; dataId = 0;
        var sb = new System.Text.StringBuilder();
        writeTree(sb);
        // store record to log with caller thread
        byte[] c = StringExtensions.ToUtf8Bytes(sb.ToString());
        length = c.Length;
        DateTime creationTime = DateTime.MinValue; long recordStart = 0;
        Owner.RawPrintAction(new Action(() => {
          // The creation time is read inside the same action as the write, so it identifies the
          // file the bytes went into.
          FileHelper.TryGetCreationTime(Owner.FilePath, out creationTime);  // before
          recordStart = Owner.OutputStream.Position;
          Owner.OutputStream.Write(c, 0, c.Length);
          Owner.OutputStream.Flush();
        }));
        // Assigned after RawPrintAction from values the action captured.
        position = recordStart;
        dataId = creationTime.ToFileTime();
      }
      public static void PadRecordOnFile(XmlLogWriter log, long position, long length, long dataId) {    // Blank out stored record content
        DateTime creationTime;
        // Runs only if the file's creation time still equals dataId. Position 1000 with length 250
        // turns bytes 1000 to 1249 into spaces (byte 32), keeping the file size and restoring the
        // stream position.
        if( FileHelper.TryGetCreationTime(log.FilePath, out creationTime) && dataId == creationTime.ToFileTime() ) {
          byte[] spaces = Enumerable.Repeat((byte)32, (int)length).ToArray();
          log.RunLocked(new Action(() => {
            long sp = log.OutputStream.Position;
            log.OutputStream.Position = position;
            log.OutputStream.Write(spaces, 0, spaces.Length);
            log.OutputStream.Flush();
            log.OutputStream.Position = sp;
          }));
        }
      }

      public void Print() {                           // Write record tree into the log
        var s = new System.Text.StringBuilder();
        writeTree(s);
        Owner.RawPrint(StringExtensions.ToUtf8Bytes(s.ToString()));
      }
      /// <summary>
      /// With KeepBackups, each level is indented by one space per depth, and a record's text
      /// follows its opening tag with no newline added after it.
      /// </summary>
      private void writeTree(System.Text.StringBuilder s) {
        string b;
        if( Owner.KeepBackups ) {
          b = new String(' ', indent);
          s.Append($"{b}<R T=\"{BinaryTimeEncoder.EncodeLong(created.ToBinary())}\" A=\"{Code}\">\n");
        } else {
          b = "";
          s.Append($"<R T=\"{BinaryTimeEncoder.EncodeLong(created.ToBinary())}\" A=\"{Code}\">\n");
        }
        s.Append(b + Text);
        foreach( LogEntry c in Children ) { c.indent = indent + 1; c.writeTree(s); }
        s.Append($"{b}</R>\n");
      }
    }
  }
}
