// Stand-in for Inventor's Apprentice server (the CAD host program's COM library, namespace Inventor),
// holding only the members that 001_CIVProcessor/src/Form1.cs calls. It opens no real CAD data:
// the document type comes from the file extension, a drawing's sheets from "<width> <height>" lines
// in the file (one default A3 landscape sheet where there are none), and SubmitPrint writes the job
// it was asked to print to standard output instead of printing it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;

namespace Inventor
{
    public enum DocumentTypeEnum { kUnknownDocumentObject, kNoDocument, kPartDocumentObject, kAssemblyDocumentObject, kDrawingDocumentObject }
    public enum PrintOrientationEnum { kPortraitPrintOrient, kLandscapePrintOrient }
    public enum PrintScaleModeEnum { kPrintFullScale }
    public enum PrintColorModeEnum { kPrintColorPalette, kPrintGrayScalePalette }
    public enum PrintRangeEnum { kPrintAllSheets, kPrintSheetRange }

    public class ApprenticeServerComponent
    {
        /// <summary> The folder this stand-in runs from, with a trailing separator. </summary>
        public string InstallPath { get { return AppDomain.CurrentDomain.BaseDirectory; } }

        /// <summary> Fails for a file that can't be read, as the server's COM call does. </summary>
        public ApprenticeServerDocument Open(string FullDocumentName)
        {
            if (!File.Exists(FullDocumentName))
                throw new COMException("Failed to open '" + FullDocumentName + "'", unchecked((int)0x80004005));
            switch (Path.GetExtension(FullDocumentName).ToLowerInvariant())
            {
                case ".idw":
                case ".dwg":
                    return new ApprenticeServerDrawingDocument(FullDocumentName);
                case ".ipt":
                    return new ApprenticeServerDocument(FullDocumentName, DocumentTypeEnum.kPartDocumentObject);
                case ".iam":
                    return new ApprenticeServerDocument(FullDocumentName, DocumentTypeEnum.kAssemblyDocumentObject);
                default:
                    return new ApprenticeServerDocument(FullDocumentName, DocumentTypeEnum.kUnknownDocumentObject);
            }
        }
    }

    public class ApprenticeServerComponentClass : ApprenticeServerComponent
    {
    }

    public class ApprenticeServerDocument
    {
        public ApprenticeServerDocument(string file, DocumentTypeEnum type)
        {
            FullFileName = file;
            DocumentType = type;
            PrintManager = type == DocumentTypeEnum.kDrawingDocumentObject
                ? new ApprenticeDrawingPrintManager(this) : new ApprenticePrintManager(this);
        }

        public string FullFileName { get; private set; }
        public DocumentTypeEnum DocumentType { get; private set; }
        public ApprenticePrintManager PrintManager { get; private set; }
    }

    public class ApprenticeServerDrawingDocument : ApprenticeServerDocument
    {
        public ApprenticeServerDrawingDocument(string file) : base(file, DocumentTypeEnum.kDrawingDocumentObject)
        {
            Sheets = new Sheets(file);
        }

        public Sheets Sheets { get; private set; }
    }

    public class Sheet
    {
        public double Width { get; set; }
        public double Height { get; set; }
    }

    /// <summary> The sheets of a drawing, indexed from 1; sizes in centimetres. </summary>
    public class Sheets
    {
        private readonly List<Sheet> m_sheets = new List<Sheet>();

        public Sheets(string file)
        {
            foreach (string line in File.ReadLines(file))
            {
                string[] parts = line.Split(new[] { ' ', '\t', 'x' }, StringSplitOptions.RemoveEmptyEntries);
                double w, h;
                if (parts.Length == 2 && double.TryParse(parts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out w)
                    && double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out h))
                    m_sheets.Add(new Sheet { Width = w, Height = h });
            }
            if (m_sheets.Count == 0)
                m_sheets.Add(new Sheet { Width = 42.0, Height = 29.7 });
        }

        public int Count { get { return m_sheets.Count; } }
        public Sheet this[int index] { get { return m_sheets[index - 1]; } }
    }

    public class ApprenticePrintManager
    {
        protected readonly ApprenticeServerDocument m_document;

        public ApprenticePrintManager(ApprenticeServerDocument document)
        {
            m_document = document;
        }

        public string Printer { get; set; }
        public int NumberOfCopies { get; set; }
        public PrintColorModeEnum ColorMode { get; set; }

        /// <summary> Writes the job as one line to standard output. </summary>
        public void SubmitPrint()
        {
            Console.WriteLine("SubmitPrint file=\"{0}\" printer=\"{1}\" copies={2} color={3}{4}",
                m_document.FullFileName, Printer, NumberOfCopies, ColorMode, Describe());
        }

        protected virtual string Describe()
        {
            return "";
        }
    }

    public class ApprenticeDrawingPrintManager : ApprenticePrintManager
    {
        private int m_nFrom = 1, m_nTo = 1;

        public ApprenticeDrawingPrintManager(ApprenticeServerDocument document) : base(document)
        {
        }

        public PrintOrientationEnum Orientation { get; set; }
        public PrintScaleModeEnum ScaleMode { get; set; }
        public PrintRangeEnum PrintRange { get; set; }

        public void SetSheetRange(int FromSheet, int ToSheet)
        {
            m_nFrom = FromSheet;
            m_nTo = ToSheet;
        }

        protected override string Describe()
        {
            string range = PrintRange == PrintRangeEnum.kPrintAllSheets ? "all" : m_nFrom + "-" + m_nTo;
            return " orientation=" + Orientation + " scale=" + ScaleMode + " sheets=" + range;
        }
    }
}
