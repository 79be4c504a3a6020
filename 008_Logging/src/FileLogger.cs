/*
 * Writes a log to a file or an in-memory stream and rolls it to a new file by age or size. Open
 * resolves a path from LogLocation and the naming properties through ResolvePath, applies
 * ExistingFileAction when the file already exists, and stores the stream in OutputStream, whose
 * non-null value is the only open flag. Writes go through RawPrint or RawPrintAction, which run
 * under syncRoot via RunLocked and call BeforeWriteText and AfterWriteText around each write.
 * Those hooks call RollLog, which closes the log, may rename it, and reopens it with the path
 * first given to Open. Close deletes or prunes files depending on DeleteOnClose, MaxBackupCount
 * and LogLocation.
 */
using System;
using System.Globalization;
using System.IO;

namespace Logging {
    public abstract class FileLogger : ReportWriter {
        protected const int EnabledValue = 1;
        protected const int DisabledValue = 0;
        /// <summary>
        /// Length of a day in seconds; the Daily policy compares the time elapsed since OpenedAt
        /// with this, so a roll happens 24 hours after opening, not at calendar midnight.
        /// </summary>
        private const double SecondsPerDay = 86400d;
        /// <summary>
        /// Used for generated file names, so the time is separated with hyphens because colons are
        /// not allowed in Windows file names; a generated name is the prefix "Log ", this
        /// timestamp, then ".xml".
        /// </summary>
        public const string FileTimeFormat = "yyyy-MM-dd HH-mm-ss";
        public const string LogTimeFormat = "yyyy-MM-dd HH:mm:ss";
        public const string PreciseTimeFormat = "yyyy-MM-dd HH:mm:ss.fff";

        private LogLocationKind logLocation = LogLocationKind.DefaultFolder;
        private ExistingFileActionKind existingFileAction = ExistingFileActionKind.Timestamp;
        /// <summary>
        /// Left uninitialized, so it starts as Size (0), and size-based rolling at MaxFileSize is
        /// active by default.
        /// </summary>
        private RollPolicyKind rollPolicy;
        /// <summary>
        /// Lock object taken by RunLocked, which RawPrint, RawPrintAction, SaveCopy and ToBytes all
        /// use.
        /// </summary>
        private readonly object syncRoot = new object();
        /// <summary>
        /// Null while closed; Open assigns a FileStream or a MemoryStream and Close sets it back to
        /// null.
        /// </summary>
        protected Stream OutputStream;
        private bool deleteOnClose;
        private int maxBackupCount = 8;
        private string filePath;
        private string pathSuffix;
        private string fileName;
        private string filePrefix = "Log ";
        private string fileExtension = "xml";
        private string footerText;
        /// <summary>
        /// 16777216 bytes is 16 × 1024 × 1024, or 16 MiB; AfterWriteText rolls once the stream
        /// length reaches it.
        /// </summary>
        private long maxFileSize = 16777216L;
        private bool autoFlush = true;
        private bool keepBackups;
        /// <summary>
        /// Set by Open on success and reset by BeforeWriteText before a daily roll; the Daily check
        /// measures elapsed time from this value.
        /// </summary>
        protected DateTime OpenedAt;
        /// <summary>
        /// The path argument of the latest Open call, kept so RollLog can reopen with the same
        /// input; ResolvePath uses it only for CustomFolder and CustomFile and overwrites it for
        /// other locations.
        /// </summary>
        private string requestedPath;

        protected FileLogger() {
        }

        /// <summary>
        /// Passed by ref so ResolvePath can both read the caller's path and replace it; Open then
        /// reads the final Path for the stream and for error reporting.
        /// </summary>
        private struct OpenContext {
            public FileLogger Owner;
            public string Path;
        }
        public enum LogLocationKind {
            ExecutableFolder = 0,
            DefaultFolder = 1,
            CommonDocuments = 2,
            CommonAppData = 3,
            UserAppData = 4,
            CustomFolder = 5,
            CustomFile = 6,
            Memory = 7,
        }
        public enum ExistingFileActionKind {
            Delete = 0,
            Append = 1,
            Timestamp = 2,
            Move = 3,
        }
        public enum RollPolicyKind {
            Size = 0,
            Daily = 1,
            Suspended = -1,
        }
        public LogLocationKind LogLocation {
            get {
                return this.logLocation;
            }
            set {
                this.logLocation = value;
            }
        }
        public ExistingFileActionKind ExistingFileAction {
            get {
                return this.existingFileAction;
            }
            set {
                this.existingFileAction = value;
            }
        }
        public RollPolicyKind RollPolicy {
            get {
                return this.rollPolicy;
            }
            set {
                this.rollPolicy = value;
            }
        }
        public bool DeleteOnClose {
            get {
                return this.deleteOnClose;
            }
            set {
                this.deleteOnClose = value;
            }
        }
        public int MaxBackupCount {
            get {
                return this.maxBackupCount;
            }
            set {
                this.maxBackupCount = value;
            }
        }
        public string FilePath {
            get {
                return this.filePath;
            }
            protected set {
                this.filePath = value;
            }
        }
        public string PathSuffix {
            get {
                return this.pathSuffix;
            }
            set {
                this.pathSuffix = value;
            }
        }
        public string FileName {
            get {
                return this.fileName;
            }
            set {
                this.fileName = value;
            }
        }
        public string FilePrefix {
            get {
                return this.filePrefix;
            }
            set {
                this.filePrefix = value;
            }
        }
        public string FileExtension {
            get {
                return this.fileExtension;
            }
            set {
                this.fileExtension = value;
            }
        }
        public string FooterText {
            get {
                return this.footerText;
            }
            set {
                this.footerText = value;
            }
        }
        public long MaxFileSize {
            get {
                return this.maxFileSize;
            }
            set {
                this.maxFileSize = value;
            }
        }
        public bool AutoFlush {
            get {
                return this.autoFlush;
            }
            set {
                this.autoFlush = value;
            }
        }
        public bool KeepBackups {
            get {
                return this.keepBackups;
            }
            set {
                this.keepBackups = value;
            }
        }
        /// <summary>
        /// Openness is derived from the stream alone, so anything that nulls OutputStream, such as
        /// Close during a roll, also stops RunLocked from running actions.
        /// </summary>
        public override bool IsOpened {
            get {
                return this.OutputStream != null;
            }
        }
        /// <summary>
        /// Fills context.Path with the full log file path. For CustomFolder and CustomFile the
        /// incoming context.Path is the caller's value and is kept. CustomFile is used exactly as
        /// given, with only its parent folder created. Memory gets a marker path and skips folder
        /// and file naming.
        /// </summary>
        private void ResolvePath(ref FileLogger.OpenContext context) {
            switch (this.LogLocation) {
            case LogLocationKind.ExecutableFolder:
                context.Path = PathHelper.GetParentDirectory(System.Reflection.Assembly.GetExecutingAssembly().Location);
                break;
            case LogLocationKind.DefaultFolder:
                context.Path = PathHelper.GetTempDirectory();
                break;
            case LogLocationKind.CommonDocuments:
                context.Path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments);
                break;
            case LogLocationKind.CommonAppData:
                context.Path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
                break;
            case LogLocationKind.UserAppData:
                context.Path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
                break;
            case LogLocationKind.CustomFolder:
                FileHelpers.TryCreateDirectory(context.Path);
                break;
            case LogLocationKind.CustomFile:
                FileHelpers.TryCreateDirectory(PathHelper.GetParentDirectory(context.Path));
                break;
            case LogLocationKind.Memory:
                context.Path = "*mem";
                return;
            default:
                throw new ArgumentOutOfRangeException();
            }
            // CustomFile skips naming; every other file location gets the optional PathSuffix
            // subfolder, has that folder created, and then receives a file name.
            if (this.LogLocation != LogLocationKind.CustomFile) {
                if (!StringExtensions.IsNullOrEmpty(this.PathSuffix)) {
                    context.Path = PathHelper.CombineTwo(context.Path, this.PathSuffix);
                }
                FileHelpers.TryCreateDirectory(context.Path);
                string name;
                // Without a fixed FileName each open generates a new timestamped name, so the same
                // name recurs only when two opens fall within the same second; a fixed FileName
                // repeats on every open, leaving ExistingFileAction to decide.
                if (StringExtensions.IsNullOrEmpty(this.FileName)) {
                    name = this.FilePrefix + System.DateTime.Now.ToString(FileTimeFormat, CultureInfo.InvariantCulture) + "." + this.FileExtension;
                } else {
                    name = this.FileName;
                }
                context.Path = PathHelper.CombineTwo(context.Path, name);
            }
        }
        /// <summary>
        /// Returns false instead of throwing. On failure error holds the exception text and
        /// attemptedPath the path that was attempted. Any log that is already open is closed first,
        /// which also runs its delete and prune steps.
        /// </summary>
        public virtual bool Open(string path, out string error, out string attemptedPath) {
            FileLogger.OpenContext context = default(FileLogger.OpenContext);
            context.Owner = this;
            context.Path = path;
            error = "";
            attemptedPath = "";
            // Recorded before Close and path resolution so that RollLog reopens with the caller's
            // original argument rather than the resolved file path.
            this.requestedPath = context.Path;
            // This call sits outside the try block, so anything Close throws reaches the caller
            // instead of becoming a false return.
            this.Close();
            try {
                this.ResolvePath(ref context);
                if (this.LogLocation == LogLocationKind.Memory) {
                    this.OutputStream = new MemoryStream();
                } else {
                    // Stays OpenOrCreate for every action except Append; if a delete or rename
                    // leaves the file in place, OpenOrCreate opens it at position 0 and writes
                    // over its start.
                    FileMode mode = FileMode.OpenOrCreate;
                    if (FileHelper.FileExists(context.Path)) {
                        switch (this.ExistingFileAction) {
                        case ExistingFileActionKind.Delete:
                            FileHelpers.TryDeleteFile(context.Path);
                            break;
                        case ExistingFileActionKind.Move:
                            // Move renames the old file to the name from
                            // FileHelpers.IncrementNameSuffix, and the new log then starts at the
                            // original path.
                            FileHelpers.TryRenameFile(context.Path, FileHelpers.IncrementNameSuffix(context.Path), RenameCollisionMode.Overwrite);
                            break;
                        // Timestamp, and any value outside the enum, leaves the old file alone and
                        // writes to the name produced by IncrementNameSuffix instead.
                        default:
                            context.Path = FileHelpers.IncrementNameSuffix(context.Path);
                            break;
                        // Append opens with FileMode.Open, which throws if the file was removed
                        // after the existence check; that exception reaches the general catch and
                        // Open returns false.
                        case ExistingFileActionKind.Append:
                            mode = FileMode.Open;
                            break;
                        }
                    }
                    // FileShare.Read lets other processes read the log while it is being written,
                    // but not write to it.
                    this.OutputStream = new FileStream(context.Path, mode, FileAccess.ReadWrite, FileShare.Read);
                    // Seeking to the end makes appended entries follow the old content instead of
                    // overwriting it from offset 0.
                    if (mode == FileMode.Open) {
                        this.OutputStream.Seek(0L, SeekOrigin.End);
                    }
                }
                // FilePath and OpenedAt are set only after the stream exists, so a failed open
                // leaves FilePath as the preceding Close left it.
                this.FilePath = context.Path;
                this.OpenedAt = System.DateTime.Now;
                return true;
            } catch (IOException ex) when ((IoExceptionExtensions.GetHResult(ex) & 65535) == 32) {
                error = ex.ToString();
                attemptedPath = context.Path;
                return false;
            } catch (System.Exception ex) {
                error = ex.ToString();
                attemptedPath = context.Path;
                return false;
            }
        }
        public override void Close() {
            if (this.IsOpened) {
                // Copied before FilePath is cleared because the delete and prune steps below still
                // need it.
                string path = this.FilePath;
                // A failing stream close is ignored, so the state below is still reset and the
                // logger counts as closed.
                try {
                    this.OutputStream.Close();
                } catch {
                }
                this.OutputStream = null;
                this.FilePath = "";
                if (this.LogLocation != LogLocationKind.Memory) {
                    if (this.DeleteOnClose) {
                        FileHelpers.TryDeleteFile(path);
                    }
                    // A MaxBackupCount of 0 or less turns pruning off, and a CustomFile is never
                    // pruned; the search uses the closed file's folder together with FilePrefix
                    // and FileExtension.
                    if (this.MaxBackupCount > 0 && this.LogLocation != LogLocationKind.CustomFile) {
                        FileHelpers.PruneOldFiles(PathHelper.GetParentDirectory(path), this.FilePrefix, this.FileExtension, this.MaxBackupCount);
                    }
                }
            }
        }
        /// <summary>
        /// Runs action under syncRoot only while a stream is open. Exceptions from action are
        /// swallowed, so callers learn of failure only through their own flags. The lockTaken form
        /// of Monitor.Enter ensures Exit runs only if the lock was actually acquired.
        /// </summary>
        protected void RunLocked(System.Action action) {
            if (this.IsOpened) {
                bool lockTaken = false;
                try {
                    System.Threading.Monitor.Enter(this.syncRoot, ref lockTaken);
                    action();
                } catch {
                } finally {
                    if (lockTaken) {
                        System.Threading.Monitor.Exit(this.syncRoot);
                    }
                }
            }
        }
        protected override void RawPrint(byte[] data) {
            this.RunLocked(delegate {
                this.BeforeWriteText();
                this.OutputStream.Write(data, 0, data.Length);
                // Flushed on every call, so each block reaches the underlying file immediately
                // rather than only when the stream is closed.
                this.OutputStream.Flush();
                this.AfterWriteText();
            });
        }
        /// <summary>
        /// Lets a caller write through its own action with the same lock and roll checks as
        /// RawPrint; unlike RawPrint, it does not flush.
        /// </summary>
        protected override void RawPrintAction(System.Action action) {
            this.RunLocked(delegate {
                this.BeforeWriteText();
                action();
                this.AfterWriteText();
            });
        }
        protected virtual void BeforeWriteText() {
            // Daily example: a log opened at 09:30 and written at 09:30 the next day gives 86400
            // seconds, so it rolls before that write; a write at 09:29 does not roll it.
            if (this.RollPolicy == RollPolicyKind.Daily && (System.DateTime.Now - this.OpenedAt).TotalSeconds >= SecondsPerDay) {
                this.OpenedAt = System.DateTime.Now;
                this.RollLog("Logfile has been closed at 23:59:59. Please find new \"everyday\" log in the same folder.");
            }
        }
        protected virtual void AfterWriteText() {
            // The check runs after the write, so a file can exceed MaxFileSize by up to one block;
            // at 16777000 bytes, a 500-byte entry brings it to 16777500 and triggers the roll.
            if (this.RollPolicy == RollPolicyKind.Size && this.OutputStream.Length >= this.MaxFileSize) {
                this.RollLog(string.Format("Logfile size limit was exceeded! ({0} > {1}). Please find new log in the same folder.", this.OutputStream.Length, this.MaxFileSize));
            }
        }
        /// <summary>
        /// Hook that runs at the start of a non-deleting roll, before the warning and footer are
        /// written.
        /// </summary>
        protected virtual void BeforeCloseLogByClearLogEvent() {
        }
        /// <summary>
        /// Hook that receives the finished log's final path after the next log has been opened and
        /// its header printed.
        /// </summary>
        protected virtual void AfterOpenNextLog(string path) {
        }
        private void RollLog(string message) {
            // The policy is set to Suspended for the whole roll, so writes from Warning,
            // PrintFooter or PrintHeader that reach BeforeWriteText or AfterWriteText cannot start
            // a nested roll; finally restores it even if a step throws.
            RollPolicyKind policy = this.RollPolicy;
            this.RollPolicy = RollPolicyKind.Suspended;
            try {
                // With DeleteOnClose the roll only closes, and so deletes, the current log; no
                // warning, footer or new log follows, and IsOpened stays false.
                if (this.DeleteOnClose) {
                    this.Close();
                } else {
                    this.BeforeCloseLogByClearLogEvent();
                    // The warning and footer go into the old file before it is closed.
                    this.Warning(message);
                    this.PrintFooter();
                    // Both names start as the closed file's path. finishedPath changes only if the footer
                    // template renames the file, and AfterOpenNextLog receives whichever name the
                    // finished log ended up with.
                    string closedPath = this.FilePath;
                    string finishedPath = this.FilePath;
                    this.Close();
                    if (!StringExtensions.IsNullOrEmpty(this.FooterText)) {
                        // The footer template is expanded with CurrentFilePath set to the closed
                        // file, and the result plus the old extension becomes the new name in the
                        // same folder.
                        string footerName = new FileNameTemplate {
                            CurrentFilePath = closedPath
                        }.Expand(this.FooterText, null, default(bool?));
                        FileHelpers.TryRenameFile(closedPath, finishedPath = PathHelper.CombineTwo(PathHelper.GetParentDirectory(closedPath), footerName + PathHelper.GetFileExtension(closedPath)), RenameCollisionMode.Rename);
                    }
                    // Reopens from requestedPath, so non-custom locations get a freshly generated
                    // name and ExistingFileAction applies again; the result is discarded, and if
                    // the open fails, IsOpened is false afterwards.
                    this.Open(this.requestedPath, out _, out _);
                    this.PreserveFileTimes();
                    this.PrintHeader(null, null);
                    this.AfterOpenNextLog(finishedPath);
                }
            } finally {
                this.RollPolicy = policy;
            }
        }
        /// <summary>
        /// Applies the current time through NativeMethods.SetFileTime to a file-backed stream only.
        /// Memory streams are ignored.
        /// </summary>
        protected void PreserveFileTimes() {
            if (!(this.OutputStream is FileStream fileStream)) {
                return;
            }
            // ToFileTimeUtc produces the FILETIME tick count that SetFileTime takes.
            long creationTime = System.DateTime.Now.ToFileTimeUtc();
            long lastAccessTime = 0L;
            long lastWriteTime = 0L;
            NativeMethods.SetFileTime(fileStream.SafeFileHandle, ref creationTime, ref lastAccessTime, ref lastWriteTime);
        }
        /// <summary>
        /// Copies the whole stream to a new file under the lock, so writes wait until the copy
        /// finishes; FileMode.CreateNew makes the call fail and return false if targetPath already
        /// exists.
        /// </summary>
        public bool SaveCopy(string targetPath) {
            bool success = false;
            this.RunLocked(delegate {
                // -1 marks that Position was never read, so the finally block restores a position
                // only when one was actually saved.
                long savedPosition = -1L;
                try {
                    savedPosition = this.OutputStream.Position;
                    using (FileStream fileStream = new FileStream(targetPath, FileMode.CreateNew, FileAccess.Write)) {
                        // Rewinding is needed because CopyTo reads from the current position,
                        // which is normally the end of the log.
                        this.OutputStream.Position = 0L;
                        this.OutputStream.CopyTo(fileStream);
                    }
                    success = true;
                } catch {
                } finally {
                    if (savedPosition != -1L) {
                        this.OutputStream.Position = savedPosition;
                    }
                }
            });
            return success;
        }
        /// <summary>
        /// Returns true once the file's bytes were read and handed to RawPrint; failures inside
        /// RawPrint are swallowed by RunLocked, so only read errors produce false here.
        /// </summary>
        public override bool AppendFrom(string path) {
            if (this.IsOpened) {
                try {
                    this.RawPrint(FileHelper.ReadBytes(path));
                    return true;
                } catch {
                }
            }
            return false;
        }
        /// <summary>
        /// position receives the current stream position. creationTime is set to the file's
        /// creation time as a FILETIME only if that time can be read, and otherwise is left
        /// unchanged. Returns true even when creationTime is not set.
        /// </summary>
        public override bool GetPos(ref long position, ref long creationTime) {
            if (this.IsOpened) {
                try {
                    position = this.OutputStream.Position;
                    System.DateTime dateTime;
                    if (FileHelper.TryGetCreationTime(this.FilePath, out dateTime)) {
                        creationTime = dateTime.ToFileTime();
                    }
                    return true;
                } catch {
                }
            }
            return false;
        }
        /// <summary>
        /// Works only for the Memory location; a FileStream or a closed logger yields null.
        /// </summary>
        public byte[] ToBytes() {
            MemoryStream memoryStream = this.OutputStream as MemoryStream;
            if (memoryStream == null) {
                return null;
            }
            try {
                byte[] result = null;
                this.RunLocked(delegate {
                    result = new byte[memoryStream.Length];
                    // GetBuffer returns the internal array, which can be larger than the data, so
                    // only Length bytes are copied; 300 bytes written into a 512-byte buffer give
                    // a 300-byte result.
                    Array.Copy(memoryStream.GetBuffer(), result, memoryStream.Length);
                });
                // Stays null if the copy threw, because RunLocked swallows the exception before
                // the catch below could see it.
                return result;
            } catch {
                return null;
            }
        }
    }
}
