/*
 * Runs as a command-line print helper. The form's Load handler reads the arguments, opens the
 * named file through the Inventor Apprentice server and sends it to a printer, then ends the
 * process with ExitProcess. The constructor creates the server and extends PATH before anything
 * else. Form1_Load fills the printer fields and the page ranges, and Print reads them.
 * PagesRangeType parses the page ranges from a comma list. Errors go to an optional log file whose
 * path is only known after the arguments are read.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

using INV = Inventor;
using System.Runtime.InteropServices;
using System.IO;

namespace CIVProcessor
{
    public class Form1 : System.Windows.Forms.Form
    {
        private System.ComponentModel.Container components;
        private INV.ApprenticeServerComponent m_oserver;
        private INV.ApprenticeServerDocument m_odocument;
        /// <summary> Printing specific properties </summary>
        private string m_sVerb;
        /// <summary>
        /// Only verb accepted in args[1], compared after lowering its case.
        /// </summary>
        private const string m_cPRINT = "print";
        private string m_sDocumentFile;
        private string m_sPrinterName;
        private bool m_bGrayscaleMode;
        /// <summary>
        /// Copy count from args[4]; it stays 0 if parsing fails, which makes the Load handler exit.
        /// </summary>
        private int m_nCopyesToPrint;

        /// <summary>
        /// ExitProcess ends the process at once, so a CloseApp call never returns and the code
        /// after it does not run.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint = "ExitProcess")]
        private static extern void ExitProcess(uint uExitCode);

        private void MsgToLog(String msg)
        {
            // '*' and 'no' turn logging off; 'no' is also the value until the command line
            // supplies a path.
            if (sLogFilePath == "*" || sLogFilePath == "no")
                return;
            // Appends to an existing log, otherwise creates it; lines are UTF-16 text wrapped in
            // span tags. Any write error is ignored so logging can't stop a print.
            bool bAppend = File.Exists(sLogFilePath);
            try
            {
                using (StreamWriter writer = new StreamWriter(sLogFilePath, bAppend, System.Text.Encoding.Unicode))
                {
                    writer.WriteLine("<span>{0}</span>", msg);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Exit codes are mapped inversely: passing 1 ends the process with 0, and any other value
        /// ends it with 1. Example: CloseApp(1,"success") gives exit code 0, and CloseApp(0,"FAIL")
        /// gives 1.
        /// </summary>
        private void CloseApp(uint uExitCode,string sErr)
        {
            MsgToLog("CloseApp(" + sErr + ")");
            if (uExitCode == 1)
                ExitProcess(0);
            ExitProcess(1);
        }

        /// <summary>
        /// Log file path from args[7]; 'no' or '*' disable logging.
        /// </summary>
        private string sLogFilePath = "no";

        /// <summary> Printing specific properties (end) </summary>

        public Form1()
        {
            try
            {
                m_oserver = new INV.ApprenticeServerComponentClass();
                // Needs m_oserver set first, since it reads the server's InstallPath.
                AddInventorPath();
            }
            catch (System.SystemException err)
            {
                MsgToLog("Failed to create an instance of ApprenticeServerComponent. Exception message:"+err.Message);
                // The process exits here, so InitializeComponent is not reached when the server
                // can't be created.
                CloseApp(0, "ApprenticeServerComponent");
                return;
            }

            m_odocument = null;
            InitializeComponent();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(285, 213);
            this.Name = "Form1";
            this.Text = "Inventor File Display C# Demo";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.ResumeLayout(false);
        }
        #endregion

        /// <summary> The main entry point for the application. </summary>
        [STAThread]
        static void Main()
        {
            Application.Run(new Form1());
        }

        /// <summary>
        /// Called when the app is loaded
        /// </summary>
        private void Form1_Load(object sender, System.EventArgs e)
        {
            /// <summary> Printing specific properties </summary>
            String[] args = Environment.GetCommandLineArgs();

            // args[0] is the executable path, so args[1] is the first real argument; with none the
            // process ends.
            if (args.Length < 2)
                CloseApp(0,"");

            m_sVerb = args[1].ToLower();
            switch (m_sVerb)
            {
                case m_cPRINT:
                   {
                       // Expected layout: print, file, printer, copies, grayscale flag (non-zero
                       // means grayscale), page list, log path. Until args[7] is stored below, the
                       // log path is still 'no', so the CloseApp messages before that point are
                       // not written.
                       if (args.Length < 8)
                           CloseApp(0, "");
                       m_sDocumentFile = args[2];
                       if (!File.Exists(m_sDocumentFile))
                           CloseApp(0,"!File.Exists(" + m_sDocumentFile + ")");
                       m_sPrinterName = args[3];
                        try
                        {
                            // A bad copies or grayscale value is swallowed; copies then keeps its
                            // default 0 and is rejected just below.
                            m_nCopyesToPrint = Convert.ToInt32 (args[4]);
                            m_bGrayscaleMode = Convert.ToInt32(args[5]) != 0;
                        }
                        catch
                        {
                        }
                        // Bad pieces of the list are skipped one by one; the outcome is checked
                        // through bPrintAll and ranges right after.
                        m_PagesRange.LoadFromString(args[6]);
                        sLogFilePath = args[7];
                        if (m_nCopyesToPrint <= 0)
                           CloseApp(0, "nCopyesToPrint <= 0");
                       if (!m_PagesRange.bPrintAll && (m_PagesRange.ranges.Count == 0))
                           CloseApp(0, "!PagesRange.bPrintAll && (PagesRange.ranges.Count == 0)");
                       break;
                   }
                default:
                    CloseApp(0, "Wrong verb value: args[1].ToLower() = '" + m_sVerb + "'");
                    break;
            }
            bool bSuccess;
            try
            {
                // Open and Print share one try, so an exception from either is logged and reported
                // as failure.
                m_odocument = m_oserver.Open (m_sDocumentFile);
                /// <summary> Printing specific properties (end) </summary>
                bSuccess = Print();
            }
            catch (System.Exception err)
            {
                MsgToLog(err.Message);
                bSuccess = false;
            }
            // Exit code 0 on success, 1 on failure.
            if( bSuccess )
                CloseApp(1,"success");
            CloseApp(0,"FAIL");
        }

        /// <summary>
        /// Prints the already opened document according to its type
        /// </summary>
        private bool Print()
        {
            // The general print manager serves non-drawing types; drawings cast it to the
            // drawing-specific manager for sheet options.
            INV.ApprenticePrintManager pm = m_odocument.PrintManager;

            switch (m_odocument.DocumentType)
            {
                case INV.DocumentTypeEnum.kUnknownDocumentObject:
                case INV.DocumentTypeEnum.kNoDocument:
                    return false;
                case INV.DocumentTypeEnum.kDrawingDocumentObject:
                    {
                        INV.ApprenticeServerDrawingDocument pDoc = (INV.ApprenticeServerDrawingDocument)m_odocument;
                        INV.ApprenticeDrawingPrintManager dpm = (INV.ApprenticeDrawingPrintManager)pm;

                        dpm.Printer = m_sPrinterName;

                        /// <summary> Printed sheet orientation (set portraite or landscape)</summary>
                        if (m_bAutoOrientation)
                        {
                            // Orientation follows the first sheet only (the Sheets collection is
                            // indexed from 1): a 420 by 297 sheet prints landscape, and a square
                            // sheet prints portrait.
                            if (pDoc.Sheets[1].Width > pDoc.Sheets[1].Height)
                                dpm.Orientation = INV.PrintOrientationEnum.kLandscapePrintOrient;
                            else
                                dpm.Orientation = INV.PrintOrientationEnum.kPortraitPrintOrient;
                        }
                        /// <summary> Printed sheet orientation (end)</summary>

                        dpm.ScaleMode = INV.PrintScaleModeEnum.kPrintFullScale;
                        dpm.ColorMode = (m_bGrayscaleMode) ? INV.PrintColorModeEnum.kPrintGrayScalePalette :
                            INV.PrintColorModeEnum.kPrintColorPalette;
                        dpm.NumberOfCopies = m_nCopyesToPrint;
                            /// <summary> PrintRange specific</summary>
                        if (m_PagesRange.bPrintAll)
                        {
                            dpm.PrintRange = INV.PrintRangeEnum.kPrintAllSheets;
                            dpm.SubmitPrint();
                        }
                        else
                        {
                            dpm.PrintRange = INV.PrintRangeEnum.kPrintSheetRange;
                            if (m_PagesRange.ranges.Count == 0)
                                CloseApp(0, "PagesRange.ranges.Count = 0");
                            // Each range is submitted as its own job with the full copy count; for
                            // '1,3-4' two jobs print sheet 1 and then sheets 3 to 4.
                            for (int i = 0; i < m_PagesRange.ranges.Count; i++)
                            {
                                dpm.SetSheetRange(m_PagesRange.ranges[i].nPageFirst, m_PagesRange.ranges[i].nPageLast);
                                dpm.SubmitPrint();
                            }
                        }                            
                            /// <summary> PrintRange specific(end)</summary>
                            break;
                    }
                // Non-drawing documents ignore orientation, scale and the page ranges.
                default:
                    {
                        pm.Printer = m_sPrinterName;
                        pm.ColorMode = (m_bGrayscaleMode) ? INV.PrintColorModeEnum.kPrintGrayScalePalette :
                            INV.PrintColorModeEnum.kPrintColorPalette;
                        pm.NumberOfCopies = m_nCopyesToPrint;
                        pm.SubmitPrint();
                        break;
                    }
            }
            // True means the submit calls returned without throwing.
            return true;
        }
        #region Printing specific methods


        /// <summary>
        /// Holds the parsed page list: bPrintAll true means the whole document, otherwise ranges
        /// lists first and last sheet numbers.
        /// </summary>
        public class PagesRangeType
        {
            public PagesRangeType()
            {
                bPrintAll = true;
            }

            /// <summary>
            /// Turns one piece into a range: '3' gives 3 to 3, '2-5' gives 2 to 5. Empty or
            /// non-numeric pieces add nothing and return false. This includes pieces like '-5' or
            /// '2-' where one side of the dash is empty.
            /// </summary>
            private bool AppendRange (string substr)
            {
                if (substr.Length <= 0)
                    return false;
                RangeItemType range = new RangeItemType();
                int found = substr.IndexOf('-');
                try
                {                        
                    if (found < 0)
                        range.nPageFirst = range.nPageLast = Convert.ToInt32(substr);
                    else
                    {
                        range.nPageFirst = Convert.ToInt32(substr.Substring(0, found));
                        range.nPageLast = Convert.ToInt32(substr.Substring(found + 1));
                    }
                    ranges.Add(range);
                }
                catch
                {
                    return false;
                }
                return true;
            }

            public bool LoadFromString(string str)
            {
                // 'ALL' in any case selects the whole document.
                str = str.ToLower();
                if (str == "all")
                {
                    this.bPrintAll = true;
                    return true;
                }
                int nBegin = 0;

                bPrintAll = false;
                // Runs one step past the end so the last piece, which has no trailing comma, is
                // also appended. Example: '1,3-4,,x' yields ranges 1-1 and 3-4; the empty and 'x'
                // pieces are dropped.
                for (int i = 0; i <= str.Length; i++)
                {
                    if (i == str.Length)
                    {
                        this.AppendRange(str.Substring (nBegin, i-nBegin));
                        break;
                    }
                    if (str[i] == ',')
                    {
                        this.AppendRange(str.Substring(nBegin, i-nBegin));
                        nBegin = i + 1;
                    }
                }
                // Ranges are not cleared first, so a second call adds to the earlier list.
                return ranges.Count > 0;
            }

            public bool bPrintAll;
            public List<RangeItemType> ranges = new List<RangeItemType>();           
            public class RangeItemType
            {
                public RangeItemType()
                {
                    nPageFirst = nPageLast = 0;
                }

                public int nPageFirst;
                public int nPageLast;
            }
        };
        /// <summary>
        /// Filled by Form1_Load from args[6] and read by Print.
        /// </summary>
        PagesRangeType m_PagesRange = new PagesRangeType();
        /// <summary> PrintRange specific(end)</summary>
        private bool m_bAutoOrientation = true;

        public void AddInventorPath()
        {
            string s = Environment.GetEnvironmentVariable("PATH");
            string sInventorPath = m_oserver.InstallPath;

            // Picks the 32-bit binaries folder only for a 32-bit process on a 64-bit system.
            if (Environment.Is64BitOperatingSystem && !Environment.Is64BitProcess)
                sInventorPath += "Bin32";
            else
                sInventorPath += "Bin";

            // A case-insensitive substring check keeps the folder from being added twice; the
            // change affects only this process's environment.
            if (s.ToLower().Contains(sInventorPath.ToLower()))
                return;
            s = s + ";" + sInventorPath;
            Environment.SetEnvironmentVariable("PATH", s);
        }
        #endregion
    }
}
