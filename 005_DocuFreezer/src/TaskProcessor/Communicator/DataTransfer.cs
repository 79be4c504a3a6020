/*
 * Runs jobs in a separate helper executable and waits for their results over window messages. Set
 * must come first: it creates the hidden window whose handle identifies this side, and it resolves
 * the executable path. Execute launches the helper on first use through AttachProcess, pings it,
 * and copies the query to it as UTF-16 in WM_COPYDATA. It then polls volatile flags until WndProc
 * records a final reply, the silence exceeds the timeout, or IsCancelling asks to stop. WndProc,
 * the thread-pool WaitCallback fired on process exit, and the caller all write the same fields;
 * only ForceCloseProcess clears attached, and unexpectedEnd tells a requested shutdown from a
 * crash.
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
using Const;
using Process = System.Diagnostics.Process;

namespace TaskProcessor.Communicator
{
    /// <summary>
    /// Owns one helper process at a time. It starts exeFile with this object's message window
    /// handle, learns the helper's window from WM_NOTIFY_OWNER_IAMREADY, sends each job as WM_COPYDATA and polls
    /// until a reply, timeout or cancel. Subclasses hook in through the virtual methods at the end.
    /// </summary>
    public class DataTransfer
    {
        /// <summary>
        /// Polling step in milliseconds. Timeouts add this per sleep, so they measure summed sleeps
        /// rather than elapsed time; time spent in OnWaitForTL, or in a sleep longer than asked, is
        /// not counted.
        /// </summary>
        private const int QUANTUM = 10;


        private string exeFile;
        /// <summary>
        /// Holds the text of the latest WM_COPYDATA from the helper. Intermediate callbacks and the
        /// final reply overwrite the same field.
        /// </summary>
        private string jobResult;
        /// <summary>
        /// Milliseconds of silence allowed while a job runs. Execute resets its counter on every
        /// callback, so a job that keeps reporting can run longer than this in total.
        /// </summary>
        private int timeout;
        private bool tlVisible;

        /// <summary>
        /// Counts jobs sent since the last unexpected exit. WaitCallback runs KillHangingProcesses
        /// only when this is above zero, and then resets it.
        /// </summary>
        private volatile int queryCount = 0;
        private volatile bool attached = false;
        private volatile bool callbackDataRecieved = false;
        private volatile ERetcode jobResultRc = ERetcode.rc_PluginTerminatedUnexpectedly;

        /// <summary>
        /// Created once in Set and reused by later Set calls.
        /// </summary>
        private FakeWindow msgQueueWindow;
        private Process process;
        /// <summary>
        /// Registered wait that fires WaitCallback when the helper process exits; ForceCloseProcess
        /// unregisters it before killing.
        /// </summary>
        private RegisteredWaitHandle hWaitHandle;
        private ManualResetEvent waitObject;

        protected Logger log;

        /**************************************************************************************/
        public bool ReadyForWork => attached && (executorHWND != IntPtr.Zero);
        public string ErrorDetails { get; set; } = "";

        /// <summary>
        /// Only WM_NOTIFY_OWNER_IAMREADY sets executorHWND, and only ForceCloseProcess clears it.
        /// </summary>
        private volatile IntPtr masterHWND = IntPtr.Zero;
        private volatile IntPtr executorHWND = IntPtr.Zero;
        /// <summary>
        /// Starts true so that no job counts as running before the first Execute. ForceCloseProcess
        /// also sets it, to release a waiting Execute.
        /// </summary>
        private volatile bool jobEnded = true;
        /// <summary>
        /// False only while WaitProcessClosing runs, so an exit it requested does not trigger the
        /// crash cleanup in WaitCallback.
        /// </summary>
        private volatile bool unexpectedEnd = true;

        /**************************************************************************************/
        public DataTransfer() {}

        /**************************************************************************************/
        public void Set(Logger log, string exeFile, bool pathIsAbsolute, int timeout, bool tlVisible)
        {
            if (msgQueueWindow == null)
            {
                msgQueueWindow = new FakeWindow();
            }

            Clear();
            masterHWND = msgQueueWindow.Create();
            msgQueueWindow.Hook = WndProc;

            this.log = log;
            this.exeFile = pathIsAbsolute
                               ? exeFile
                               : Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\" + exeFile;

            this.timeout = timeout;
            this.tlVisible = tlVisible;
        }

        /**************************************************************************************/
        public void Clear()
        {
            WaitProcessClosing();
            if (masterHWND != IntPtr.Zero)
            {
                masterHWND = IntPtr.Zero;
                msgQueueWindow?.Clear();
            }
        }

        /**************************************************************************************/
        public ERetcode Execute(string queryData, out string result)
        {
            // Every early return leaves result empty.
            result = "";

            if (!attached)
            {
                ERetcode rc = AttachProcess();
                if (rc != ERetcode.rc_Ok)
                {
                    log?.Error($"TLC.Loading err: \"{Func.GetErrorCodeString(rc)}\"\n");
                    return rc;
                }
                // AttachProcess can return rc_Ok from OnLoad while attached is already false
                // again, if the helper exited and WaitCallback ran in the meantime.
                if (!attached)
                {
                    log?.Error("TLC.Loading fail\n");
                    return ERetcode.rc_ConnectFailed;
                }
            }

            if (!ReadyForWork)
            {
                log?.Error("TLC.No connection!\n");
                return ERetcode.rc_ConnectFailed;
            }

            // A failed ping is repeated for about 2 seconds; a helper that still does not answer
            // is killed and rc_ConnectFailed returned.
            int time = 0;
            if ((int) NativeMethods.SendMessage(executorHWND, Common.WM_HOW_ARE_YOU, masterHWND, IntPtr.Zero) !=
                Common.HOW_ARE_YOU_REPLY)
            {
                log?.Warning("TLC.Plugin not responding\n");

                time = 0;
                // The retry checks ReadyForWork first. If the helper vanished meanwhile, the loop
                // runs out its 2 seconds (about 200 ticks) and then kills it.
                while (!ReadyForWork || (int) NativeMethods.SendMessage(executorHWND, Common.WM_HOW_ARE_YOU, masterHWND, IntPtr.Zero) != Common.HOW_ARE_YOU_REPLY)
                {
                    Thread.Sleep(QUANTUM);
                    OnWaitForTL();
                    if ((time += QUANTUM) > 2000) //give TL 2 sec. to get ready
                    {
                        log?.Warning("TLC.-> force to reload!\n");

                        ForceCloseProcess();
                        return ERetcode.rc_ConnectFailed;
                    }
                }
                log?.Ok("TLC.Reload\n");
            }
            queryCount++;

            // Per-job state is reset before the send, because WndProc can record a reply as soon
            // as the helper receives the message, before SendMessage returns.
            jobEnded = false;
            jobResultRc = ERetcode.rc_PluginTerminatedUnexpectedly;
            callbackDataRecieved = false;
            time = 0;
            ErrorDetails = "";

            IntPtr pData = IntPtr.Zero;
            try
            {
                // The query is sent as UTF-16 without a terminator: "ab" becomes 4 bytes, so
                // cbData is 4. WndProc decodes replies the same way, as cbData / 2 characters.
                byte[] qData = Encoding.Unicode.GetBytes(queryData);

                //copying data to unmanaged memory
                pData = Marshal.AllocHGlobal(qData.Length);
                Marshal.Copy(qData, 0, pData, qData.Length);

                NativeMethods.COPYDATASTRUCT cds = new NativeMethods.COPYDATASTRUCT
                {
                    dwData = IntPtr.Zero,
                    cbData = qData.Length,
                    lpData = pData,
                };
                // A failed send is only logged. The wait loop below still runs and ends by reply,
                // timeout or cancel.
                if (NativeMethods.SendMessage(executorHWND, IMsg.WM_COPYDATA, masterHWND, ref cds) == IntPtr.Zero)
                {
                    log?.Warning("TL.send data failed\n");
                }
                int error = Marshal.GetLastWin32Error();
                if (error != 0)
                {
                    log?.Error($"TLC.WM_COPYDATA send failed w/err 0x{error:X}\n");
                }
            }
            catch (Exception e)
            {
                log?.Error($"TLC.send data failed w/err {e}\n");
            }
            finally
            {
                if (pData != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(pData);
                }
            }

            // jobEnded is checked before sleeping, so a reply that arrived during the send ends
            // the loop at once. On each tick the order is timeout, then cancel, then callbacks.
            // With a timeout of 30000 the helper may stay silent for 3000 ticks.
            for (; ; )
            {
                if (jobEnded)
                {
                    break;
                }
                Thread.Sleep(QUANTUM);
                OnWaitForTL();
                if ((time += QUANTUM) > timeout)
                {
                    ForceCloseProcess();
                    log?.Warning($"TLC.Plugin timeout: {timeout} msec\n");

                    return ERetcode.rc_PluginTimeout;
                }
                if (IsCancelling())
                {
                    ForceCloseProcess();
                    log?.Warning("TLC.Plugin canceled\n");

                    return ERetcode.rc_Cancel;
                }
                if (callbackDataRecieved)
                {
                    callbackDataRecieved = false;
                    // Resetting time here makes timeout a limit on silence between messages, not
                    // on the whole job.
                    time = 0;
                    OnCallback(jobResult);
                }
            }

            //process job result
            ERetcode tmp = ERetcode.rc_UndefinedError;
            // The reply is read as ini text with a Result section. ErrorDetails, a Unicode blob,
            // is exposed through the ErrorDetails property. Retcode goes to tmp, which only
            // matters for a restart request; otherwise the returned code comes from dwData.
            if (!jobResult.IsNullOrEmpty())
            {
                IniFile ini = new IniFile();
                if (ini.LoadFromString(jobResult))
                {
                    var errD = ini.GetBlob("Result", "ErrorDetails")?.ToUnicodeString("") ?? "";
                    if (!errD.IsNullOrEmpty())
                    {
                        ErrorDetails = errD;
                        log?.Error($"TLC.Error details: {errD}\n");
                    }
                    tmp = (ERetcode) ini.GetInt("Result", "Retcode", (int) ERetcode.rc_UndefinedError, 0);
                }
            }
            // result is the raw reply text, even when it could not be parsed as ini.
            result = jobResult;

            // WaitProcessClosing asks the helper to release and waits up to about 1 s before
            // killing it, so the next Execute starts a fresh helper through AttachProcess.
            if (jobResultRc == ERetcode.rc_PluginTerminatedUnexpectedly || jobResultRc == ERetcode.rc_PluginMayBeDamaged)
            {
                log?.Error($"TLC.Failed: {Func.GetErrorCodeString(jobResultRc)}\n");
                WaitProcessClosing();
            }
            else if (jobResultRc == ERetcode.rc_PluginRestartRequest)
            {
                log?.Warning("TLC.Plugin restart request\n");
                // Only a Retcode that the reply actually carried replaces the restart code, so the
                // caller sees the job's outcome rather than the restart request.
                if(tmp != ERetcode.rc_UndefinedError)
                {
                    jobResultRc = tmp;
                }
                WaitProcessClosing();
            }
            else if (jobResultRc == ERetcode.rc_Ok && result.IsNullOrEmpty())
            {
                log?.Warning("TLC.Result is empty\n");
                jobResultRc = ERetcode.rc_InternalError;
            }

            return jobResultRc;
        }

        /**************************************************************************************/
        ~DataTransfer()
        {
            // Clear called from the finalizer can hold the finalizer thread for up to about 1 s of
            // polling in WaitProcessClosing.
            Clear();
        }

        /**************************************************************************************/
        private void WaitProcessClosing()
        {
            if (!attached)
            {
                return;
            }

            log?.Warning("TLC.Wait closing\n");

            // Clearing unexpectedEnd first keeps WaitCallback from treating this requested exit as
            // a crash.
            unexpectedEnd = false;
            NativeMethods.SendMessage(executorHWND, Common.WM_RELEASE_ALL, masterHWND, IntPtr.Zero);

            // Only a WM_NOTIFY_OWNER_IAMCLOSING from the helper clears attached here. Without one, the loop ends
            // after about 1 s and the helper is killed below.
            for (int time = 0; attached;)
            {
                Thread.Sleep(QUANTUM);
                OnWaitForTL();
                if ((time += QUANTUM) > 1000) //wait process closing for 1 sec.
                {
                    break;
                }
            }

            // This does nothing if WM_NOTIFY_OWNER_IAMCLOSING has already closed everything.
            ForceCloseProcess();
            unexpectedEnd = true;
        }

        /**************************************************************************************/
        public void ForceCloseProcess()
        {
            // This is called from Execute, WaitProcessClosing, WndProc and WaitCallback, and the
            // guard makes repeated calls do nothing. The wait is unregistered before the kill so
            // that the kill itself does not start WaitCallback's crash cleanup.
            if (attached || process != null)
            {
                log?.Warning("TLC.Force close\n");

                //terminate process, if it's already started
                if (hWaitHandle != null)
                {
                    hWaitHandle.Unregister(waitObject);
                    hWaitHandle = null;
                    waitObject = null;
                }
                Func.KillProcess(process, false);

                process = null;
                executorHWND = IntPtr.Zero;
                attached = false;

                jobEnded = true; //to avoid hanging
            }
        }

        /**************************************************************************************/
        private ERetcode AttachProcess()
        {
            if (attached)
            {
                return ERetcode.rc_Ok;
            }

            log?.Log($"TLC.Loading \"{exeFile}\"\n");

            //Launch exe file
            process = null;
            try
            {
                // The helper receives this side's window handle in decimal and 1 or 0 for
                // visibility, for example "1234 1". It must send WM_NOTIFY_OWNER_IAMREADY back to
                // that handle.
                process = Process.Start(exeFile, $"{masterHWND} {(tlVisible ? 1 : 0)}");
            }
            catch (Exception e)
            {
                log?.Error($"TLC.\"{exeFile}\" can't create process; {e.Message}\n");
                return ERetcode.rc_ExeLaunchError;
            }

            // The event's handle is replaced by the process handle without taking ownership
            // (false). The wait runs once with no time limit, so WaitCallback fires a single time
            // when the process exits.
            waitObject = new ManualResetEvent(initialState: true)
                { SafeWaitHandle = new SafeWaitHandle(process.Handle, false) };
            hWaitHandle = ThreadPool.RegisterWaitForSingleObject(waitObject, WaitCallback, this, -1, true);

            //waiting for TL.WM_NOTIFY_OWNER_IAMREADY
            for (int time = 0; executorHWND == IntPtr.Zero;)
            {
                Thread.Sleep(2);
                OnWaitForTL();
                if (process == null)
                {
                    log?.Error($"TLC.Severe error loading \"{exeFile}\"\n");

                    return ERetcode.rc_ExeLaunchError;
                }
                if ((time += 2) > (10 * 1000))
                {
                    log?.Error("TLC. <-> TL 1-st connection timeout\n");
                    ForceCloseProcess();
                    return ERetcode.rc_ConnectFailed;
                }
            }

            // attached becomes true only after the handshake. A non-Ok result from OnLoad is
            // returned to Execute while attached stays true.
            attached = true;
            log?.Ok("TLC.Attached\n\n");
            return OnLoad();
        }

        /**************************************************************************************/
        private void WaitCallback(object state, bool timedOut)
        {
            // This runs on a thread-pool thread. timedOut is always false because the wait has no
            // time limit.
            log?.Warning("TLC.Process ended\n");

            if (unexpectedEnd)
            {
                ForceCloseProcess();

                if (queryCount > 0)
                {
                    KillHangingProcesses();
                    queryCount = 0;
                }
            }
        }

        /**************************************************************************************/
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == Common.WM_NOTIFY_OWNER_IAMREADY)
            {
                // The ready notice is accepted only when lParam echoes this side's own window
                // handle; wParam then becomes executorHWND.
                if (lParam == masterHWND)
                {
                    handled = true;
                    executorHWND = wParam;

                    return IntPtr.Zero;
                }
            }

            // Every other message must carry the helper's window handle in wParam, or it is left
            // unhandled.
            if (wParam != executorHWND)
            {
                return IntPtr.Zero;
            }
            handled = true;

            switch (msg)
            {
                case (int) IMsg.WM_COPYDATA:
                    try
                    {
                        NativeMethods.COPYDATASTRUCT cds =
                            (NativeMethods.COPYDATASTRUCT)
                            Marshal.PtrToStructure(lParam, typeof(NativeMethods.COPYDATASTRUCT));

                        // dwData carries the return code. rc_NoErr_CallbackData marks an
                        // intermediate message for OnCallback; any other value ends the job with
                        // that code.
                        ERetcode rc = (ERetcode) (int) cds.dwData;
                        if (rc == ERetcode.rc_NoErr_CallbackData)
                        {
                            callbackDataRecieved = true;
                        }
                        else
                        {
                            jobEnded = true;
                            jobResultRc = rc;
                        }

                        // cbData is a byte count and each UTF-16 character takes two bytes: cbData
                        // 10 yields 5 characters, and an odd trailing byte is dropped.
                        jobResult = Marshal.PtrToStringUni(cds.lpData, cds.cbData / 2);
                    }
                    catch (Exception e)
                    {
                        log?.Error($"TLC.WM_COPYDATA recieve failed w/err {e}\n");
                    }

                    // A nonzero return tells the sender that WM_COPYDATA was processed, even when
                    // reading it threw.
                    return (IntPtr) 1; //it processed the message

                // The helper's closing notice tears the connection down at once. Clearing attached
                // also ends the wait loop in WaitProcessClosing early.
                case Common.WM_NOTIFY_OWNER_IAMCLOSING:
                    ForceCloseProcess();
                    break;
            }

            return IntPtr.Zero;
        }

        /**************************************************************************************/
        private void KillHangingProcesses()
        {
            KnownAppsCleaner cleaner = new KnownAppsCleaner();
            // Each name in killedNames is logged only when KillAll returns a positive count. After
            // that, this process's id is handed to Win32.KillAllSubprocessesByPid either way.
            if (cleaner.KillAll() > 0)
            {
                log?.Warning($"TLC.There were to kill {cleaner.killedNames.Count} process(es):\n");
                foreach(string s in cleaner.killedNames)
                {
                    log?.Warning($"TLC.\"{s}\"\n");
                }
            }
            Win32.KillAllSubprocessesByPid(NativeMethods.GetCurrentProcessId());
        }

        /**************************************************************************************/
        protected virtual bool IsCancelling()
        {
            // Polled on every tick of the job loop, after the timeout check. Returning true kills
            // the helper and makes Execute return rc_Cancel.
            return false;
        }

        protected virtual ERetcode OnLoad()
        {
            // Called once per launch, right after the handshake; its code becomes AttachProcess's
            // result.
            return ERetcode.rc_Ok;
        }

        /// <summary>
        /// Receives each intermediate reply's text on the thread running Execute.
        /// </summary>
        protected virtual void OnCallback(string clbData)
        {
        }

        /// <summary>
        /// Called on every sleep tick of the attach, ping-retry, job and closing loops.
        /// </summary>
        protected virtual void OnWaitForTL()
        {
        }
    }
}
