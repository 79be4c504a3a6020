/*
 * Maps files to FileType values, either by their file-name extension or by comparing their leading
 * bytes with signatures from a static table of formats. The static fileInfoList table holds each
 * format's type, semicolon-separated extensions, display name and optional signature string. An
 * instance copies the table into fileTypesList through FillList on its first lookup. Every lookup
 * scans that list in table order and returns the first entry that matches. Results come back as RC
 * codes, with the type in an out parameter, while static helpers classify types as archives,
 * rasters or formats that may carry attachments.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;


namespace Utils
{
    /// <summary>
    /// Each instance keeps its own list of descriptions, built from the shared static table the
    /// first time one of its lookup methods runs.
    /// </summary>
    public class FilesInfo
    {
        /// <summary>
        /// One row of the static format table, holding its extensions and signatures in the compact
        /// form that FileFormatDescripion later expands.
        /// </summary>
        public class FileItemInfo
        {
            public FileType type;
            /// <summary>
            /// Semicolon-separated extensions without a leading dot, written in lower case in the
            /// table; later split apart by FileFormatDescripion and EnumAllExtensions.
            /// </summary>
            public string ext;
            public string name;
            /// <summary>
            /// One byte array for each semicolon-separated part of the signature string, so a row
            /// such as Tiff's carries two signatures.
            /// </summary>
            public List<byte[]> signs;

            public FileItemInfo(FileType type, string ext, string name, string sign_str = "")
            {
                this.type = type;
                this.ext = ext;
                this.name = name;
                // Split always returns at least one element, even for the default empty string, so
                // this check always passes and signs is never null; an empty sign_str yields a
                // single zero-length array.
                List<string> strsigns = sign_str.Split(';').ToList();
                if (strsigns.Count > 0)
                {
                    signs = new List<byte[]>();
                    foreach (string str in strsigns)
                    {
                        byte[] asc = new byte[str.Length];
                        signs.Add(asc);
                        for (int i = 0; i < str.Length; i++)
                        {
                            // Casting each char to byte keeps only its low 8 bits, so each
                            // character of a signature string, including escape sequences and
                            // Latin-1 letters, stands for exactly one byte of the file.
                            asc[i] = (byte)str[i];
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Fixed table read by FillList. Entries without a signature string carry one zero-length
        /// signature, which GetFileTypeBySignature skips.
        /// </summary>
        static FileItemInfo[] fileInfoList =
        {
                new FileItemInfo(FileType.Doc,      "doc;dot",      "Microsoft Office Word DOC"),
                new FileItemInfo(FileType.DocX,     "docx;dotx;docm",     "Microsoft Office Word DOCX"),
                new FileItemInfo(FileType.Xls,      "xls",      "Microsoft Office Excel XLS"),
                new FileItemInfo(FileType.XlsX,     "xlsx;xlsb;xlsm",     "Microsoft Office Excel XLSX"),
                new FileItemInfo(FileType.Ppt,      "ppt;pps",  "Microsoft Office Power Point PPT"),
                new FileItemInfo(FileType.PptX,     "pptx;ppsx;pptm", "Microsoft Office Power Point PPTX"),
                new FileItemInfo(FileType.Vsd,      "vsd",      "Microsoft Office Visio VSD"),
                new FileItemInfo(FileType.VsdX,     "vsdx;vsdm",      "Microsoft Office Visio VSDX"),
                new FileItemInfo(FileType.Pub,      "pub",      "Microsoft Office Publisher PUB"),
                new FileItemInfo(FileType.Msg,      "msg",      "Microsoft Office Outlook MSG"),
                new FileItemInfo(FileType.Eml,      "eml",      "Microsoft Office Outlook Express EML"),
                new FileItemInfo(FileType.One,      "one",      "Microsoft OneNote Document"),
                new FileItemInfo(FileType.Mpp,      "mpp",      "Microsoft Project Document"),
                new FileItemInfo(FileType.Odt,      "odt",      "Open Office ODT"),
                new FileItemInfo(FileType.Ods,      "ods",      "Open Office ODS"),
                new FileItemInfo(FileType.Odp,      "odp",      "Open Office ODP"),
                new FileItemInfo(FileType.Odg,      "odg",      "Open Office ODG"),
                new FileItemInfo(FileType.Odf,      "odf",      "Open Office ODF"),
                new FileItemInfo(FileType.Xps,      "xps",      "Xps"),
                new FileItemInfo(FileType.Pdf,      "pdf",      "Portable Document Format",   "%PDF-"),
                new FileItemInfo(FileType.Html,     "htm;html",     "Html Document"),
                new FileItemInfo(FileType.Mht,      "mht;mhtml",      "Mhtml Document"),
                new FileItemInfo(FileType.Rtf,      "rtf",      "Rich Text Format",           "{\\rtf"),
                new FileItemInfo(FileType.Wpd,      "wpd",      "Word Perfect Document", "ÿWPC"),
                new FileItemInfo(FileType.Text,     "txt;text",   "Text file"),
                new FileItemInfo(FileType.Csv,      "csv",      "Comma-Separated Values"),

                new FileItemInfo(FileType.Dwg,      "dwg",      "Autodesk AutoCAD DWG"),
                new FileItemInfo(FileType.Dxf,      "dxf",      "Autodesk AutoCAD DXF"),

                new FileItemInfo(FileType.Eprt,      "eprt",      "Solid Works EPRT"),
                new FileItemInfo(FileType.Eprtx,     "eprtx",      "Solid Works EPRTX"),
                new FileItemInfo(FileType.Easm,      "easm",      "Solid Works EASM"),
                new FileItemInfo(FileType.Easmx,     "easmx",      "Solid Works EASMX"),
                new FileItemInfo(FileType.Edrw,      "edrw",      "Solid Works EDRW"),
                new FileItemInfo(FileType.Edrwx,     "edrwx",      "Solid Works EDRWX"),

                new FileItemInfo(FileType.Sldprt,     "sldprt",      "Solid Works SLDPRT"),
                new FileItemInfo(FileType.Sldasm,     "sldasm",      "Solid Works SLDASM"),
                new FileItemInfo(FileType.Slddrw,     "slddrw",      "Solid Works SLDDRW"),
                new FileItemInfo(FileType.Prtdot,     "prtdot",      "Solid Works PRTDOT"),
                new FileItemInfo(FileType.Asmdot,     "asmdot",      "Solid Works ASMDOT"),
                new FileItemInfo(FileType.Drwdot,     "drwdot",      "Solid Works DRWDOT"),
                new FileItemInfo(FileType.ThreeDxml,  "3dxml",      "Solid Works 3DXML"),
                new FileItemInfo(FileType.Stl,        "stl",      "Solid Works STL"),
                new FileItemInfo(FileType.Cals,       "cals",      "Solid Works CALS"),

                new FileItemInfo(FileType.Prt,      "prt",      "Solid Works PRT"),
                new FileItemInfo(FileType.Xpr,      "xpr",      "Solid Works XPR"),
                new FileItemInfo(FileType.Asm,      "asm",      "Solid Works ASM"),
                new FileItemInfo(FileType.Xas,      "xas",      "Solid Works XAS"),

                new FileItemInfo(FileType.Idw,      "idw",      "Autodesk Inventor IDW"),
                new FileItemInfo(FileType.Ipt,      "ipt",      "Autodesk Inventor IPT"),
                new FileItemInfo(FileType.Iam,      "iam",      "Autodesk Inventor IAM"),
                new FileItemInfo(FileType.Ipn,      "ipn",      "Autodesk Inventor IPN"),

                new FileItemInfo(FileType.Svg,      "svg",      "Scalable Vector Graphic"),
                new FileItemInfo(FileType.Svgz,     "svgz",      "Scalable Vector Graphic zipped"),

                new FileItemInfo(FileType.Jpeg,     "jpg;jpeg",      "Jpeg Image",                 "ÿØ"),
                new FileItemInfo(FileType.Tiff,     "tif;tiff",      "Tiff Image",                 "II*\0;MM\0*"),
                new FileItemInfo(FileType.Png,      "png",      "Png Image",                  "\x89PNG\r\n\x1A\n"),
                new FileItemInfo(FileType.Gif,      "gif",      "Gif Image",                  "GIF8"),
                new FileItemInfo(FileType.Bmp,      "bmp",      "Bmp Image",                  "BM"),
                new FileItemInfo(FileType.Dcx,      "dcx",      "Dcx Image",                  "±hÞ:"),
                new FileItemInfo(FileType.Pcx,      "pcx",      "Pcx Image"),
                new FileItemInfo(FileType.Tga,      "tga",      "Tga Image"),
                new FileItemInfo(FileType.Psd,      "psd",      "Psd Image",                  "8BPS"),
                new FileItemInfo(FileType.Jbig,     "jbg;jbig",      "Jbig Image"),
                new FileItemInfo(FileType.Wmf,      "wmf;emf",      "Wmf/Emf Image"),
                new FileItemInfo(FileType.Snp,      "snp",      "Ms Access SNAP Image"),

                new FileItemInfo(FileType.Pcl,      "pcl",      "Printer Command Language"),
                new FileItemInfo(FileType.Xml,      "xml",      "Xml"),
                new FileItemInfo(FileType.Ps,       "ps;eps",      "Post Script"),
                new FileItemInfo(FileType.Cgm,      "cgm",      "Computer Graphics Metafile"),
                new FileItemInfo(FileType.Dwf,      "dwf",      "DesignReview"),
                new FileItemInfo(FileType.Dwfx,     "dwfx",      "DesignReview"),
                new FileItemInfo(FileType.Cdr,      "cdr",      "CorelDRAW"),
                new FileItemInfo(FileType.Swf,      "swf",      "Small Web Format"),
                new FileItemInfo(FileType.Hpgl,     "hpgl",      "Hewlett-Packard Graphics Language"),
                new FileItemInfo(FileType.Zpl,      "zpl",      "Zebra Print file"),
                new FileItemInfo(FileType.Epl,      "epl",      "Eltron Print Language"),
                new FileItemInfo(FileType.Mcdx,     "mcdx",      "MathCAD Prime"),
                new FileItemInfo(FileType.Mctx,     "mctx",      "MathCAD Prime"),
                new FileItemInfo(FileType.Xmcd,     "xmcd;xmcdz",      "MathCAD"),
                new FileItemInfo(FileType.Dft,     "dft",      "Solid Edge"),

                new FileItemInfo(FileType.Zip,     "zip",      "Zip"),
                new FileItemInfo(FileType.Rar,     "rar",      "Rar",                        "Rar!"),
                new FileItemInfo(FileType.SevenZip, "7z",      "7zip",                       "7z¼¯'\x1c"),
                new FileItemInfo(FileType.Tar,      "tar",      "Tar"),
                new FileItemInfo(FileType.GZip,     "gzip",      "GZip")
        };

        /// <summary>
        /// Stays empty until the first lookup; the Count == 0 checks in the public methods use that
        /// emptiness as the trigger to call FillList.
        /// </summary>
        List<FileFormatDescripion> fileTypesList = new List<FileFormatDescripion>();

        /// <summary>
        /// Expanded form of a table row, with the extensions split into a list so lookups can
        /// compare them one at a time.
        /// </summary>
        public class FileFormatDescripion
        {
            public FileType type;
            public string name;
            public List<byte[]> signs;
            public List<AppId> possibleAppsOriginal;
            public List<AppId> possibleApps;
            public List<string> exts;
            public List<string> userAddedExts;

            public FileFormatDescripion() { }
            public FileFormatDescripion(FileItemInfo rhs)
            {
                type = rhs.type;
                name = rhs.name;
                // Copies the reference, not the list, so the description and the static table row
                // share the same signature list.
                signs = rhs.signs;
                // For example, "docx;dotx;docm" becomes the list docx, dotx, docm; the first item
                // is what GetFileExtensionByType returns.
                exts = rhs.ext.Split(';').ToList();
            }
        }

        /// <summary>
        /// Returns the first description whose type matches, or null when the table has no entry
        /// for that type.
        /// </summary>
        public FileFormatDescripion GetFileDescrByType(FileType type)
        {
            if (fileTypesList.Count == 0)
                FillList();

            int ind = fileTypesList.FindIndex(x => x.type == type);
            if (ind == -1)
                return null;
            else
                return fileTypesList[ind];
        }

        /// <summary>
        /// Resolves a type from a path, by the file's contents when bySignature is true and
        /// otherwise by its extension.
        /// </summary>
        public RC GetFileType(string filepath, out FileType result, bool bySignature)
        {
            result = FileType.Unknown;

            if (fileTypesList.Count == 0)
                FillList();

            // In signature mode the extension is never consulted, and there is no fallback to it
            // when no signature matches.
            if (bySignature)
                return GetFileTypeBySignature(filepath, ref result);

            string ext;
            try
            {
                // Path.GetExtension keeps the dot, so for "C:\\Data\\Report.DOCX" this gives
                // ".docx", and the dot removal below leaves "docx", which matches the DocX entry.
                ext = Path.GetExtension(filepath).ToLowerInvariant();
                // A path with no extension gives an empty string, so ext[0] throws; the catch
                // turns that into RC.InvalidParameter.
                if (ext[0] == '.')
                    ext = ext.Remove(0, 1);
            }
            catch 
            {
                return RC.InvalidParameter;
            }                                

            // The first entry in table order that lists the extension wins, so the order of
            // fileInfoList decides which type an extension maps to.
            foreach (var iinfo in fileTypesList)
            {
                if (iinfo.exts.Any(x => x == ext))
                {
                    result = iinfo.type;
                    return RC.Ok;
                }
            }

            return RC.UnsupportedFileType;
        }

        /// <summary>
        /// Unlike the path overload, ext is compared exactly as given, so it must already be lower
        /// case and have no dot; "DOCX" or ".docx" yields RC.UnsupportedFileType.
        /// </summary>
        public RC GetFileType(string ext, out FileType result)
        {
            result = FileType.Unknown;

            if (fileTypesList.Count == 0)
                FillList();

            foreach (var iinfo in fileTypesList)
            {
                if (iinfo.exts.Any(x => x == ext))
                {
                    result = iinfo.type;
                    return RC.Ok;
                }
            }

            return RC.UnsupportedFileType;
        }

        /// <summary>
        /// Gives the first extension listed for the type, so Tiff yields "tif" and Jpeg yields
        /// "jpg"; defValue is returned when no entry has that type.
        /// </summary>
        public string GetFileExtensionByType(FileType type, string defValue = "ext")
        {
            FileFormatDescripion descr = this.GetFileDescrByType(type);

            if (descr != null)
                return descr.exts[0];

            return defValue;
        }

        /// <summary>
        /// Reads at most the first 256 bytes and reports the first table entry whose signature
        /// matches the start of the file.
        /// </summary>
        private RC GetFileTypeBySignature(string filepath, ref FileType result)
        {
            if (!File.Exists(filepath))
                return RC.FileNotFound;

            const int readLength = 256;

            try
            {
                // The array starts zero-filled, so when the file is shorter than readLength, the
                // bytes after the data read stay zero during the comparisons.
                byte[] fileStart = new byte[readLength];

                using (FileStream fs = File.Open(filepath, FileMode.Open, FileAccess.Read))
                {
                    // A single Read may return fewer bytes than requested; only a count of zero is
                    // treated as an empty file.
                    if (fs.Read(fileStart, 0, fileStart.Length) == 0)
                        return RC.FileHasZeroLength;

                    // Entries with an empty signature, such as the first Doc entry, are skipped.
                    foreach (var iinfo in fileTypesList)
                    {
                        foreach (var sign in iinfo.signs)
                        {
                            // Compares the first sign.Length bytes of the file with the signature.
                            if (sign.Length > 0 && Func.ByteArrayCompare(fileStart, 0, sign, 0, sign.Length))
                            {
                                result = iinfo.type;
                                return RC.Ok;
                            }
                        }
                    }
                }
            }
            catch
            {
            }

            // Reached both when no signature matched and when opening or reading threw, so the two
            // cases share RC.FileAccessDenied.
            return RC.FileAccessDenied;
        }

        /// <summary>
        /// Clears the list before rebuilding it, so calling it again does not duplicate entries.
        /// </summary>
        void FillList()
        {
            fileTypesList.Clear();

            foreach (var ifileInfo in fileInfoList)
            {
                fileTypesList.Add(new FileFormatDescripion(ifileInfo));
            }
        }

        /// <summary>
        /// Zip is matched only by extension here since its table entry has no signature.
        /// </summary>
        /// <summary>
        /// Every extension of the table, without the dot, in table order.
        /// </summary>
        public static List<string> EnumAllExtensions()
        {
            // Reads the static table directly, so it needs no instance and does not depend on
            // FillList having run.
            return fileInfoList.SelectMany(x => x.ext.Split(';')).Distinct().ToList();
        }

        /// <summary>
        /// Checks the type value alone and does no file access; these five are the archive types in
        /// the table.
        /// </summary>
        public static bool IsArchive(FileType ftype)
        {
            return (ftype == FileType.Zip ||
                    ftype == FileType.Rar ||
                    ftype == FileType.SevenZip ||
                    ftype == FileType.Tar ||
                    ftype == FileType.GZip);
        }

        /// <summary>
        /// The Wmf entry also lists the emf extension, so files resolved by that extension count as
        /// raster here too.
        /// </summary>
        public static bool IsRaster(FileType ftype)
        {
            return (ftype == FileType.Jpeg ||
                    ftype == FileType.Tiff ||
                    ftype == FileType.Png ||
                    ftype == FileType.Gif ||
                    ftype == FileType.Bmp ||
                    ftype == FileType.Dcx ||
                    ftype == FileType.Pcx ||
                    ftype == FileType.Tga ||
                    ftype == FileType.Psd ||
                    ftype == FileType.Jbig ||
                    ftype == FileType.Wmf ||
                    ftype == FileType.Snp);
        }

        public static bool CanHasAttachments(string filepath)
        {
            // The extension keeps its dot and is upper-cased, so "note.Eml" gives ".EML" and
            // returns true; a path with no extension gives an empty string and returns false.
            string fileExt = Path.GetExtension(filepath).ToUpperInvariant();

            if (fileExt == ".EML" || fileExt == ".MSG" || fileExt == ".PDF")
                return true;

            return false;
        }

        /// <summary>
        /// Checks the same three formats as the path overload, but from a resolved type, such as
        /// one that GetFileType found by signature.
        /// </summary>
        public static bool CanHasAttachments(FileType ftype)
        {
            return (ftype == FileType.Msg ||    //.msg
                    ftype == FileType.Eml ||    //.eml
                    ftype == FileType.Pdf);     //.pdf
        }
    }
}
