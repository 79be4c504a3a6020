/*
 * Wraps the native DfrCore.dll conversion engine for the WPF front end through P/Invoke. Setup
 * checks that the DLL sits beside the assembly, initializes the engine and registers a callback,
 * and Cleanup flushes the INI file, unregisters the callback and releases the engine.
 * LoadSettingsFromDfrCore copies the engine's application and document-type tables into the static
 * appList and docList, passes INI data to the main window and builds ComboBoxFilter; DocNameByType
 * reads docList afterwards. ConvertDocument packs the main window's output options into a
 * fixed-layout struct and runs di_DirectConvert on a worker thread while polling for cancellation.
 * Each Unsafe struct mirrors a native layout byte for byte, and managed classes hold the values
 * copied out of it. Most public wrappers catch exceptions, show a StyledMessageBox and return an
 * ERetcode instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using System.IO;
using System.Reflection;
using System.Linq.Expressions;
using Utils;
using Const;

namespace DocuFreezer
{
    /// <summary>
    /// This class impements main interop functionality
    /// with DfrCore.dll
    /// </summary>
    public static class DfrCoreIO
    {
        /// <summary>
        /// Managed copy of one ApplicationItem_Unsafe record, filled by LoadSettingsFromDfrCore.
        /// supportedDocs holds only the first docs entries of the native fixed array, and its
        /// values are compared with EDocumentType codes when the file filter is built.
        /// </summary>
        public class ApplicationItemInfo
        {
            public EAppType appID;
            public float version;
            public int status;
            public string name;
            public string fullpath;
            public int[] supportedDocs;
        }

        /// <summary>
        /// Managed copy of one document-type record. exts and userAddedExts are put into
        /// ComboBoxFilter as they are, joined with ';'.
        /// </summary>
        public class DocumentItemInfo
        {
            public EDocumentType type;
            public string name;
            public string exts;
            public string userAddedExts;
        }

        /// <summary>
        /// Capacity, in UTF-16 characters including the terminating null, of every fixed path
        /// buffer in the native structs. StrNCpy uses it to shorten paths before they are
        /// marshalled.
        /// </summary>
        private const int _FULLPATH = 1036;
        /// <summary>
        /// Color value that LogColorPuts passes to diLog_ColorPuts.
        /// </summary>
        private const int IDECLR = 0xff4d00;
        /// <summary>
        /// Managed counterpart of SettingsInfo_Unsafe used by GetSettingsInfo and SetSettingsInfo,
        /// with the paths held as ordinary strings.
        /// </summary>
        public struct SettingsInfo
        {
            public String iniFilePath;
            public String logFilePath;
            public double rasterizationResolution;
            public int convertAttachments;
            public bool restoreSubfolders;
            public bool drawPdfAnnotations;
            public bool ocr;
        }
        /// <summary>
        /// Sequential layout with Pack = 1 makes this a byte-for-byte mirror of the record that
        /// diAppInfo_GetApplicationItem fills. Field order, types and SizeConst values must stay in
        /// step with the native side.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode, Pack = 1)]
        private unsafe struct ApplicationItem_Unsafe
        {
            public int appID;
            public float version;
            public int status;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string name;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = _FULLPATH)]
            public string fullpath;
            /// <summary>
            /// Count of valid entries at the start of supportedDocs. The copy in
            /// LoadSettingsFromDfrCore relies on it being at most 32, the marshalled array length.
            /// </summary>
            public int docs;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            public int[] supportedDocs;
        }
        /// <summary>
        /// Mirror of the record filled by diDocInfo_GetDocumentItem. Only type, name, exts and
        /// userAddedExts are copied out, but every field is needed to keep the later offsets right.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode, Pack = 1)]
        public unsafe struct DocumentItemInfo_Unsafe
        {
            public int type;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 34)]
            public int[] possibleApps;
            /// <summary>
            /// Kept as part of the layout: removing it would shift possibleAppsSize and every field
            /// after it.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 34)]
            private int[] apps; // не используется
            public int possibleAppsSize;
            public int appsSize;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String name;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public String exts;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String userAddedExts;
        }
        /// <summary>
        /// Exchanged with diSettings_GetInfo and diSettings_SetInfo. Each path buffer holds
        /// _FULLPATH characters.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode, Pack = 1)]
        public unsafe struct SettingsInfo_Unsafe
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = _FULLPATH)]
            public String iniFilePath;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = _FULLPATH)]
            public String logFilePath;
            public double rasterizationResolution;//0.2..8.0
            public int convertAttachments;//0-NO, 1-Attachments-ONLY, 2- REGULAR-AND-Attachments
            /// <summary>
            /// With no MarshalAs, each of these bool fields marshals as a 4-byte Win32 BOOL, so
            /// each one takes four bytes in the marshalled layout.
            /// </summary>
            public bool restoreSubfolders;
            public bool drawPdfAnnotations;
            public bool ocr;
        }
        /// <summary>
        /// Request record passed by reference to di_DirectConvert. It holds the target type, the
        /// output folder, the nested per-format settings and the overwrite flag.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode, Pack = 1)]
        public unsafe struct ConvertItemInfo_Unsafe
        {
            public int type; //from EDocumentType
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = _FULLPATH)]
            public String out_folder;
            /// <summary>
            /// Embedded by value, so its fields sit inline in the marshalled record.
            /// </summary>
            public DocOutSettings s;
            public bool overwriteFile;
        }
        /// <summary>
        /// Per-format output options. ConvertDocument fills p1 and p2 according to the target type,
        /// and it overrides mpType and mrType and sets combine_filename only for PDF and TIFF
        /// targets.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode, Pack = 1)]
        public unsafe struct DocOutSettings
        {
            public int p1; //jpg: colorspace|png: colorspace| pdf: a|tif: colorspace|xps: ??
            public int p2; //jpg: quality | png: ?? | pdf: ?? | tif: bitsPerSample(8|16) | xps: ??
            public int mpType; //Multipage save type
            public int mrType; //Merge type
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public String combine_filename;
        }

        //инициализация
        //Setup - Initializes the resources before using our product (1 - If resources have been initialized successfully, 0 -  otherwise)
        [DllImport("DfrCore.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_Setup")]
        private static extern int di_Setup(
            [MarshalAs(UnmanagedType.LPWStr)] String mainApplication, //NOT USED! SET DocuFreezer ANYWAY
            [MarshalAs(UnmanagedType.LPWStr)] String appComment,
            [MarshalAs(UnmanagedType.LPWStr)] String customLogFilepath,
            bool clearLogsHistory,
            ulong cfgFlags);
        /// <summary>
        /// Writes the engine's settings to its INI file. Cleanup calls it first, before the engine
        /// is torn down.
        /// </summary>
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_FlushIniFile")]
        extern static int di_FlushIniFile();

        //освобождение ресурсов, закрытие приложения
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_Cleanup")]
        extern static int di_Cleanup();

        /// <summary>
        /// ConvertDocument calls this just before it aborts a cancelled conversion thread.
        /// </summary>
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_BeforeTerminateThread")]
        extern static int di_BeforeTerminateThread();

        //прямые диалоги конфигурации
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diSettings_EditIniFileDialog")]
        extern static int diSettings_EditIniFileDialog();

        /// <summary>
        /// LoadSettingsFromDfrCore uses this count to read records 0 to num - 1 with
        /// diAppInfo_GetApplicationItem.
        /// </summary>
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diAppInfo_GetApplicationsNumber")]
        private static extern int diAppInfo_GetApplicationsNumber(ref int num);
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diAppInfo_GetApplicationItem")]
        private static extern int diAppInfo_GetApplicationItem(int index,
            ref ApplicationItem_Unsafe di);
        /// <summary>
        /// Gives the count for the diDocInfo_GetDocumentItem loop in LoadSettingsFromDfrCore, which
        /// reads indices 0 to num - 1.
        /// </summary>
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diDocInfo_GetDocumentsNumber")]
        private static extern int diDocInfo_GetDocumentsNumber(ref int num);
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diDocInfo_GetDocumentItem")]
        private static extern int diDocInfo_GetDocumentItem(int index,
            ref DocumentItemInfo_Unsafe di);

        /// <summary>
        /// True only while ConvertDocument has a conversion running; its finally block clears it.
        /// It is volatile so that reads from other threads see the latest value.
        /// </summary>
        public volatile static bool threadDoing = false;
        /// <summary>
        /// Runs one di_DirectConvert call on its own thread so that ConvertDocument can keep
        /// polling for cancellation. The result is stored in rc when the thread ends.
        /// </summary>
        private class ConvertItemThread
        {
            public Thread thread;
            public ERetcode rc;
            /// <summary>
            /// Private copy of the request struct. It lives in this object for the whole native
            /// call because it is passed by reference.
            /// </summary>
            private ConvertItemInfo_Unsafe ci;
            private String filepath;
            [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
            EntryPoint = "di_DirectConvert")]
            private static extern int di_DirectConvert(
                [MarshalAs(UnmanagedType.LPWStr)] String filepath,
                ref ConvertItemInfo_Unsafe pItem,
                IntPtr dummy);
            /// <summary>
            /// The thread starts inside the constructor, so the caller receives a conversion that
            /// is already running and must watch thread to know when rc is final.
            /// </summary>
            public ConvertItemThread(String filepath,
                ConvertItemInfo_Unsafe ci)
            {
                this.filepath = filepath;
                this.ci = ci;
                thread = new Thread(Exec);
                thread.Start();
            }
            private void Exec()
            {
                try
                {
                    // The third argument is always IntPtr.Zero here.
                    rc = (ERetcode)di_DirectConvert(filepath, ref ci, IntPtr.Zero);
                }
                catch (Exception)
                {
                    // Any managed exception from the call, including a missing entry point,
                    // becomes rc_Error and does not escape the worker thread.
                    rc = ERetcode.rc_Error;
                }
            }
        };
        /// <summary>
        /// Returns false after showing an error box if the DLL is missing or any step throws.
        /// Cleanup is the counterpart that undoes the registration made here.
        /// </summary>
        public static bool Setup()
        {
            try
            {
                // Setup fails unless DfrCore.dll sits next to the executing assembly, even if the
                // DLL could be loaded from elsewhere on the search path.
                if (!File.Exists(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\DfrCore.dll"))
                    throw new Exception("DfrCore.dll not found");
                string free_comment = "Free Version";
                // cfgFlags is read from the App instance, so Setup must run once
                // Application.Current is an App and its ihlp is set.
                di_Setup("DocuFreezer", free_comment, "", false, ((App)System.Windows.Application.Current).ihlp.cfgFlags);
                // The delegate is stored in _callback before it is handed over, so it stays
                // reachable and its native function pointer stays valid until Cleanup unregisters
                // it.
                di_SetCallback(_callback = new Callback(CallbackImpl), System.IntPtr.Zero);
            }

            catch (Exception ex)
            {
                StyledMessageBox.Show("Error on init DfrCore.dll"+"\n"+ex.Message, "Alert", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
            return true;
        }
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_SetCallback")]
        private static extern int di_SetCallback(Callback clbFun, IntPtr clbParam);

        /// <summary>
        /// Signature the engine calls back with. ct is an ECallbackType value, and the meaning of
        /// param1 and param2 depends on it.
        /// </summary>
        public delegate bool Callback(IntPtr userdata, int ct, IntPtr param1, IntPtr param2);

        /// <summary>
        /// Callback kinds the engine can report. CallbackImpl acts only on ctGetAdditionalSettings
        /// and answers true to all the others.
        /// </summary>
        private enum ECallbackType : int
        {
            ctAppendFolder = 0,
            ctAppendFilesList = 1,
            ctNeedPumpMessages = 2,
            ctPostAppendFile = 3,
            ctBeforeCreateOutputFile = 4,
            ctResponseFromChildProcess = 5,
            ctGetAdditionalSettings = 6,
        }

        /// <summary>
        /// Static reference to the registered delegate. Without it, the garbage collector could
        /// reclaim the delegate while the engine still holds its function pointer.
        /// </summary>
        private static Callback _callback;

        /// <summary>
        /// Keeps the buffer handed to the engine pinned until the next request replaces it.
        /// </summary>
        private static GCHandle _permHandle;

        /// <summary>
        /// UTF-16 buffer handed to the engine on a ctGetAdditionalSettings request. CallbackImpl
        /// pins whatever array is assigned here at the moment of the request.
        /// </summary>
        public static char[] permCharArray;
        /// <summary>
        /// Returns true for every callback type. For ctGetAdditionalSettings it treats param1 as a
        /// char** output for the buffer address and param2 as an int* output for its size.
        /// </summary>
        private static unsafe bool CallbackImpl(IntPtr userdata, int ct, IntPtr param1, IntPtr param2)
        {
            ECallbackType type = (ECallbackType)ct;
            
            if (type == ECallbackType.ctGetAdditionalSettings)
            {
                // The main window can refresh its INI data before the buffer is pinned. If
                // MainWindow is not a MainWindow, the array is handed over as it stands.
                MainWindow window = System.Windows.Application.Current.MainWindow as MainWindow;
                if (window != null)
                    window.PrepareInteropIniData();
                char** data = (char**)(void*)param1;
                int* sz = (int*)(void*)param2;
                // The array stays pinned by _permHandle until the next request, so the address
                // stays valid after the callback returns.
                if (_permHandle.IsAllocated)
                    _permHandle.Free();
                _permHandle = GCHandle.Alloc(permCharArray, GCHandleType.Pinned);
                *data = (char*)_permHandle.AddrOfPinnedObject();
                *(sz) = permCharArray.Length * 2;
            }
            return true;
        }
        
        /// <summary>
        /// The order matters: flush the INI file, stop callbacks by registering null, shut the
        /// engine down, and only then unpin the buffer. Exceptions are shown in a message box and
        /// not rethrown.
        /// </summary>
        public static void Cleanup()
        {
            try
            {
                di_FlushIniFile();
                di_SetCallback(null, System.IntPtr.Zero);
                di_Cleanup();
                // Unpinned last, after di_Cleanup, so the buffer from the last settings request
                // stays fixed for as long as the engine is running.
                if (_permHandle.IsAllocated)
                    _permHandle.Free();
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "Alert", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Both lists are rebuilt from scratch by each LoadSettingsFromDfrCore call and stay empty
        /// until it first runs.
        /// </summary>
        public static List<ApplicationItemInfo> appList = new List<ApplicationItemInfo>();
        public static List<DocumentItemInfo> docList = new List<DocumentItemInfo>();
        
        //http://stackoverflow.com/questions/2589694/how-best-to-copy-string-to-charbuffer-in-c-sharp-dllimported-function
        public static void StrNCpy(String from, ref String to, int toSize)
        {
            // Strings no longer than toSize pass unchanged, and longer ones are cut to toSize - 1
            // characters. For example, a 1040-character path with toSize 1036 becomes 1035
            // characters. A null from throws NullReferenceException.
            to = from.Length <= toSize ? from : from.Substring(0, toSize - 1);
        }
  
        /// <summary>
        /// Blocks the calling thread until the conversion ends or mainWindow reports that it is
        /// cancelling. It returns the engine's code, rc_Cancel, rc_InvalidParameter for an
        /// unhandled target type, or rc_Error if an exception is thrown.
        /// </summary>
        public static ERetcode ConvertDocument(MainWindow mainWindow,
            String docFilepath, String outFolder)
        {
            ERetcode rc = ERetcode.rc_InvalidConversion;
            try
            {
                ConvertItemInfo_Unsafe ci = new ConvertItemInfo_Unsafe();
                // out_folder is shortened to fit the fixed path buffer before it is marshalled.
                StrNCpy(outFolder, ref ci.out_folder, _FULLPATH);
                ci.type = (int)mainWindow._selectedDocumentType;
                // These defaults hold for JPG, PNG and XPS. The PDF and TIFF cases below replace
                // them with the window's multipage and merge choices.
                ci.s.mpType = (int)EMultipageType.MULTIPAGE_TYPE_NONE; //## NOT USED MGLRD_COMPATIBILITY
                ci.s.mrType = (int)EMergeType.MERGE_NONE_MULTI; //## NOT USED
                ci.overwriteFile = mainWindow.overwriteExistingFiles;

                DfrCoreIO.ConvertItemThread th;
                switch ((EDocumentType)ci.type)
                {
                    case EDocumentType.dtJpg:
                        ci.s.p1 = (int)mainWindow.jpegColorspace;
                        ci.s.p2 = mainWindow.jpegQuality;
                        break;
                    case EDocumentType.dtPdf:
                        ci.s.p1 = mainWindow.pdfA ? 1 : 0;
                        ci.s.p2 = 0; //## NOT USED MGLRD_COMPATIBILITY
                        ci.s.mpType = (int)mainWindow.pdfMultipage;
                        ci.s.mrType = (int)mainWindow.pdfMerge;
                        ci.s.combine_filename = mainWindow.pdfCombineFile;
                        break;
                    case EDocumentType.dtPng:
                        ci.s.p1 = (int)mainWindow.pngColorspace;
                        ci.s.p2 = 0; //## NOT USED MGLRD_COMPATIBILITY
                        break;
                    case EDocumentType.dtTif:
                        ci.s.p1 = (int)mainWindow.tiffColorspace;
                        // TIFF output always uses 8 for p2, the bits-per-sample slot.
                        ci.s.p2 = (int)8;
                        ci.s.mpType = (int)mainWindow.tiffMultipage;
                        ci.s.mrType = (int)mainWindow.tiffMerge;
                        ci.s.combine_filename = mainWindow.tiffCombineFile;
                        break;
                    case EDocumentType.dtXps:
                        ci.s.p1 = ci.s.p2 = 0; //## NOT USED MGLRD_COMPATIBILITY
                        break;
                    // Unhandled target types return here before threadDoing is set. The finally
                    // block still runs and leaves the flag false.
                    default:
                        return ERetcode.rc_InvalidParameter;
                }
                // Set before the worker starts and cleared in finally, whichever path leaves the
                // method.
                threadDoing = true;
                th = new ConvertItemThread(docFilepath, ci);
                Thread thread = th.thread;

                // Polls every 40 ms. Join(40) returns true once the worker has finished; otherwise
                // the cancel flag is checked and the loop waits again.
                while (thread.IsAlive) //th.thread.Join waits to the end 
                    {
                        if (thread.Join(40))
                        {
                            break;
                        }
                        if (mainWindow.IsCancelling())
                        {
                            // The engine is told first. Then the worker is aborted and the result
                            // is forced to rc_Cancel, replacing anything the worker may have
                            // stored.
                            di_BeforeTerminateThread();
                            th.thread.Abort();
                            th.rc = ERetcode.rc_Cancel;
                            break;
                        }
                    };
                rc = th.rc;
            }
            catch (Exception)
            {
                rc = ERetcode.rc_Error;
            }
            finally
            {
                threadDoing = false;
            }
            return rc;
        }
        /// <summary>
        /// Shows the engine's own settings dialog. A native result of 0 triggers
        /// LoadSettingsFromDfrCore, so appList, docList and ComboBoxFilter reflect the edited file.
        /// An exception leaves rc_Error.
        /// </summary>
        public static ERetcode EditIniFileDialog()
        {
            ERetcode rc = ERetcode.rc_Error;
            try
            {
                int rc2 = diSettings_EditIniFileDialog();
                rc = (ERetcode)rc2;
                if (rc2 == 0)
                {
                    // перезагрузка настроек
                    LoadSettingsFromDfrCore();
                }
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
        /// <summary>
        /// Rebuilds appList and docList from the engine, loads the engine's INI file into the main
        /// window, and then derives ComboBoxFilter from both lists. Any exception stops the rebuild
        /// part way and is shown in a message box.
        /// </summary>
        public static ERetcode LoadSettingsFromDfrCore()
        {
            ERetcode rc = ERetcode.rc_Ok;
            try
            {
                //apps list
                int num = 0;
                diAppInfo_GetApplicationsNumber(ref num);
                appList.Clear();
                if (num > 0)
                    unsafe
                    {
                        // One struct is reused for every index. Its values are copied into a fresh
                        // ApplicationItemInfo each time, with a new supportedDocs array, so list
                        // items share no arrays.
                        ApplicationItem_Unsafe ai = new ApplicationItem_Unsafe();
                        for (int i = 0; i < num; i++)
                        {
                            diAppInfo_GetApplicationItem(i, ref ai);
                            ApplicationItemInfo item = new ApplicationItemInfo();
                            item.appID = (EAppType)ai.appID;
                            item.version = ai.version;
                            item.status = ai.status;
                            item.name = ai.name;
                            item.fullpath = ai.fullpath;
                            item.supportedDocs = new int[ai.docs];
                            // Copies only the first ai.docs entries. A count above 32 makes
                            // Array.Copy throw, which ends the load in the catch below.
                            Array.Copy(ai.supportedDocs, item.supportedDocs, ai.docs);
                            appList.Add(item);
                        }
                    }

                //doc types list
                num = 0;
                diDocInfo_GetDocumentsNumber(ref num);
                docList.Clear();
                if (num > 0)
                    unsafe
                    {
                        // Reused across indices like ai above. possibleApps and the size fields
                        // are read but not kept.
                        DocumentItemInfo_Unsafe di = new DocumentItemInfo_Unsafe();
                        for (int i = 0; i < num; i++)
                        {
                            diDocInfo_GetDocumentItem(i, ref di);
                            DocumentItemInfo item = new DocumentItemInfo();
                            item.type = (EDocumentType)di.type;
                            item.name = di.name;
                            item.exts = di.exts;
                            item.userAddedExts = di.userAddedExts;
                            docList.Add(item);
                        }
                    }
                var si = new SettingsInfo();
                // The INI path comes from the engine, so the front end reads the same file the
                // engine uses. If GetSettingsInfo fails, si.iniFilePath stays null and is passed
                // to LoadFromFile as it is.
                DfrCoreIO.GetSettingsInfo(ref si);

                // loading INI file params for frontend side
                IniFile ini = new IniFile();
                if (ini.LoadFromFile(si.iniFilePath) == true)
                {
                    MainWindow window = System.Windows.Application.Current.MainWindow as MainWindow;
                    if (window != null)
                        window.GetIniData(ini);
                }

                //supported file name extensions
                List<EDocumentType> docTypes = new List<EDocumentType>();
                // extSum collects every extension for the all-formats entry, and extsEx collects
                // one label|pattern pair per application group.
                String extSum = "", extsEx = "";
                String outDocName="";
                // Groups extensions by application in appList order. Each document type is listed
                // once, under the first application that supports it, because docTypes is shared
                // by all applications.
                foreach (ApplicationItemInfo app in appList)
                {
                    String exts = "";
                    outDocName = "";
                    foreach (int docType in app.supportedDocs)
                    {
                        foreach (DocumentItemInfo doc in docList)
                            if (docType == (int)doc.type)
                            {
                                if (docTypes.Contains((EDocumentType)docType)) //убираем дублирование
                                    continue;
                                docTypes.Add((EDocumentType)docType);
                                // The group label is the name of the first new document type found
                                // for this application.
                                if (outDocName == "")
                                    outDocName = doc.name;
                                exts += doc.exts + ";";
                                if (doc.userAddedExts != "")
                                    exts += doc.userAddedExts + ";";
                            }
                    }
                    // Applications whose types were all listed under earlier applications add
                    // nothing.
                    if (exts != "")
                    {
                        exts = exts.TrimEnd(';');
                        if (extsEx != "")
                            extsEx += "|";
                        // Example: an application whose only new type is named PDF with exts
                        // "*.pdf" and no user extensions gives exts "*.pdf" and adds "PDF
                        // (*.pdf)|*.pdf", the label|pattern form a file dialog filter uses.
                        extsEx += outDocName + " (" + exts + ")|" + exts;
                        // Puts a separator before the extensions of every application except the
                        // first one in appList.
                        if (app != appList[0])
                            extSum += ";";
                        extSum += exts;
                    }
                }
                // Final form: an all-formats entry listing every extension, followed by one entry
                // per application group.
                ComboBoxFilter = "All Supported File Formats (" + extSum + ")|" + extSum + "|" + extsEx;
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
        public static String ComboBoxFilter;
        /// <summary>
        /// Returns the name of the first docList entry with this type, or "Unknown type". It only
        /// finds names once LoadSettingsFromDfrCore has filled docList.
        /// </summary>
        public static String  DocNameByType(EDocumentType type)
        {
            DocumentItemInfo r = docList.Find(
                  delegate(DocumentItemInfo x)
                  {
                      return x.type == type;
                  }
                );
            if (r != null) { return r.name; }
            return "Unknown type";
        }
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_CanConvertDocument")]
        private static extern int di_CanConvertDocument(
            [MarshalAs(UnmanagedType.LPWStr)] String filepath, int to,
            ref int from, ref int needApp);
        /// <summary>
        /// Passes -1 as the target type and reads back the detected source type and the required
        /// application. docType is set only when rc is rc_Ok, while needApp is cast from whatever
        /// the engine left, -1 included. If an exception is thrown, both keep their Unknown
        /// defaults and rc_Error is returned.
        /// </summary>
        public static ERetcode IsFileSupported(
            String filepath, out EDocumentType docType, out EAppType needApp)
        {
            docType = EDocumentType.dtUnknown;
            needApp = EAppType.appUnknown;
            ERetcode rc = ERetcode.rc_Error;
            try
            {
                int docTypeUns = -1;
                int needAppUns = -1;
                rc = (ERetcode)di_CanConvertDocument(filepath, -1, ref docTypeUns, ref needAppUns);
                if (rc == ERetcode.rc_Ok)
                {
                    docType = (EDocumentType)docTypeUns;
                }
                needApp = (EAppType)needAppUns;
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
        
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diSettings_GetInfo")]
        private static extern int diSettings_GetInfo(ref SettingsInfo_Unsafe sinfo);
        /// <summary>
        /// sinfo is updated only when the engine returns rc_Ok; otherwise it keeps the caller's
        /// values.
        /// </summary>
        public static ERetcode GetSettingsInfo(ref SettingsInfo sinfo)
        {
            ERetcode rc = ERetcode.rc_Error;
            try
            {
                SettingsInfo_Unsafe _sinfo = new SettingsInfo_Unsafe();
                rc = (ERetcode)diSettings_GetInfo(ref _sinfo);
                if (rc == ERetcode.rc_Ok)
                {
                    //write values back
                    sinfo.iniFilePath = _sinfo.iniFilePath;
                    sinfo.logFilePath = _sinfo.logFilePath;
                    sinfo.rasterizationResolution = _sinfo.rasterizationResolution;
                    sinfo.convertAttachments = _sinfo.convertAttachments;
                    sinfo.restoreSubfolders = _sinfo.restoreSubfolders;
                    sinfo.drawPdfAnnotations = _sinfo.drawPdfAnnotations;
                    sinfo.ocr = _sinfo.ocr;
                }
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diSettings_SetInfo")]
        private static extern int diSettings_SetInfo(ref SettingsInfo_Unsafe sinfo);
        /// <summary>
        /// Paths are shortened to fit the fixed buffers, and then the whole record is sent. A null
        /// path makes StrNCpy throw; the exception is shown and rc_Error is returned.
        /// </summary>
        public static ERetcode SetSettingsInfo(ref SettingsInfo sinfo)
        {
            ERetcode rc = ERetcode.rc_Error;
            try
            {
                SettingsInfo_Unsafe _sinfo = new SettingsInfo_Unsafe();
                StrNCpy(sinfo.iniFilePath, ref _sinfo.iniFilePath, _FULLPATH);
                StrNCpy(sinfo.logFilePath, ref _sinfo.logFilePath, _FULLPATH);
                _sinfo.rasterizationResolution = sinfo.rasterizationResolution;
                _sinfo.convertAttachments = sinfo.convertAttachments;
                _sinfo.restoreSubfolders = sinfo.restoreSubfolders;
                _sinfo.drawPdfAnnotations = sinfo.drawPdfAnnotations;
                _sinfo.ocr = sinfo.ocr;

                rc = (ERetcode)diSettings_SetInfo(ref _sinfo);
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
        
        
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_SetCustomDemoLabelPageRange")]
        static extern int di_SetCustomDemoLabelPageRange([MarshalAs(UnmanagedType.LPWStr)] String str);
        [DllImport("DfrCore.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_ApplyDemoLabel")]
        static extern int di_ApplyDemoLabel(
            [MarshalAs(UnmanagedType.LPWStr)] String str1,
            [MarshalAs(UnmanagedType.LPWStr)] String str2,
            [MarshalAs(UnmanagedType.LPWStr)] String str3,
            [MarshalAs(UnmanagedType.LPWStr)] String orderPageURL,
            int n
            );


        /// <summary>
        /// Sets the label page range first and then applies the label with three texts, the link
        /// from GetGeneralLink and the value 40. Return codes are ignored, and exceptions are not
        /// caught here.
        /// </summary>
        public static void SetDemoVersion()
        {
            di_SetCustomDemoLabelPageRange("1-9999");
            di_ApplyDemoLabel(
                "Created by free version of DocuFreezer",
                "Created by DocuFreezer",
                "DocuFreezer",
                ((App)App.Current).GetGeneralLink(),
                40);
        }
        [DllImport("DfrCore.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diLog_PrintIniSettings")]
        private static extern int diLog_PrintIniSettings();

        public static void LogPrintIniSettings()
        {
            diLog_PrintIniSettings();
        }
        [DllImport("DfrCore.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall,
         EntryPoint = "di_SendBugReportToHTTP")]
        private static extern int di_SendBugReportToHTTP(
            [MarshalAs(UnmanagedType.LPWStr)] string user_email, [MarshalAs(UnmanagedType.LPWStr)] string user_comment);
        /// <summary>
        /// Starts from rc_HttpError, so a managed exception during the call is also reported as an
        /// HTTP failure.
        /// </summary>
        public static ERetcode SendBugReportToHTTP(string user_email, string user_comment)
        {
            ERetcode rc = ERetcode.rc_HttpError;
            try
            {
                rc = (ERetcode)di_SendBugReportToHTTP(user_email, user_comment);
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }

        //log functions
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diLog_GetLogPos")]
        private static extern int diLog_GetLogPos(ref ulong pos, ref ulong logFileTime);

        /// <summary>
        /// Fills pos and logFileTime through the ref arguments. GetLogPart takes two positions and
        /// a file time of this kind and writes to targetFilepath.
        /// </summary>
        public static ERetcode GetLogPos(ref ulong pos, ref ulong logFileTime)
        {
            ERetcode rc = ERetcode.rc_Error;
            try
            {
                rc = (ERetcode)diLog_GetLogPos(ref pos, ref logFileTime);
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
        [DllImport("DfrCore.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diLog_GetLogPart")]
        private static extern int diLog_GetLogPart(ulong pos0, ulong pos1, ulong ftime,
            [MarshalAs(UnmanagedType.LPWStr)] String targetFilepath);

        public static ERetcode GetLogPart(ulong pos0, ulong pos1, ulong ftime, String targetFilepath)
        {
            ERetcode rc = ERetcode.rc_Error;
            try
            {
                rc = (ERetcode)diLog_GetLogPart(pos0, pos1, ftime, targetFilepath);
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
        [DllImport("DfrCore.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall,
        EntryPoint = "diLog_ColorPuts")]
        extern static int diLog_ColorPuts(int textColor, [MarshalAs(UnmanagedType.LPWStr)] String text);
        public static ERetcode LogColorPuts(String text, int textColor = IDECLR)
        {
            ERetcode rc = ERetcode.rc_Error;
            try
            {
                rc = (ERetcode)diLog_ColorPuts(IDECLR, text);
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall,
        EntryPoint = "di_NeedUpgradeMsOffice2007toSP2")]
        extern static int di_NeedUpgradeMsOffice2007toSP2(out bool upgradeOffice2007);
        /// <summary>
        /// upgradeOffice2007 is set to false first, so it has a defined value if the call throws.
        /// </summary>
        public static ERetcode NeedUpgradeMsOffice2007toSP2 (out bool upgradeOffice2007)
        {
            ERetcode rc = ERetcode.rc_Error;
            upgradeOffice2007 = false;
            try
            {
                rc = (ERetcode)di_NeedUpgradeMsOffice2007toSP2(out upgradeOffice2007);
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }

        [DllImport("DfrCore.dll", CallingConvention = CallingConvention.StdCall, EntryPoint = "di_RemoveIniFile")]
        extern static int di_RemoveIniFile();

        public static ERetcode RemoveIniFile()
        {
            ERetcode rc = ERetcode.rc_Error;
            try
            {
                rc = (ERetcode)di_RemoveIniFile();
            }
            catch (Exception ex)
            {
                StyledMessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            return rc;
        }
    }
}
