/*
 * DataTransfer runs an external executor process and exchanges UTF-16 text queries with it through
 * window messages. Set creates a hidden message window whose handle is passed to the process on
 * its command line. AttachProcess then waits until WndProc receives the executor's greeting with
 * the executor window handle. Execute sends each query as WM_COPYDATA and polls in 10 ms steps
 * until WndProc marks the job ended, handling callback data, two timeouts and cancellation along
 * the way. A thread-pool wait on the process handle detects exits. Shared volatile flags link
 * WndProc, that callback and the polling loops. Set must run before Execute, and subclasses hook
 * in through the virtual On* methods.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Microsoft.Win32.SafeHandles;
using Utils;

namespace TaskProcessor.Communicator
{
    public class DataTransfer: IDisposable
    {
        public string ownerId;

        public string ErrorDetails { get; set; } = "";

        /// <summary>
        /// Handle of the hidden window; the executor uses it to address its replies, and greetings
        /// carrying any other handle are ignored.
        /// </summary>
        protected volatile IntPtr masterHWND = IntPtr.Zero;
        private volatile IntPtr executorHWND = IntPtr.Zero;
        /// <summary>
        /// jobEnded is cleared by Execute and set by a final reply or by ForceCloseProcess;
        /// unexpectedEnd tells WaitCallback whether a process exit counts as a crash.
        /// </summary>
        private volatile bool jobEnded = true;
        private volatile bool unexpectedEnd = true;
        /// <summary>
        /// Polling step in milliseconds for Execute and WaitProcessClosing; AttachProcess uses its
        /// own 4 ms step.
        /// </summary>
        const int QUANTUM = 10;

        private string exeFile;

        private string jobResult;
        /// <summary>
        /// Both default to 0; with 0 a query times out on its first poll, so Set has to supply
        /// positive values.
        /// </summary>
        protected long responseTimeout_msec = 0;
        protected long taskProcessingTimeout_msec = 0;
        bool tlVisible;
        /// <summary>
        /// Queries sent since the last orderly close; an unexpected exit calls
        /// OnExecutorUnexpectedEnd only when this is non-zero.
        /// </summary>
        private volatile int queryCount;
        private volatile bool attached;
        private volatile bool callbackDataRecieved;
        private volatile RC jobResultRc;
        private FakeWindow msgQueueWindow;
        private Process process;
        private RegisteredWaitHandle hWaitHandle;
        private ManualResetEvent waitObject;

        protected XmlLogger log;

        /// <summary>
        /// True only after the greeting was received and AttachProcess finished waiting.
        /// </summary>
        public bool ReadyForWork { get { return attached && executorHWND != IntPtr.Zero; } }

        public DataTransfer()
        {
        }

        /// <summary>
        /// Clear runs first so the executor is asked to close while the process object and window
        /// still exist.
        /// </summary>
        public void Dispose()
        {
            Clear();
            process?.Dispose();
            msgQueueWindow?.Dispose();
        }

        public bool Set(XmlLogger log, string exeFile, bool pathIsAbsolute, long responseTimeout_msec, long taskProcessingTimeout_msec, bool tlVisible, out string errorDetails)
        {
            errorDetails = null;
            if (msgQueueWindow == null)
                msgQueueWindow = new FakeWindow();

            // Clear shuts down any running executor before a new window handle replaces the old
            // one.
            Clear();
            masterHWND = msgQueueWindow.Create();
            msgQueueWindow.Hook = new FakeWindow.WndProcHook(WndProc);

            this.log = log;
            // A relative name is resolved against the folder of the executing assembly.
            this.exeFile = pathIsAbsolute ? exeFile : Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\" + exeFile;
            this.responseTimeout_msec = responseTimeout_msec;
            this.taskProcessingTimeout_msec = taskProcessingTimeout_msec;
            this.tlVisible = tlVisible;

            // Fields are stored even on failure; the window's error text is returned to the
            // caller.
            if (masterHWND == IntPtr.Zero)
            {
                errorDetails = msgQueueWindow.errorDetails;
                return false;
            }
            return true;
        }

        public void Clear()
        {
            // Closing the executor needs masterHWND, so the handle is reset only afterwards.
            WaitProcessClosing();
            if (masterHWND != IntPtr.Zero)
            {
                masterHWND = IntPtr.Zero;
                msgQueueWindow?.Clear();
            }
        }

        public virtual RC Execute(string queryData, out string result)
        {
            result = "";
            // The executor starts lazily on the first query or after it was closed.
            if (!attached)
            {
                RC attachRc = AttachProcess();
                if (attachRc != RC.Ok)
                {
                    log?.Error("TLC.Loading failed: \"" + attachRc.GetDescription() + "\"");
                    return attachRc;
                }
                if (!attached)
                {
                    log?.Error("TLC.Loading failed: TaskLauncher not attached");
                    return RC.ConnectFailed;
                }
            }
            if (!ReadyForWork)
            {
                log?.Error("TLC.No connection!");
                return RC.ConnectFailed;
            }
            // The executor must answer IS_ALIVE with WCS.ALIVE; otherwise polling continues until
            // it does.
            if (NativeMethods.SendMessage(executorHWND, (int)WM_x.IS_ALIVE, masterHWND, IntPtr.Zero) != (IntPtr)WCS.ALIVE)
            {
                log?.Warning("TLC.Plugin not responding");
                int waitForReconnect_msec = 0;
                do
                {
                    Thread.Sleep(QUANTUM);
                    OnWaitForTL();
                    // 2000 ms is 200 steps of QUANTUM; after that the process is killed and the
                    // caller has to retry.
                    if ((waitForReconnect_msec += QUANTUM) > 2000)
                    {
                        log?.Warning("TLC.-> force to reload!");
                        ForceCloseProcess();
                        return RC.ConnectFailed;
                    }
                } while (!this.ReadyForWork || NativeMethods.SendMessage(executorHWND, (int)WM_x.IS_ALIVE, masterHWND, IntPtr.Zero) != (IntPtr)WCS.ALIVE);
                log?.Ok("TLC.Reload");
            }

            // Per-query state is reset before sending because WndProc may update it as soon as the
            // message is delivered.
            queryCount++;
            jobEnded = false;
            // This stays the result if the job ends without a final reply, e.g. when
            // ForceCloseProcess sets jobEnded.
            jobResultRc = RC.PluginTerminatedUnexpectedly;
            callbackDataRecieved = false;
            ErrorDetails = "";

            IntPtr ptrToData = IntPtr.Zero;
            try
            {
                // The text is sent as UTF-16 with no terminator, so cbData is the byte count: "AB"
                // gives 4 bytes and is read back as 2 characters.
                byte[] bytes = Encoding.Unicode.GetBytes(queryData);
                ptrToData = Marshal.AllocHGlobal(bytes.Length);
                Marshal.Copy(bytes, 0, ptrToData, bytes.Length);
                NativeMethods.COPYDATASTRUCT copyData = new NativeMethods.COPYDATASTRUCT { dwData = IntPtr.Zero, cbData = bytes.Length, lpData = ptrToData };

                // Clearing the error code first means a non-zero value read afterwards comes from
                // this send.
                NativeMethods.SetLastError(0);
                IntPtr result_ = NativeMethods.SendMessage(executorHWND, (int)WM_x.COPYDATA, masterHWND, ref copyData);
                int errorCode = Marshal.GetLastWin32Error();
                if (result_ == IntPtr.Zero)
                    log?.Warning("TLC.send data failed");
                if (errorCode != 0)
                    log?.Error($"TLC.WM_COPYDATA send failed w/err 0x{errorCode:X8} ({Win32.SysErrorMessage(errorCode)}); bufsize={bytes.Length}");
            }
            catch (Exception e)
            {
                log?.Error($"TLC.send data failed w/err {e}");
            }
            finally
            {
                // SendMessage returns only after the receiver has handled WM_COPYDATA, so the
                // buffer can be freed here.
                if (ptrToData != IntPtr.Zero)
                    Marshal.FreeHGlobal(ptrToData);
            }

            // ticksQueryStart restarts with every callback, while ticksEndWaiting never moves and
            // caps the whole job.
            long ticksQueryStart = DateTime.Now.Ticks;
            long ticksEndWaiting = ticksQueryStart;
            while (!jobEnded)
            {
                Thread.Sleep(QUANTUM);
                OnWaitForTL();

                // Response timeout: no reply or callback within responseTimeout_msec since the
                // last one. With 30000 ms, callbacks every 10 s keep the job alive.
                if (TimeSpan.FromTicks(DateTime.Now.Ticks - ticksQueryStart).TotalMilliseconds > this.responseTimeout_msec)
                {
                    ForceCloseProcess();
                    log?.Warning($"TLC.No response from TL for {TimeSpan.FromMilliseconds(this.responseTimeout_msec)}. Plugin timed out after {TimeSpan.FromTicks(DateTime.Now.Ticks - ticksEndWaiting)}");
                    return RC.PluginTimeout;
                }
                // Total timeout measured from the send, regardless of callbacks.
                if (TimeSpan.FromTicks(DateTime.Now.Ticks - ticksEndWaiting).TotalMilliseconds > this.taskProcessingTimeout_msec)
                {
                    ForceCloseProcess();
                    log?.Warning($"TLC.Plugin timed out after {TimeSpan.FromMilliseconds(this.taskProcessingTimeout_msec)}");
                    return RC.PluginTimeout;
                }
                if (IsCancelling())
                {
                    ForceCloseProcess();
                    log?.Warning("TLC.Plugin canceled");
                    return RC.Cancel;
                }
                // Callback data arrives in jobResult; the flag is cleared before OnCallback so a
                // new callback during the handler is not lost.
                if (callbackDataRecieved)
                {
                    callbackDataRecieved = false;
                    ticksQueryStart = DateTime.Now.Ticks;
                    OnCallback(jobResult);
                }
            }
            RC retcode_tl = RC.UndefinedError;
            // The reply is parsed as ini text; Retcode is used only for a restart request, while
            // DebugMsg and ErrorDetails are UTF-16 byte values that are logged.
            if (!jobResult.IsNullOrEmpty())
            {
                IniFile res = new IniFile();
                if (res.LoadFromResource(jobResult))
                {
                    retcode_tl = (RC)res.GetInt("Result", "Retcode", (int)RC.UndefinedError);
                    string debugMessage = res.GetBytes("Result", "DebugMsg")?.FromUnicodeBytes() ?? "";
                    if (!debugMessage.IsNullOrEmpty())
                    {
                        log?.Error("TLC.Debug message: " + debugMessage);
                    }
                    string errorDetails = res.GetBytes("Result", "ErrorDetails")?.FromUnicodeBytes() ?? "";
                    if (!errorDetails.IsNullOrEmpty())
                    {
                        ErrorDetails = errorDetails;
                        log?.Error("TLC.Error details: " + errorDetails);
                    }
                }
            }
            result = jobResult;
            // After a crash or damage report the executor is closed, so the next Execute starts a
            // new process.
            if (jobResultRc == RC.PluginTerminatedUnexpectedly || jobResultRc == RC.PluginMayBeDamaged)
            {
                log?.Error("TLC.Failed: " + jobResultRc.GetDescription());
                WaitProcessClosing();
            }
            else if (jobResultRc == RC.PluginRestartRequest)
            {
                log?.Warning("TLC.Plugin restart request");
                if (retcode_tl != RC.UndefinedError)
                    jobResultRc = retcode_tl;
                WaitProcessClosing();
            }
            else if (jobResultRc == RC.Ok && result.IsNullOrEmpty())
            {
                // An Ok result with empty text is turned into InternalError.
                log?.Warning("TLC.Result is empty");
                jobResultRc = RC.InternalError;
            }

            return jobResultRc;
        }

        ~DataTransfer()
        {
            Clear();
        }

        private void WaitProcessClosing()
        {
            if (!this.attached)
                return;
            log?.Info("TLC.Closing…");

            // Cleared so the exit caused by this orderly close is not reported as unexpected.
            unexpectedEnd = false;
            NativeMethods.SendMessage(executorHWND, (int)WM_x.COMPUTER_GO_AWAY, masterHWND, IntPtr.Zero);
            // Waits up to 10000 ms for attached to drop, which happens when UNLOAD_msg reaches
            // WndProc; the kill below runs in every case.
            for (int waitForClose_msec = 0; attached; )
            {
                Thread.Sleep(QUANTUM);
                OnWaitForTL();

                if ((waitForClose_msec += QUANTUM) > 10000)
                    break;
            }
            // Kills the process if it is still running and resets state.
            ForceCloseProcess();

            unexpectedEnd = true;
            this.queryCount = 0;
        }

        public void ForceCloseProcess()
        {
            // Also runs when the process was started but never attached.
            if (attached || process != null)
            {
                log?.Info("TLC.Cleanup");

                // The wait is unregistered before the kill so the resulting exit does not run
                // WaitCallback.
                if (hWaitHandle != null)
                {
                    hWaitHandle.Unregister(waitObject);
                    hWaitHandle = null;
                    waitObject.Dispose();
                    waitObject = null;
                }
                if (Win32.KillProcess(process, out string errorDetails, out bool afterCloseMsg, true))
                    log?.Info("TLC.TL Immediately closed");
                else if (afterCloseMsg)
                    log?.Info("TLC.TL closed");
                else
                    log?.Warning(errorDetails.IsNullOrEmpty() ? "TLC.Close TL failed" : "TLC.Close TL failed: \"" + errorDetails + "\"");
                // jobEnded is set so a waiting Execute loop stops and returns the stored
                // jobResultRc.
                process = null;
                executorHWND = IntPtr.Zero;
                attached = false;
                jobEnded = true;
            }
        }

        private RC AttachProcess()
        {
            if (attached)
                return RC.Ok;
            XmlLogger.LogEntry recErr = log?.PushEntry(log?.CreateError("TLC.Load TaskProc \"" + exeFile + "\""));

            RC retcode = RC.UndefinedError;
            try
            {
                process = null;
                try
                {
                    // Arguments: the hidden window handle, 1 or 0 for visibility, and an optional
                    // ownerId.
                    string args = $"{masterHWND} {(tlVisible ? 1 : 0)}";
                    if (!ownerId.IsNullOrEmpty()) args += " ownerId:" + ownerId;
                    if (tlVisible)
                        process = Process.Start(exeFile, args);
                    else
                        process = Win32.StartProcessSilent(exeFile, args);
                }
                catch (Exception e)
                {
                    log?.Error("TLC.\"" + exeFile + "\" can't create process");
                    log?.Error(e.ToString());
                    return retcode = RC.PluginLaunchError;
                }
                log?.Info("TLC.TL Started");

                // The event's handle is replaced by the process handle without taking ownership,
                // so the wait fires once when the process exits (infinite timeout, execute once).
                waitObject = new ManualResetEvent(true);
                waitObject.SafeWaitHandle = new SafeWaitHandle(process.Handle, false);
                hWaitHandle = ThreadPool.RegisterWaitForSingleObject(waitObject, WaitCallback, this, -1, true);

                log?.Info("TLC.TL Wait connection");
                DateTime waitStart = DateTime.Now;
                int wait_msec = 0;
                // Waits for the greeting in 4 ms steps, up to 40000 ms (10000 steps).
                while (executorHWND == IntPtr.Zero)
                {
                    Thread.Sleep(4);
                    OnWaitForTL();

                    // process becomes null when the executor exits before greeting, because
                    // WaitCallback calls ForceCloseProcess.
                    if (process == null)
                    {
                        log?.Error("TLC.Severe error loading \"" + exeFile + "\"");
                        return retcode = RC.PluginLaunchError;
                    }
                    if ((wait_msec += 4) > 40000)
                    {
                        log?.Error($"TLC. <-> TL 1-st connection timeout: {40000} msec");
                        ForceCloseProcess();
                        return retcode = RC.PluginTimeout;
                    }
                }
                // OnLoad runs only after attached is set, so a subclass can already send queries
                // from it.
                attached = true;
                TimeSpan waitTime = DateTime.Now - waitStart;
                log?.Ok($"TLC.Attached. Connection: {waitTime.TotalSeconds} sec");
                retcode = OnLoad();
            }
            catch(Exception e) { log?.Error(e.ToString()); }
            finally
            {
                // The pushed log entry is closed with the final retcode, including early returns
                // and exceptions.
                log?.PopEntry(recErr?.SetStatus((Logging.ErrorCode)retcode), null);
            }
            return retcode;
        }

        private void WaitCallback(Object state, bool timedOut)
        {
            log?.Info("TLC.TL ended");

            // Runs on a thread-pool thread; during an orderly close unexpectedEnd is false and
            // nothing happens here.
            if (unexpectedEnd)
            {
                ForceCloseProcess();
                if (queryCount > 0)
                {
                    OnExecutorUnexpectedEnd();
                    queryCount = 0;
                }
            }
        }

        protected virtual void OnExecutorUnexpectedEnd() {}

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            // The greeting is accepted only when lParam carries this instance's window handle;
            // wParam becomes the executor window.
            if ((WM_x)msg == WM_x.ON_TL3_STARTED_MSG && (IntPtr)lParam == masterHWND) // приветствие от TaskLauncher_hook.dll
            {
                handled = true;
                executorHWND = wParam;
                return IntPtr.Zero;
            }
            else if (wParam != executorHWND)
                return IntPtr.Zero;

            // Only messages whose wParam equals the executor window get this far.
            handled = true;
            switch ((WM_x)msg)
            {
                case WM_x.COPYDATA:
                    try
                    {
                        NativeMethods.COPYDATASTRUCT cds = (NativeMethods.COPYDATASTRUCT)Marshal.PtrToStructure(lParam, typeof(NativeMethods.COPYDATASTRUCT));
                        // dwData carries an RC: NoErr_CallbackData marks intermediate data, any
                        // other value ends the job with that code.
                        RC retCode = (RC)(int)cds.dwData;
                        if (retCode == RC.NoErr_CallbackData)
                        {
                            callbackDataRecieved = true;
                        }
                        else
                        {
                            jobEnded = true;
                            jobResultRc = retCode; // результат выполнения
                        }
                        // cbData is in bytes; halving it gives the UTF-16 character count.
                        jobResult = Marshal.PtrToStringUni(cds.lpData, cds.cbData / 2);
                    }
                    catch (Exception e) { log?.Error($"TLC.WM_COPYDATA recieve failed w/err {e}"); }
                    // Returning 1 tells the executor the data was received.
                    return (IntPtr)1;

                // The executor announces unloading, so the process is cleaned up.
                case WM_x.UNLOAD_msg: ForceCloseProcess(); break; // событие выгрузки TaskLauncher_hook.dll
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// Polled every step of Execute; when it returns true the process is killed and RC.Cancel
        /// is returned. Execute does not reset Cancel.
        /// </summary>
        protected virtual bool IsCancelling() { return Cancel; }
        /// <summary>
        /// Установка флага начала пртерывания выполнения задачи
        /// </summary>
        public bool Cancel { set; get; } = false;

        /// <summary>
        /// Subclass hooks: OnLoad's result becomes AttachProcess's result, and OnCallback receives
        /// each callback's text.
        /// </summary>
        protected virtual RC OnLoad() { return RC.Ok; }
        protected virtual void OnCallback(string clbData) {}
        /// <summary>
        ///  метод, который исполняется при ожидании события result
        ///  переопределяется в вызывающих (класс для ProgressDialog, например).
        /// </summary>
        protected virtual void OnWaitForTL(){}
    }
}
